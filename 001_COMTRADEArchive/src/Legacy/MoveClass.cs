/*
 * Processes a CSV list file row by row, passing each row's third and fourth columns and a
 * qualifier to ArchiveTools.ArchiveCreator. Rows whose call returns a non-empty name have their
 * first two columns appended to SuccessLog.txt. Failed rows and exceptions go to ErrorLog.txt, and
 * both logs sit in the current working directory. The list file is deleted once every row has been
 * tried.
 */
using System;
using System.Linq;

namespace COMTRADEArchive.Legacy
{
    class MoveClass
    {
        public static void CSVFileReader(string listfile)
        {
            string currentDirectory = System.IO.Directory.GetCurrentDirectory();
            // Both logs are only appended to, never truncated, so entries build up across runs.
            string errorFile = currentDirectory + "\\ErrorLog.txt";
            try
            {
                if (System.IO.File.Exists(listfile))
                {
                    string[] lines = System.IO.File.ReadAllLines(listfile);
                    // Copies every line except the first, which is treated as a header; a file
                    // with only a header gives zero rows.
                    string[] noheaderLines = new string[(lines.Length - 1)];
                    for (int i = 0; i < noheaderLines.Length; i++)
                    {
                        noheaderLines[i] = lines[i + 1];
                    }
                    if (noheaderLines.Length > 0)
                    {
                        string successFile = currentDirectory + "\\SuccessLog.txt";
                        foreach (string line in noheaderLines)
                        {
                            try
                            {
                                string[] lineVals = line.Split(',');
                                string qualifier = "Trip";
                                // The fifth column is read only when the header mentions
                                // Qualifier; a row with fewer than five fields then throws, and
                                // the inner catch logs it.
                                if (lines.ElementAt(0).Contains("Qualifier"))
                                {
                                    qualifier = lineVals.ElementAt(4);
                                }
                                string filename = ArchiveTools.ArchiveCreator(lineVals[2], lineVals[3], qualifier);
                                // An empty returned name counts as the move or rename having
                                // failed.
                                if (filename.Length > 0)
                                {
                                    string writeSuccess = lineVals[0] + "," + lineVals[1] + "\n";
                                    System.IO.File.AppendAllText(successFile, writeSuccess);
                                }
                                else
                                {
                                    string writeFailure = "The file '" + lineVals[2] + "' could not be moved or renamed.\n";
                                    System.IO.File.AppendAllText(errorFile, writeFailure);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Catching per row keeps one bad row from stopping the rows after
                                // it.
                                string s = ex.Message;
                                string writeEx = "Exception: " + s + "\n";
                                System.IO.File.AppendAllText(errorFile, writeEx);
                            }

                        }
                    }
                    // This runs even when rows failed, so those failures survive only in
                    // ErrorLog.txt; a file with only a header is deleted too.
                    System.IO.File.Delete(listfile);
                }
                else
                {
                    string writeEx = "Could not find input file. Please check input file path-\n";
                    System.IO.File.AppendAllText(errorFile, writeEx);
                }
            }
            catch (Exception ex)
            {
                string s = ex.Message;
                // Errors outside the per-row handling, such as failing to read the list file, are
                // logged here and leave the file undeleted.
                string writeEx = "Exception encountered: " + s + "\n";
                System.IO.File.AppendAllText(errorFile, writeEx);
            }
        }
    }
}
