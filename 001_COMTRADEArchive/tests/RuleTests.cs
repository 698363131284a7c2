/*
 * Unit tests of the helpers behind the modes, called by reflection through Archive.Call and
 * Archive.New on the loaded executable. They run inside the test process, not under the child's
 * day-first culture. Each test pins one rule with small inputs: reading dates from names, matching
 * triggers, checking and creating archive folders, detecting invalid path characters, computing
 * copy times, straightening paths, dating text files, loading and evaluating MoveWW rules, and
 * summing 3I0.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Xunit;
using static COMTRADEArchive.Tests.Archive;

namespace COMTRADEArchive.Tests
{
    /// <summary>The rules that the modes rest on, called in the program's own classes.</summary>
    public class RuleTests
    {
        /// <summary>
        /// The text GetYearOrMonth and GetYearOrMonthTXT return instead of a value when they cannot
        /// read a date.
        /// </summary>
        const string Error = "Cannot extract date or month";

        [Fact]
        public void GetYearOrMonthReadsTheNamesDate()
        {
            // Two-digit years map 71 to 1971 and 70 to 2070; an eight-digit date and index 2 give
            // the error text.
            Assert.Equal("2019", Call("ArchiveTools", "GetYearOrMonth", "191016,022839123,-5,TSOA,R1,TRIP.CFG", 0));
            Assert.Equal("10", Call("ArchiveTools", "GetYearOrMonth", "191016,022839123,-5,TSOA,R1,TRIP.CFG", 1));
            Assert.Equal("1971", Call("ArchiveTools", "GetYearOrMonth", "710101,0,-5,S,R,T.CFG", 0));
            Assert.Equal("2070", Call("ArchiveTools", "GetYearOrMonth", "700101,0,-5,S,R,T.CFG", 0));
            // The same name gives month 03 with -5t in the third field and 07 with -5.
            Assert.Equal("03", Call("ArchiveTools", "GetYearOrMonth", "240703,130509,-5t,PollingServer,IED1,STN1.LOG", 1));
            Assert.Equal("07", Call("ArchiveTools", "GetYearOrMonth", "240703,130509,-5,PollingServer,IED1,STN1.LOG", 1));
            Assert.Equal(Error, Call("ArchiveTools", "GetYearOrMonth", "20191016,0,-5,S,R,T.CFG", 0));
            Assert.Equal(Error, Call("ArchiveTools", "GetYearOrMonth", "191016,0,-5,S,R,T.CFG", 2));
        }

        [Fact]
        public void CheckTriggerMatchesTheStartOfTheChosenField()
        {
            var triggers = new List<string> { "NOTRIG", "TEST" };
            // The last argument chooses which name field is compared with the upper-case triggers;
            // Test1 matches TEST under 0 but not under 1.
            Assert.False((bool)Call("ArchiveTools", "CheckTrigger", "191016,0,-5,S,R1,notrig2.DAT", triggers, 0));
            Assert.True((bool)Call("ArchiveTools", "CheckTrigger", "191016,0,-5,S,R1,XNOTRIG.DAT", triggers, 0));
            Assert.False((bool)Call("ArchiveTools", "CheckTrigger", "191016,0,-5,S,Test1,TRIP.DAT", triggers, 1));
            Assert.True((bool)Call("ArchiveTools", "CheckTrigger", "191016,0,-5,S,Test1,TRIP.DAT", triggers, 0));
        }

        [Fact]
        public void CheckIfFileArchivedComparesTheParentFolderWithTheDate()
        {
            // Gives 1 when the file's parent folder is the yyyy-MM of the given MM/dd/yyyy date, a
            // leading space being allowed, and 0 otherwise.
            Assert.Equal(1, Call("ArchiveTools", "CheckIfFileArchived", "/d\\2019-10\\x.DAT", " 10/16/2019"));
            Assert.Equal(0, Call("ArchiveTools", "CheckIfFileArchived", "/d\\2019-11\\x.DAT", "10/16/2019"));
        }

        [Fact]
        public void ArchiveCreatorMovesTheRecordingOrItsWWDVariant()
        {
            string root = NewFolder(), log = root + "/ErrorLog.txt";
            Recording(root, "A", "DAT", "CFG", "INF");
            Recording(root, "B,WWD", "DAT", "CFG");
            Directory.CreateDirectory(root + "/2019-10");
            // An older A.DAT already in 2019-10 is overwritten, as the content read back shows.
            File.WriteAllText(root + "/2019-10/A.DAT", "old");

            Assert.Equal(root + "\\2019-10\\A.DAT", Call("ArchiveTools", "ArchiveCreator", root + "\\A.DAT", "10/16/2019", log));
            Assert.Equal("DAT", File.ReadAllText(root + "/2019-10/A.DAT"));
            AssertFiles(root + "/2019-10", "A", "CFG", "INF");
            // Asked for B.DAT, it finds B,WWD.DAT, moves it with its CFG and returns the WWD path;
            // a missing C.DAT gives an empty string.
            Assert.Equal(root + "\\2019-11\\B,WWD.DAT", Call("ArchiveTools", "ArchiveCreator", root + "\\B.DAT", "11/01/2019", log));
            AssertFiles(root + "/2019-11", "B,WWD", "DAT", "CFG");
            Assert.Equal("", Call("ArchiveTools", "ArchiveCreator", root + "\\C.DAT", "11/01/2019", log));
            Recording(root, "D", "CFG");
            Assert.Equal(root + "\\2019-10\\D.CFG", Call("ArchiveTools", "ArchiveCreator", root + "\\D.CFG", "10/16/2019", log));
            AssertFiles(root + "/2019-10", "D", "CFG");
            // None of these cases writes the log file passed as the third argument.
            Assert.False(File.Exists(log));
        }

        [Fact]
        public void FilePathHasInvalidCharsLogsEachOffendingCharacter()
        {
            string log = NewFolder() + "/ErrorLog.txt";
            // The backslash does not count as invalid here, and nothing is logged.
            Assert.False((bool)Call("BaseClass", "FilePathHasInvalidChars", "/out\\dir", log));
            Assert.False(File.Exists(log));
            Assert.True((bool)Call("BaseClass", "FilePathHasInvalidChars", "/out\0di\0r", log));
            // Each NUL found is listed, separated by commas, after a header line, with CRLF line
            // ends.
            Assert.Equal("Invalid characters found in output directory name. These characters are listed below: \r\n\0,\0\r\n", File.ReadAllText(log));
        }

        [Fact]
        public void CopyReadsNameDatesAndKeepsTheNewestTime()
        {
            // yymmdd and hhmmssfff become MM/dd/yyyy HH:mm:ss.fff; a six-digit time gives the date
            // alone, and an eight-digit date gives an empty string.
            Assert.Equal("10/16/2019 02:28:39.123", Call("CopyClass", "GetDateTime", "191016", "022839123"));
            Assert.Equal("10/16/1999", Call("CopyClass", "GetDateTime", "991016", "022839"));
            Assert.Equal("", Call("CopyClass", "GetDateTime", "20191016", "022839123"));
            string older = "10/16/2019 02:28:39.000", newer = "11/01/2019 10:10:10.000";
            long olderSeconds = (long)Call("CopyClass", "GetUNIXTime", older), newerSeconds = (long)Call("CopyClass", "GetUNIXTime", newer);
            // GetFinalTime takes seconds, two times and a count: with 0 the first time comes back,
            // and with 3 the newer of the two, whichever is passed first.
            Assert.Equal(older, Call("CopyClass", "GetFinalTime", olderSeconds, older, newer, 0));
            Assert.Equal(newer, Call("CopyClass", "GetFinalTime", newerSeconds, newer, older, 3));
            Assert.Equal(newer, Call("CopyClass", "GetFinalTime", olderSeconds, older, newer, 3));
            // Text that is not a date gives 0 seconds.
            Assert.Equal(0L, Call("CopyClass", "GetUNIXTime", "not a date"));
        }

        [Fact]
        public void PathCorrectorDropsNeighbouringRepeatedFolders()
        {
            // Neighbouring repeats collapse to one folder; A\B\A stays because its repeats are not
            // neighbours.
            Assert.Equal("/d\\2019-10\\x.DAT", Call("MoveClass", "PathCorrector", "/d\\2019-10\\2019-10\\2019-10\\x.DAT"));
            Assert.Equal("/d\\A\\B\\A\\x.DAT", Call("MoveClass", "PathCorrector", "/d\\A\\B\\A\\x.DAT"));
        }

        [Fact]
        public void MoveCNReadsDatedTextNamesAndRenamesHISFiles()
        {
            // The yyyyMMdd date may be any underscore-separated part, even the last one before
            // .txt; month 13 and year 1970 give the error text.
            Assert.Equal("2021", Call("MoveCN", "GetYearOrMonthTXT", "STN_20210317_REPORT.txt", 0));
            Assert.Equal("03", Call("MoveCN", "GetYearOrMonthTXT", "STN_X_20210317_REPORT.txt", 1));
            Assert.Equal("2021", Call("MoveCN", "GetYearOrMonthTXT", "STN_20210317.txt", 0));
            Assert.Equal(Error, Call("MoveCN", "GetYearOrMonthTXT", "STN_20211317_REPORT.txt", 0));
            Assert.Equal(Error, Call("MoveCN", "GetYearOrMonthTXT", "STN_19700317_REPORT.txt", 0));
            // HIS after the date, in any case, turns .txt into .DIG; a name that starts with HIS
            // gives an empty string.
            Assert.Equal("/o\\STN_20210317_his.DIG", Call("MoveCN", "ChangeExtension", "/o\\STN_20210317_his.txt"));
            Assert.Equal("", Call("MoveCN", "ChangeExtension", "/o\\HIS_20210317_REPORT.txt"));
        }

        /// <summary>
        /// Builds a Commands rule: its constructor may be non-public, and its four public string
        /// fields are set by name.
        /// </summary>
        static object Rule(string fileType, string column, string command, string number)
        {
            object rule = New("Commands");
            foreach (var (field, value) in new[] { ("fileType", fileType), ("columnName", column), ("command", command), ("number", number) })
                rule.GetType().GetField(field).SetValue(rule, value);
            return rule;
        }

        [Fact]
        public void MoveWWReadsRulesAndAppliesThem()
        {
            string root = NewFolder(), previous = Directory.GetCurrentDirectory();
            File.WriteAllLines(root + "/DME_Commands.INI", new[] {
                "FAULT,3I0,GT,1000", "FAULT,3I0,GT,1000", "OTHER,3I0,GT,1", "PREFAULT,A,GT,1", "CHANNEL,C11,LT", "CHANNEL,C11|C2,GT|LTE,0|5" });
            // GetCommands reads DME_Commands.INI from the current directory, so the directory is
            // switched for the call and restored in finally, even on failure; this state is
            // process-wide.
            Directory.SetCurrentDirectory(root);
            try
            {
                var rules = (IList)Call("MoveWWClass", "GetCommands");
                // Only two of the six lines become rules, and the second is the one with
                // '|'-separated columns, operators and numbers.
                Assert.Equal(2, rules.Count);
                Assert.Equal("C11|C2", rules[1].GetType().GetField("columnName").GetValue(rules[1]));
            }
            finally { Directory.SetCurrentDirectory(previous); }

            // ReadCommand gives 1 for a matching FAULT rule, 2 for a matching CHANNEL or PREFAULT
            // rule and 0 when the rule does not match, comparing the cell at the given index with
            // the rule's number.
            var row = new List<string> { "1500.5", "7", " Normal ", "Fault", "" };
            Assert.Equal(1, Call("MoveWWClass", "ReadCommand", row, 0, Rule("FAULT", "x", "GT", "1500")));
            Assert.Equal(0, Call("MoveWWClass", "ReadCommand", row, 0, Rule("FAULT", "x", "GTE", "1500")));
            Assert.Equal(2, Call("MoveWWClass", "ReadCommand", row, 1, Rule("CHANNEL", "x", "LTE", "7")));
            Assert.Equal(0, Call("MoveWWClass", "ReadCommand", row, 1, Rule("CHANNEL", "x", "LT", "7")));
            // ABNORMAL matches a value other than Normal, and spaces around Normal are ignored.
            Assert.Equal(0, Call("MoveWWClass", "ReadCommand", row, 2, Rule("PREFAULT", "x", "ABNORMAL", "0")));
            Assert.Equal(2, Call("MoveWWClass", "ReadCommand", row, 3, Rule("PREFAULT", "x", "ABNORMAL", "0")));
            // LENGTH on an empty cell does not match.
            Assert.Equal(0, Call("MoveWWClass", "ReadCommand", row, 4, Rule("FAULT", "x", "LENGTH", "0")));
        }

        [Fact]
        public void Calculate3I0SumsTheThreePhasors()
        {
            string[] fields = new string[56];
            // Magnitude and angle in degrees sit in pairs at 48/49, 51/52 and 54/55. The set
            // 100∠0, 100∠120, 100∠-120 cancels, and spaces around a number are accepted.
            fields[48] = "100"; fields[49] = "0"; fields[51] = " 100 "; fields[52] = "120"; fields[54] = "100"; fields[55] = "-120";
            // Wrapping in object[] makes the string[] one argument instead of letting it stand as
            // the params array.
            var balanced = (Tuple<double, double>)Call("MoveWWClass", "Calculate3I0", new object[] { fields });
            Assert.True(balanced.Item1 < 1e-9);
            // With 100∠0 and two 100∠90 phasors the sum is 100 + 200j: magnitude 100√5 ≈ 223.61
            // and angle atan2(200, 100) ≈ 63.43°.
            fields[52] = fields[55] = "90";
            var summed = (Tuple<double, double>)Call("MoveWWClass", "Calculate3I0", new object[] { fields });
            Assert.Equal(100 * Math.Sqrt(5), summed.Item1, 6);
            Assert.Equal(Math.Atan2(2, 1) * 180 / Math.PI, summed.Item2, 6);
        }
    }
}
