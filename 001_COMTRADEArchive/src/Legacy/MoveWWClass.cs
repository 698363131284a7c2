/*
 * Walks the top level of one folder, reads each file whose extension is CSV in any letter case,
 * and hands each data row's third and fourth columns, with a qualifier, to
 * ArchiveTools.ArchiveCreator. A row that gets back a non-empty name is appended to a success log,
 * and its fourth-column date is checked against the latest archived date so far. Failures and
 * caught exceptions are appended to ErrorLog.txt in the working folder. After each file's rows,
 * one line is appended to the ini file, joining the first row's first column and the latest
 * archived date. With dateVar 1, the success log goes under a year-month subfolder of the working
 * folder and the ini file is emptied first.
 */
using System;
using System.Linq;

namespace COMTRADEArchive.Legacy
{
    /// <summary>
    /// Holds only static members and keeps nothing between calls, since every path is rebuilt from
    /// the arguments and the working folder on each call.
    /// </summary>
    class MoveWWClass
    {
        
        /// <summary>
        /// Only the top level of directory is scanned. date is read only when dateVar is 1; any
        /// other value leaves the success log in the working folder and appends to iniFile without
        /// clearing it.
        /// </summary>
        public static void MultipleCSVFileReader(string directory, string iniFile, string date, int dateVar)
        { 
            string currentDirectory = System.IO.Directory.GetCurrentDirectory();
            // This is built before the dated subfolder is added below, so errors land in the
            // working folder itself whatever dateVar is.
            string errorFile = currentDirectory + "\\ErrorLog.txt";
            if(dateVar == 1)
            {
                // The date must hold two '/'. A one-digit month is padded with '0', so
                // "1/16/2019" gives the folder "2019-01"; both branches build the same string.
                string[] temp = date.Split('/');
                temp[0] = temp[0].PadLeft(2, '0');
                string tempDate = temp[2] + "-" + temp[0];
                if (temp[0].Length > 2)
                {
                    tempDate = temp[2] + "-" + temp[0];
                }
                currentDirectory += "\\" + tempDate + "\\";
                // Emptying the ini file here means that, after a run with dateVar 1, it holds only
                // lines written by that run.
                System.IO.File.WriteAllText(iniFile, "");
            }
            
            // A missing folder ends the call with nothing logged.
            if (System.IO.Directory.Exists(directory))
            {
                // An exception caught here, such as from listing or reading a file or from writing
                // the ini line, skips the folder's remaining files and is logged once.
                try
                {
                    string[] listFiles = System.IO.Directory.GetFiles(directory);
                    foreach(string listfile in listFiles)
                    {
                        // A file name with no '.' has an empty extension and is passed over.
                        string extension = System.IO.Path.GetExtension(listfile);
                        extension = extension.ToUpper();
                        if (extension == ".CSV")
                        {
                            // A file can vanish between listing and reading; that case is logged
                            // rather than thrown.
                            if (System.IO.File.Exists(listfile))
                            {
                                string[] lines = System.IO.File.ReadAllLines(listfile);
                                // An empty list has no header either, and so no rows.
                                string[] noheaderLines = new string[Math.Max(lines.Length - 1, 0)];
                                for (int i = 0; i < noheaderLines.Length; i++)
                                {
                                    noheaderLines[i] = lines[i + 1];
                                }
                                if (noheaderLines.Length > 0)
                                {
                                    string successFile = currentDirectory + "\\SuccessLog.txt";
                                    string finalDate = "";
                                    foreach (string line in noheaderLines)
                                    {
                                        try
                                        {
                                            string[] lineVals = line.Split(',');
                                            // If the header lacks the word Qualifier, every row is
                                            // archived as Trip; otherwise column 4 is used. For
                                            // example, the row "7,x,a.dat,1/16/2019 10:00,Fault"
                                            // gives ArchiveCreator("a.dat", "1/16/2019 10:00",
                                            // "Fault"), and column 1 is never read.
                                            string qualifier = "Trip";

                                            if (lines.ElementAt(0).Contains("Qualifier"))
                                            {
                                                qualifier = lineVals.ElementAt(4);
                                            }
                                            // A row with fewer than four columns, or fewer than
                                            // five under a Qualifier header, throws on indexing;
                                            // the catch below logs it and the loop moves on to the
                                            // next row.
                                            string filename = ArchiveTools.ArchiveCreator(lineVals[2], lineVals[3], qualifier);
                                            if (filename.Length > 0)
                                            {
                                                // The first row that archived gives the starting
                                                // value, whether or not row 0 did.
                                                if (finalDate.Length == 0)
                                                {
                                                    finalDate = lineVals[3];
                                                }

                                                string writeSuccess = lineVals[0] + "," + lineVals[3] + "\n";
                                                // When dateVar is 1, this log lives in the dated
                                                // subfolder, and each archived row adds its first
                                                // and fourth columns.
                                                System.IO.File.AppendAllText(successFile, writeSuccess);
                                                // The whole date field is compared, as the comma
                                                // split of the row leaves no comma inside it.
                                                try
                                                {
                                                    long rowTime = GetUNIXTime(lineVals[3]);
                                                    long finalTime = GetUNIXTime(finalDate);
                                                    // Only a strictly later date wins, so a tie keeps
                                                    // the earlier row's text. An unparseable row gives 0
                                                    // and never wins, while an unparseable starting
                                                    // value is replaced by any parsed date after 1970.
                                                    if (rowTime > finalTime)
                                                    {
                                                        finalDate = lineVals[3];
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    string er = ex.Message;
                                                    System.IO.File.AppendAllText(errorFile, "Exception: " + er + "\n");
                                                }
                                            }
                                            else
                                            {
                                                string writeFailure = "The file '" + lineVals[2] + "' could not be moved or renamed.\n";
                                                System.IO.File.AppendAllText(errorFile, writeFailure);
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            string s = ex.Message;
                                            string writeEx = "Exception: " + s + "\n";
                                            System.IO.File.AppendAllText(errorFile, writeEx);
                                        }
                                    }
                                    // The first column comes from the first data row even if that
                                    // row failed. If no row archived, finalDate stays empty and
                                    // the line ends in a bare comma, as in "7,".
                                    string iniLine = noheaderLines[0].Split(',')[0] + "," + finalDate + "\n";
                                    System.IO.File.AppendAllText(iniFile, iniLine);
                                }
                            }
                            else
                            {
                                string writeEx = "Could not find input file. Please check input file path-" +
                                    "\n";
                                System.IO.File.AppendAllText(errorFile, writeEx);
                            }
                        }
                    }
                    
                }
                catch(Exception ex)
                {
                    string s = ex.Message;
                    string writeEx = "Exception encountered: " + s + "\n";
                    System.IO.File.AppendAllText(errorFile, writeEx);
                }
            }
        }
        /// <summary>
        /// Seconds from 1970-01-01 with no time-zone adjustment, from a month-first date in the
        /// invariant culture; any text that fails to parse gives 0, so it never counts as later.
        /// </summary>
        static long GetUNIXTime(string filetime)
        {
            DateTime unixOrigin = new DateTime(1970, 1, 1,0, 0, 0, 0);

            long unixNow = 0;
            bool convSuccess = DateTime.TryParse(filetime, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out DateTime dt);
            if (convSuccess)
            {
                // For example, 1/2/1970 gives 86400. Fractions of a second are dropped by the
                // cast, and dates before 1970 give negative counts.
                unixNow = (long)(dt - unixOrigin).TotalSeconds;
            }
            else
            {
                unixNow = 0;
            }
            return unixNow;
        }
    }
}
