using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace COMTRADEArchive
{
    /// <summary>
    /// Contains functionality for reoganizing directories for Control Network.
    /// </summary>
    class MoveCN
    {
        /// <summary>
        /// Used for Control Network File Moving
        /// </summary>
        /// <param name="filename"></param>
        /// <returns>Directory</returns>
        static string GetDirectoryFromFilename(string filename)
        {
            // remove filename from directory and return
            int filenameLocation = filename.LastIndexOf("\\");
            // A name without a backslash gives -1 here, and Substring throws.
            string text = filename.Substring(0, filenameLocation);
            return text;
        }

        /// <summary>
        /// This function searches for the year or month in a .txt file and returns it when found.
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        static string GetYearOrMonthTXT(string filename, int switchvar)
        {
            // Counts how many of year, month and day pass; it is reset for each 8-character piece.
            int flag = 0;
            // Callers compare against this exact text to detect failure, so it must match the
            // literals they use.
            string errorString = "Cannot extract date or month";
            // The extension is cut first, so a date piece just before it counts too. Split always
            // returns at least one element, so the length check below always passes.
            string[] checkNum = Path.GetFileNameWithoutExtension(filename).Split('_');
            // If we've got stuff in the filename
            if (checkNum.Length != 0)
            {
                // Look through every section of the filename
                foreach (string txtName in checkNum)
                {
                    // Check for an eight character piece
                    if (txtName.Length == 8)
                    {
                        flag = 0;

                        // If this folder a date in YYYYMMDD format?
                        string year = txtName.Substring(0, 4);
                        // Characters 5-6. For "20210317" this gives "03", which is returned as is
                        // and so keeps its leading zero in folder names.
                        string month = txtName.Substring(4, 2);
                        string day = txtName.Substring(6, 2);
                        // If year contains a year and it is in a valid range
                        bool parsingSuccess = int.TryParse(year, out int number);
                        if (parsingSuccess)
                        {
                            // Both bounds are exclusive, so 1971-2099 pass.
                            if (number > 1970 && number < 2100)
                            {
                                flag++;
                            }
                        }
                        parsingSuccess = int.TryParse(month, out number);
                        if (parsingSuccess)
                        {
                            // 1-12 pass.
                            if (number > 0 && number <= 12)
                            {
                                flag++;
                            }
                        }
                        // The day is only range-checked, not checked against the month, so
                        // "20210231" passes.
                        parsingSuccess = int.TryParse(day, out number);
                        if (parsingSuccess)
                        {
                            // 1-31 pass; the day is never returned, it only confirms the date
                            // shape.
                            if (number > 0 && number <= 31)
                            {
                                flag++;
                            }
                        }

                        // If all three flags have been hit, return the year or month
                        if (flag == 3)
                        {
                            // 0 asks for the year and 1 for the month. Any other value skips every
                            // match and returns the error text.
                            if (switchvar == 0)
                            {
                                // For "X_20210317_Y.txt" the year is "2021".
                                return year;
                            }
                            if (switchvar == 1)
                            {
                                // For "X_20210317_Y.txt" the month is "03".
                                return month;
                            }
                        }

                    }

                }
            }


            return errorString;
        }

        /// <summary>
        /// this function changes the extension and returns an empty string if the extension does not
        /// need changing
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        static string ChangeExtension(string filename)
        {
            // An empty result tells the caller to keep the original name.
            string output = "";
            // Split always returns at least one element, so the length check below always passes.
            string[] checkString = filename.Split('_');
            if(checkString.Length != 0)
            {
                // The last underscore piece includes the extension. For "...\A_B_HIS.txt" it is
                // "HIS.TXT".
                string lastString = checkString[checkString.Length - 1];
                lastString = lastString.ToUpper();
                // Contains, not equals, so "XHISY.txt" also matches.
                if (lastString.Contains("HIS"))
                {
                    output = filename;
                    // Swaps whatever follows the last dot. For "...\A_HIS.txt" the result is
                    // "...\A_HIS.DIG".
                    output = output.Substring(0, output.LastIndexOf('.'));
                    output += ".DIG";
                }
            }

            return output;
        }

        /// <summary>
        /// This function checks for a trigger in a filename and returns false if one is found.
        /// </summary>
        /// <param name="filenameNoDirectory"></param>
        /// <param name="triggers"></param>
        /// <returns></returns>
        static bool CheckTrigger(string filenameNoDirectory, List<string> triggers, int var)
        {
            // An empty trigger list leaves this true for every file.
            bool result = true;

            // Remove the file extension and split the filename by ",".
            filenameNoDirectory = filenameNoDirectory.Substring(0, filenameNoDirectory.LastIndexOf('.'));

            // The trigger is looked for only in the text after the last comma. With no comma, the
            // whole name without its extension is checked.
            string[] filenameSplit = filenameNoDirectory.Split(',');

            // If the filename split returned multiple parts
            if (filenameSplit.Length != 0)
            {
                // Get the last part of the filename, where it'll check for a trigger
                string tag = "";

                // For "REC,TRIPX.dat" the checked text is "TRIPX".
                tag = filenameSplit[filenameSplit.Length - 1];
                // Check each trigger type and record if we have a result.
                tag = tag.ToUpper();
                // Triggers are uppercased when loaded, and the name is uppercased above, so the
                // match ignores case. Any single match is enough.
                foreach (string txtTrig in triggers)
                {
                    // Empty triggers, for example from a trailing comma in the trigger file, were
                    // dropped when it was read, since every string contains one.
                    if (tag.Contains(txtTrig))
                    {
                        result = false;
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// This function finds all files in current Directory
        /// that have .DAT, .CFF, .HDR, .CFG, and .INF 
        /// which have been created from Oscillo and saves them to the 
        /// destination directory.
        /// </summary>
        /// <param name="currentDirectory"></param>
        /// <param name="destinationDirectory"></param>
        public static int MoveFiles(string currentDirectory, string destinationDirectory)
        {
            // Get log and trigger file paths
            string workingDirectory = System.IO.Directory.GetCurrentDirectory();
            // Same log file as CSVFileReader. Whichever of the two runs second deletes the first
            // one's log.
            string errorFile = workingDirectory + "\\ErrorLog.txt";
            // An optional trigger file read from the working directory. Without it, no file goes
            // to No_Trip.
            string trigFile = workingDirectory + "\\CA_TRIGS.txt";
            List<string> triggers = new List<string>();

            // Initialize the trigger library, incase a user doesn't know about all the trigger types.
            if (File.Exists(trigFile))
            {
                // Only the first line is used.
                string[] trigLibrary = File.ReadAllLines(trigFile);
                // If we read in more than the base line
                if (trigLibrary.Length >= 1)
                {
                    // Chop away the text, only want the triggers, split them and save to variable.
                    string savedText = trigLibrary[0];
                    // Keeps the text after the last '='. For "TRIGS=ab,cd" the triggers are "AB"
                    // and "CD"; a line with no '=' is used whole.
                    savedText = savedText.Substring(savedText.LastIndexOf('=') + 1);
                    // Spaces around the commas are trimmed, and empty entries, which every
                    // name contains, are dropped.
                    string[] tempArray = savedText.Split(',');
                    // Make sure trigger string is uppercase for comparison operations.
                    for (int i = 0; i < tempArray.Length; i++)
                    {
                        // Uppercased to match CheckTrigger, which also uppercases the filename
                        // text.
                        tempArray[i] = tempArray[i].Trim().ToUpper();
                    }
                    // Save result to list.
                    triggers.AddRange(Array.FindAll(tempArray, t => t.Length > 0));
                }
            }

            // Record all errors that do not involve file locations in this log.
            if (File.Exists(errorFile)) File.Delete(errorFile);

            // For recording filenames in case of exeption
            string filename = "";

            // Count for archived files
            int archiveCount = 0;

            // The outer try covers only listing the directory; each file has its own try, so one
            // failure does not stop the rest.
            try
            {
                // Get all files in directory
                string[] files = Directory.GetFiles(currentDirectory);

                // For every file in directory.
                foreach (string fileToCheck in files)
                {
                    // Put in try loop to catch regular exceptions and keep running.
                    try
                    {
                        // Record filename for try catch use
                        filename = fileToCheck;

                        // Filter all objects that have an extention.
                        string extention = fileToCheck.Substring(fileToCheck.LastIndexOf('.') + 1);
                        // Upper-cased so that "txt" and "TXT" both match.
                        extention = extention.ToUpper();

                        // Remove directory here
                        string filenameNoDir = Path.GetFileName(fileToCheck);

                        // this function returns a positive integer if files need renaming
                        int renameResult = FileOperations.DetermineRename(filenameNoDir);

                        // The rename check is made before the extension test, so a .txt file that
                        // returns 1 here follows the dated-recording path, not the TXT path.
                        if (renameResult == 1)
                        {
                            // Take text from filename and find year
                            string directoryYear = ArchiveTools.GetYearOrMonth(filenameNoDir, 0);

                            // No error catch, return false if year not found.
                            if (directoryYear != "Cannot extract date or month")
                            {
                                // find if directory exists, where we'd save year folders
                                string currentArchiveDirectory = destinationDirectory + "\\" + directoryYear;
                                // Both branches end in the same layout, Year\Year-Month[\No_Trip];
                                // they differ only in which folders already exist.
                                if (Directory.Exists(currentArchiveDirectory))
                                {
                                    // If it exists, find the month of the filename
                                    string monthDir = ArchiveTools.GetYearOrMonth(filenameNoDir, 1);

                                    // If the month cannot be read, the file stays where it is and
                                    // nothing is logged.
                                    if (monthDir != "Cannot extract date or month")
                                    {
                                        // Find  directory with date and month in it, save filename for later
                                        string checkDate = directoryYear + "-" + monthDir;
                                        // For year "2021" and month "03" the folder is
                                        // "<dest>\2021\2021-03".
                                        string checkDateDir = currentArchiveDirectory + "\\" + checkDate;

                                        // Implementing sub folders
                                        bool noTrigger = CheckTrigger(filenameNoDir, triggers, 0);

                                        // Make sure date folder exists
                                        if (Directory.Exists(checkDateDir))
                                        {
                                            // if no trigger was found, store it in the root date folder
                                            if (noTrigger)
                                            {
                                                // Find previously saved file name and move there.
                                                // Put in an exception because if it fails, we don't need to revert
                                                // because moving a file is a very safe function
                                                string moveDir = checkDateDir + "\\" + filenameNoDir;

                                                // Checked again because an earlier iteration may
                                                // already have moved or deleted this path.
                                                if (File.Exists(fileToCheck))
                                                {
                                                    // File.Move throws if the target exists, so a
                                                    // duplicate is handled by deleting the source
                                                    // instead.
                                                    if (!File.Exists(moveDir))
                                                    {
                                                        // This block is repeated for every branch; a change
                                                        // to the move or delete rule has to be made in each
                                                        // copy.
                                                        File.Move(fileToCheck, moveDir);
                                                    }
                                                    else
                                                    {
                                                        // Record that this file can be deleted
                                                        string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                        // Save error one level above
                                                        File.AppendAllText(errorFile, errorText);

                                                        // Find if this file can be deleted
                                                        FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                        // Read-only files are kept and logged, because
                                                        // File.Delete throws on them.
                                                        bool isReadOnly = deleteInfo.IsReadOnly;

                                                        // If yes, delete it, if no save info to errorlog
                                                        if (!isReadOnly)
                                                        {
                                                            // The copy already in the archive is kept and the
                                                            // loose one is removed; the contents are not
                                                            // compared.
                                                            File.Delete(fileToCheck);
                                                        }
                                                        else
                                                        {
                                                            // The loose copy stays behind, so it is logged again
                                                            // on every later run.
                                                            errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                            File.AppendAllText(errorFile, errorText);

                                                        }

                                                    }

                                                }
                                            }
                                            // If this file matched a trigger, save it in the No_Trip folder.
                                            if (!noTrigger)
                                            {
                                                // new check variable and new directory creator
                                                checkDateDir += "\\No_Trip";
                                                // Creates No_Trip only when needed. CreateDirectory
                                                // does nothing on an existing folder, so both
                                                // branches below end in the same place.
                                                if (Directory.Exists(checkDateDir))
                                                {
                                                    // Find previously saved file name and move there.
                                                    // Put in an exception because if it fails, we don't need to revert
                                                    // because moving a file is a very safe function
                                                    string moveDir = checkDateDir + "\\" + filenameNoDir;

                                                    // Checked again because the file may have been moved
                                                    // or deleted since it was listed.
                                                    if (File.Exists(fileToCheck))
                                                    {
                                                        // An existing archived copy means this file is
                                                        // deleted, not overwritten.
                                                        if (!File.Exists(moveDir))
                                                        {
                                                            // Triggered files sit in No_Trip, apart from the
                                                            // date folder's root.
                                                            File.Move(fileToCheck, moveDir);
                                                        }
                                                        else
                                                        {
                                                            // Record that this file can be deleted
                                                            string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                            // Save error one level above
                                                            File.AppendAllText(errorFile, errorText);

                                                            // Find if this file can be deleted
                                                            FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                            // Read-only files are kept and logged, because
                                                            // File.Delete throws on them.
                                                            bool isReadOnly = deleteInfo.IsReadOnly;

                                                            // If yes, delete it, if no save info to errorlog
                                                            if (!isReadOnly)
                                                            {
                                                                // The archived copy wins; the contents are not
                                                                // compared.
                                                                File.Delete(fileToCheck);
                                                            }
                                                            else
                                                            {
                                                                // The file is left in place and logged again on
                                                                // every later run.
                                                                errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                                File.AppendAllText(errorFile, errorText);

                                                            }

                                                        }

                                                    }
                                                }
                                                else
                                                {
                                                    // If it doesn't exists, make the directory
                                                    Directory.CreateDirectory(checkDateDir);


                                                    // Find previously saved file name and move there.
                                                    // Put in an exception because if it fails, we don't need to revert
                                                    // because moving a file is a very safe function
                                                    string moveDir = checkDateDir + "\\" + filenameNoDir;

                                                    // Same move-or-delete rule, run after creating
                                                    // No_Trip.
                                                    if (File.Exists(fileToCheck))
                                                    {
                                                        // File.Move throws if the target exists, so
                                                        // duplicates are deleted instead.
                                                        if (!File.Exists(moveDir))
                                                        {
                                                            // The folder was just created, so this target can
                                                            // exist only if another process made it meanwhile.
                                                            File.Move(fileToCheck, moveDir);
                                                        }
                                                        else
                                                        {
                                                            // Record that this file can be deleted
                                                            string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                            // Save error one level above
                                                            File.AppendAllText(errorFile, errorText);

                                                            // Find if this file can be deleted
                                                            FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                            // Read-only files are kept and logged, because
                                                            // File.Delete throws on them.
                                                            bool isReadOnly = deleteInfo.IsReadOnly;

                                                            // If yes, delete it, if no save info to errorlog
                                                            if (!isReadOnly)
                                                            {
                                                                // The archived copy wins; the contents are not
                                                                // compared.
                                                                File.Delete(fileToCheck);
                                                            }
                                                            else
                                                            {
                                                                // The file is left in place and logged again on
                                                                // every later run.
                                                                errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                                File.AppendAllText(errorFile, errorText);

                                                            }

                                                        }

                                                    }

                                                }
                                            }
                                        }
                                        else
                                        {
                                            // If one doesn't, create it, 
                                            Directory.CreateDirectory(checkDateDir);
                                            // Implementing sub folders
                                            // if no trigger was found, store it in the root date folder
                                            if (noTrigger)
                                            {
                                                // Find previously saved file name and move there.
                                                // Put in an exception because if it fails, we don't need to revert
                                                // because moving a file is a very safe function
                                                string moveDir = checkDateDir + "\\" + filenameNoDir;

                                                // The date folder was created just above, so only a
                                                // file placed there by another process can collide.
                                                if (File.Exists(fileToCheck))
                                                {
                                                    // File.Move throws if the target exists, so
                                                    // duplicates are deleted instead.
                                                    if (!File.Exists(moveDir))
                                                    {
                                                        // No trigger matched, so the file goes to the root
                                                        // of the date folder.
                                                        File.Move(fileToCheck, moveDir);
                                                    }
                                                    else
                                                    {
                                                        // Record that this file can be deleted
                                                        string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                        // Save error one level above
                                                        File.AppendAllText(errorFile, errorText);

                                                        // Find if this file can be deleted
                                                        FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                        // Read-only files are kept and logged, because
                                                        // File.Delete throws on them.
                                                        bool isReadOnly = deleteInfo.IsReadOnly;

                                                        // If yes, delete it, if no save info to errorlog
                                                        if (!isReadOnly)
                                                        {
                                                            // The archived copy wins; the contents are not
                                                            // compared.
                                                            File.Delete(fileToCheck);
                                                        }
                                                        else
                                                        {
                                                            // The file is left in place and logged again on
                                                            // every later run.
                                                            errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                            File.AppendAllText(errorFile, errorText);

                                                        }

                                                    }

                                                }
                                            }
                                            // If this file matched a trigger, save it in the No_Trip folder.
                                            if (!noTrigger)
                                            {
                                                // new check variable and new directory creator
                                                checkDateDir += "\\No_Trip";

                                                // CreateDirectory also creates any missing parent
                                                // folders and does nothing if the folder exists.
                                                Directory.CreateDirectory(checkDateDir);
                                                // Find previously saved file name and move there.
                                                // Put in an exception because if it fails, we don't need to revert
                                                // because moving a file is a very safe function
                                                string moveDir = checkDateDir + "\\" + filenameNoDir;

                                                // Same move-or-delete rule for a triggered file.
                                                if (File.Exists(fileToCheck))
                                                {
                                                    // File.Move throws if the target exists, so
                                                    // duplicates are deleted instead.
                                                    if (!File.Exists(moveDir))
                                                    {
                                                        // A triggered file goes to No_Trip under the new
                                                        // date folder.
                                                        File.Move(fileToCheck, moveDir);
                                                    }
                                                    else
                                                    {
                                                        // Record that this file can be deleted
                                                        string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                        // Save error one level above
                                                        File.AppendAllText(errorFile, errorText);

                                                        // Find if this file can be deleted
                                                        FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                        // Read-only files are kept and logged, because
                                                        // File.Delete throws on them.
                                                        bool isReadOnly = deleteInfo.IsReadOnly;

                                                        // If yes, delete it, if no save info to errorlog
                                                        if (!isReadOnly)
                                                        {
                                                            // The archived copy wins; the contents are not
                                                            // compared.
                                                            File.Delete(fileToCheck);
                                                        }
                                                        else
                                                        {
                                                            // The file is left in place and logged again on
                                                            // every later run.
                                                            errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                            File.AppendAllText(errorFile, errorText);

                                                        }

                                                    }

                                                }

                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Make month and year folders clearly denoting date of file
                                    Directory.CreateDirectory(currentArchiveDirectory);

                                    // Repeat work above.
                                    string monthDir = ArchiveTools.GetYearOrMonth(filenameNoDir, 1);

                                    // The year folder is created before the month is checked, so
                                    // an unreadable month leaves an empty year folder behind.
                                    if (monthDir != "Cannot extract date or month")
                                    {
                                        // Implementing sub folders
                                        bool noTrigger = CheckTrigger(filenameNoDir, triggers, 0);

                                        // Find directory that includes both date and year to archive this file accordingly
                                        string checkDate = directoryYear + "-" + monthDir;
                                        // For year "2021" and month "03" this is
                                        // "<dest>\2021\2021-03".
                                        string checkDateDir = currentArchiveDirectory + "\\" + checkDate;

                                        // Create that day's directory
                                        Directory.CreateDirectory(checkDateDir);

                                        // Implementing sub folders
                                        // if no trigger was found, store it in the root date folder
                                        if (noTrigger)
                                        {
                                            // Find previously saved file name and move there.
                                            // Put in an exception because if it fails, we don't need to revert
                                            // because moving a file is a very safe function
                                            string moveDir = checkDateDir + "\\" + filenameNoDir;

                                            // Checked again because the file may have been moved
                                            // or deleted since it was listed.
                                            if (File.Exists(fileToCheck))
                                            {
                                                // File.Move throws if the target exists, so
                                                // duplicates are deleted instead.
                                                if (!File.Exists(moveDir))
                                                {
                                                    // No trigger matched, so the file goes to the root
                                                    // of the date folder.
                                                    File.Move(fileToCheck, moveDir);
                                                }
                                                else
                                                {
                                                    // Record that this file can be deleted
                                                    string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                    // Save error one level above
                                                    File.AppendAllText(errorFile, errorText);

                                                    // Find if this file can be deleted
                                                    FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                    // Read-only files are kept and logged, because
                                                    // File.Delete throws on them.
                                                    bool isReadOnly = deleteInfo.IsReadOnly;

                                                    // If yes, delete it, if no save info to errorlog
                                                    if (!isReadOnly)
                                                    {
                                                        // The archived copy wins; the contents are not
                                                        // compared.
                                                        File.Delete(fileToCheck);
                                                    }
                                                    else
                                                    {
                                                        // The file is left in place and logged again on
                                                        // every later run.
                                                        errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                        File.AppendAllText(errorFile, errorText);

                                                    }

                                                }

                                            }
                                        }
                                        // If this file matched a trigger, save it in the No_Trip folder.
                                        if (!noTrigger)
                                        {
                                            // new check variable and new directory creator
                                            checkDateDir += "\\No_Trip";
                                            // No_Trip is created only for a file that matched a
                                            // trigger.
                                            Directory.CreateDirectory(checkDateDir);

                                            // Find previously saved file name and move there.
                                            // Put in an exception because if it fails, we don't need to revert
                                            // because moving a file is a very safe function
                                            string moveDir = checkDateDir + "\\" + filenameNoDir;

                                            // Checked again because the file may have been moved
                                            // or deleted since it was listed.
                                            if (File.Exists(fileToCheck))
                                            {
                                                // File.Move throws if the target exists, so
                                                // duplicates are deleted instead.
                                                if (!File.Exists(moveDir))
                                                {
                                                    // The triggered file is placed in No_Trip.
                                                    File.Move(fileToCheck, moveDir);
                                                }
                                                else
                                                {
                                                    // Record that this file can be deleted
                                                    string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                    // Save error one level above
                                                    File.AppendAllText(errorFile, errorText);

                                                    // Find if this file can be deleted
                                                    FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                    // Read-only files are kept and logged, because
                                                    // File.Delete throws on them.
                                                    bool isReadOnly = deleteInfo.IsReadOnly;

                                                    // If yes, delete it, if no save info to errorlog
                                                    if (!isReadOnly)
                                                    {
                                                        // The archived copy wins; the contents are not
                                                        // compared.
                                                        File.Delete(fileToCheck);
                                                    }
                                                    else
                                                    {
                                                        // The file is left in place and logged again on
                                                        // every later run.
                                                        errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                        File.AppendAllText(errorFile, errorText);

                                                    }

                                                }

                                            }

                                        }
                                    }
                                }
                            }
                            // Counted even when no year or month was found and nothing moved.
                            archiveCount++;
                        }
                        else if (extention == "TXT")
                        {
                            // For control network files, or TXT, we need to create, move, then delete.
                            if (fileToCheck.Contains('_'))
                            {
                                // Get year
                                string yearDir = GetYearOrMonthTXT(filenameNoDir, 0);

                                // Text files use this class's underscore-based parser, which needs
                                // an underscore-separated YYYYMMDD piece.
                                if (yearDir != "Cannot extract date or month")
                                {
                                    // Text files share the Year\Year-Month layout, under a TXT
                                    // subfolder.
                                    string currentArchive = destinationDirectory + "\\" + yearDir;
                                    // Only the year folder's existence picks the branch; every
                                    // branch ends in Year\Year-Month\TXT.
                                    if (Directory.Exists(currentArchive))
                                    {
                                        // The name is parsed a second time; the same first valid
                                        // piece is found, so month and year match.
                                        string monthDir = GetYearOrMonthTXT(filenameNoDir, 1);

                                        // An unreadable month here is logged, unlike in the
                                        // recording branch.
                                        if (monthDir != "Cannot extract date or month")
                                        {

                                            // Build the date directory from the year and month in the filename.
                                            string checkDate = yearDir + "-" + monthDir;
                                            // For "A_20210317_B.txt" this is
                                            // "<dest>\2021\2021-03".
                                            string checkDateDir = currentArchive + "\\" + checkDate;


                                            // If the directory exists we can keep going
                                            if (Directory.Exists(checkDateDir))
                                            {
                                                // Files are stored in the TXT sub directory
                                                checkDateDir += "\\TXT";
                                                // When it is missing, the else branch creates TXT
                                                // and applies the same rule.
                                                if (Directory.Exists(checkDateDir))
                                                {
                                                    // The file keeps its name unless ChangeExtension
                                                    // asks for a rename.
                                                    string directoryForFile = checkDateDir + "\\" + filenameNoDir;

                                                    // Checked again because the file may have been moved
                                                    // or deleted since it was listed.
                                                    if (File.Exists(fileToCheck))
                                                    {
                                                        // A name whose last underscore piece holds "HIS" is
                                                        // stored with a .DIG extension.
                                                        string extCheck = ChangeExtension(directoryForFile);
                                                        // The duplicate check below looks at the renamed
                                                        // target, so a .DIG already present counts as
                                                        // archived.
                                                        if (extCheck.Length > 0) directoryForFile = extCheck;
                                                        // File.Move throws if the target exists, so
                                                        // duplicates are deleted instead.
                                                        if (!File.Exists(directoryForFile))
                                                        {
                                                            // The move also performs the rename when the target
                                                            // has been given the .DIG extension.
                                                            File.Move(fileToCheck, directoryForFile);
                                                        }
                                                        else
                                                        {
                                                            // Record that this file can be deleted
                                                            string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                            // Save error one level above
                                                            File.AppendAllText(errorFile, errorText);

                                                            // Find if this file can be deleted
                                                            FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                            // Read-only files are kept and logged, because
                                                            // File.Delete throws on them.
                                                            bool isReadOnly = deleteInfo.IsReadOnly;

                                                            // If yes, delete it, if no save info to errorlog
                                                            if (!isReadOnly)
                                                            {
                                                                // The archived copy wins; the contents are not
                                                                // compared.
                                                                File.Delete(fileToCheck);
                                                            }
                                                            else
                                                            {
                                                                // The file is left in place and logged again on
                                                                // every later run.
                                                                errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                                File.AppendAllText(errorFile, errorText);

                                                            }

                                                        }

                                                    }

                                                }
                                                else
                                                {
                                                    // The date folder exists but its TXT subfolder does
                                                    // not.
                                                    Directory.CreateDirectory(checkDateDir);
                                                    // The name is built before the extension check so
                                                    // that the rename is applied to the full target
                                                    // path.
                                                    string directoryForFile = checkDateDir + "\\" + filenameNoDir;
                                                    // Checked again because the file may have been moved
                                                    // or deleted since it was listed.
                                                    if (File.Exists(fileToCheck))
                                                    {
                                                        // A name whose last underscore piece holds "HIS" is
                                                        // stored with a .DIG extension.
                                                        string extCheck = ChangeExtension(directoryForFile);
                                                        // An empty result means the name is kept.
                                                        if (extCheck.Length > 0) directoryForFile = extCheck;
                                                        // File.Move throws if the target exists, so
                                                        // duplicates are deleted instead.
                                                        if (!File.Exists(directoryForFile))
                                                        {
                                                            // Moves the file, renaming it at the same time when
                                                            // the extension was changed.
                                                            File.Move(fileToCheck, directoryForFile);
                                                        }
                                                        else
                                                        {
                                                            // Record that this file can be deleted
                                                            string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                            // Save error one level above
                                                            File.AppendAllText(errorFile, errorText);

                                                            // Find if this file can be deleted
                                                            FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                            // Read-only files are kept and logged, because
                                                            // File.Delete throws on them.
                                                            bool isReadOnly = deleteInfo.IsReadOnly;

                                                            // If yes, delete it, if no save info to errorlog
                                                            if (!isReadOnly)
                                                            {
                                                                // The archived copy wins; the contents are not
                                                                // compared.
                                                                File.Delete(fileToCheck);
                                                            }
                                                            else
                                                            {
                                                                // The file is left in place and logged again on
                                                                // every later run.
                                                                errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                                File.AppendAllText(errorFile, errorText);

                                                            }

                                                        }

                                                    }

                                                }
                                            }
                                            else
                                            {
                                                // Create new directory
                                                Directory.CreateDirectory(checkDateDir);


                                                // Create the TXT sub directory
                                                checkDateDir += "\\TXT";
                                                // Creates the TXT subfolder beneath the new date
                                                // folder.
                                                Directory.CreateDirectory(checkDateDir);
                                                // The full target path is built before any extension
                                                // swap.
                                                string directoryForFile = checkDateDir + "\\" + filenameNoDir;
                                                // Checked again because the file may have been moved
                                                // or deleted since it was listed.
                                                if (File.Exists(fileToCheck))
                                                {
                                                    // A name whose last underscore piece holds "HIS" is
                                                    // stored with a .DIG extension.
                                                    string extCheck = ChangeExtension(directoryForFile);
                                                    // An empty result means the name is kept.
                                                    if (extCheck.Length > 0) directoryForFile = extCheck;
                                                    // The folder is new, so a collision can come only
                                                    // from another process.
                                                    if (!File.Exists(directoryForFile))
                                                    {
                                                        // Moves the file, renaming it at the same time when
                                                        // the extension was changed.
                                                        File.Move(fileToCheck, directoryForFile);
                                                    }
                                                    else
                                                    {
                                                        // Record that this file can be deleted
                                                        string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                        // Save error one level above
                                                        File.AppendAllText(errorFile, errorText);

                                                        // Find if this file can be deleted
                                                        FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                        // Read-only files are kept and logged, because
                                                        // File.Delete throws on them.
                                                        bool isReadOnly = deleteInfo.IsReadOnly;

                                                        // If yes, delete it, if no save info to errorlog
                                                        if (!isReadOnly)
                                                        {
                                                            // The archived copy wins; the contents are not
                                                            // compared.
                                                            File.Delete(fileToCheck);
                                                        }
                                                        else
                                                        {
                                                            // The file is left in place and logged again on
                                                            // every later run.
                                                            errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                            File.AppendAllText(errorFile, errorText);

                                                        }

                                                    }

                                                }

                                            }
                                        }
                                        else
                                        {
                                            // The year parsed but the month did not.
                                            string errorText = "Unable to extract year or month. Filename: " + fileToCheck + "\n";
                                            File.AppendAllText(errorFile, errorText);

                                        }

                                    }
                                    else
                                    {
                                        // Create year directory if it doesn't exist
                                        Directory.CreateDirectory(currentArchive);

                                        // Get date diretory name for year
                                        string monthDir = GetYearOrMonthTXT(filenameNoDir, 1);

                                        // Both calls read the same first valid date piece, so in
                                        // practice this fails only when the year did too.
                                        if (monthDir != "Cannot extract date or month")
                                        {
                                            // Build the date directory from the year and month
                                            string checkDate = yearDir + "-" + monthDir;
                                            // For year "2021" and month "03" this is
                                            // "<dest>\2021\2021-03".
                                            string checkDateDir = currentArchive + "\\" + checkDate;

                                            // Create new date directory
                                            Directory.CreateDirectory(checkDateDir);

                                            // Create new type directory
                                            checkDateDir += "\\TXT";
                                            // Creates the TXT subfolder that holds the text
                                            // export.
                                            Directory.CreateDirectory(checkDateDir);

                                            // This will put the new file in the right directory

                                            string directoryForFile = checkDateDir + "\\" + filenameNoDir;
                                            // Checked again because the file may have been moved
                                            // or deleted since it was listed.
                                            if (File.Exists(fileToCheck))
                                            {
                                                // A name whose last underscore piece holds "HIS" is
                                                // stored with a .DIG extension.
                                                string extCheck = ChangeExtension(directoryForFile);
                                                // An empty result means the name is kept.
                                                if (extCheck.Length > 0) directoryForFile = extCheck;
                                                // The folder is new, so a collision can come only
                                                // from another process.
                                                if (!File.Exists(directoryForFile))
                                                {
                                                    // Moves the file, renaming it at the same time when
                                                    // the extension was changed.
                                                    File.Move(fileToCheck, directoryForFile);
                                                }
                                                else
                                                {
                                                    // Record that this file can be deleted
                                                    string errorText = "This file has already been archived, this file will be deleted. Filename: " + fileToCheck + "\n";

                                                    // Save error one level above
                                                    File.AppendAllText(errorFile, errorText);

                                                    // Find if this file can be deleted
                                                    FileInfo deleteInfo = new FileInfo(fileToCheck);
                                                    // Read-only files are kept and logged, because
                                                    // File.Delete throws on them.
                                                    bool isReadOnly = deleteInfo.IsReadOnly;

                                                    // If yes, delete it, if no save info to errorlog
                                                    if (!isReadOnly)
                                                    {
                                                        // The archived copy wins; the contents are not
                                                        // compared.
                                                        File.Delete(fileToCheck);
                                                    }
                                                    else
                                                    {
                                                        // The file is left in place and logged again on
                                                        // every later run.
                                                        errorText = "This file is read only and cannot be deleted. Filename: " + fileToCheck + "\n";
                                                        File.AppendAllText(errorFile, errorText);

                                                    }
                                                }
                                            }

                                        }
                                        else
                                        {
                                            // The year parsed but the month did not.
                                            string errorText = "Unable to extract year or month. Filename: " + fileToCheck + "\n";
                                            File.AppendAllText(errorFile, errorText);

                                        }
                                    }

                                }
                                else
                                {

                                    // No underscore-separated 8-character YYYYMMDD piece.
                                    string errorText = "Unable to extract year or month. Filename: " + fileToCheck + "\n";
                                    File.AppendAllText(errorFile, errorText);

                                }
                                // Counted even when the file was only logged, not moved.
                                archiveCount++;
                            }
                        }


                   
                    }
                    // Catch IO exception in case file is locked
                    catch (IOException ex)
                    {
                        // Re-create error message and save to file
                        string textError = "IOException encountered while archiving " + fileToCheck + ": " + ex.Message + "\n";
                        File.AppendAllText(errorFile, textError);

                    }
                    // Catch index exceptions
                    catch (IndexOutOfRangeException ex)
                    {
                        // Re-create error message and save to file
                        string textError = "Index out of bounds exception encountered while archiving " + fileToCheck + ": " + ex.Message + "\n";
                        File.AppendAllText(errorFile, textError);

                    }
                    // Catch all general exceptions and continue with the next file
                    catch (Exception ex)
                    {
                        // Re-create error message and save to file
                        string textError = "Exception encountered while archiving " + fileToCheck + ": " + ex.Message + "\n";
                        File.AppendAllText(errorFile, textError);
                    }
                }
            }
            // Catch all general exception for getting files
            catch (Exception ex)
            {
                // Re-create error message and save to file
                string textError = "Exception encountered while archiving files: " + ex.Message + "\n";
                // Reached only if listing the directory fails; no file is then counted.
                File.AppendAllText(errorFile, textError);
            }

            // The count covers files that were handled, not only those that were moved.
            return archiveCount;
        }

    }
}
