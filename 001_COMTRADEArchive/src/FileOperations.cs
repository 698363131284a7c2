/*
 * Treats a file name as a structured recording name when it contains five or more commas,
 * returning 1 for such names and 0 otherwise; the archivers use this to choose which files to
 * handle.
 */
using System;
using System.Linq;

namespace COMTRADEArchive
{
    class FileOperations
    {
        public static int DetermineRename(string filename)
        {
            int returnValue = 0;
            int countCommas = filename.Count(x => x == ',');
            if (countCommas >= 5)
            {
                returnValue = 1;
            }
            else
            {
                returnValue = 0;
            }
            return returnValue;
        }
    }
}
