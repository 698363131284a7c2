/*
 * Dispatches on the command line. The first argument names a mode — "Move", "MoveWW", "Copy",
 * "MoveCN", "MoveCD" or "CleanSD" — matched exactly, case included, and the following arguments
 * give paths. Any exception from a mode, including one caused by a missing argument, is appended
 * to ErrorLog.txt in the working directory. Copy mode also maintains CA.INI, which holds the last
 * copied time for each source folder so that each run copies only newer recordings.
 */
using System;
using System.Collections.Generic;

namespace COMTRADEArchive
{
    class BaseClass
    {
        /// <summary>
        /// Returns true when path contains any character from Path.GetInvalidPathChars, and appends
        /// those characters to errorFile as a comma-separated list. A character that appears twice
        /// is listed twice.
        /// </summary>
        public static bool FilePathHasInvalidChars(string path, string errorFile)
        {
            bool retValue = false;
            List<char> invChars = new List<char>();
            char[] invalidChars = System.IO.Path.GetInvalidPathChars();
            for (int i = 0; i < path.Length; i++)
            {
                foreach (char c in invalidChars)
                {
                    if (path[i] == c)
                    {
                        retValue = true;
                        invChars.Add(path[i]);
                    }
                }
            }
            if(retValue)
            {
                string invalidCharError = "Invalid characters found in output directory name. These characters are listed below: " + "\r\n";
                System.IO.File.AppendAllText(errorFile, invalidCharError);
                string invalidCharString = "";
                for (int i = 0; i < invChars.Count; i++)
                {
                    if(i == 0)
                    { invalidCharString = invChars[i].ToString(); }
                    else
                    { invalidCharString += "," + invChars[i].ToString(); }
                }
                invalidCharString += "\r\n";
                System.IO.File.AppendAllText(errorFile, invalidCharString);
            }
            return retValue;
        }
        static void Main(string[] args)
        {
            string currentDirectory = System.IO.Directory.GetCurrentDirectory();
            string errorFile = currentDirectory + "\\ErrorLog.txt";
            // A missing or empty first argument prints the usage line instead.
            if (args.Length > 0 && args[0].Length > 0)
            {
                try
                {
                    if (args[0] == "Move")
                    {
                        // Modes that read args[1] or args[2] throw IndexOutOfRangeException when
                        // those arguments are absent, and the catch below logs it.
                        if (args[1].Length > 0)
                        {
                            MoveClass.CSVFileReader(args[1]);
                        }
                        else
                        {
                            Console.WriteLine("Pleae provide the name of the input file.");
                        }
                    }
                    if (args[0] == "MoveWW")
                    {
                        if (args[1].Length > 0)
                        {
                            // args[2] is the non-event folder; with exactly four arguments the
                            // fourth is the event folder, and any other count passes an empty one.
                            if(args.Length == 4)
                            {
                                MoveWWClass.MultipleCSVFileReader(args[1], args[2], args[3],1);
                            }
                            else
                            {
                                MoveWWClass.MultipleCSVFileReader(args[1], args[2],"",0);
                            }
                            
                        }
                        else
                        {
                            Console.WriteLine("Pleae provide the directory in which the DIG files are stored.");
                        }
                    }
                    if ((args[0] == "Copy") || (args[0] == "MoveCN") || (args[0] == "MoveCD"))
                    {
                        if ((args[1].Length > 0) && (args[2].Length > 0))
                        {
                            if(args[0] == "MoveCD")
                            {
                                // Only MoveCD checks the output folder for invalid characters. If
                                // any are found, nothing moves and the characters are logged.
                                bool hasInvalidChars = FilePathHasInvalidChars(args[2],errorFile);
                                if (!hasInvalidChars)
                                {
                                    MoveCD.MoveFiles(args[1], args[2]);
                                }    
                            }
                            if(args[0] == "MoveCN")
                            {
                                MoveCN.MoveFiles(args[1], args[2]);
                            }
                            if(args[0] == "Copy")
                            {
                                List<Tuple<string, string>> StationsList = new List<Tuple<string, string>>();
                                currentDirectory = System.IO.Directory.GetCurrentDirectory();
                                string iniFile = currentDirectory + "\\CA.INI";
                                string finalFileTime = "";
                                int iniTarget = 0;
                                // CA.INI holds one "StationName,Date" line per station. It is read
                                // fully, and deleted and rewritten line by line only after the
                                // copy, so a failed copy leaves the stored times as they were.
                                if (System.IO.File.Exists(iniFile))
                                {
                                    string[] lines = System.IO.File.ReadAllLines(iniFile);
                                    foreach (string lin in lines)
                                    {
                                        // StationName,Date
                                        string[] linVals = lin.Split(',');
                                        // The station key is the source folder argument, compared
                                        // exactly. A line without a comma makes linVals[1] throw,
                                        // and the catch runs before CA.INI is deleted, so the file
                                        // is kept.
                                        if (linVals[0] == args[1])
                                        {
                                            iniTarget = 1;
                                            // The stored time becomes the latest time copied, or
                                            // stays as it was when nothing newer was found.
                                            finalFileTime = CopyClass.CopyFiles(args[1], args[2], linVals[1]);
                                            StationsList.Add(Tuple.Create(linVals[0], finalFileTime));
                                        }
                                        else
                                        {
                                            StationsList.Add(Tuple.Create(linVals[0], linVals[1]));
                                        }
                                    }
                                    if (iniTarget == 0)
                                    {
                                        // A folder not yet listed starts from "01/01/1970
                                        // 01:00:00", which is 3600 seconds, and its line is added
                                        // at the end of CA.INI.
                                        finalFileTime = CopyClass.CopyFiles(args[1], args[2], "01/01/1970 01:00:00");
                                        StationsList.Add(Tuple.Create(args[1], finalFileTime));
                                    }
                                }
                                else
                                {
                                    finalFileTime = CopyClass.CopyFiles(args[1], args[2], "01/01/1970 01:00:00");
                                    StationsList.Add(Tuple.Create(args[1], finalFileTime));
                                }
                                // File.Delete does nothing when CA.INI does not exist. Each
                                // station is then appended as "name,time" ending in "\n".
                                System.IO.File.Delete(iniFile);
                                foreach (Tuple<string, string> stations in StationsList)
                                {
                                    string iniLine = stations.Item1 + "," + stations.Item2 + "\n";
                                    if (iniLine != null)
                                    {
                                        if(iniLine.Length > 0)
                                        {
                                            System.IO.File.AppendAllText(iniFile, iniLine);
                                        }
                                        
                                    }
                                }
                            }
                        }
                        else
                        {
                            Console.WriteLine("Please provide the current and destination directories. ");
                        }
                    }

                    if (args[0] == "CleanSD")
                    {
                        if (args[1].Length > 0)
                        {
                            CleanSD.CleanFiles(args[1]);
                        }
                        else
                        {
                            Console.WriteLine("Pleae provide the source directory.");
                        }
                    }
                }
                catch (Exception ex)
                {
                    string writeSuccess = "Exception encountered while acrhiving files: " + ex.Message;
                    System.IO.File.AppendAllText(errorFile, writeSuccess);
                }
            }
            else
            {
                Console.WriteLine("Please provide the the application mode (Copy or Move).");
            }
        }
    }
}
