/*
 * Walks the folders exactly two levels below a root. Each structured recording (five or more
 * commas) whose last name field contains a trigger is moved into a No_Trip subfolder of its own
 * folder. Triggers come from the first line of CA_TRIGS.txt in the working directory, and failures
 * are appended to ErrorLog.txt there. Each file has its own try, so one failure does not stop the
 * rest, but an error while listing folders ends the walk.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace COMTRADEArchive
{
    class CleanSD
    {
        /// <summary>
        /// Returns false when the last comma field, with its extension cut and upper-cased,
        /// contains any trigger anywhere, so "X_TRIP" matches "TRIP". Unlike
        /// ArchiveTools.CheckTrigger this is a substring test, not a prefix test. With no triggers
        /// it returns true.
        /// </summary>
        private static bool CheckTrigger(string filenameNoDirectory, List<string> triggers)
        {
            bool flag = true;
            filenameNoDirectory = filenameNoDirectory.Substring(0, filenameNoDirectory.LastIndexOf('.'));
            string[] dirSplit = filenameNoDirectory.Split(',');
            if (dirSplit.Length > 0)
            {
                foreach (string trig in triggers)
                {
                    string tag = dirSplit[dirSplit.Length - 1].ToUpper();
                    if (tag.Contains(trig))
                    {
                        flag = false;
                    }
                }
            }
            return flag;
        }
        public static void CleanFiles(string directory)
        {
            string currentDirectory = System.IO.Directory.GetCurrentDirectory();
            string errorFile = currentDirectory + "\\ErrorLog.txt";
            string triggerFile = currentDirectory + "\\CA_TRIGS.txt";
            List<string> triggers = new List<string>();

            if (System.IO.File.Exists(triggerFile))
            {
                string[] lines = System.IO.File.ReadAllLines(triggerFile);
                if (lines.Length >= 1)
                {
                    string head = lines[0];
                    // Trigger list is the first line after its last '='. Values are trimmed and
                    // upper-cased, and empty ones dropped, so "A, B," yields "A" and "B". With no
                    // trigger file every recording stays put.
                    head = head.Substring(head.LastIndexOf('=') + 1);
                    string[] vals = head.Split(',');
                    for (int i = 0; i < vals.Length; i++)
                    {
                        vals[i] = vals[i].Trim().ToUpper();
                    }
                    triggers.AddRange(Array.FindAll(vals, t => t.Length > 0));
                }
            }
            if (System.IO.Directory.Exists(directory))
            {
                try
                {
                    // Only files in root\first\second are examined. Files in the root or the first
                    // level are ignored, and files already moved into No_Trip sit one level
                    // deeper, so later runs do not see them again.
                    string[] directories = System.IO.Directory.GetDirectories(directory);

                    foreach (string dir in directories)
                    {
                        string[] subDirectories = System.IO.Directory.GetDirectories(dir);

                        foreach (string subDirectory in subDirectories)
                        {
                            string[] files = System.IO.Directory.GetFiles(subDirectory);
                            foreach (string file in files)
                            {
                                try
                                {
                                    string filenameNoDirectory = System.IO.Path.GetFileName(file);
                                    // Names with fewer than five commas are skipped without any
                                    // trigger check.
                                    int renameFilesCheck = FileOperations.DetermineRename(filenameNoDirectory);

                                    if (renameFilesCheck == 1)
                                    {
                                        bool flag = CheckTrigger(filenameNoDirectory, triggers);
                                        if (!flag)
                                        {
                                            // No_Trip is created beside the file when it is
                                            // missing. A file of the same name already in No_Trip
                                            // makes File.Move throw, and the catch below logs
                                            // that.
                                            string noTripPath = subDirectory + "\\No_Trip\\";

                                            if (System.IO.Directory.Exists(noTripPath))
                                            {
                                                noTripPath += filenameNoDirectory;
                                                System.IO.File.Move(file, noTripPath);
                                            }
                                            else
                                            {
                                                System.IO.Directory.CreateDirectory(noTripPath);
                                                noTripPath += filenameNoDirectory;
                                                System.IO.File.Move(file, noTripPath);
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    string ms = "Exception encountered while archiving " + file + ": " + ex.Message;
                                    System.IO.File.AppendAllText(errorFile, ms);
                                }

                            }
                        }
                    }
                }
                catch(Exception ex)
                {
                    // Reached when listing a folder fails. Files not yet visited are left where
                    // they are.
                    string ms = "Exception encountered while cleaning subdirectories: " + ex.Message;
                    System.IO.File.AppendAllText(errorFile, ms);
                }
            }

        }
    }
}
