/*
 * Sorts the files of one input folder into an output tree. LOG files go into
 * Logs\year\station\year-month and other structured recordings into
 * Events\year\station\year-month. Event files whose second-to-last name field starts with a
 * trigger go one level further, into No_Trig. Triggers, the summary log folder and the excluded
 * station codes come from the first lines of three text files in the working directory. When a
 * file of the same name already sits at the destination, the input file is deleted instead of
 * moved, unless it is read-only. Every outcome is added to an in-memory summary, which is written
 * as a pipe-separated LOG file only when a log folder is set.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace COMTRADEArchive
{
    class MoveCD
    {
        /// <summary>
        /// Always returns 0, so outcomes appear only in the summary log. Each file is handled in
        /// its own try, so a failing file is recorded and the loop goes on to the next one.
        /// </summary>
        public static int MoveFiles(string inputDirectory, string outputDirectory)
        {
            int returnValue = 0;
            // Settings and the error log live in the process's working directory, not beside the
            // input or output folders.
            string cwd = Directory.GetCurrentDirectory();
            string logfile = cwd + "\\ErrorLog.txt";
            string CE_Triggers = cwd + "\\CA_TRIGS.txt";
            string CE_Settings = cwd + "\\CA_Logs.txt";
            string CE_Exclusions = cwd + "\\CA_Exclued.txt";
            // Trigger prefixes, compared only against the second-to-last name field of event
            // files; LOG files are never checked.
            List<string> Triggers = new List<string>();
            // Summary rows of the form "name|folder|status|time", collected in memory and written
            // only in the finally block.
            List<string> SummaryFile = new List<string>();
            // Station codes whose files are left untouched in the input folder.
            List<string> Exclusions = new List<string>();
            // Log folder taken from CA_Logs.txt. While it stays empty, no summary rows except
            // exclusions are added and no log is written, so outcomes, errors included, leave no
            // record.
            string sLog = "";
            string LogFile = "";
            string Diagnostic = "";
            if (File.Exists(CE_Triggers))
            {
                string[] data = File.ReadAllLines(CE_Triggers);
                if (data.Length >= 1)
                {
                    string oneTrig = data[0];
                    // Only the first line of the file is read, and only the text after its last
                    // '=' is kept. For example "TRIGS=ab, cd," yields the triggers AB and CD:
                    // entries are trimmed, and empty ones, which would match every name, dropped.
                    oneTrig = oneTrig.Substring(oneTrig.LastIndexOf('=') + 1);
                    string[] setTrigs = oneTrig.Split(',');
                    for (int i = 0; i < setTrigs.Length; i++)
                    {
                        setTrigs[i] = setTrigs[i].Trim().ToUpper();
                    }
                    Triggers.AddRange(Array.FindAll(setTrigs, t => t.Length > 0));
                }
            }
            if (File.Exists(CE_Settings))
            {
                string[] data = File.ReadAllLines(CE_Settings);
                if (data.Length >= 1)
                {
                    string oneSet = data[0];
                    // The log folder is the text after the last '=' of the first line, so
                    // "LOGPATH=D:\logs" gives "D:\logs". A line without '=' is used whole.
                    sLog = oneSet.Substring(oneSet.LastIndexOf('=') + 1);
                }
            }
            if (File.Exists(CE_Exclusions))
            {
                string[] data = File.ReadAllLines(CE_Exclusions);
                if (data.Length >= 1)
                {
                    // Exclusions are upper-cased but neither trimmed nor filtered for empties, so
                    // "A, B" yields "A" and " B". They are matched whole against field 5, which
                    // for a six-field name still carries the extension, so "a,b,c,d,e,CODE.LOG" is
                    // excluded only by the entry "CODE.LOG".
                    var oneEx = data[0].Substring(data[0].LastIndexOf('=') + 1);
                    string[] setEx = oneEx.Split(',');
                    for (int i = 0; i < setEx.Length; i++)
                    {
                        setEx[i] = setEx[i].ToUpper();
                    }
                    Exclusions.AddRange(setEx);
                }
            }
            // Header row of the summary, so the list always holds at least this row.
            Diagnostic = "Filename|Destination Path|File Status|DateTime";
            SummaryFile.Add(Diagnostic);
            // ErrorLog.txt is removed at the start of each run; this method writes nothing to it
            // afterwards.
            if (File.Exists(logfile))
                File.Delete(logfile);
            string currentFilename = "";
            try
            {
                // Only the top level of the input folder is listed, and subfolders are not
                // searched. A failure here is caught by the outer catch and ends the run.
                string[] fileArray = Directory.GetFiles(inputDirectory);
                foreach (string file in fileArray)
                {
                    currentFilename = file;
                    try
                    {
                        // The text after the last '.', upper-cased, decides between the Logs and
                        // Events branches.
                        string ext = file.Substring(file.LastIndexOf('.') + 1);
                        ext = ext.ToUpper();
                        //Rename file format: YEAR_MONTH_DAY,HOUR_MIN_SEC,TIMEZONE,POLLINGSERVER,IEDNAME,STATION_CODE.LOG
                        string tempfile = Path.GetFileName(file);
                        // Names with fewer than five commas get the "not in the COMNAME format"
                        // row at the end and stay in the input folder.
                        int validFilename = FileOperations.DetermineRename(tempfile);
                        if (validFilename == 1)
                        {
                            string[] fileUsed = tempfile.Split(',');
                            // Field 5 is the sixth comma field, which DetermineRename guaranteed
                            // exists.
                            fileUsed[5] = fileUsed[5].ToUpper();
                            if (Exclusions.Contains(fileUsed[5]))
                            {
                                Diagnostic = tempfile + "|N/A|Excluded File, this will not be moved|" + DateTime.Now.ToString();
                                SummaryFile.Add(Diagnostic);
                                // Excluded files stay in the input folder, and their row is added
                                // whether or not a log folder is set.
                                continue;
                            }
                            // LOG files use the tree under Logs and get no trigger check.
                            if (ext == "LOG")
                            {
                                //Need to extract Year and Month of the file name
                                string newDir = outputDirectory + "\\Logs";
                                // The nested checks below test each level of
                                // Logs\year\station\year-month in turn, and the first missing
                                // level is created together with every level beneath it.
                                // CreateDirectory also makes missing parents and ignores existing
                                // folders, so every branch ends at the same month folder.
                                if (Directory.Exists(newDir))
                                {

                                    // Gets the four-digit year from field 0, so "190305,…" gives
                                    // "2019". The fixed message means field 0 is not six
                                    // characters long.
                                    string Year_level = ArchiveTools.GetYearOrMonth(tempfile, 0);
                                    if (Year_level != "Cannot extract date or month")
                                    {
                                        string subDir = newDir + "\\" + Year_level;
                                        // Year folder present, so the station folder is checked
                                        // next.
                                        if (Directory.Exists(subDir))
                                        {
                                            // Station folder name: field 3 cut to 16 characters.
                                            string TSOName = ArchiveTools.GetStationName(tempfile);
                                            string SubStatDir = subDir + "\\" + TSOName;
                                            // Station folder present, so only the month folder may
                                            // still be missing.
                                            if (Directory.Exists(SubStatDir))
                                            {
                                                // For a LOG name whose third field contains 't',
                                                // GetYearOrMonth takes the month from characters 4-5
                                                // of field 0, so "190305,120000,-5t,…" files under
                                                // "2019-05".
                                                string month_level = ArchiveTools.GetYearOrMonth(tempfile, 1);
                                                if (month_level != "Cannot extract date or month")
                                                {
                                                    // Folder name "year-month", for example "2019-03".
                                                    string fullDate = Year_level + "-" + month_level;
                                                    string subMonthDir = SubStatDir + "\\" + fullDate;
                                                    // All levels present, so the file goes straight in.
                                                    if (Directory.Exists(subMonthDir))
                                                    {
                                                        //Move FILE to directory specified
                                                        string finalDest = subMonthDir + "\\" + tempfile;
                                                        // When the input file no longer exists, nothing is
                                                        // moved and no row is added.
                                                        if (File.Exists(file))
                                                        {
                                                            // Only names are compared: a file of the same name
                                                            // at the destination counts as already archived,
                                                            // whatever its content.
                                                            if (!File.Exists(finalDest))
                                                            {
                                                                // Move keeps the file name; across volumes File.Move
                                                                // copies and then deletes the source.
                                                                File.Move(file, finalDest);
                                                                // A success row is added only when a log folder is
                                                                // set, and it names the destination folder, not the
                                                                // full path.
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                // A duplicate is deleted from the input only if it
                                                                // is not read-only. FileInfo.IsReadOnly reads the
                                                                // attribute before File.Delete, which would
                                                                // otherwise fail on such a file.
                                                                FileInfo newFile = new FileInfo(file);
                                                                bool readOnly = newFile.IsReadOnly;
                                                                if (!readOnly)
                                                                {
                                                                    // Only the input copy is deleted; the file already
                                                                    // at the destination stays as it is.
                                                                    File.Delete(file);
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    // A read-only duplicate stays in the input folder,
                                                                    // so the next run meets it again.
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Month folder missing: it is created and the file
                                                        // moved in. The duplicate check still runs, although
                                                        // the new folder starts empty.
                                                        Directory.CreateDirectory(subMonthDir);

                                                        //Move FILE to directory specified
                                                        string finalDest = subMonthDir + "\\" + tempfile;
                                                        if (File.Exists(file))
                                                        {
                                                            if (!File.Exists(finalDest))
                                                            {
                                                                File.Move(file, finalDest);
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                FileInfo newFile = new FileInfo(file);
                                                                bool readOnly = newFile.IsReadOnly;
                                                                if (!readOnly)
                                                                {
                                                                    File.Delete(file);
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    // Month unreadable: nothing moves, and this row
                                                    // gives the full input path rather than only the
                                                    // file name.
                                                    if (sLog.Length > 0)
                                                    {
                                                        Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                                        SummaryFile.Add(Diagnostic);
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // Station folder missing: it is created before the
                                                // month is known to be readable, so an unreadable
                                                // month leaves an empty station folder behind.
                                                Directory.CreateDirectory(SubStatDir);
                                                //create month folder
                                                string month_level = ArchiveTools.GetYearOrMonth(tempfile, 1);
                                                if (month_level != "Cannot extract date or month")
                                                {
                                                    string fullDate = Year_level + "-" + month_level;
                                                    string subMonthDir = SubStatDir + "\\" + fullDate;
                                                    // The month folder is created beneath the station
                                                    // folder that was just made.
                                                    Directory.CreateDirectory(subMonthDir);
                                                    //Move FILE to directory specified
                                                    string finalDest = subMonthDir + "\\" + tempfile;
                                                    if (File.Exists(file))
                                                    {
                                                        if (!File.Exists(finalDest))
                                                        {
                                                            File.Move(file, finalDest);
                                                            if (sLog.Length > 0)
                                                            {
                                                                Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                SummaryFile.Add(Diagnostic);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            FileInfo newFile = new FileInfo(file);
                                                            bool readOnly = newFile.IsReadOnly;
                                                            if (!readOnly)
                                                            {
                                                                File.Delete(file);
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    // Month unreadable: the station folder created above
                                                    // stays empty, and the file stays in the input
                                                    // folder.
                                                    if (sLog.Length > 0)
                                                    {
                                                        Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                                        SummaryFile.Add(Diagnostic);
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Year folder missing: the year and station folders
                                            // are created before the month is read.
                                            Directory.CreateDirectory(subDir);
                                            string TSOName = ArchiveTools.GetStationName(tempfile);
                                            string SubStatDir = subDir + "\\" + TSOName;
                                            Directory.CreateDirectory(SubStatDir);
                                            //create month folder
                                            string month_level = ArchiveTools.GetYearOrMonth(tempfile, 1);
                                            if (month_level != "Cannot extract date or month")
                                            {
                                                string fullDate = Year_level + "-" + month_level;
                                                string subMonthDir = SubStatDir + "\\" + fullDate;
                                                Directory.CreateDirectory(subMonthDir);
                                                //Move FILE to directory specified
                                                string finalDest = subMonthDir + "\\" + tempfile;
                                                if (File.Exists(file))
                                                {
                                                    if (!File.Exists(finalDest))
                                                    {
                                                        File.Move(file, finalDest);
                                                        if (sLog.Length > 0)
                                                        {
                                                            Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                            SummaryFile.Add(Diagnostic);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        FileInfo newFile = new FileInfo(file);
                                                        bool readOnly = newFile.IsReadOnly;
                                                        if (!readOnly)
                                                        {
                                                            File.Delete(file);
                                                            if (sLog.Length > 0)
                                                            {
                                                                Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                SummaryFile.Add(Diagnostic);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (sLog.Length > 0)
                                                            {
                                                                Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                SummaryFile.Add(Diagnostic);
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // Month unreadable: the year and station folders
                                                // were already created and remain in place.
                                                if (sLog.Length > 0)
                                                {
                                                    Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                                    SummaryFile.Add(Diagnostic);
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Field 0 is not six characters long, so the file stays in
                                        // the input folder.
                                        if (sLog.Length > 0)
                                        {
                                            Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                            SummaryFile.Add(Diagnostic);
                                        }
                                    }
                                }
                                else
                                {
                                    // Logs itself is missing, so the whole chain below it is
                                    // created for this file.
                                    Directory.CreateDirectory(newDir);
                                    string Year_level = ArchiveTools.GetYearOrMonth(tempfile, 0);
                                    if (Year_level != "Cannot extract date or month")
                                    {
                                        string subDir = newDir + "\\" + Year_level;
                                        // The year, station and month folders are each created
                                        // without checks, since all of them sit under a Logs
                                        // folder that was just made.
                                        Directory.CreateDirectory(subDir);
                                        //Create Station name dir
                                        string TSOName = ArchiveTools.GetStationName(tempfile);
                                        string SubStatDir = subDir + "\\" + TSOName;
                                        Directory.CreateDirectory(SubStatDir);
                                        //create month folder
                                        string month_level = ArchiveTools.GetYearOrMonth(tempfile, 1);
                                        if (month_level != "Cannot extract date or month")
                                        {
                                            string fullDate = Year_level + "-" + month_level;
                                            string subMonthDir = SubStatDir + "\\" + fullDate;
                                            Directory.CreateDirectory(subMonthDir);
                                            //Move FILE to directory specified
                                            string finalDest = subMonthDir + "\\" + tempfile;
                                            if (File.Exists(file))
                                            {
                                                if (!File.Exists(finalDest))
                                                {
                                                    File.Move(file, finalDest);
                                                    if (sLog.Length > 0)
                                                    {
                                                        Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                        SummaryFile.Add(Diagnostic);
                                                    }
                                                }
                                                else
                                                {
                                                    FileInfo newFile = new FileInfo(file);
                                                    bool readOnly = newFile.IsReadOnly;
                                                    if (!readOnly)
                                                    {
                                                        File.Delete(file);
                                                        if (sLog.Length > 0)
                                                        {
                                                            Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                            SummaryFile.Add(Diagnostic);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (sLog.Length > 0)
                                                        {
                                                            Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                            SummaryFile.Add(Diagnostic);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Month unreadable: the Logs, year and station folders
                                            // remain created.
                                            if (sLog.Length > 0)
                                            {
                                                Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                                SummaryFile.Add(Diagnostic);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Year unreadable after Logs was created, so nothing else
                                        // is created.
                                        if (sLog.Length > 0)
                                        {
                                            Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                            SummaryFile.Add(Diagnostic);
                                        }
                                    }
                                }
                            }
                            else
                            {

                                // Every structured non-LOG file, whatever its extension, goes
                                // under Events.
                                string newDir = outputDirectory + "\\Events";
                                // Uses the same level-by-level creation as the Logs branch, with
                                // one more step: a trigger match moves the file into No_Trig below
                                // the month folder.
                                if (Directory.Exists(newDir))
                                {
                                    //now need to exract year-month

                                    string Year_level = ArchiveTools.GetYearOrMonth(tempfile, 0);
                                    if (Year_level != "Cannot extract date or month")
                                    {
                                        string subDir = newDir + "\\" + Year_level;
                                        // Year folder present, so the station folder is checked
                                        // next.
                                        if (Directory.Exists(subDir))
                                        {
                                            //Create Station name dir
                                            string TSOName = ArchiveTools.GetStationName(tempfile);
                                            string SubStatDir = subDir + "\\" + TSOName;
                                            // Station folder present.
                                            if (Directory.Exists(SubStatDir))
                                            {
                                                //create month folder
                                                string month_level = ArchiveTools.GetYearOrMonth(tempfile, 1);
                                                if (month_level != "Cannot extract date or month")
                                                {
                                                    string fullDate = Year_level + "-" + month_level;
                                                    string subMonthDir = SubStatDir + "\\" + fullDate;
                                                    // Month folder present.
                                                    if (Directory.Exists(subMonthDir))
                                                    {
                                                        // Checks the second-to-last comma field
                                                        // (fieldFromEnd 1) for a trigger prefix. In
                                                        // "190305,120000,-5t,STN,TRIPA,CODE.DAT" that field
                                                        // is "TRIPA", so the trigger "TRIP" sends the file
                                                        // to No_Trig. With no triggers the file always stays
                                                        // in the month folder.
                                                        bool noTrigger = ArchiveTools.CheckTrigger(tempfile, Triggers, 1);
                                                        // No trigger, so the file goes into the month folder
                                                        // itself.
                                                        if (noTrigger)
                                                        {
                                                            //Exists in top folder
                                                            //Move FILE to directory specified
                                                            string finalDest = subMonthDir + "\\" + tempfile;
                                                            if (File.Exists(file))
                                                            {
                                                                // Name-only duplicate check: an existing file of
                                                                // this name in the month folder means the input copy
                                                                // is deleted unless it is read-only.
                                                                if (!File.Exists(finalDest))
                                                                {
                                                                    File.Move(file, finalDest);
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        // This row names the month folder as the
                                                                        // destination.
                                                                        Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    FileInfo newFile = new FileInfo(file);
                                                                    bool readOnly = newFile.IsReadOnly;
                                                                    if (!readOnly)
                                                                    {
                                                                        File.Delete(file);
                                                                        if (sLog.Length > 0)
                                                                        {
                                                                            Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                            SummaryFile.Add(Diagnostic);
                                                                        }
                                                                    }
                                                                    else
                                                                    {
                                                                        if (sLog.Length > 0)
                                                                        {
                                                                            Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                            SummaryFile.Add(Diagnostic);
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                        // The two tests are complementary, so each file uses
                                                        // exactly one of the month folder or No_Trig.
                                                        if (!noTrigger)
                                                        {
                                                            //Create no trigger folder
                                                            string notr = subMonthDir + "\\No_Trig";
                                                            // No_Trig lives inside each month folder, for
                                                            // example Events\2019\STN\2019-03\No_Trig.
                                                            if (Directory.Exists(notr))
                                                            {
                                                                string finalDest = notr + "\\" + tempfile;
                                                                if (File.Exists(file))
                                                                {
                                                                    if (!File.Exists(finalDest))
                                                                    {
                                                                        File.Move(file, finalDest);
                                                                        if (sLog.Length > 0)
                                                                        {
                                                                            // This row names the No_Trig folder as the
                                                                            // destination, so the summary shows where trigger
                                                                            // files went.
                                                                            Diagnostic = tempfile + "|" + notr + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                            SummaryFile.Add(Diagnostic);
                                                                        }
                                                                    }
                                                                    else
                                                                    {
                                                                        // Deleting a read-only file would throw and be
                                                                        // recorded as an exception, so the attribute is
                                                                        // tested first.
                                                                        FileInfo newFile = new FileInfo(file);
                                                                        bool readOnly = newFile.IsReadOnly;
                                                                        if (!readOnly)
                                                                        {
                                                                            File.Delete(file);
                                                                            if (sLog.Length > 0)
                                                                            {
                                                                                Diagnostic = tempfile + "|" + notr + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                                SummaryFile.Add(Diagnostic);
                                                                            }
                                                                        }
                                                                        else
                                                                        {
                                                                            if (sLog.Length > 0)
                                                                            {
                                                                                Diagnostic = tempfile + "|" + notr + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                                SummaryFile.Add(Diagnostic);
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                            else
                                                            {
                                                                // No_Trig missing: it is created, and then the same
                                                                // move or duplicate handling applies.
                                                                Directory.CreateDirectory(notr);
                                                                string finalDest = notr + "\\" + tempfile;
                                                                if (File.Exists(file))
                                                                {
                                                                    if (!File.Exists(finalDest))
                                                                    {
                                                                        File.Move(file, finalDest);
                                                                        if (sLog.Length > 0)
                                                                        {
                                                                            Diagnostic = tempfile + "|" + notr + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                            SummaryFile.Add(Diagnostic);
                                                                        }
                                                                    }
                                                                    else
                                                                    {
                                                                        FileInfo newFile = new FileInfo(file);
                                                                        bool readOnly = newFile.IsReadOnly;
                                                                        if (!readOnly)
                                                                        {
                                                                            File.Delete(file);
                                                                            if (sLog.Length > 0)
                                                                            {
                                                                                Diagnostic = tempfile + "|" + notr + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                                SummaryFile.Add(Diagnostic);
                                                                            }
                                                                        }
                                                                        else
                                                                        {
                                                                            if (sLog.Length > 0)
                                                                            {
                                                                                Diagnostic = tempfile + "|" + notr + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                                SummaryFile.Add(Diagnostic);
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Month folder missing: it is created before the
                                                        // trigger check, so it exists even when the file
                                                        // ends up in No_Trig.
                                                        Directory.CreateDirectory(subMonthDir);

                                                        // The trigger is checked after the month folder is
                                                        // made, using the same second-to-last field.
                                                        bool noTrigger = ArchiveTools.CheckTrigger(tempfile, Triggers, 1);
                                                        if (noTrigger)
                                                        {
                                                            //Exists in top folder
                                                            //Move FILE to directory specified
                                                            string finalDest = subMonthDir + "\\" + tempfile;
                                                            if (File.Exists(file))
                                                            {
                                                                if (!File.Exists(finalDest))
                                                                {
                                                                    File.Move(file, finalDest);
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    FileInfo newFile = new FileInfo(file);
                                                                    bool readOnly = newFile.IsReadOnly;
                                                                    if (!readOnly)
                                                                    {
                                                                        File.Delete(file);
                                                                        if (sLog.Length > 0)
                                                                        {
                                                                            Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                            SummaryFile.Add(Diagnostic);
                                                                        }
                                                                    }
                                                                    else
                                                                    {
                                                                        if (sLog.Length > 0)
                                                                        {
                                                                            Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                            SummaryFile.Add(Diagnostic);
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                        if (!noTrigger)
                                                        {
                                                            //Create no trigger folder
                                                            string notr = subMonthDir + "\\No_Trig";
                                                            // No_Trig is created without a prior check, since
                                                            // CreateDirectory ignores a folder that already
                                                            // exists.
                                                            Directory.CreateDirectory(notr);
                                                            string finalDest = notr + "\\" + tempfile;
                                                            if (File.Exists(file))
                                                            {
                                                                if (!File.Exists(finalDest))
                                                                {
                                                                    File.Move(file, finalDest);
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + notr + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    FileInfo newFile = new FileInfo(file);
                                                                    bool readOnly = newFile.IsReadOnly;
                                                                    if (!readOnly)
                                                                    {
                                                                        File.Delete(file);
                                                                        if (sLog.Length > 0)
                                                                        {
                                                                            Diagnostic = tempfile + "|" + notr + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                            SummaryFile.Add(Diagnostic);
                                                                        }
                                                                    }
                                                                    else
                                                                    {
                                                                        if (sLog.Length > 0)
                                                                        {
                                                                            Diagnostic = tempfile + "|" + notr + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                            SummaryFile.Add(Diagnostic);
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                else
                                                {

                                                    // Month unreadable: the file stays, and the row
                                                    // gives the full input path.
                                                    if (sLog.Length > 0)
                                                    {
                                                        Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                                        SummaryFile.Add(Diagnostic);
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // Station folder missing: it is created together
                                                // with the month folder before the move.
                                                Directory.CreateDirectory(SubStatDir);
                                                //create month folder
                                                string month_level = ArchiveTools.GetYearOrMonth(tempfile, 1);
                                                if (month_level != "Cannot extract date or month")
                                                {
                                                    string fullDate = Year_level + "-" + month_level;
                                                    string subMonthDir = SubStatDir + "\\" + fullDate;
                                                    Directory.CreateDirectory(subMonthDir);

                                                    // Same prefix test on the second-to-last field as in
                                                    // the other branches.
                                                    bool noTrigger = ArchiveTools.CheckTrigger(tempfile, Triggers, 1);
                                                    if (noTrigger)
                                                    {
                                                        //Exists in top folder
                                                        //Move FILE to directory specified
                                                        string finalDest = subMonthDir + "\\" + tempfile;
                                                        if (File.Exists(file))
                                                        {
                                                            if (!File.Exists(finalDest))
                                                            {
                                                                File.Move(file, finalDest);
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                FileInfo newFile = new FileInfo(file);
                                                                bool readOnly = newFile.IsReadOnly;
                                                                if (!readOnly)
                                                                {
                                                                    File.Delete(file);
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    // Trigger match under a station folder that was just
                                                    // created, so No_Trig is created without a check.
                                                    if (!noTrigger)
                                                    {
                                                        //Create no trigger folder
                                                        string notr = subMonthDir + "\\No_Trig";
                                                        Directory.CreateDirectory(notr);
                                                        string finalDest = notr + "\\" + tempfile;
                                                        if (File.Exists(file))
                                                        {
                                                            if (!File.Exists(finalDest))
                                                            {
                                                                File.Move(file, finalDest);
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + notr + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                FileInfo newFile = new FileInfo(file);
                                                                bool readOnly = newFile.IsReadOnly;
                                                                if (!readOnly)
                                                                {
                                                                    File.Delete(file);
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + notr + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    if (sLog.Length > 0)
                                                                    {
                                                                        Diagnostic = tempfile + "|" + notr + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                        SummaryFile.Add(Diagnostic);
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    // Month unreadable: the station folder created above
                                                    // remains empty.
                                                    if (sLog.Length > 0)
                                                    {
                                                        Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                                        SummaryFile.Add(Diagnostic);
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Year folder missing: the year, station and month
                                            // folders are created in turn.
                                            Directory.CreateDirectory(subDir);
                                            //Create Station name dir
                                            string TSOName = ArchiveTools.GetStationName(tempfile);
                                            string SubStatDir = subDir + "\\" + TSOName;
                                            Directory.CreateDirectory(SubStatDir);
                                            //create month folder
                                            string month_level = ArchiveTools.GetYearOrMonth(tempfile, 1);
                                            if (month_level != "Cannot extract date or month")
                                            {
                                                string fullDate = Year_level + "-" + month_level;
                                                string subMonthDir = SubStatDir + "\\" + fullDate;
                                                Directory.CreateDirectory(subMonthDir);

                                                bool noTrigger = ArchiveTools.CheckTrigger(tempfile, Triggers, 1);
                                                if (noTrigger)
                                                {
                                                    //Exists in top folder
                                                    //Move FILE to directory specified
                                                    string finalDest = subMonthDir + "\\" + tempfile;
                                                    if (File.Exists(file))
                                                    {
                                                        if (!File.Exists(finalDest))
                                                        {
                                                            File.Move(file, finalDest);
                                                            if (sLog.Length > 0)
                                                            {
                                                                Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                SummaryFile.Add(Diagnostic);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            FileInfo newFile = new FileInfo(file);
                                                            bool readOnly = newFile.IsReadOnly;
                                                            if (!readOnly)
                                                            {
                                                                File.Delete(file);
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                if (!noTrigger)
                                                {
                                                    //Create no trigger folder
                                                    string notr = subMonthDir + "\\No_Trig";
                                                    Directory.CreateDirectory(notr);
                                                    string finalDest = notr + "\\" + tempfile;
                                                    if (File.Exists(file))
                                                    {
                                                        if (!File.Exists(finalDest))
                                                        {
                                                            File.Move(file, finalDest);
                                                            if (sLog.Length > 0)
                                                            {
                                                                Diagnostic = tempfile + "|" + notr + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                                SummaryFile.Add(Diagnostic);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            FileInfo newFile = new FileInfo(file);
                                                            bool readOnly = newFile.IsReadOnly;
                                                            if (!readOnly)
                                                            {
                                                                File.Delete(file);
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + notr + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                if (sLog.Length > 0)
                                                                {
                                                                    Diagnostic = tempfile + "|" + notr + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                    SummaryFile.Add(Diagnostic);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // Month unreadable: the year and station folders
                                                // remain created but empty.
                                                if (sLog.Length > 0)
                                                {
                                                    Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                                    SummaryFile.Add(Diagnostic);
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Year unreadable: the file stays in the input folder.
                                        if (sLog.Length > 0)
                                        {
                                            Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                            SummaryFile.Add(Diagnostic);
                                        }
                                    }
                                }
                                else
                                {
                                    // Events is missing, so its whole chain is created for this
                                    // file. If the year is unreadable, only Events itself remains.
                                    Directory.CreateDirectory(newDir);
                                    //Create Year folder
                                    string Year_level = ArchiveTools.GetYearOrMonth(tempfile, 0);
                                    if (Year_level != "Cannot extract date or month")
                                    {
                                        string subDir = newDir + "\\" + Year_level;
                                        Directory.CreateDirectory(subDir);
                                        //Create Station name dir
                                        string TSOName = ArchiveTools.GetStationName(tempfile);
                                        string SubStatDir = subDir + "\\" + TSOName;
                                        Directory.CreateDirectory(SubStatDir);
                                        //create month folder
                                        string month_level = ArchiveTools.GetYearOrMonth(tempfile, 1);
                                        if (month_level != "Cannot extract date or month")
                                        {
                                            string fullDate = Year_level + "-" + month_level;
                                            string subMonthDir = SubStatDir + "\\" + fullDate;
                                            Directory.CreateDirectory(subMonthDir);
                                            // Trigger prefix test on the second-to-last field, as
                                            // above, after all folders exist.
                                            bool noTrigger = ArchiveTools.CheckTrigger(tempfile, Triggers, 1);
                                            if (noTrigger)
                                            {
                                                //Exists in top folder
                                                //Move FILE to directory specified
                                                string finalDest = subMonthDir + "\\" + tempfile;
                                                if (File.Exists(file))
                                                {
                                                    if (!File.Exists(finalDest))
                                                    {
                                                        File.Move(file, finalDest);
                                                        if (sLog.Length > 0)
                                                        {
                                                            Diagnostic = tempfile + "|" + subMonthDir + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                            SummaryFile.Add(Diagnostic);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        FileInfo newFile = new FileInfo(file);
                                                        bool readOnly = newFile.IsReadOnly;
                                                        if (!readOnly)
                                                        {
                                                            File.Delete(file);
                                                            if (sLog.Length > 0)
                                                            {
                                                                Diagnostic = tempfile + "|" + subMonthDir + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                SummaryFile.Add(Diagnostic);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (sLog.Length > 0)
                                                            {
                                                                Diagnostic = tempfile + "|" + subMonthDir + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                SummaryFile.Add(Diagnostic);
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                            if (!noTrigger)
                                            {
                                                //Create no trigger folder
                                                string notr = subMonthDir + "\\No_Trig";
                                                Directory.CreateDirectory(notr);
                                                string finalDest = notr + "\\" + tempfile;
                                                if (File.Exists(file))
                                                {
                                                    if (!File.Exists(finalDest))
                                                    {
                                                        File.Move(file, finalDest);
                                                        if (sLog.Length > 0)
                                                        {
                                                            Diagnostic = tempfile + "|" + notr + "|File Moved Successfully|" + DateTime.Now.ToString();
                                                            SummaryFile.Add(Diagnostic);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        FileInfo newFile = new FileInfo(file);
                                                        bool readOnly = newFile.IsReadOnly;
                                                        if (!readOnly)
                                                        {
                                                            File.Delete(file);
                                                            if (sLog.Length > 0)
                                                            {
                                                                Diagnostic = tempfile + "|" + notr + "|This file has already been archived, this file will be deleted|" + DateTime.Now.ToString();
                                                                SummaryFile.Add(Diagnostic);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (sLog.Length > 0)
                                                            {
                                                                Diagnostic = tempfile + "|" + notr + "|This file is read only and cannot be deleted|" + DateTime.Now.ToString();
                                                                SummaryFile.Add(Diagnostic);
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (sLog.Length > 0)
                                            {
                                                Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                                SummaryFile.Add(Diagnostic);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Year unreadable after Events was created, so only that
                                        // folder remains.
                                        if (sLog.Length > 0)
                                        {
                                            Diagnostic = file + "|N/A|Unable to extract year or month|" + DateTime.Now.ToString();
                                            SummaryFile.Add(Diagnostic);
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            // Names that are not structured get a row with the full path and stay
                            // in place.
                            if (sLog.Length > 0)
                            {
                                Diagnostic = file + "|N/A|Filename is not in the COMNAME format, this file will not be archived|" + DateTime.Now.ToString();
                                SummaryFile.Add(Diagnostic);
                            }
                        }
                    }
                    catch (IOException error)
                    {
                        // An IOException, for example File.Move failing on a locked file, is
                        // recorded for this file only, and the loop continues.
                        if (sLog.Length > 0)
                        {
                            Diagnostic = file + "|N/A|IOException encountered while archiving: " + error.Message + "|" + DateTime.Now.ToString();
                            SummaryFile.Add(Diagnostic);
                        }
                    }
                    catch (IndexOutOfRangeException e)
                    {
                        // Index errors from the name parsers are recorded per file, for example
                        // from a LOG name whose field 0 is six characters but whose other fields
                        // are short.
                        if (sLog.Length > 0)
                        {
                            Diagnostic = file + "|N/A|Index out of bounds exception encountered while archiving: " + e.Message + "|" + DateTime.Now.ToString();
                            SummaryFile.Add(Diagnostic);
                        }
                    }
                    catch (Exception e)
                    {
                        // Any other failure for this file, such as UnauthorizedAccessException
                        // when a folder cannot be created, is recorded the same way, with the full
                        // path.
                        if (sLog.Length > 0)
                        {
                            Diagnostic = file + "|N/A|Exception encountered while archiving files: " + e.Message + "|" + DateTime.Now.ToString();
                            SummaryFile.Add(Diagnostic);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Reached only when listing the input folder fails, in which case no file is
                // processed.
                if (sLog.Length > 0)
                {
                    Diagnostic = "N/A|N/A|Exception encountered while archiving files: " + e.Message + "|" + DateTime.Now.ToString();
                    SummaryFile.Add(Diagnostic);
                }
            }
            finally
            {
                // Being in finally, the log is written even after the outer catch has run.
                if (sLog.Length > 0)
                {
                    // The header row added at the start means this count is at least 1 here.
                    if (SummaryFile.Count > 0)
                    {
                        // The invariant culture gives "MM/dd/yyyy HH:mm:ss" on any machine, the
                        // "date time" form, '/' and ':' separated, that the split below expects.
                        string currentTime = DateTime.Now.ToString(System.Globalization.CultureInfo.InvariantCulture);
                        // The invariant text "03/07/2024 13:05:09" splits into "03/07/2024" and
                        // "13:05:09".
                        string[] filenameComp = currentTime.Split(' ');
                        string[] filedate = filenameComp[0].Split('/');
                        string[] filetime = filenameComp[1].Split(':');
                        string tempDate = "";
                        string tempTime = "";
                        if (filenameComp.Length == 3)
                        {
                            var time = filenameComp[2];
                            if (time == "PM")
                            {
                                int temp = int.Parse(filetime[0]);
                                if (temp < 12)
                                    temp += 12;
                                filetime[0] = temp.ToString();
                            }
                            else if (time == "AM" && filetime[0] == "12")
                            {
                                filetime[0] = "0";
                            }
                        }
                        // Pads single digits and keeps the last two year digits to form yyMMdd and
                        // HHmmss, so "2024" becomes "24".
                        if (filedate[0].Length == 1)
                            filedate[0] = "0" + filedate[0];
                        if (filedate[1].Length == 1)
                            filedate[1] = "0" + filedate[1];
                        if (filedate[2].Length == 4)
                            filedate[2] = filedate[2].Substring(2, 2);
                        if (filetime[0].Length == 1)
                            filetime[0] = "0" + filetime[0];
                        if (filetime[1].Length == 1)
                            filetime[1] = "0" + filetime[1];
                        if (filetime[2].Length == 1)
                            filetime[2] = "0" + filetime[2];
                        tempDate = filedate[2] + filedate[0] + filedate[1];
                        tempTime = filetime[0] + filetime[1] + filetime[2];
                        // For "03/07/2024 13:05:09" the name is
                        // "240307,130509,-5t,PollingServer,Archiver,MeldeRen.LOG" in the log
                        // folder. A second run within the same second writes the same name.
                        LogFile = sLog + "\\" + tempDate + "," + tempTime + ",-5t,PollingServer,Archiver,MeldeRen.LOG";
                        // WriteAllLines replaces any file of this name, one summary row per line.
                        File.WriteAllLines(LogFile, SummaryFile);
                    }
                }
            }
            return returnValue;
        }
    }
}
