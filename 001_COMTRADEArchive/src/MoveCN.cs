using System;

namespace COMTRADEArchive.Legacy
{
    /// <summary>
    /// Same pipeline as MoveCD, intended for long names; the date comes from the year and month
    /// fields of the name and the third field gives the time offset.
    /// </summary>
    class MoveCN
    {
        public static void MoveFiles(string directory, string destinationDirectory)
        {
            string currentDirectory = System.IO.Directory.GetCurrentDirectory();
            string errorFile = currentDirectory + "\\ErrorLog.txt";
            string successFile = currentDirectory + "\\SuccessLog.txt";
            int check = 1;
            if (System.IO.Directory.Exists(directory))
            {
                try
                {
                    string[] files = System.IO.Directory.GetFiles(directory);
                    foreach (string file in files)
                    {
                        try
                        {
                            // The recording name must contain at least five commas; other files
                            // are logged as not movable, with no newline after the message.
                            int renameFilesCheck = FileOperations.DetermineRename(file);
                            if (renameFilesCheck == 1)
                            {
                                DateTime dt;
                                string filename = file.Substring(file.LastIndexOf('\\') + 1);
                                if (filename.Length > 16)
                                {
                                    filename = filename.Substring(0, 16);
                                }
                                int cfgPeriodIndex = filename.LastIndexOf('.');
                                string cfgName = filename.Substring(0, cfgPeriodIndex);
                                string currentExtension = file.Substring(file.LastIndexOf('.'));
                                string datFile = file;
                                currentExtension = currentExtension.ToUpper();
                                if (currentExtension == ".CFG")
                                {
                                    // cfgName was cut to at most 16 characters, and the '.' must
                                    // lie inside them, so it is always shorter than 16 and this
                                    // branch cannot be entered.
                                    if (cfgName.Length > 16)
                                    {

                                        string stationName = ArchiveTools.GetStationName(@cfgName);
                                        cfgName = ArchiveTools.GetYearOrMonth(@cfgName, 0) + stationName;
                                        cfgName = cfgName.ToUpper();
                                        // GetYearOrMonth is called again on the rebuilt cfgName
                                        // (year plus station), not on the original name.
                                        dt = DateTime.Parse(ArchiveTools.GetYearOrMonth(@cfgName, 1) + "/01/" + ArchiveTools.GetYearOrMonth(@cfgName, 0));
                                        int offsetSeconds = Int32.Parse(ArchiveTools.GetYearOrMonth(@cfgName, 2));

                                        // Same 0.5-second-per-unit offset as in MoveCD: 30 min ×
                                        // 1000 ticks for each unit.
                                        Int64 offsetSecondsFull = (Int64)(TimeSpan.TicksPerMinute * 30L) * offsetSeconds * 1000;
                                        TimeSpan tmSp = TimeSpan.FromTicks(offsetSecondsFull);
                                        dt = dt.Date + tmSp;
                                        string dateTime = dt.ToString("MM/dd/yyyy hh:mm:ss");

                                        datFile = ArchiveTools.CheckFileName(file, ".DAT");
                                        string directoryCFGName = ArchiveTools.ArchiveCreator(file, dateTime, "Cannot archive - CFG name error");
                                        string directoryDATName = ArchiveTools.ArchiveCreator(datFile, dateTime, "Cannot archive - DAT name error");
                                        if (directoryCFGName.Length > 0)
                                        {
                                            if (directoryDATName.Length == 0)
                                            {
                                                string writeFailure = "The dat file '" + datFile + "' could not be archived.\n";
                                                if (check == 1)
                                                {
                                                    System.IO.File.AppendAllText(errorFile, writeFailure);
                                                    check = 0;
                                                }
                                                else
                                                {
                                                    System.IO.File.AppendAllText(errorFile, writeFailure);
                                                }

                                            }
                                            else
                                            {
                                                MoveAssociatedFiles(directoryCFGName, destinationDirectory);
                                                MoveAssociatedFiles(directoryDATName, destinationDirectory);
                                                // Logs the name cut to 16 characters, not the full
                                                // recording name.
                                                string writeSuccess = "Archived Series: " + filename + ", New Location: " + destinationDirectory + "\n";
                                                System.IO.File.AppendAllText(successFile, writeSuccess);
                                            }

                                        }
                                        else
                                        {
                                            string writeFailure = "The cfg file '" + file + "' could not be moved or renamed.\n";
                                            System.IO.File.AppendAllText(errorFile, writeFailure);
                                        }
                                    }
                                }
                            }
                            else
                            {
                                string writeFailure = "The file '" + file + "' could not be moved. Please provide the option to rename files.";
                                System.IO.File.AppendAllText(errorFile, writeFailure);
                            }
                        }
                        catch (Exception ex)
                        {
                            string writeEx = "Exception encountered while archiving files: " + ex.Message + "\n";
                            System.IO.File.AppendAllText(errorFile, writeEx);
                        }
                    }
                }
                catch (Exception ex)
                {
                    string writeEx = "Exception encountered while moving files: " + ex.Message + "\n";
                    System.IO.File.AppendAllText(errorFile, writeEx);
                }
            }
            else
            {
                string writeEx = "Could not find input directory. Please check input file path-" +
                                    "\n";
                System.IO.File.AppendAllText(errorFile, writeEx);
            }
        }
        /// <summary>
        /// Same as MoveCD.MoveAssociatedFiles without the name-length redirect; the same
        /// 256-character limit on LastIndexOf applies.
        /// </summary>
        public static void MoveAssociatedFiles(string filename, string destinationDirectory)
        {
            int lastindex = filename.LastIndexOf("\\", 255);
            string directoryPath = destinationDirectory + filename.Substring(lastindex, filename.Length - lastindex);
            string directory = filename.Substring(0, lastindex);
            directoryPath = directoryPath.Substring(0, directoryPath.LastIndexOf('\\'));
            try
            {

                if (!System.IO.Directory.Exists(directoryPath))
                {
                    System.IO.Directory.CreateDirectory(directoryPath);
                }
                if (System.IO.File.Exists(filename))
                {
                    System.IO.File.Move(filename, directoryPath + filename.Substring(lastindex, filename.Length - lastindex));
                    string extension = filename.Substring(filename.LastIndexOf('.'));
                    extension = extension.ToUpper();
                    string others = filename;
                    string testString = "";
                    if (extension == ".CFG")
                    {
                        testString = filename.Substring(0, filename.LastIndexOf('.'));
                        others = testString;
                        testString += ".INF";
                        others = ArchiveTools.CheckFileName(others, ".INF");
                    }
                    if (extension == ".DAT")
                    {
                        testString = filename.Substring(0, filename.LastIndexOf('.'));
                        others = testString;
                        testString += ".HDR";
                        others = ArchiveTools.CheckFileName(others, ".HDr");
                    }
                    if (others.Length > 0)
                    {
                        System.IO.File.Move(others, directoryPath + others.Substring(lastindex, others.Length - lastindex));
                    }
                }
            }
            catch (Exception ex)
            {
                string writeEx = "Exception encountered while archiving files: " + ex.Message + "\n";
                string currentDirectory = System.IO.Directory.GetCurrentDirectory();
                string errorFile = currentDirectory + "\\ErrorLog.txt";
                System.IO.File.AppendAllText(errorFile, writeEx);
            }
        }
    }
}
