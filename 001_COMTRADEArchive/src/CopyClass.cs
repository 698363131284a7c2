/*
 * Copies COMTRADE files out of a station folder when the date and time in their names are later
 * than a stored time, and returns the latest such time so the caller can store it for the next
 * run. GetDateTime turns the name's YYMMDD and time fields into "MM/dd/yyyy HH:mm:ss.fff" text.
 * GetUNIXTime turns that text into whole seconds since 1970, and GetFinalTime keeps the latest
 * text seen. Text that GetUNIXTime cannot parse counts as 0.
 */
using System;

namespace COMTRADEArchive
{
    class CopyClass
    {
        /// <summary>
        /// Keeps at most the first three characters after the last '.', so "x.CFG2" gives "CFG",
        /// and a name without '.' gives its own first three characters.
        /// </summary>
        static string GetExtension(string filename)
        {
            int counter = 0;
            string extension = "";
            string shortExtension = "";

            extension = filename.Substring(filename.LastIndexOf(".") + 1);

            foreach (char c in extension.ToCharArray())
            {
                if (counter < 3)
                {
                    shortExtension += c.ToString();
                }
                counter++;
            }
            extension = shortExtension;

            return extension;
        }
        /// <summary>
        /// Unparsable text gives 0, and the cast drops fractional seconds, so "01/01/1970 01:00:00"
        /// gives 3600. No time zone is applied to either value.
        /// </summary>
        static long GetUNIXTime(string filetime)
        {
            DateTime unixOrigin = new DateTime(1970, 1, 1, 0, 0, 0, 0);

            long unixNow = 0;
            bool convSuccess = DateTime.TryParse(filetime, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out DateTime dt);
            if (convSuccess)
            {
                unixNow = (long)(dt - unixOrigin).TotalSeconds;
            }
            else
            {
                unixNow = 0;
            }
            return unixNow;
        }
        /// <summary>
        /// Index 0, the first file listed, always sets the result, and later files replace it only
        /// when strictly later. If the first copied file is not at index 0, finalFileTime is "" and
        /// parses to 0, so any positive time replaces it.
        /// </summary>
        static string GetFinalTime(long filetime, string sfiletime, string finalFileTime, int index)
        {
            long finalFileTimeUNIX = 0;
            if (index == 0)
            {
                finalFileTime = sfiletime;
            }
            else
            {
                finalFileTimeUNIX = GetUNIXTime(finalFileTime);
                if (filetime > finalFileTimeUNIX)
                {
                    finalFileTime = sfiletime;
                }
            }
            return finalFileTime;
        }
        /// <summary>
        /// "190305" with "123456789" gives "03/05/2019 12:34:56.789". A time of six or fewer
        /// characters leaves the date alone, which means midnight. A date that is not six
        /// characters long gives "".
        /// </summary>
        static string GetDateTime(string date, string time)
        {
            string returnTime = "";
            if (date.Length == 6)
            {
                string year = date.Substring(0, 2);
                string month = date.Substring(2, 2);
                string day = date.Substring(4, 2);
                
                int yearint = Int32.Parse(year);
                if (yearint > 70)
                {
                    year = "19" + year;
                }
                else
                {
                    year = "20" + year;
                }
                returnTime = month + "/" + day + "/" + year;
                if (time.Length > 6)
                {
                    string hour = time.Substring(0, 2);
                    string min = time.Substring(2, 2);
                    string sec = time.Substring(4, 2);
                    // Everything after the first six characters becomes the fraction, so "1234561"
                    // gives ".1".
                    string ms = time.Substring(6, time.Length - 6);
                    returnTime = returnTime + " " + hour + ":" + min + ":" + sec + "." + ms;
                }
            }
            return returnTime;
        }
        /// <summary>
        /// Copies CFG/DAT/INF/HDR/CFF recordings whose name time is later than iniFileTime into
        /// destinationDirectory, overwriting, and returns the latest time copied. The month-first
        /// date fields are parsed in the invariant culture, whatever the machine's culture.
        /// </summary>
        public static string CopyFiles(string currentDirectory, string destinationDirectory, string iniFileTime)
        {
            string[] filesInDirectory = System.IO.Directory.GetFiles(currentDirectory);
            string finalFileTime = "";
            int index = 0;
            foreach (string file in filesInDirectory)
            {

                string extension = GetExtension(file);
                extension = extension.ToUpper();
                if ((extension == "CFG") || (extension == "DAT") || (extension == "INF") || (extension == "HDR") || (extension == "CFF"))
                {
                    // Only names with five or more commas are considered, and their first two
                    // fields must be the date and the time.
                    int renameFilesCheck = FileOperations.DetermineRename(System.IO.Path.GetFileName(file));
                    if (renameFilesCheck == 1)
                    {
                        string filename = System.IO.Path.GetFileName(file);
                        int cfgPeriodIndex = filename.LastIndexOf(".");
                        string cfgName = filename.Substring(0, cfgPeriodIndex);
                        string[] fileDetails = cfgName.Split(',');
                        string sfiletime = GetDateTime(fileDetails[0], fileDetails[1]);
                        long filetime = GetUNIXTime(sfiletime);
                        // The stored time is parsed again for each file. If it cannot be parsed it
                        // counts as 0, and every file with a readable time is copied.
                        long iniTime = GetUNIXTime(iniFileTime);
                        // A name whose date field is not six characters gives "" and time 0, which
                        // is never later than the stored time, so such a file is not copied.
                        if (filetime > iniTime)
                        {
                            finalFileTime = GetFinalTime(filetime, sfiletime, finalFileTime, index);
                            string copyDirectory = destinationDirectory + "\\" + filename;
                            // File.Copy without overwrite throws on an existing target, so an
                            // earlier copy is removed first.
                            if (System.IO.File.Exists(copyDirectory))
                                System.IO.File.Delete(copyDirectory);
                            System.IO.File.Copy(file, copyDirectory);
                        }

                    }
                }
                // The index counts every listed file, skipped ones included, which is why
                // GetFinalTime can see a nonzero index on the first copy.
                index++;

            }
            // set the final time to ini file time so that other stations are copied properly
            if (finalFileTime.Length == 0)
                finalFileTime = iniFileTime;
            return finalFileTime;
        }

    }
}
