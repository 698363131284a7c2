/*
 * Parses comma-separated recording names and moves COMTRADE recordings together with their
 * companion files. In the names used here, field 0 is a six-digit YYMMDD date and field 3 is a
 * station name, while the last or second-to-last field is compared against trigger prefixes.
 * CheckFileName and CreateFileName swap a path's extension. ArchiveCreator uses them to find the
 * .CFG, .HDR and .INF files beside a recording and moves them with it into a "year-month" folder
 * beside it, named from a month/day/year date. CheckIfFileArchived builds the same folder name and
 * compares it with the file's current parent folder.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace COMTRADEArchive
{
    class ArchiveTools
    {

        /// <summary>
        /// Returns the fourth comma-separated field cut to 16 characters, or the fixed message when
        /// that field is empty. For example "a,b,c,ABCDEFGHIJKLMNOPQR,d" gives "ABCDEFGHIJKLMNOP".
        /// A name with fewer than three commas makes fields[3] throw IndexOutOfRangeException.
        /// </summary>
        public static string GetStationName(string filename)
        {
            string returnStatement = "Cannot extract station name from filename.";
            string[] fields = filename.Split(',');

            if (fields[3].Length > 0)
            {
                string stationName = fields[3];

                // Station names longer than 16 characters are cut, so two stations that share
                // their first 16 characters end up in the same folder.
                if (stationName.Length > 16)
                {
                    stationName = stationName.Substring(0, 16);
                }

                return stationName;
            }

            return returnStatement;
        }

        /// <summary>
        /// Replaces the text after the last '.' with the given extension and returns that path if
        /// the file exists. Otherwise it tries the lower-case extension, and it returns "" when
        /// neither exists. For example "D:\in\x.DAT" with ".CFG" tries "D:\in\x.CFG" and then
        /// "D:\in\x.cfg". A path without '.' makes Substring(0, -1) throw.
        /// </summary>
        public static string CheckFileName(string newfilename, string extension)
        {
            string finalFileName = newfilename;
            int index = finalFileName.LastIndexOf(".");
            finalFileName = finalFileName.Substring(0, index);
            finalFileName += extension;
            if (!System.IO.File.Exists(finalFileName))
            {
                extension = extension.ToLower();
                // finalFileName now ends in the upper-case extension, so cutting at its last '.'
                // again removes exactly that extension before the lower-case one is added.
                index = finalFileName.LastIndexOf(".");
                finalFileName = finalFileName.Substring(0, index);
                finalFileName += extension;
                if (!System.IO.File.Exists(finalFileName))
                {
                    finalFileName = "";
                }
            }
            return finalFileName;
        }
        /// <summary>
        /// Performs the same extension swap as CheckFileName but with no existence check, and is
        /// used to name a companion's destination. The extension is added exactly as given, so
        /// ".CFG" yields an upper-case name even when the source file had a lower-case one.
        /// </summary>
        public static string CreateFileName(string newfilename, string extension)
        {
            string finalFileName = newfilename;
            int index = finalFileName.LastIndexOf(".");
            finalFileName = finalFileName.Substring(0, index);
            finalFileName += extension;

            return finalFileName;
        }
        /// <summary>
        /// Returns 1 when the file's parent folder is named "year-month" from a month/day/year
        /// date, and 0 otherwise. For "D:\arc\2019-10\x.DAT" and "10/16/2019", temp is
        /// {"10","16","2019"} and tempDate is "2019-10", which matches the parent, so the result is
        /// 1. A date with fewer than two '/' makes temp[2] throw.
        /// </summary>
        public static int CheckIfFileArchived(string filename, string date)
        {
            int check = 0;
            int presentDirIndex = filename.LastIndexOf("\\");
            string presentDir = filename.Substring(0, presentDirIndex);
            int presentDirLastIndex = presentDir.LastIndexOf("\\");
            string presentDirShort = presentDir.Substring(presentDirLastIndex + 1);
            string[] temp = date.Split('/');
            // Trimming lets a raw field such as " 10/16/2019" still give the month "10".
            temp[0] = temp[0].Trim();
            string tempDate = temp[2] + "-" + temp[0];
            if(tempDate == presentDirShort)
            {
                check = 1;
            }
            return check;
        }
        /// <summary>
        /// Returns the four-digit year (switchvar 0) or the two-digit month (switchvar 1) from a
        /// six-character field 0; otherwise it returns the fixed message, which callers compare
        /// against. Two-digit years above 70 get "19" and the rest get "20", so "190305" gives
        /// "2019" and "03", while "700101" gives "2070". A non-numeric year makes Int32.Parse
        /// throw, and any other switchvar returns the message.
        /// </summary>
        public static string GetYearOrMonth(string filename, int switchvar)
        {
            string returnStatement = "Cannot extract date or month";
            string[] fields = filename.Split(',');
            // The extension, meaning everything after the last '.', is used only to give LOG files
            // the special month rule below.
            string extension = filename.Substring(filename.LastIndexOf('.') + 1);
            extension = extension.ToUpper();
            if (fields.Length > 0)
            {
                if (fields[0].Length == 6)
                {
                    string year = fields[0].Substring(0, 2);
                    string month = "";
                    // For a LOG name whose third field contains a lower-case 't', the month comes
                    // from characters 4-5 of field 0 instead of 2-3, so "190305,120000,-5t,…"
                    // gives "05". fields[2] is read only for LOG files, so only a LOG name with
                    // fewer than two commas throws here.
                    if ((extension == "LOG") && (fields[2].Contains('t')))
                    {
                        month = fields[0].Substring(4, 2);
                    }
                    else
                    {
                        month = fields[0].Substring(2, 2);
                    }
                    int yearint = Int32.Parse(year);
                    if (yearint > 70)
                    {
                        year = "19" + year;
                    }
                    else
                    {
                        year = "20" + year;
                    }

                    if (switchvar == 0)
                    {
                        return year;
                    }
                    else if (switchvar == 1)
                    {
                        return month;
                    }
                }
            }
            return returnStatement;
        }
        /// <summary>
        /// Returns false when the last field (fieldFromEnd 0) or second-to-last field
        /// (fieldFromEnd 1), in upper case, begins with any trigger. Triggers must already be upper
        /// case. Any other fieldFromEnd compares an empty string, so it stays true.
        /// </summary>
        public static bool CheckTrigger(string filenameNoDirectory, List<string> triggers, int fieldFromEnd)
        {
            bool flag = true;
            // The extension is cut first so the last field carries no ".DAT"-style suffix. A name
            // without '.' makes Substring(0, -1) throw.
            filenameNoDirectory = filenameNoDirectory.Substring(0, filenameNoDirectory.LastIndexOf('.'));
            string[] dirSplit = filenameNoDirectory.Split(',');
            if (dirSplit.Length > 0)
            {
                string substr = "";
                
                if (fieldFromEnd == 0)
                {
                    substr = dirSplit[dirSplit.Length - 1].ToUpper();
                }
                if(fieldFromEnd == 1)
                {
                    // With fieldFromEnd 1, a name with no comma gives index -1 and throws. The
                    // callers in MoveCD pass only names that DetermineRename accepted, and those
                    // have at least six fields.
                    substr = dirSplit[dirSplit.Length - 2].ToUpper();
                }


                foreach (string trig in triggers)
                {
                    // A trigger matches as a prefix of the field, so "TR" matches the field
                    // "TRIPA", while "TRIPAB" cannot because it is longer than the field. Once any
                    // trigger matches, flag stays false.
                    if (substr.Length >= trig.Length)
                    {
                        string subTrigger = substr.Substring(0, trig.Length);
                        if (subTrigger == trig)
                        {
                            flag = false;
                        }
                    }
                }
            }
            return flag;
        }

        /// <summary>
        /// Moves a recording and its companions into a "year-month" folder beside it and returns
        /// the destination path. If the path is missing, the same name with ",WWD" before the
        /// extension is tried, so "D:\in\a,b.DAT" becomes "D:\in\a,b,WWD.DAT". If neither exists,
        /// "" is returned and nothing moves. Exceptions are appended to errorFile instead of being
        /// thrown, and the caller checks the result with File.Exists.
        /// </summary>
        public static string ArchiveCreator(string filename, string fileDate, string errorFile)
        {
            string returnMessage = "";
            if (!System.IO.File.Exists(filename))
            {
                string extension = filename.Substring(filename.LastIndexOf("."));
                int filenameIndex = filename.LastIndexOf('.');
                string finalFileNameCFG = filename.Substring(0, filenameIndex);
                finalFileNameCFG += ",WWD";
                string finalFilename = finalFileNameCFG + extension;
                if (System.IO.File.Exists(finalFilename))
                {
                    filename = finalFilename;
                }
                else
                {
                    filename = "";
                }
            }
            if (filename.Length > 0)
            {
                // Until the date is parsed this holds only the file name, and that is what gets
                // returned if the date split below throws.
                returnMessage = filename.Substring((filename.LastIndexOf('\\') + 1));
                try
                {

                    //10/16/2019 02:28:39: the folder takes the year without the time.
                    string[] temp = fileDate.Split('/');
                    temp[0] = temp[0].Trim();
                    // Only the date before the space is kept: "10/16/2019 02:28:39" splits into
                    // {"10","16","2019 02:28:39"}, which gives "2019-10".
                    string tempDate = temp[2].Split(' ')[0] + "-" + temp[0];


                    int directoryIndex = filename.LastIndexOf("\\");
                    string directory = filename.Substring(0, directoryIndex);
                    // The dated folder is a sibling of the file, for example "D:\in\2019-10", not
                    // a folder under a separate archive root.
                    tempDate = directory + "\\" + tempDate;
                    returnMessage = tempDate + "\\" + returnMessage;

                    //Check for successful(*.cfg), header(*.hdr) and information files(*.inf). Create valied names
                    string reqFilename = CheckFileName(filename, ".CFG");
                    string reqFilenameFin = "";
                    if (reqFilename.Length > 0)
                    {
                        // Destination names are derived from returnMessage, so companions take the
                        // moved file's base name, including any ",WWD" marker.
                        reqFilenameFin = CreateFileName(returnMessage, ".CFG");
                    }


                    string headerFilename = CheckFileName(filename, ".HDR");
                    string headerFilenameFin = "";
                    if (headerFilename.Length > 0)
                    {
                        headerFilenameFin = CreateFileName(returnMessage, ".HDR");
                    }

                    string infoFilename = CheckFileName(filename, ".INF");
                    string infoFilenameFin = "";
                    if (infoFilename.Length > 0)
                    {
                        infoFilenameFin = CreateFileName(returnMessage, ".INF");
                    }

                    // directory existance checks
                    if (System.IO.Directory.Exists(tempDate))
                    {
                        // File.Move throws when its target exists, so a file already at the
                        // destination is deleted first and then replaced.
                        if (!System.IO.File.Exists(returnMessage))
                        {
                            System.IO.File.Move(filename, returnMessage);
                        }
                        else
                        {
                            System.IO.File.Delete(returnMessage);
                            System.IO.File.Move(filename, returnMessage);
                        }
                        // The CFG is moved only if it is still there: not when this method was given
                        // the CFG itself, which was moved just above, nor when none was found.
                        if (System.IO.File.Exists(reqFilename))
                        {
                            if (!System.IO.File.Exists(reqFilenameFin))
                            {
                                System.IO.File.Move(reqFilename, reqFilenameFin);
                            }
                            else
                            {
                                System.IO.File.Delete(reqFilenameFin);
                                System.IO.File.Move(reqFilename, reqFilenameFin);
                            }
                        }
                        if (headerFilename.Length > 0)
                        {
                            if (!System.IO.File.Exists(headerFilenameFin))
                            {
                                System.IO.File.Move(headerFilename, headerFilenameFin);
                            }
                            else
                            {
                                System.IO.File.Delete(headerFilenameFin);
                                System.IO.File.Move(headerFilename, headerFilenameFin);
                            }
                        }
                        if (infoFilename.Length > 0)
                        {
                            if (!System.IO.File.Exists(infoFilenameFin))
                            {
                                System.IO.File.Move(infoFilename, infoFilenameFin);
                            }
                            else
                            {
                                System.IO.File.Delete(infoFilenameFin);
                                System.IO.File.Move(infoFilename, infoFilenameFin);
                            }
                        }
                    }
                    else
                    {
                        // A folder that has just been created holds nothing, so the moves here
                        // skip the delete-before-move used in the branch above.
                        System.IO.Directory.CreateDirectory(tempDate);
                        System.IO.File.Move(filename, returnMessage);
                        // Companions follow only when the main file is confirmed at its
                        // destination; otherwise the failure is logged and they stay where they
                        // are.
                        if (System.IO.File.Exists(returnMessage))
                        {
                            if (System.IO.File.Exists(reqFilename)) System.IO.File.Move(reqFilename, reqFilenameFin);
                            if (headerFilename.Length > 0) System.IO.File.Move(headerFilename, headerFilenameFin);
                            if (infoFilename.Length > 0) System.IO.File.Move(infoFilename, infoFilenameFin);
                        }
                        else
                        {
                            string s = "Failed to move " + returnMessage + "\n";
                            System.IO.File.AppendAllText(errorFile, s);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure, such as a date with fewer than two '/' or a locked file, is
                    // logged here, and the partly built returnMessage is still returned.
                    string ms = "Exception encountered:" + ex.Message + "\n";
                    System.IO.File.AppendAllText(errorFile, ms);
                }
            }
            return returnMessage;
        }
    }
}
