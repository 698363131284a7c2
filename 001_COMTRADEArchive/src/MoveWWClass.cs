/*
 * Reads three DIG report CSVs (fault, prefault and channels) from an input folder and groups their
 * rows by the recording path in each row's quoted tail. Rules from DME_Commands.INI are run on
 * each row's line group to class the recording as a non-event (0), a system event (1) or an
 * equipment event (2). Non-events are moved to the non-event folder and their report rows
 * rewritten to the new path. Events are copied into a dated DME_Events tree. The reports are
 * rewritten when their row counts still agree, and the static activity and exception lists become
 * LOG and CSV files in the folder named in CA_Logs.txt.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace COMTRADEArchive
{
    class MoveWWClass
    {
        /// <summary>
        /// Activity lines for the LOG written at the end of MultipleCSVFileReader. The list is
        /// static and is not cleared there, so a second run in the same process would carry earlier
        /// lines into the next log.
        /// </summary>
        private static List<string> activity = new List<string>();
        /// <summary>
        /// Rows of the form time,"file",message for the exception CSV, which is written only when
        /// this list holds at least one row.
        /// </summary>
        private static List<string> myException = new List<string>();

        /// <summary>
        /// Returns true once the record's main file was moved or copied, since its companions follow
        /// it. All failures are recorded in the activity and exception logs rather than thrown.
        /// </summary>
        private static bool MoveCOMTRADERecord(string filename, string outputPath, bool isEvent)
        {
            // Becomes true only after the main file's Move or Copy has returned.
            bool wasMoved = false;
            int fileMissing = 0;
            String wwd_filename;

            string portableFilename;
            // The part after the last backslash names the file at the destination.
            portableFilename = filename.Substring(filename.LastIndexOf("\\") + 1);
            try
            {
                // Same ",WWD" fallback as ArchiveCreator: "D:\in\a,b.DAT" becomes
                // "D:\in\a,b,WWD.DAT". When that file exists it is the one moved, and it keeps its
                // marker at the destination.
                if (!File.Exists(filename))
                {
                    //attempt to find a file extension

                    //separate filename from ext
                    String ext = filename.Substring(filename.LastIndexOf("."));

                    //find the index of the last .
                    int beginIndex = filename.LastIndexOf(".");

                    //get everything from beginning to the beginIndex
                    String beginfilename = filename.Substring(0, beginIndex);

                    //Concatenate "WWD" to the outside
                    beginfilename += ",WWD";

                    //reassemble
                    wwd_filename = beginfilename + ext;

                    //test if it exists
                    if (!File.Exists(wwd_filename))
                    {
                        fileMissing = 1;
                    }
                    else
                    {
                        filename = wwd_filename;
                        portableFilename = filename.Substring(filename.LastIndexOf("\\") + 1);
                    }
                }
                //fileMissing tells whether a file was found with or without a ,WWD extension
                if (fileMissing == 0)
                {
                    // The target keeps the source's file name and is placed directly in
                    // outputPath.
                    string targetPath = outputPath + "\\" + portableFilename;
                    // Companion files are resolved from the source name, and each is moved or copied
                    // only when it was found.
                    string cfgFile = ArchiveTools.CheckFileName(filename, ".CFG");
                    string cfgName = "";

                    if (cfgFile.Length > 0)
                    {
                        cfgName = ArchiveTools.CreateFileName(targetPath, ".CFG");
                    }

                    string hdrFile = ArchiveTools.CheckFileName(filename, ".HDR");
                    string hdrName = "";

                    if (hdrFile.Length > 0)
                    {
                        hdrName = ArchiveTools.CreateFileName(targetPath, ".HDR");
                    }

                    string infFile = ArchiveTools.CheckFileName(filename, ".INF");
                    string infName = "";

                    if (infFile.Length > 0)
                    {
                        infName = ArchiveTools.CreateFileName(targetPath, ".INF");
                    }

                    // .SER companions are handled here as well, unlike in
                    // ArchiveTools.ArchiveCreator.
                    string serFile = ArchiveTools.CheckFileName(filename, ".SER");
                    string serName = "";

                    if (serFile.Length > 0)
                    {
                        serName = ArchiveTools.CreateFileName(targetPath, ".SER");
                    }

                    // An existing target is never overwritten: nothing moves, the possible
                    // duplicate is reported, and false is returned.
                    if (!File.Exists(targetPath))
                    {
                        //move the files
                        if (!isEvent)
                        {
                            // The main file is moved first. If a later companion move fails, the
                            // catch logs it and the result stays true, so the report rows follow
                            // the main file.
                            File.Move(filename, targetPath);
                            wasMoved = true;
                            if (cfgFile.Length > 0) File.Move(cfgFile, cfgName);
                            if (hdrFile.Length > 0) File.Move(hdrFile, hdrName);
                            if (infFile.Length > 0) File.Move(infFile, infName);
                            if (serFile.Length > 0) File.Move(serFile, serName);
                        }
                        else
                        {
                            //copy the files
                            File.Copy(filename, targetPath);
                            wasMoved = true;
                            if (cfgFile.Length > 0) File.Copy(cfgFile, cfgName);
                            if (hdrFile.Length > 0) File.Copy(hdrFile, hdrName);
                            if (infFile.Length > 0) File.Copy(infFile, infName);
                            if (serFile.Length > 0) File.Copy(serFile, serName);
                        }
                    }
                    else
                    {
                        //file already exits
                        string message = "Filename already in destination path " + portableFilename;
                        activity.Add(message);

                        string exceptionMessage = DateTime.Now.ToString() + "," + "\"" + portableFilename + "\"" + ",Possible Duplicate: Filename already in destination path.";
                        myException.Add(exceptionMessage);
                    }

                }
                else
                {
                    string message = "Cannot find filename " + filename + " with or without additional ,WWD";
                    activity.Add(message);
                    string exceptionMessage = DateTime.Now.ToString() + "," + "\"" + portableFilename + "\"" + ",Cannot find filename";
                    myException.Add(exceptionMessage);
                }
            }
            catch (Exception ex)
            {
                // Any exception, such as a companion target that already exists, is logged here
                // together with the file name.
                string message = "Exception encountered:" + ex.Message;
                activity.Add(message);

                string exceptionMessage = DateTime.Now.ToString() + "," + "\"" + portableFilename + "\"" + ",CFA Inner Exception: " + ex.Message;
                myException.Add(exceptionMessage);
            }
            return wasMoved;
        }
        /// <summary>
        /// Builds, and creates where needed, the dated event folder for a record. It returns ""
        /// when the record is not judged an event, when the year or month cannot be read, or when
        /// eventType is neither 1 nor 2. In those cases the caller copies nothing.
        /// </summary>
        private static string GetArchiveDirectory(string outputDirectory, string filename, int eventType)
        {
            // "" is the result in every case that yields no event folder.
            string path_name = "";
            string actualPath = outputDirectory;
            try
            {
                //remove the path and keep just the filename
                string portableFilename = filename.Substring(filename.LastIndexOf("\\") + 1);

                //determine event type
                int eventMode = FileOperations.DetermineRename(portableFilename);

                //If eventMode = 1 then it is an event, and that means we need to move it
                if (eventMode == 1)
                {
                    //create the path if necessary
                    actualPath += "\\DME_Events";
                    // Each existence check below picks a branch, but CreateDirectory makes missing
                    // parents and ignores existing folders, so every branch yields the same path.
                    if (Directory.Exists(actualPath))
                    {
                        //if the path exists then we need subsequent paths

                        //first: create a year folder if needed
                        string yearOfEvent = ArchiveTools.GetYearOrMonth(portableFilename, 0);

                        if (yearOfEvent != "Cannot extract date or month")
                        {
                            //Create year path
                            string yearPath = actualPath + "\\" + yearOfEvent;

                            if (Directory.Exists(yearPath))
                            {
                                //create the station path
                                string stationName = ArchiveTools.GetStationName(portableFilename);
                                string stationPath = yearPath + "\\" + stationName;

                                if (Directory.Exists(stationPath))
                                {
                                    string monthName = ArchiveTools.GetYearOrMonth(portableFilename, 1);

                                    if (monthName != "Cannot extract date or month")
                                    {
                                        //create the month path
                                        string tempName = yearOfEvent + "-" + monthName;
                                        string monthPath = stationPath + "\\" + tempName;

                                        if (Directory.Exists(monthPath))
                                        {

                                            // An eventType other than 1 or 2 leaves path_name as
                                            // "", although the folders down to the month are
                                            // already there.
                                            if (eventType == 1)
                                            {
                                                //create the system event path
                                                string systemPath = monthPath + "\\System Event";
                                                if (Directory.Exists(systemPath))
                                                {
                                                    path_name = monthPath + "\\System Event";
                                                }
                                                else
                                                {
                                                    Directory.CreateDirectory(systemPath);
                                                    path_name = monthPath + "\\System Event";
                                                }
                                            }
                                            if (eventType == 2)
                                            {
                                                //create the equipment event path
                                                string equipmentPath = monthPath + "\\Equipment Event";
                                                if (Directory.Exists(equipmentPath))
                                                {
                                                    path_name = monthPath + "\\Equipment Event";
                                                }
                                                else
                                                {
                                                    Directory.CreateDirectory(equipmentPath);
                                                    path_name = monthPath + "\\Equipment Event";
                                                }
                                            }

                                        }
                                        else
                                        {
                                            Directory.CreateDirectory(monthPath);

                                            if (eventType == 1)
                                            {
                                                path_name = monthPath + "\\System Event";
                                                Directory.CreateDirectory(path_name);
                                            }
                                            if (eventType == 2)
                                            {
                                                path_name = monthPath + "\\Equipment Event";
                                                Directory.CreateDirectory(path_name);
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Station folder missing: it is created with the month and
                                    // type folders beneath it.
                                    Directory.CreateDirectory(stationPath);
                                    string monthName = ArchiveTools.GetYearOrMonth(portableFilename, 1);

                                    if (monthName != "Cannot extract date or month")
                                    {
                                        //create the month path
                                        string tempName = yearOfEvent + "-" + monthName;
                                        string monthPath = stationPath + "\\" + tempName;
                                        Directory.CreateDirectory(monthPath);

                                        if (eventType == 1)
                                        {
                                            path_name = monthPath + "\\System Event";
                                            Directory.CreateDirectory(path_name);
                                        }
                                        if (eventType == 2)
                                        {
                                            path_name = monthPath + "\\Equipment Event";
                                            Directory.CreateDirectory(path_name);
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Year folder missing: the year, station, month and type folders
                                // are created in turn.
                                Directory.CreateDirectory(yearPath);

                                //create the station path
                                string stationName = ArchiveTools.GetStationName(portableFilename);
                                string stationPath = yearPath + "\\" + stationName;
                                Directory.CreateDirectory(stationPath);
                                string monthName = ArchiveTools.GetYearOrMonth(portableFilename, 1);

                                if (monthName != "Cannot extract date or month")
                                {
                                    //create the month path
                                    string tempName = yearOfEvent + "-" + monthName;
                                    string monthPath = stationPath + "\\" + tempName;
                                    Directory.CreateDirectory(monthPath);

                                    if (eventType == 1)
                                    {
                                        path_name = monthPath + "\\System Event";
                                        Directory.CreateDirectory(path_name);
                                    }
                                    if (eventType == 2)
                                    {
                                        path_name = monthPath + "\\Equipment Event";
                                        Directory.CreateDirectory(path_name);
                                    }
                                }
                            }


                        }
                    }
                    else
                    {
                        // DME_Events missing: it is created with its whole chain for this record.
                        Directory.CreateDirectory(actualPath);

                        //first: create a year folder if needed
                        string yearOfEvent = ArchiveTools.GetYearOrMonth(portableFilename, 0);

                        if (yearOfEvent != "Cannot extract date or month")
                        {
                            //Create year path
                            string yearPath = actualPath + "\\" + yearOfEvent;
                            Directory.CreateDirectory(yearPath);

                            //create the station path
                            string stationName = ArchiveTools.GetStationName(portableFilename);
                            string stationPath = yearPath + "\\" + stationName;
                            Directory.CreateDirectory(stationPath);

                            string monthName = ArchiveTools.GetYearOrMonth(portableFilename, 1);

                            if (monthName != "Cannot extract date or month")
                            {
                                //create the month path
                                string tempName = yearOfEvent + "-" + monthName;
                                string monthPath = stationPath + "\\" + tempName;
                                Directory.CreateDirectory(monthPath);

                                if (eventType == 1)
                                {
                                    path_name = monthPath + "\\System Event";
                                    Directory.CreateDirectory(path_name);
                                }
                                if (eventType == 2)
                                {
                                    path_name = monthPath + "\\Equipment Event";
                                    Directory.CreateDirectory(path_name);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The activity line carries the stack trace and the exception row carries the
                // message. path_name stays "", so nothing is copied.
                string message = "Error attempting to archive " + ",Error Message:" + ex.StackTrace;
                activity.Add(message);

                string portableFilename = filename.Substring(filename.LastIndexOf("\\") + 1);
                string exceptionMessage = DateTime.Now.ToString() + "," + "\"" + portableFilename + "\"" + ",CFA Inner Exception " + ex.Message;
                myException.Add(exceptionMessage);
            }
            return path_name;
        }
        /// <summary>
        /// For each row, keeps the text before the first quote and appends the given file name in
        /// quotes. With switchVar 1 it also keeps the old entry's text from its last comma on, so
        /// `a,b,"C:\x.DAT",7` with "D:\y.DAT" gives `a,b,"D:\y.DAT",7`. A row without a quote makes
        /// Substring throw.
        /// </summary>
        private static List<string> RenameFileEntry(List<string> arrList, string filename, int switchVar)
        {
            List<string> convertStringList = new List<string>();
            string fileString = "";
            string fullName = "";

            foreach (string file in arrList)
            {
                int location = file.IndexOf('"');
                string columnNames = file.Substring(0, location);
                string remainingEntry = file.Substring(file.IndexOf('"'));
                // Splitting and rejoining by commas gives back the same text, trailing comma
                // included, so "a,b," stays "a,b,".
                string[] columnArray = columnNames.Split(new Char[] { ',' });
                for (int i = 0; i < columnArray.Length; i++)
                {
                    if (i == 0)
                    {
                        fileString = columnArray[i];
                    }
                    else
                    {
                        fileString = fileString + "," + columnArray[i];
                    }
                }


                // With any other switchVar, fullName keeps its value from the previous row, which
                // is "" for the first row.
                if (switchVar == 0)
                {
                    fullName = "\"" + filename + "\"";
                }

                if (switchVar == 1)
                {
                    string extension = remainingEntry.Substring(remainingEntry.LastIndexOf(","));
                    fullName = "\"" + filename + "\"" + extension;
                }

                fileString += fullName;
                convertStringList.Add(fileString);
            }

            return convertStringList;

        }
        /// <summary>
        /// Converts the angle from degrees to radians first, so 2 at 90 degrees gives x near 0 and
        /// y equal to 2.
        /// </summary>
        private static Tuple<double, double> ConvertToRectangular(double magnitude, double angle)
        {
            angle = angle * Math.PI / 180;
            double y = magnitude * Math.Sin(angle);
            double x = magnitude * Math.Cos(angle);

            Tuple<double, double> rectTuple = new Tuple<double, double>(x, y);
            return rectTuple;
        }

        /// <summary>
        /// Atan2 gives an angle from -180 to 180 degrees, so x 0 and y 2 give magnitude 2 at 90.
        /// </summary>
        private static Tuple<double, double> ConvertToPolar(double x, double y)
        {
            double magnitude = Math.Sqrt((x * x) + (y * y));
            double angle = Math.Atan2(y, x);
            angle *= (180 / Math.PI);

            Tuple<double, double> polarTuple = new Tuple<double, double>(magnitude, angle);
            return polarTuple;
        }

        /// <summary>
        /// Sums three phasors from fixed fault fields 48/49, 51/52 and 54/55, given as magnitude
        /// then angle, with '.' decimals whatever the machine's culture. For example, 1 at 0 degrees
        /// three times gives 3 at 0 degrees. Any unparsable field makes double.Parse throw.
        /// </summary>
        private static Tuple<double, double> Calculate3I0(string[] faultElements)
        {
            string currentData = faultElements[48];
            string currentDataAngle = faultElements[49];
            currentData = currentData.Trim();
            currentDataAngle = currentDataAngle.Trim();
            Tuple<double, double> tuple1 = ConvertToRectangular(double.Parse(currentData, CultureInfo.InvariantCulture), double.Parse(currentDataAngle, CultureInfo.InvariantCulture));

            string Ia = faultElements[51];
            string IaAngle = faultElements[52];
            Ia = Ia.Trim();
            IaAngle = IaAngle.Trim();
            Tuple<double, double> tuple2 = ConvertToRectangular(double.Parse(Ia, CultureInfo.InvariantCulture), double.Parse(IaAngle, CultureInfo.InvariantCulture));

            string Ib = faultElements[54];
            string IbAngle = faultElements[55];
            Ib = Ib.Trim();
            IbAngle = IbAngle.Trim();
            Tuple<double, double> tuple3 = ConvertToRectangular(double.Parse(Ib, CultureInfo.InvariantCulture), double.Parse(IbAngle, CultureInfo.InvariantCulture));

            double newx = tuple1.Item1 + tuple2.Item1 + tuple3.Item1;
            double newy = tuple1.Item2 + tuple2.Item2 + tuple3.Item2;
            Tuple<double, double> polarTuple = ConvertToPolar(newx, newy);
            return polarTuple;
        }
        /// <summary>
        /// Tests one rule against one column of a row. It returns 1 when a FAULT rule holds, 2 when
        /// a PREFAULT or CHANNEL rule holds, and 0 otherwise; an unknown command never holds.
        /// myCommand.number must be an integer, because int.Parse throws on text like "0.5". A
        /// columnIndex past the end of the row makes the list index throw.
        /// </summary>
        private static int ReadCommand(List<string> fileTypeList, int columnIndex, Commands myCommand)
        {
            int commandNumber = int.Parse(myCommand.number);
            int isEvent = 0;
            bool condition = false;


            if (myCommand.command == "LENGTH")
            {
                string currentString = fileTypeList[columnIndex].Trim();

                // LENGTH holds for any non-blank value.
                if (currentString.Length > 0) condition = true;

            }
            else
            if (myCommand.command == "GT")
            {
                string currentString = fileTypeList[columnIndex].Trim();
                bool success;
                double compareValue;
                // GT reads the value as a decimal in the invariant culture with thousands
                // separators allowed, so "1,234.5" is 1234.5 and holds against 1000.
                success = double.TryParse(currentString, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out compareValue);
                if (success)
                {
                    if (compareValue > commandNumber) condition = true;
                }
            }
            else
            if (myCommand.command == "GTE")
            {
                string currentString = fileTypeList[columnIndex].Trim();
                bool success;
                int compareValue;
                // GTE, LT and LTE use int.TryParse, so a value like "12.5" fails to parse and the
                // rule does not hold.
                success = int.TryParse(currentString, out compareValue);
                if (success)
                {
                    if (compareValue >= commandNumber) condition = true;
                }
            }
            else
            if (myCommand.command == "LT")
            {
                string currentString = fileTypeList[columnIndex].Trim();
                bool success;
                int compareValue;
                success = int.TryParse(currentString, out compareValue);
                if (success)
                {
                    if (compareValue < commandNumber) condition = true;
                }
            }
            else
            if (myCommand.command == "LTE")
            {
                string currentString = fileTypeList[columnIndex].Trim();
                bool success;
                int compareValue;
                success = int.TryParse(currentString, out compareValue);
                if (success)
                {
                    if (compareValue <= commandNumber) condition = true;
                }
            }
            else
            if (myCommand.command == "ABNORMAL")
            {
                string currentString = fileTypeList[columnIndex].Trim();

                // ABNORMAL holds for any value other than exactly "Normal", case included, and
                // also for an empty cell.
                if (currentString != "Normal") condition = true;
            }

            if (condition)
            {
                if (myCommand.fileType == "FAULT") isEvent = 1;
                if (myCommand.fileType == "PREFAULT" || myCommand.fileType == "CHANNEL") isEvent = 2;
            }

            return isEvent;
        }
        /// <summary>
        /// Classifies one recording from its aligned fault, prefault and channel rows, one row per
        /// line group. For each group whose station and line fields agree, it appends the computed
        /// 3I0 value as a fault column and runs every rule. The results are folded so that any
        /// system fault gives 1, otherwise any equipment event gives 2, and otherwise the result is
        /// 0. Groups that do not match are logged and skipped.
        /// </summary>
        private static int EvaluateParameters(List<string> faultArr, List<string> prefaultArr, List<string> healthArr, List<Commands> commandList, string faultHeader, string preFaultHeader, string channelHeader)
        {
            int dimensions = faultArr.Count;
            int isEvent = 0;
            List<int> lineGroupVals = new List<int>();

            // The fault header is cut at "Filename" and given "3I0," instead, so
            // "Stn,Line,…,Filename" becomes "Stn,Line,…,3I0,". The 3I0 value appended to each row
            // then sits at the index this header gives. A header without "Filename" makes
            // Substring throw.
            faultHeader = faultHeader.Substring(0, faultHeader.LastIndexOf("Filename"));
            faultHeader += "3I0,";


            for (int j = 0; j < dimensions; j++)
            {
                string healthRow = healthArr[j];
                string preFaultRow = prefaultArr[j];
                string faultRow = faultArr[j];

                int first_quote = faultRow.IndexOf('"');
                // Fault columns come from the text before the first quote, which ends with a
                // comma, so the 3I0 value appended below fills that last empty column.
                string fileInformation = faultRow.Substring(0, first_quote);
                string remainingEntry = faultRow.Substring(faultRow.IndexOf('"'));
                string[] faultElements = fileInformation.Split(new Char[] { ',' });
                string[] healthElements = healthRow.Split(new Char[] { ',' });
                string[] preFaultElements = preFaultRow.Split(new Char[] { ',' });


                faultElements[0] = faultElements[0].Trim();
                faultElements[1] = faultElements[1].Trim();
                preFaultElements[0] = preFaultElements[0].Trim();
                preFaultElements[1] = preFaultElements[1].Trim();
                healthElements[0] = healthElements[0].Trim();
                healthElements[1] = healthElements[1].Trim();

                // Field 0 is compared as the station and field 1 as the line group, both trimmed.
                if (faultElements[0] == healthElements[0] && healthElements[0] == preFaultElements[0])
                {
                    if (faultElements[1] == healthElements[1] && healthElements[1] == preFaultElements[1])
                    {
                        Tuple<double, double> polarTuple = Calculate3I0(faultElements);
                        // The value is written with '.' decimals so that the GT rule's invariant
                        // parse reads it back; the activity line uses the machine's culture.
                        fileInformation += polarTuple.Item1.ToString(CultureInfo.InvariantCulture);
                        faultElements = fileInformation.Split(new Char[] { ',' });

                        string message = "Caluclated 310 for line group " + preFaultElements[1];
                        activity.Add(message);
                        message = "3I0 Value: " + polarTuple.Item1.ToString();
                        activity.Add(message);

                        List<int> ruleResults = new List<int>();

                        // Each rule runs against the report named by its fileType and uses that
                        // report's header to find the column.
                        foreach (Commands cmd in commandList)
                        {
                            string reportHeader = "";
                            List<string> workingList = new List<string>();

                            if (cmd.fileType == "FAULT")
                            {
                                reportHeader = faultHeader;
                                workingList.AddRange(faultElements);
                            }
                            if (cmd.fileType == "PREFAULT")
                            {
                                reportHeader = preFaultHeader;
                                workingList.AddRange(preFaultElements);
                            }
                            if (cmd.fileType == "CHANNEL")
                            {
                                reportHeader = channelHeader;
                                workingList.AddRange(healthElements);
                            }
                            //Determine if double operator
                            if (cmd.columnName.Contains('|'))
                            {
                                //if we have a | we split the column names, operators and operands into arrays with the '|'
                                //delimited

                                string[] columnNameArray = cmd.columnName.Split(new Char[] { '|' });
                                // A compound rule splits its column, operator and operand at '|'
                                // and pairs them by position, so "Ia|Ib", "GT|GT", "100|200" means
                                // Ia>100 and Ib>200. Fewer operators or operands than columns
                                // makes the array index throw.
                                string[] operatorArray = cmd.command.Split(new Char[] { '|' });
                                string[] operandArray = cmd.number.Split(new Char[] { '|' });

                                List<Commands> doubleCommands = new List<Commands>();
                                for (int i = 0; i < columnNameArray.Length; i++)
                                {
                                    Commands tempCommand = new Commands();
                                    tempCommand.fileType = cmd.fileType;
                                    tempCommand.columnName = columnNameArray[i];
                                    tempCommand.command = operatorArray[i];
                                    tempCommand.number = operandArray[i];

                                    doubleCommands.Add(tempCommand);
                                }

                                List<int> conditionResults = new List<int>();

                                foreach (Commands command in doubleCommands)
                                {
                                    // The column index is the number of commas before "name," in
                                    // the header. In "A,B,3I0," the name "3I0" starts after
                                    // "A,B,", so its index is 2. A name that appears in the header
                                    // but is not followed by a comma gives IndexOf -1, and
                                    // Substring throws.
                                    if (reportHeader.Contains(command.columnName))
                                    {
                                        int columnStart = reportHeader.IndexOf(command.columnName + ",");
                                        string reportString = reportHeader.Substring(0, columnStart);
                                        int columnIndex = reportString.Count(x => x == ',');
                                        int value = ReadCommand(workingList, columnIndex, command);
                                        if (value == 2)
                                        {
                                            message = "Equipment event detected for line group " + preFaultElements[1];
                                            activity.Add(message);
                                        }
                                        // A system fault becomes an equipment event when channel
                                        // column 11 is above 0 or prefault column 4 or 5 is not
                                        // "Normal". These override checks reuse ReadCommand, where
                                        // CHANNEL and PREFAULT rules return 2.
                                        if (value == 1)
                                        {
                                            message = "System fault detected on line group " + preFaultElements[1] + " checking for equipment event on same line group";
                                            activity.Add(message);
                                            List<string> tempChannelList = new List<string>();
                                            List<string> tempPrefaultList = new List<string>();
                                            tempPrefaultList.AddRange(preFaultElements);
                                            tempChannelList.AddRange(healthElements);
                                            Commands overrideCommand = new Commands();

                                            overrideCommand.fileType = "CHANNEL";
                                            overrideCommand.command = "GT";
                                            overrideCommand.number = "0";
                                            int channelOverride = ReadCommand(tempChannelList, 11, overrideCommand);
                                            overrideCommand.fileType = "PREFAULT";
                                            overrideCommand.command = "ABNORMAL";
                                            overrideCommand.number = "0";
                                            int overridePhaseA = ReadCommand(tempPrefaultList, 4, overrideCommand);
                                            int overridePhaseB = ReadCommand(tempPrefaultList, 5, overrideCommand);

                                            if ((channelOverride == 2) || (overridePhaseA == 2) || (overridePhaseB == 2))
                                            {
                                                value = 2;
                                                message = "Equipment event detected, changing system event to equipment event for line group " + preFaultElements[1];
                                                activity.Add(message);
                                            }
                                            else
                                            {
                                                message = "No equipment event detected, system event confirmed for line group " + preFaultElements[1];
                                                activity.Add(message);

                                            }

                                        }
                                        conditionResults.Add(value);
                                    }
                                }
                                // A compound rule counts only when every sub-condition whose
                                // column was found gives 1 or 2. If 1 and 2 both appear, both are
                                // added to ruleResults. If no column matched, conditionResults is
                                // empty, 0 == 0 holds, and nothing is added.
                                int metCount = 0;
                                foreach (int val in conditionResults)
                                {
                                    if (val == 1 || val == 2) metCount++;
                                }

                                if (metCount == conditionResults.Count)
                                {
                                    if (conditionResults.Contains(1)) ruleResults.Add(1);
                                    if (conditionResults.Contains(2)) ruleResults.Add(2);
                                }
                                else
                                {
                                    ruleResults.Add(0);
                                }
                            }
                            else
                            {
                                // A single rule whose column is missing from the header adds
                                // nothing to the results.
                                if (reportHeader.Contains(cmd.columnName))
                                {
                                    int columnStart = reportHeader.IndexOf(cmd.columnName + ",");
                                    string reportString = reportHeader.Substring(0, columnStart);
                                    int columnIndex = reportString.Count(x => x == ',');
                                    int value = ReadCommand(workingList, columnIndex, cmd);
                                    if (value == 2)
                                    {
                                        message = "Equipment event detected for line group " + preFaultElements[1];
                                        activity.Add(message);
                                    }
                                    if (value == 1)
                                    {
                                        message = "System fault detected on line group " + preFaultElements[1] + "checking for equipment issue on same line group";
                                        activity.Add(message);
                                        List<string> tempChannelList = new List<string>();
                                        List<string> tempPrefaultList = new List<string>();
                                        tempPrefaultList.AddRange(preFaultElements);
                                        tempChannelList.AddRange(healthElements);
                                        Commands overrideCommand = new Commands();

                                        overrideCommand.fileType = "CHANNEL";
                                        overrideCommand.command = "GT";
                                        overrideCommand.number = "0";
                                        int channelOverride = ReadCommand(tempChannelList, 11, overrideCommand);
                                        overrideCommand.fileType = "PREFAULT";
                                        overrideCommand.command = "ABNORMAL";
                                        overrideCommand.number = "0";
                                        int overridePhaseA = ReadCommand(tempPrefaultList, 4, overrideCommand);
                                        int overridePhaseB = ReadCommand(tempPrefaultList, 5, overrideCommand);

                                        if ((channelOverride == 2) || (overridePhaseA == 2) || (overridePhaseB == 2))
                                        {
                                            value = 2;
                                            message = "Equipment event detected, changing system event to equipment event for line group " + preFaultElements[1];
                                            activity.Add(message);
                                        }
                                        else
                                        {
                                            message = "No equipment event detected, system event confirmed for line group " + preFaultElements[1];
                                            activity.Add(message);
                                        }

                                    }

                                    ruleResults.Add(value);
                                }
                            }
                        }


                        // Within a line group a system fault wins over an equipment event, and a
                        // group where no rule is met adds nothing.
                        if (ruleResults.Contains(1) && !(ruleResults.Contains(2))) lineGroupVals.Add(1);
                        if (ruleResults.Contains(2) && !(ruleResults.Contains(1))) lineGroupVals.Add(2);
                        if (ruleResults.Contains(1) && ruleResults.Contains(2)) lineGroupVals.Add(1);

                    }
                    else
                    {
                        //inconsistent line name
                        string trimmedName = remainingEntry.Substring(remainingEntry.LastIndexOf("\\") + 1);

                        string exceptionMessage = DateTime.Now.ToString() + "," + "\"" + trimmedName + "\"" + ",Offshew Detected, line group names do not match";
                        myException.Add(exceptionMessage);
                    }
                }
                else
                {
                    string trimmedName = remainingEntry.Substring(remainingEntry.LastIndexOf("\\") + 1);

                    string exceptionMessage = DateTime.Now.ToString() + "," + "\"" + trimmedName + "\"" + ",Offshew Detected, station names do not match";
                    myException.Add(exceptionMessage);
                }

            }

            // Across line groups the same order applies: any 1 gives 1, otherwise any 2 gives 2,
            // otherwise 0.
            if (lineGroupVals.Contains(1) && !(lineGroupVals.Contains(2))) isEvent = 1;
            else if (lineGroupVals.Contains(2) && !(lineGroupVals.Contains(1))) isEvent = 2;
            else if (lineGroupVals.Contains(1) && lineGroupVals.Contains(2)) isEvent = 1;
            else isEvent = 0;

            return isEvent;
        }
        /// <summary>
        /// Returns false when any row's field 1 differs between the three reports. Fields are
        /// compared untrimmed here, so " L1" and "L1" differ, although EvaluateParameters trims
        /// them. Every fault row must contain a quote.
        /// </summary>
        private static bool ConfirmLineGroupsAligned(List<string> fault, List<string> preFault, List<string> health)
        {
            bool returnVal = true;

            for (int j = 0; j < fault.Count; j++)
            {
                string healthRow = health[j];
                string preFaultRow = preFault[j];
                string faultRow = fault[j];

                int first_quote = faultRow.IndexOf('"');
                string fileInformation = faultRow.Substring(0, first_quote);
                string remainingEntry = faultRow.Substring(faultRow.IndexOf('"'));
                string[] faultElements = fileInformation.Split(new Char[] { ',' });
                string[] healthElements = healthRow.Split(new Char[] { ',' });
                string[] preFaultElements = preFaultRow.Split(new Char[] { ',' });

                if (faultElements[1] == preFaultElements[1] && preFaultElements[1] == healthElements[1])
                {
                    //Consistent line name

                }
                else
                {
                    returnVal = false;
                }
            }

            return returnVal;

        }
        /// <summary>
        /// Reads rules from DME_Commands.INI in the working directory and skips its first line. A
        /// kept line has exactly four comma fields: the type FAULT, PREFAULT or CHANNEL in exact
        /// case, a column and a command of at least two characters each, and an operand of at least
        /// one, for example "FAULT,3I0,GT,500". Other lines are dropped silently, and a missing
        /// file throws.
        /// </summary>
        private static List<Commands> GetCommands()
        {
            List<Commands> providedCommands = new List<Commands>();
            string[] lines = System.IO.File.ReadAllLines(System.IO.Directory.GetCurrentDirectory() + "\\DME_Commands.INI");

            for (int i = 0; i < lines.Length; i++)
            {

                if (i == 0)
                {
                    //do nothing
                }
                else
                {
                    Commands tempCommand = new Commands();
                    string[] data = lines[i].Split(new Char[] { ',' });
                    int parameterCheck = 0;

                    if (data.Length == 4)
                    {
                        if (data[0] == "FAULT" || data[0] == "PREFAULT" || data[0] == "CHANNEL")
                        {
                            tempCommand.fileType = data[0];
                            parameterCheck++;
                        }
                        if (data[1].Length > 1)
                        {
                            tempCommand.columnName = data[1];
                            parameterCheck++;
                        }
                        if (data[2].Length > 1)
                        {
                            tempCommand.command = data[2];
                            parameterCheck++;
                        }
                        if (data[3].Length > 0)
                        {
                            tempCommand.number = data[3];
                            parameterCheck++;
                        }

                        if (parameterCheck == 4)
                        {
                            providedCommands.Add(tempCommand);
                        }
                    }
                    else
                    {
                    }
                }

            }

            return providedCommands;
        }

        /// <summary>
        /// Runs the MoveWW mode. It finds the three DIG reports in inputDirectory, removes exact
        /// duplicate lines and groups the rows by recording. It then classifies and places each
        /// recording, and the finally block rewrites the reports and writes the logs. Errors are
        /// logged instead of thrown, except a failure to list inputDirectory, which happens before
        /// the try.
        /// </summary>
        public static void MultipleCSVFileReader(string inputDirectory, string nonEventDirectory, string eventDirectory, int DMEMode)
        {
            string workingDirectory = System.IO.Directory.GetCurrentDirectory();
            string logSettingsFile = workingDirectory + "\\CA_Logs.txt";
            string logPath = "";


            string message = "COMTRADE Archive starting";
            activity.Add(message);

            message = "Attempting to get directory listing from input path";
            activity.Add(message);

            string[] files = Directory.GetFiles(inputDirectory);

            message = "Sucessfully received directory listing from input path";
            activity.Add(message);

            string fileName_Fault = "";
            string fileName_PreFault = "";
            string fileName_Channels = "";
            string currentTargetPath = "";

            int currentFileCount = 0;

            if (File.Exists(logSettingsFile))
            {
                string[] path = File.ReadAllLines(logSettingsFile);
                if (path.Length >= 1)
                {
                    string pathString = path[0];
                    // Log folder from the first line of CA_Logs.txt after its last '='. If it is
                    // empty, no LOG or CSV is written.
                    logPath = pathString.Substring(pathString.LastIndexOf('=') + 1);

                }
            }

            List<string> pathNames = new List<string>();
            List<string> faultList = new List<string>();
            List<string> preFaultList = new List<string>();
            List<string> channelList = new List<string>();
            List<string> tempFaultList = new List<string>();
            List<string> tempPreFaultList = new List<string>();
            List<string> tempChannelList = new List<string>();
            List<List<string>> listOfFaults = new List<List<string>>();
            List<List<string>> listOfPreFaults = new List<List<string>>();
            List<List<string>> listOfChannels = new List<List<string>>();
            List<string> updatedFaultReport = new List<string>();
            List<string> updatedPrefaultReport = new List<string>();
            List<string> updatedChannelReport = new List<string>();

            try
            {

                // A missing DME_Commands.INI throws here, so the outer catch logs it and no report
                // is read.
                List<Commands> commandList = GetCommands();

                //Open reports
                foreach (string file in files)
                {
                    string lastFile = Path.GetFileName(file);
                    lastFile = lastFile.ToUpper();
                    // Names are compared in upper case, so "dme_fault_report.dig" is found as
                    // well.
                    if (lastFile == "DME_FAULT_REPORT.DIG")
                    {
                        faultList.AddRange(File.ReadAllLines(file));
                        fileName_Fault = file;
                        message = "Successfully opended fault report";
                        activity.Add(message);
                    }
                    if (lastFile == "DME_PREFAULT_REPORT.DIG")
                    {
                        preFaultList.AddRange(File.ReadAllLines(file));
                        fileName_PreFault = file;
                        message = "Successfully opended prefault report";
                        activity.Add(message);
                    }
                    if (lastFile == "DME_CHANNELS_REPORT.DIG")
                    {
                        channelList.AddRange(File.ReadAllLines(file));
                        fileName_Channels = file;
                        message = "Successfully opended channels report";
                        activity.Add(message);
                    }
                }


                //Destroy duplicates
                message = "Removing any duplicates from fault report";
                activity.Add(message);
                // Only exactly repeated lines are dropped, and the first copy is kept. A line
                // dropped from one report but not from the others leaves unequal counts, and then
                // no record is evaluated.
                for (int k = 0; k < faultList.Count; k++)
                {
                    if (!(tempFaultList.Contains(faultList[k])))
                    {
                        tempFaultList.Add(faultList[k]);
                    }
                    else
                    {
                        message = "Duplicate found and removed from fault report";
                        activity.Add(message);
                    }
                }
                message = "Removing any duplicates from prefault report";
                activity.Add(message);
                for (int k = 0; k < preFaultList.Count; k++)
                {
                    if (!(tempPreFaultList.Contains(preFaultList[k])))
                    {
                        tempPreFaultList.Add(preFaultList[k]);
                    }
                    else
                    {
                        message = "Duplicate found and removed from prefault report";
                        activity.Add(message);
                    }
                }
                message = "Removing any duplicates from channel report";
                activity.Add(message);
                for (int k = 0; k < channelList.Count; k++)
                {
                    if (!(tempChannelList.Contains(channelList[k])))
                    {
                        tempChannelList.Add(channelList[k]);
                    }
                    else
                    {
                        message = "Duplicate found and removed from channel report";
                        activity.Add(message);
                    }
                }

                // All three reports must be present and non-empty.
                if (tempChannelList.Count > 0 && tempFaultList.Count > 0 && tempPreFaultList.Count > 0)
                {
                    if ((tempPreFaultList.Count == tempFaultList.Count) && (tempFaultList.Count == tempChannelList.Count))
                    {
                        // First pass: collects the distinct recording paths from the quoted tail
                        // of each prefault row, in order of first appearance. The header counts
                        // only if it contains a quote.
                        foreach (string preFaultRow in tempPreFaultList)
                        {

                            if (preFaultRow.Contains('"'))
                            {
                                var first_quote = preFaultRow.IndexOf('"');
                                var fileInformation = preFaultRow.Substring(0, first_quote);
                                var remainingEntry = preFaultRow.Substring(preFaultRow.IndexOf('"'));
                                string[] currentFile = fileInformation.Split(new Char[] { ',' });
                                remainingEntry = remainingEntry.Trim();
                                remainingEntry = remainingEntry.Trim(new char[] { '"' });

                                if (currentTargetPath.Length == 0)
                                {
                                    currentFileCount++;
                                    currentTargetPath = remainingEntry;
                                    pathNames.Add(remainingEntry);
                                }

                                if (!pathNames.Contains(remainingEntry))
                                {
                                    currentFileCount++;
                                    currentTargetPath = remainingEntry;
                                    pathNames.Add(remainingEntry);
                                }

                            }
                        }

                        // One bucket per distinct recording path, in first-seen order, wherever
                        // its rows stand. Rows are then routed with pathNames.IndexOf.
                        for (int j = 0; j < currentFileCount; j++)
                        {
                            listOfPreFaults.Add(new List<string>());
                            listOfFaults.Add(new List<string>());
                            listOfChannels.Add(new List<string>());
                        }

                        // Second pass: routes every row after the header by its prefault path. The
                        // fault and channel rows at the same index go to the same bucket, so the
                        // three reports must list their rows in the same order. A data row without
                        // a quote makes Substring throw, and the outer catch then stops the run.
                        for (int rowIndex = 0; rowIndex < tempPreFaultList.Count; rowIndex++)
                        {
                            string preFaultRow = tempPreFaultList[rowIndex];

                            if (preFaultRow != null)
                            {
                                if (rowIndex != 0)
                                {
                                    var first_quote = preFaultRow.IndexOf('"');
                                    var fileInformation = preFaultRow.Substring(0, first_quote);
                                    var remainingEntry = preFaultRow.Substring(preFaultRow.IndexOf('"'));
                                    string[] currentFile = fileInformation.Split(new Char[] { ',' });
                                    remainingEntry = remainingEntry.Trim();
                                    remainingEntry = remainingEntry.Trim(new char[] { '"' });

                                    int bucket = pathNames.IndexOf(remainingEntry);

                                    listOfFaults[bucket].Add(tempFaultList[rowIndex]);
                                    listOfPreFaults[bucket].Add(tempPreFaultList[rowIndex]);
                                    listOfChannels[bucket].Add(tempChannelList[rowIndex]);
                                }
                                else
                                {
                                    // Row 0, the header, goes straight into the rewritten reports
                                    // so that they keep their headers.
                                    updatedFaultReport.Add(tempFaultList[rowIndex]);
                                    updatedChannelReport.Add(tempChannelList[rowIndex]);
                                    updatedPrefaultReport.Add(tempPreFaultList[rowIndex]);
                                }
                            }
                        }

                    }
                    else
                    {
                        message = "Three DIG files do not have the same number of rows, CFA will not attempt to read the DIG files.";
                        activity.Add(message);

                        string exceptionMessage = DateTime.Now.ToString() + "," + "\"N/A\"" + ",Offshew Detected: fault, prefault, and channel report do not have the same row count";
                        myException.Add(exceptionMessage);
                    }


                    // When the counts differed above, no buckets exist and this loop does nothing.
                    // The finally block then finds only empty lists and leaves the reports as they
                    // were.
                    for (int k = 0; k < listOfFaults.Count; k++)
                    {
                        try
                        {
                            string pathName = "";
                            string fileName = pathNames[k].Substring(pathNames[k].LastIndexOf("\\") + 1, pathNames[k].Length - (pathNames[k].LastIndexOf("\\") + 1));
                            message = "Evaluating line groups for " + fileName;
                            activity.Add("");
                            activity.Add(message);

                            // A record's rows are evaluated only when all three reports hold the
                            // same number of rows for it. Otherwise the counts are logged and the
                            // record's rows are left out of the rewritten reports, whose totals
                            // then differ, so the reports are not rewritten.
                            if ((listOfFaults[k].Count == listOfPreFaults[k].Count) && (listOfPreFaults[k].Count == listOfChannels[k].Count))
                            {

                                // Line groups must agree by field 1 across all of this record's
                                // rows before any rule runs.
                                bool lineGroupAlignment = ConfirmLineGroupsAligned(listOfFaults[k], listOfPreFaults[k], listOfChannels[k]);

                                if (lineGroupAlignment)
                                {
                                    // The headers are the reports' first lines; tempChannelList[0]
                                    // equals channelList[0] because duplicate removal keeps the
                                    // first occurrence.
                                    int isEvent = EvaluateParameters(listOfFaults[k], listOfPreFaults[k], listOfChannels[k], commandList, faultList[0], preFaultList[0], tempChannelList[0]);
                                    // 0 goes to the non-event folder, and 1 or 2 to the event
                                    // folder. When Main passes no event folder, eventDirectory is
                                    // "", and the record's rows are kept unchanged.
                                    if (isEvent == 0)
                                    {
                                        pathName = nonEventDirectory;
                                    }
                                    else
                                    {
                                        pathName = eventDirectory;
                                    }

                                    if (pathName.Length > 0)
                                    {
                                        //check for the file
                                        bool addToList = false;
                                        if (isEvent == 0)
                                        {
                                            message = "Moving record to non-Event folder " + fileName;
                                            activity.Add(message);
                                            // Non-events are moved, and the rows are rewritten to
                                            // point at pathName only when the main file has moved.
                                            addToList = MoveCOMTRADERecord(pathNames[k], pathName, false);
                                            if (addToList)
                                            {
                                                message = "Changing path name of " + fileName + " in all DIG files";
                                                activity.Add(message);
                                                for (int g = 0; g < listOfPreFaults[k].Count; g++)
                                                {
                                                    // The whole quoted tail of a prefault row is its
                                                    // path, so `…,"C:\in\x.DAT"` becomes
                                                    // `…,"D:\non\x.DAT"`.
                                                    string columns = listOfPreFaults[k][g].Substring(0, listOfPreFaults[k][g].IndexOf('"'));
                                                    string recordPath = listOfPreFaults[k][g].Substring(listOfPreFaults[k][g].IndexOf('"'));
                                                    recordPath = recordPath.Trim();
                                                    recordPath = recordPath.Trim(new char[] { '"' });
                                                    string actualName = recordPath.Substring(recordPath.LastIndexOf('\\') + 1, recordPath.Length - (recordPath.LastIndexOf('\\') + 1));
                                                    recordPath = pathName + "\\" + actualName;
                                                    string assemble = columns + "\"" + recordPath + "\"";
                                                    listOfPreFaults[k][g] = assemble;
                                                    message = "Prefault filename path changed";
                                                    activity.Add(message);
                                                }
                                                for (int g = 0; g < listOfChannels[k].Count; g++)
                                                {
                                                    string combinedColumns = listOfChannels[k][g].Substring(0, listOfChannels[k][g].IndexOf('"'));
                                                    // Channel and fault rows keep whatever follows the
                                                    // closing quote, so `"C:\in\x.DAT",5` becomes
                                                    // `"D:\non\x.DAT",5`.
                                                    string path = listOfChannels[k][g].Substring(listOfChannels[k][g].IndexOf('"') + 1);
                                                    int lastQuote = path.IndexOf('"');
                                                    string recordPath = path.Substring(0, lastQuote);
                                                    string ext = path.Substring(lastQuote, path.Length - lastQuote);
                                                    recordPath = recordPath.Trim();
                                                    recordPath = recordPath.Trim(new char[] { '"' });
                                                    recordPath = recordPath.Substring(recordPath.LastIndexOf('\\') + 1, recordPath.Length - (recordPath.LastIndexOf('\\') + 1));
                                                    recordPath = pathName + "\\" + recordPath;
                                                    string joinPath = combinedColumns + "\"" + recordPath + ext;
                                                    listOfChannels[k][g] = joinPath;
                                                    message = "Health Check filename path changed";
                                                    activity.Add(message);
                                                }
                                                for (int g = 0; g < listOfFaults[k].Count; g++)
                                                {
                                                    string columns = listOfFaults[k][g].Substring(0, listOfFaults[k][g].IndexOf('"'));
                                                    string path = listOfFaults[k][g].Substring(listOfFaults[k][g].IndexOf('"') + 1);
                                                    int lastQuote = path.IndexOf('"');
                                                    string actualName = path.Substring(0, lastQuote);
                                                    string ext = path.Substring(lastQuote, path.Length - lastQuote);
                                                    actualName = actualName.Trim();
                                                    actualName = actualName.Trim(new char[] { '"' });
                                                    actualName = actualName.Substring(actualName.LastIndexOf('\\') + 1, actualName.Length - (actualName.LastIndexOf('\\') + 1));
                                                    actualName = pathName + "\\" + actualName;
                                                    string assemble = columns + "\"" + actualName + ext;
                                                    listOfFaults[k][g] = assemble;
                                                    message = "Fault filename path changed";
                                                    activity.Add(message);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            message = "Copying record to Event folder " + fileName;
                                            activity.Add(message);

                                            // Events are copied into the dated tree. A "" from
                                            // GetArchiveDirectory means nothing is copied, and the
                                            // rows stay as they are.
                                            string eventPath = GetArchiveDirectory(pathName, pathNames[k], isEvent);
                                            if (eventPath.Length > 0) addToList = MoveCOMTRADERecord(pathNames[k], eventPath, true);
                                        }

                                        // Both branches keep the record's rows; only their paths
                                        // differ, having been rewritten above when the record
                                        // moved.
                                        if (!addToList)
                                        {
                                            updatedFaultReport.AddRange(listOfFaults[k]);
                                            updatedPrefaultReport.AddRange(listOfPreFaults[k]);
                                            updatedChannelReport.AddRange(listOfChannels[k]);
                                        }
                                        else
                                        {
                                            updatedFaultReport.AddRange(listOfFaults[k]);
                                            updatedPrefaultReport.AddRange(listOfPreFaults[k]);
                                            updatedChannelReport.AddRange(listOfChannels[k]);
                                        }
                                    }
                                    else
                                    {
                                        updatedFaultReport.AddRange(listOfFaults[k]);
                                        updatedPrefaultReport.AddRange(listOfPreFaults[k]);
                                        updatedChannelReport.AddRange(listOfChannels[k]);
                                    }

                                }
                                else
                                {
                                    //inconcistent line names detected
                                    string exceptionMessage = DateTime.Now.ToString() + "," + "\"" + fileName + "\"" + ",Offshew Detected: line group names not aligned";
                                    // With unaligned line groups nothing moves, and the rows are
                                    // kept.
                                    myException.Add(exceptionMessage);
                                    updatedFaultReport.AddRange(listOfFaults[k]);
                                    updatedPrefaultReport.AddRange(listOfPreFaults[k]);
                                    updatedChannelReport.AddRange(listOfChannels[k]);
                                }

                            }
                            else
                            {
                                message = "Offshew detected at " + fileName + " counts are (Prefault, Fault, Channels)"
                                    + listOfPreFaults[k].Count + ", " + listOfFaults[k].Count + ", " + listOfChannels[k].Count;
                                activity.Add(message);

                                string exceptionMessage = DateTime.Now.ToString() + "," + "\"" + fileName + "\"" + ",Offshew Detected";
                                myException.Add(exceptionMessage);
                            }
                        }
                        catch (Exception exc)
                        {
                            // A failure for one record is logged, its rows are kept as they stand,
                            // and the next record is handled.
                            message = "Error attempting to archive" + pathNames[k] + ",Error Message:" + exc.StackTrace + "\n";
                            activity.Add(message);

                            string fileName = pathNames[k].Substring(pathNames[k].LastIndexOf("\\") + 1, pathNames[k].Length - (pathNames[k].LastIndexOf("\\") + 1));
                            string exceptionMessage = DateTime.Now.ToString() + "," + "\"" + fileName + "\"" + ",CFA Inner Exception " + exc.Message;
                            myException.Add(exceptionMessage);
                            updatedFaultReport.AddRange(listOfFaults[k]);
                            updatedPrefaultReport.AddRange(listOfPreFaults[k]);
                            updatedChannelReport.AddRange(listOfChannels[k]);
                        }
                    }
                }
                else
                {
                    message = "No DIG files found.";
                    activity.Add(message);
                }

            }
            catch (Exception ex)
            {
                message = "Error attempting to archive " + ",Error Message:" + ex.StackTrace + "\n";
                activity.Add(message);

                string exceptionMessage = DateTime.Now.ToString() + "," + "N/A" + ",CFA Inner Exception " + ex.Message;
                myException.Add(exceptionMessage);
            }
            finally
            {
                // The reports are rewritten only when all three were read, each still holds more
                // than its header, and their counts are equal; otherwise the originals are left in
                // place.
                if (tempChannelList.Count > 0 && tempPreFaultList.Count > 0 && tempFaultList.Count > 0)
                {

                    message = "Completed archiving of file list\n";
                    activity.Add(message);

                    if ((updatedFaultReport.Count > 1) && (updatedPrefaultReport.Count > 1) && (updatedChannelReport.Count > 1))
                    {
                        if ((updatedFaultReport.Count == updatedPrefaultReport.Count) && (updatedPrefaultReport.Count == updatedChannelReport.Count))
                        {
                            // WriteAllLines overwrites each report in place.
                            System.IO.File.WriteAllLines(fileName_Fault, updatedFaultReport);
                            System.IO.File.WriteAllLines(fileName_PreFault, updatedPrefaultReport);
                            System.IO.File.WriteAllLines(fileName_Channels, updatedChannelReport);

                        }
                        else
                        {
                            message = "Total line counts do not match for the three reports, CFA will not update the DIG files.";
                            activity.Add(message);
                        }
                    }
                    else
                    {

                        message = "There are no line in the new dig file lists, CFA will not update the DIG files.";
                        activity.Add(message);
                    }

                }

                if (logPath.Length > 0)
                {
                    if (activity.Count > 0)
                    {
                        string dataTime = DateTime.Now.ToString(CultureInfo.InvariantCulture);

                        // Rebuilds the log timestamp as yyMMdd and HHmmss from the invariant
                        // "MM/dd/yyyy HH:mm:ss", whatever the machine's culture. For example
                        // "03/07/2024 13:05:09" gives 240307 and 130509.
                        string[] seperation = dataTime.Split(new Char[] { ' ' });
                        string[] date = seperation[0].Split(new Char[] { '/' });
                        string[] time = seperation[1].Split(new Char[] { ':' });

                        if (seperation.Length == 3)
                        {
                            string units = seperation[2];

                            if (units == "PM")
                            {
                                if (time[0] != "12")
                                {
                                    int addon = int.Parse(time[0]); addon += 12;
                                    time[0] = addon.ToString();
                                }
                            }

                            if (units == "AM")
                            {
                                if (time[0] == "12")
                                {
                                    time[0] = "00";
                                }
                            }
                        }

                        if (date[0].Length == 1) date[0] = "0" + date[0];
                        if (date[1].Length == 1) date[1] = "0" + date[1];
                        if (date[2].Length == 4) date[2] = date[2].Substring(2, 2);
                        if (time[0].Length == 1) time[0] = "0" + time[0];
                        if (time[1].Length == 1) time[1] = "0" + time[1];
                        if (time[2].Length == 1) time[2] = "0" + time[2];

                        string logDate = date[2] + date[0] + date[1];
                        string logTime = time[0] + time[1] + time[2];
                        // The activity log is named from the current time plus fixed fields, for
                        // example "240307,130509,-5t,CFA,MoveWW,MeldeRen.LOG".
                        string logFile = logPath + "\\" + logDate + "," + logTime + ",-5t,CFA,MoveWW,MeldeRen.LOG";
                        System.IO.File.WriteAllLines(logFile, activity);

                        if (myException.Count > 0)
                        {
                            logFile = logPath + "\\" + logDate + "," + logTime + ",-5t,CFA,Exception_Report,MeldeRen.CSV";
                            // The exception CSV gets its header line first, then one row per
                            // entry.
                            string seedValue = "DateTime,Filename,Message\r\n";
                            System.IO.File.WriteAllText(logFile, seedValue);
                            System.IO.File.AppendAllLines(logFile, myException);
                        }
                    }
                }
            }
        }

    }
}
