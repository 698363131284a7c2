/*
 * Archives CFG recordings whose names are longer than 16 characters before the extension, taking
 * their time from fields of the name. For each top-level file in the input directory, the code
 * builds a timestamp and hands the CFG and its DAT partner to ArchiveTools.ArchiveCreator with it.
 * When both calls return a path, MoveAssociatedFiles moves each result, with its INF or HDR
 * sibling, under destinationDirectory. Every outcome is appended to ErrorLog.txt or SuccessLog.txt
 * in the current working directory. Each file runs in its own try block, so one failure is logged
 * and the loop goes on.
 */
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
                    // Only the top level of the directory is listed; subfolders are not searched.
                    string[] files = System.IO.Directory.GetFiles(directory);
                    foreach (string file in files)
                    {
                        try
                        {
                            // The recording name must contain at least five commas; other files
                            // are logged as not movable.
                            int renameFilesCheck = FileOperations.DetermineRename(file);
                            if (renameFilesCheck == 1)
                            {
                                DateTime dt;
                                // Only '\\' is treated as a path separator here and in
                                // MoveAssociatedFiles.
                                string filename = file.Substring(file.LastIndexOf('\\') + 1);
                                // The '.' is looked for in the whole name; only the logged name is
                                // cut to 16 characters.
                                int cfgPeriodIndex = filename.LastIndexOf('.');
                                // A name with no '.' gives index -1, so Substring throws and the
                                // per-file catch logs the exception.
                                string cfgName = filename.Substring(0, cfgPeriodIndex);
                                if (filename.Length > 16)
                                {
                                    filename = filename.Substring(0, 16);
                                }
                                string currentExtension = file.Substring(file.LastIndexOf('.'));
                                string datFile = file;
                                currentExtension = currentExtension.ToUpper();
                                // DAT files are reached only through their CFG; files with any
                                // other extension, and CFG names of 16 characters or fewer, are
                                // skipped without a log line.
                                if (currentExtension == ".CFG")
                                {
                                    // Names longer than 16 characters before the '.' are this
                                    // class's; shorter ones are MoveCD's.
                                    if (cfgName.Length > 16)
                                    {

                                        // The date and the offset are read from the original name,
                                        // before cfgName is rebuilt from the year and station.
                                        dt = DateTime.Parse(ArchiveTools.GetYearOrMonth(cfgName, 1) + "/01/" + ArchiveTools.GetYearOrMonth(cfgName, 0), System.Globalization.CultureInfo.InvariantCulture);
                                        // A non-numeric third field makes Int32.Parse throw, which
                                        // the per-file catch logs.
                                        int offsetSeconds = Int32.Parse(ArchiveTools.GetYearOrMonth(cfgName, 2));
                                        string stationName = ArchiveTools.GetStationName(cfgName);
                                        cfgName = ArchiveTools.GetYearOrMonth(cfgName, 0) + stationName;
                                        cfgName = cfgName.ToUpper();

                                        // Same 0.5-second-per-unit offset as in MoveCD.
                                        Int64 offsetSecondsFull = TimeSpan.TicksPerMillisecond * 500L * offsetSeconds;
                                        TimeSpan tmSp = TimeSpan.FromTicks(offsetSecondsFull);
                                        // Example: an offset of 7 gives 7 × 500 ms = 3.5 s, so the
                                        // time becomes 00:00:03.5 on the parsed date. 172800 units
                                        // make one day, so larger offsets roll into later dates.
                                        dt = dt.Date + tmSp;
                                        // The format drops fractions, so the 3.5 s example is
                                        // passed on as 00:00:03. The invariant culture keeps '/'
                                        // as the date separator.
                                        string dateTime = dt.ToString("MM/dd/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);

                                        datFile = ArchiveTools.CheckFileName(file, ".DAT");
                                        // Both ArchiveCreator calls run before either result is
                                        // checked, so the DAT call happens even when the CFG call
                                        // fails.
                                        string directoryCFGName = ArchiveTools.ArchiveCreator(file, dateTime, "Cannot archive - CFG name error");
                                        string directoryDATName = ArchiveTools.ArchiveCreator(datFile, dateTime, "Cannot archive - DAT name error");
                                        // An empty CFG result sends control to the CFG error log
                                        // line, and the DAT result is not looked at.
                                        if (directoryCFGName.Length > 0)
                                        {
                                            // When only the DAT call fails, neither file is moved
                                            // to destinationDirectory and no success line is
                                            // written.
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
                                                // Both moves run ('&'); success is logged only if both
                                                // went through, failures are in the error log. It logs
                                                // the name cut to 16 characters, not the full
                                                // recording name.
                                                if (MoveAssociatedFiles(directoryCFGName, destinationDirectory) & MoveAssociatedFiles(directoryDATName, destinationDirectory))
                                                {
                                                    string writeSuccess = "Archived Series: " + filename + ", New Location: " + destinationDirectory + "\n";
                                                    System.IO.File.AppendAllText(successFile, writeSuccess);
                                                }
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
                                // This is reached when DetermineRename returns anything other than
                                // 1.
                                string writeFailure = "The file '" + file + "' could not be moved. Please provide the option to rename files.\n";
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
                    // This catch only sees failures outside the per-file block, such as GetFiles
                    // throwing.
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
        /// Same as MoveCD.MoveAssociatedFiles without the name-length redirect: the file keeps its
        /// year-month folder under destinationDirectory, and true is returned when all was moved.
        /// </summary>
        public static bool MoveAssociatedFiles(string filename, string destinationDirectory)
        {
            // Example: filename C:\arc\F1\REC.CFG with destination D:\out gives "\F1\REC.CFG" from
            // the second-to-last '\\', then D:\out\F1\REC.CFG, trimmed by the next line to
            // D:\out\F1. A trailing '\\' on destinationDirectory would double the separator.
            int lastindex = filename.LastIndexOf("\\");
            // A path with fewer than two backslashes makes LastIndexOf or Substring throw here,
            // outside the try, so the exception goes to the caller's per-file catch.
            string directoryPath = destinationDirectory + filename.Substring(filename.LastIndexOf("\\", lastindex - 1));
            directoryPath = directoryPath.Substring(0, directoryPath.LastIndexOf('\\'));
            try
            {

                if (!System.IO.Directory.Exists(directoryPath))
                {
                    System.IO.Directory.CreateDirectory(directoryPath);
                }
                // A missing file returns false without a log line.
                if (System.IO.File.Exists(filename))
                {
                    // File.Move throws if the target already exists, so archiving the same name
                    // twice is logged and returns false.
                    System.IO.File.Move(filename, directoryPath + filename.Substring(lastindex, filename.Length - lastindex));
                    string extension = filename.Substring(filename.LastIndexOf('.'));
                    extension = extension.ToUpper();
                    string others = filename;
                    string testString = "";
                    if (extension == ".CFG")
                    {
                        testString = filename.Substring(0, filename.LastIndexOf('.'));
                        testString += ".INF";
                        // The sibling lookup uses the original path, which still holds the name
                        // just moved; only the extension is swapped.
                        others = ArchiveTools.CheckFileName(testString, ".INF");
                    }
                    if (extension == ".DAT")
                    {
                        testString = filename.Substring(0, filename.LastIndexOf('.'));
                        testString += ".HDR";
                        others = ArchiveTools.CheckFileName(testString, ".HDr");
                    }
                    if (others.Length > 0)
                    {
                        // The sibling is cut at the CFG or DAT file's lastindex, so this assumes
                        // the sibling sits in the same folder. If this move throws, the main file
                        // stays moved and false is returned.
                        System.IO.File.Move(others, directoryPath + others.Substring(lastindex, others.Length - lastindex));
                    }
                    // True means the main file moved, whether or not a sibling was found.
                    return true;
                }
            }
            catch (Exception ex)
            {
                string writeEx = "Exception encountered while archiving files: " + ex.Message + "\n";
                string currentDirectory = System.IO.Directory.GetCurrentDirectory();
                string errorFile = currentDirectory + "\\ErrorLog.txt";
                System.IO.File.AppendAllText(errorFile, writeEx);
            }
            return false;
        }
    }
}
