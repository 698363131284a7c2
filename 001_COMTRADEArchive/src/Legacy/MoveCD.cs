/*
 * Archives each short-named .CFG recording and its .DAT from one folder into a tree sorted by year
 * and month under a destination. MoveFiles walks the input folder and derives a date from each
 * .CFG name. It has ArchiveTools.ArchiveCreator rename the .CFG and the .DAT into a year-month
 * subfolder beside the source, then passes each renamed path to MoveAssociatedFiles. That method
 * rebuilds the subfolder under the destination and carries an .INF or .HDR sibling along; names
 * longer than 16 characters are handed on to MoveCN.MoveAssociatedFiles. Failures go to
 * ErrorLog.txt and MoveFiles' successes to SuccessLog.txt, both in the process's current
 * directory, so the working directory decides where the logs land.
 */
using System;
using System.Linq;

namespace COMTRADEArchive.Legacy
{
    class MoveCD
    {
        /// <summary>
        /// Each file is handled in its own try, so an exception for one file is logged and the loop
        /// goes on with the next; a failure of Directory.GetFiles itself is logged by the outer
        /// catch. Paths are split on '\', so the input is expected in Windows form.
        /// </summary>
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
                            // Any path containing .INI, compared case-sensitively anywhere in the
                            // path, is passed over without a log entry.
                            if (!file.Contains(".INI"))
                            {
                                // DetermineRename must return 1 for renaming to go ahead; any
                                // other value leaves the file in place and logs a request for the
                                // rename option.
                                int renameFilesCheck = FileOperations.DetermineRename(file);
                                if (renameFilesCheck == 1)
                                {
                                    DateTime dt;
                                    string filename = file.Substring(file.LastIndexOf('\\') + 1);
                                    // The '.' is looked for in the whole name, so the length check
                                    // below passes over longer names instead of failing on them.
                                    int cfgPeriodIndex = filename.LastIndexOf('.');
                                    string cfgName = filename.Substring(0, cfgPeriodIndex);
                                    if (filename.Length > 16)
                                    {
                                        filename = filename.Substring(0, 16);
                                    }
                                    string currentExtension = file.Substring(file.LastIndexOf('.'));
                                    string datFile = file;
                                    currentExtension = currentExtension.ToUpper();
                                    // Upper-casing makes .cfg and .CFG alike. Only a .CFG starts
                                    // an archive, and its .DAT is derived from it, so .DAT and
                                    // other files met in the loop are left for their .CFG.
                                    if (currentExtension == ".CFG")
                                    {
                                        // Only base names shorter than 16 characters are handled
                                        // here; longer ones are skipped without a log entry.
                                        if (cfgName.Length < 16)
                                        {
                                            string dateTime = "01/01/2020 01:01:01";
                                            try
                                            {
                                                // For a name starting 191016, GetYearOrMonth with 0
                                                // gives "2019", so the text parsed is "2019/01/01
                                                // 01:01:01". On its error text the first four
                                                // characters do not parse, the catch below runs, and
                                                // its retry fails as well, leaving the exception to
                                                // the per-file catch.
                                                dateTime = ArchiveTools.GetYearOrMonth(cfgName, 0).Substring(0, 4) +
                                           "/01/01 01:01:01";
                                                dt = DateTime.Parse(dateTime);
                                            }
                                            catch (Exception ex)
                                            {
                                                string exMessage = ex.Message;
                                                string writeExc = "Error encountered while converting" +
                                            " DateTime to month and year: \n(" + dateTime + ")-" + exMessage + "\n";
                                                System.IO.File.AppendAllText(errorFile, writeExc);
                                                // The retry uses the whole year text, not its first
                                                // four characters; if it also fails, the exception
                                                // leaves this catch and is logged by the per-file
                                                // catch.
                                                dt = DateTime.Parse(ArchiveTools.GetYearOrMonth(cfgName, 0) + "-01-01 00:00:00");
                                            }
                                            // The month field of the name is parsed as a count. Each unit
                                            // adds 0.5 s of real time: a value of 7200 adds 3600 s,
                                            // one hour past midnight of January 1.
                                            int offsetSeconds = Int32.Parse(ArchiveTools.GetYearOrMonth(cfgName, 1));
                                            // The long factors keep the product out of int range:
                                            // 500 ms is 5,000,000 ticks, and even Int32.MaxValue
                                            // units fit in Int64.
                                            Int64 offsetSecondsFull = TimeSpan.TicksPerMillisecond * 500L * offsetSeconds;
                                            TimeSpan tmSp = TimeSpan.FromTicks(offsetSecondsFull);
                                            // dt.Date drops the 01:01:01 set by the parse, so the
                                            // offset counts from midnight; an offset longer than a
                                            // day moves the date on, and with it the month folder.
                                            dt = dt.Date + tmSp;
                                            // Only the month/day/year part is used afterwards to
                                            // pick the archive folder.
                                            dateTime = dt.ToString("MM/dd/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);

                                            // The extension was just checked to be the four
                                            // characters .CFG, so cutting four characters and
                                            // adding .DAT names the matching data file; whether it
                                            // exists is left to ArchiveCreator.
                                            datFile = file.Substring(0, file.Length - 4);
                                            datFile += ".DAT";
                                            // ArchiveCreator returns the new path or an empty
                                            // string. Both calls run before either result is
                                            // checked, so the .CFG may already be renamed when the
                                            // .DAT fails.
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
                                                    // Both files are first renamed into a year-month
                                                    // subfolder next to the source, then moved to the
                                                    // same relative place under destinationDirectory.
                                                    // Both moves run ('&'); success is logged only if
                                                    // both went through, failures are in the error log.
                                                    if (MoveAssociatedFiles(directoryCFGName, destinationDirectory) & MoveAssociatedFiles(directoryDATName, destinationDirectory))
                                                    {
                                                        // The log names the destination root only, not the
                                                        // year-month folder the files went into.
                                                        string writeSuccess = "Archived Series: " + cfgName + ", New Location: " + destinationDirectory + "\n";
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
                                    string writeFailure = "The file '" + file + "' could not be moved. Please provide the option to rename files.\n";
                                    System.IO.File.AppendAllText(errorFile, writeFailure);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            string writeEx = "Exception encountered while archiving files: " + ex.Message + "\n";
                            System.IO.File.AppendAllText(errorFile, writeEx);
                        }
                    }
                }
                catch(Exception ex)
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
        /// Moves an archived file to destinationDirectory plus its own year-month folder and name,
        /// then moves its INF (for a CFG) or HDR (for a DAT) sibling if one is found. Returns true
        /// when all of that was done.
        /// </summary>
        public static bool MoveAssociatedFiles(string filename, string destinationDirectory)
        {
            // The path needs at least two '\' separators. With fewer, the LastIndexOf/Substring
            // below throws before the try, so the exception reaches the caller; MoveFiles logs it
            // per file.
            int lastindex = filename.LastIndexOf("\\");
            // The part kept starts at the '\' before the year-month folder. For
            // "...\2019-10\X.CFG" it is "\2019-10\X.CFG", so the target folder ends up as
            // destinationDirectory\2019-10.
            string directoryPath = destinationDirectory + filename.Substring(filename.LastIndexOf("\\", lastindex - 1));
            directoryPath = directoryPath.Substring(0, directoryPath.LastIndexOf('\\'));
            try
            {

                // The folder is created before the source is checked, so it appears even when
                // filename does not exist.
                if (!System.IO.Directory.Exists(directoryPath))
                {
                    System.IO.Directory.CreateDirectory(directoryPath);
                }
                // A missing source ends in false with no log entry.
                if (System.IO.File.Exists(filename))
                {
                    // Longer names go to MoveCN, whose result is returned as it is; the folder
                    // made above stays either way.
                    if (System.IO.Path.GetFileName(filename).Length > 16)
                    { 
                        return MoveCN.MoveAssociatedFiles(filename, destinationDirectory);
                    }
                    else
                    {
                        // Substring from lastindex keeps the leading '\', e.g. "\X.CFG", so the
                        // target is destinationDirectory\2019-10\X.CFG. File.Move throws if that
                        // target exists, and the catch then logs and returns false.
                        System.IO.File.Move(filename, directoryPath + filename.Substring(lastindex, filename.Length - lastindex));
                        string extension = filename.Substring(filename.LastIndexOf('.'));
                        extension = extension.ToUpper();
                        // others starts as the old path; for .CFG and .DAT it is replaced by
                        // CheckFileName's result, and an empty result skips the second move.
                        string others = filename;
                        string testString = "";
                        if (extension == ".CFG")
                        {
                            testString = filename.Substring(0, filename.LastIndexOf('.'));
                            testString += ".INF";
                            // The sibling is looked for next to the original path, where it still
                            // is.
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
                            // The sibling path is cut at lastindex, which was taken from filename,
                            // so it must share filename's folder part for its name to come out
                            // whole.
                            System.IO.File.Move(others, directoryPath + others.Substring(lastindex, others.Length - lastindex));
                        }
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure after the separators were found, folder creation included, is logged
                // to ErrorLog.txt in the current directory and gives false.
                string writeEx = "Exception encountered while archiving files: " + ex.Message + "\n";
                string currentDirectory = System.IO.Directory.GetCurrentDirectory();
                string errorFile = currentDirectory + "\\ErrorLog.txt";
                System.IO.File.AppendAllText(errorFile, writeEx);
            }
            return false;
        }

        
    }
}
