using System;
using System.Collections.Generic;
using System.IO;

namespace COMTRADEArchive
{
    /// <summary>
    /// Contains functionality for reoganizing directories
    /// </summary>
    class MoveClass
    {
        // Clean up procedure for .WWD files. Returns false when the recording is still at its old
        // path, because moving it failed.
        static bool FileCleanUp(string filename, string destination, string errorFile)
        {
            // Any exception from the checks or moves below is caught at the end and appended to
            // the error log, so a failed clean-up never stops the caller's row loop.
            try
            {
                // Stays 0 unless neither the given name nor its ",WWD" variant exists, in which
                // case nothing is moved.
                int wwdFlag = 0;

                // If we are finding a wwd file, we need to perform some checks
                if (!File.Exists(filename))
                {
                    // Create string for extention checker
                    string ext = filename.Substring(filename.LastIndexOf("."));
                    // Find the index of the extention for filenaming operations
                    int extIndex = filename.LastIndexOf(".");
                    // Create a string for filename modifications
                    string baseName = filename.Substring(0, extIndex);
                    // Check if file has been given the wwd marker, which is different from
                    // the marker oscillo gives it
                    baseName += ",WWD";
                    // Add extention again
                    string oscilloWWD = baseName + ext;

                    // Check to see if file exists:
                    if (File.Exists(oscilloWWD))
                    {
                        // Change filenames for move operation
                        filename = oscilloWWD;
                        // Only reached when the ",WWD" source exists, so the destination gets the
                        // same marker and the moved file keeps its name. For "C:\a\x.dat" the
                        // destination becomes "C:\a\x,WWD.dat".
                        ext = destination.Substring(destination.LastIndexOf("."));
                        // Find the index of the extention for filenaming operations
                        extIndex = destination.LastIndexOf(".");
                        // Create a string for filename modifications
                        baseName = destination.Substring(0, extIndex);
                        // Check if file has been given the wwd marker, which is different from
                        // the marker oscillo gives it
                        baseName += ",WWD";
                        // Add extention again
                        destination = baseName + ext;
                    }
                    // If filename with wwd doesn't exist, flag it to skip ahead.
                    else
                    {
                        // Neither name exists, so all moves are skipped and nothing is logged.
                        wwdFlag = 1;
                    }
                }

                // At this point filename and destination both carry the ",WWD" marker or both lack
                // it, so companion files are looked up with matching names.
                if (wwdFlag == 0)
                {
                    // Check and get .CFG file
                    string cfgFilename = ArchiveTools.CheckFileName(filename, ".CFG");
                    // Stays empty when no .CFG is found, and its move is then skipped.
                    string cfgDestFilename = "";
                    // Create new filename strings
                    if (cfgFilename.Length > 0)
                    {
                        // The companion's destination name is built from the recording's
                        // destination, so the companion sits next to the moved recording.
                        cfgDestFilename = ArchiveTools.CreateFileName(destination, ".CFG");
                    }

                    // Check and get .HDR file
                    string hdrFilename = ArchiveTools.CheckFileName(filename, ".HDR");
                    // Stays empty when no .HDR is found, and its move is then skipped.
                    string hdrDestFilename = "";
                    // Create new filename strings
                    if (hdrFilename.Length > 0)
                    {
                        // Built only when a .HDR was found, and used only when that lookup
                        // returned a name.
                        hdrDestFilename = ArchiveTools.CreateFileName(destination, ".HDR");
                    }

                    // Check and get .INF file
                    string infFilename = ArchiveTools.CheckFileName(filename, ".INF");
                    // Stays empty when no .INF is found, and its move is then skipped.
                    string infDestFilename = "";
                    // Create new filename strings
                    if (infFilename.Length > 0)
                    {
                        infDestFilename = ArchiveTools.CreateFileName(destination, ".INF");
                    }

                    // First, check if the old destination file exists already in the
                    // new destination.  This happens when this program is run multiple times.
                    if (File.Exists(destination)) File.Delete(destination);

                    // Move all the files
                    File.Move(filename, destination);
                    // Moved only when the lookup above returned a name, like the others.
                    if (cfgFilename.Length > 0) File.Move(cfgFilename, cfgDestFilename);
                    // Optional companion, moved only when the lookup above returned a name.
                    if (hdrFilename.Length > 0) File.Move(hdrFilename, hdrDestFilename);
                    // Optional companion, moved only when the lookup above returned a name.
                    if (infFilename.Length > 0) File.Move(infFilename, infDestFilename);
                }
            }
            catch (Exception ex)
            {
                // Re-create error message and save to file
                string textError = "Exception encountered:" + ex.Message + "\n";
                // The message carries no filename, so a log entry cannot be traced to a row.
                File.AppendAllText(errorFile, textError);
            }
            return !File.Exists(filename);
        }

        // Path Corrector fixes the destination directory issue
        static string PathCorrector(string filename)
        {
            // Rebuilt segment by segment from the directory part only; the file part is added at
            // the end.
            string newFilename = "";
            // The path must contain a backslash, otherwise the Substring below gets -1 and throws.
            int filenameIndex = filename.LastIndexOf("\\");
            string newPath = filename.Substring(0, filenameIndex);
            // Keeps the leading backslash, so it can be appended straight onto the rebuilt
            // directory.
            string fileNameSubstr = filename.Substring(filename.LastIndexOf("\\"));
            // Split path into its directories
            string[] subPaths = newPath.Split('\\');
            // Only neighbouring duplicates are removed. "A\B\A" is kept as it is, while "A\A\A"
            // shrinks to "A".
            for (int i = 0; i < subPaths.Length; i++)
            {
                // The first segment (the drive or root) is always kept, because it has no segment
                // before it to compare with.
                if (i != 0)
                {
                    // Exact, case-sensitive comparison, so "2020" and "2020 " count as different
                    // segments.
                    if (subPaths[i] != subPaths[i-1])
                    {
                        newFilename = newFilename +"\\"+ subPaths[i];
                    }
                }
                else
                {
                    newFilename = subPaths[i];
                }
                
            }
            // Add file
            newFilename += fileNameSubstr;
            // The return value equals the input when nothing repeats; the caller uses that
            // equality to skip the file move.
            return newFilename;
        }

        /// <summary>
        /// Read csv File and split all fields while making changes
        /// </summary>
        /// <param name="csvFile"></param>
        public static void CSVFileReader(string csvFile)
        {
            // Collects the output rows, which replace the input file only after every row has been
            // processed.
            List<string> fileText = new List<string>();
            // Get current directory, set up error file.
            string workingDirectory = System.IO.Directory.GetCurrentDirectory();
            // The log sits in the working directory and is cleared at the start, so it holds
            // errors from this run only.
            string errorFile = workingDirectory + "\\ErrorLog.txt";

            // Record all errors that do not involve file locations in this log.
            if (File.Exists(errorFile)) File.Delete(errorFile);

            // Read in Lines
            string[] lines = File.ReadAllLines(csvFile);
            // Holds the path returned by ArchiveCreator for the row currently being handled.
            string fileName = "";

            // Create lines to be added to new csv.
            string appendLine = "";

            // Index for priority column
            int priorityIndex = 0;

            // Counter
            int i = 0;

            // Loop through all rows
            foreach (string row in lines)
            {
                // Empty rows are skipped, but the counter still advances, so an empty first line
                // means the real header is treated as a data row.
                if (row.Length > 0)
                {
                    // First row is just column names, do not alter
                    if (i != 0)
                    {
                        // Find the file in the row
                        int firstGap = row.IndexOf('"');
                        // Everything before the quote, ending in a comma. Splitting it leaves an
                        // empty last element, so re-joining restores that trailing comma before
                        // the path is appended.
                        string leadingText = row.Substring(0, firstGap);
                        // Takes everything from the first quote to the end of the row, so any
                        // fields after the path are carried into the path string.
                        string filenameString = row.Substring(row.IndexOf('"'));

                        // Trim and split.
                        string[] leadingFields = leadingText.Split(',');
                        filenameString = filenameString.Trim();
                        // Removes the surrounding quotes only after whitespace is trimmed, since
                        // Trim('"') would stop at a trailing space.
                        filenameString = filenameString.Trim('\"');

                        // Check if we are looking at a file marked as archived, and place in new directory if true.
                        int checkArchive = ArchiveTools.CheckIfFileArchived(filenameString, leadingFields[2]);
                        // If false, we need to archive the file.
                        if (checkArchive == 0)
                        {
                            // Archive Creator returns filename
                             fileName = ArchiveTools.ArchiveCreator(filenameString, leadingFields[2], errorFile);

                            // If we find the file and move it successfully
                            if (File.Exists(fileName))
                            {
                                // Attempt to parse priority variable into integer.
                                string priorityStr = leadingFields[priorityIndex];
                                // Surrounding spaces would make TryParse fail and drop the row
                                // with a log entry.
                                priorityStr = priorityStr.Trim();
                                // Uses the column found in the header; with no header match,
                                // column 0 is parsed.
                                bool parseSuccess = int.TryParse(priorityStr, out int priority);

                                // If we successfully find the priority number
                                if (parseSuccess)
                                {
                                    // Only record files with a non-zero priority, as prescribed by Spec.
                                    if (priority != 0)
                                    {
                                        // Add back everything that they got split on.
                                        for (int j = 0; j < leadingFields.Length; j++)
                                        {
                                            // Re-joins the pre-path fields with commas. Because
                                            // the last element is empty, the line ends with a
                                            // comma ready for the path.
                                            if (j == 0)
                                            {
                                                appendLine = leadingFields[j];
                                            }
                                            else
                                            {
                                                // For fields "1","x","y","" the line becomes
                                                // "1,x,y," before the path is added.
                                                appendLine = appendLine + ',' + leadingFields[j];
                                            }
                                        }
                                        // Remove the ,WWD marker from the recorded filename
                                        if (fileName.Contains(",WWD"))
                                        {
                                            // The extension is taken from the last dot, so the
                                            // marker must come right before it.
                                            string ext = fileName.Substring(fileName.LastIndexOf("."));
                                            // Find the index of the marker for filenaming operations
                                            int markerIndex = fileName.LastIndexOf(",");
                                            // Create a string for filename modifications
                                            string baseName = fileName.Substring(0, markerIndex);

                                            // This changes only the recorded text; the file is not
                                            // renamed.
                                            fileName = baseName + ext;
                                        }

                                        // Send edit back to filename
                                        fileName = "\"" + fileName + "\"";
                                        // The path is quoted again, so commas inside it do not
                                        // split the CSV cell.
                                        appendLine += fileName;
                                        // Rebuild the csv by appending the correct path on the last cell of each row.
                                        fileText.Add(appendLine);
                                    }
                                }
                                else
                                {
                                    // No newline is added and no row is named, so repeated
                                    // failures run together on one log line.
                                    File.AppendAllText(errorFile, "Failed to find priority.");
                                }
                            }
                            else
                            {
                                // If we don't see the file, append the filename text to the new csv as-is.
                                fileText.Add(row);
                            }
                        }
                        // In the case that checkarchive returns a value that isn't 0
                        else
                        {
                            // Fix path issue and send back.
                            string destFile = PathCorrector(filenameString);
                            // Move .WWD files; if the move fails, the row keeps the path the file is at.
                            if (destFile != filenameString && !FileCleanUp(filenameString, destFile, errorFile)) destFile = filenameString;
                            // Attempt to parse priority variable into integer.
                            string priorityStr = leadingFields[priorityIndex];
                            // Surrounding spaces would make TryParse fail and drop the row with a
                            // log entry.
                            priorityStr = priorityStr.Trim();
                            // Same priority rule as the branch above: a zero or unparsable
                            // priority drops the row.
                            bool parseSuccess = int.TryParse(priorityStr, out int priority);

                            // If we successfully find the priority number
                            if (parseSuccess)
                            {
                                // Only record files with a non-zero priority, as prescribed by Spec.
                                if (priority != 0)
                                {
                                    // Add back everything that they got split on.
                                    for (int j = 0; j < leadingFields.Length; j++)
                                    {
                                        // Same re-join as above; the trailing empty field supplies
                                        // the comma before the path.
                                        if (j == 0)
                                        {
                                            appendLine = leadingFields[j];
                                        }
                                        else
                                        {
                                            // The fields are joined in their original order, so
                                            // the column layout is unchanged.
                                            appendLine = appendLine + ',' + leadingFields[j];
                                        }
                                    }

                                    // Place corrected filename back in.
                                    destFile = "\"" + destFile + "\"";
                                    // The corrected path is recorded unless FileCleanUp failed to
                                    // move the file there (destFile was then set back above).
                                    appendLine += destFile;
                                    // Rebuild the csv by appending the correct path on the last cell of each row.
                                    fileText.Add(appendLine);
                                }
                            }
                            else
                            {
                                // No newline is added, so this message runs on into the next log
                                // entry.
                                File.AppendAllText(errorFile, "Failed to find priority.");
                            }
                        }
                    }
                    else
                    {
                        // Copy first row.
                        fileText.Add(row);

                        // Find priority index
                        string[] headerFields = row.Split(',');
                        // If several header cells read PRIORITY, the last one wins.
                        for (int j = 0; j < headerFields.Length; j++)
                        {
                            // The match ignores case and surrounding spaces, so " Priority " is
                            // found.
                            string tempString = headerFields[j].ToUpper();
                            tempString = tempString.Trim();
                            if (tempString == "PRIORITY") priorityIndex = j;
                        }
                    }
                }
                // Counts every line, including empty ones, so only the physical first line is
                // treated as the header.
                i++;
            }

            // The original file is deleted before the new one is written, so a failed write leaves
            // no index at all.
            File.Delete(csvFile);
            // WriteAllLines overwrites on its own, so the content written is the same with or
            // without the delete above.
            File.WriteAllLines(csvFile, fileText);
        }
    }
}
