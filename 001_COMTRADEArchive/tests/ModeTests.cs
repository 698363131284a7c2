/*
 * End-to-end tests of the program's modes. Each test builds input folders and control files in a
 * new working folder and runs the executable through Archive.Run with a mode name and paths. It
 * then checks where the files ended up and how lists, reports, stored times and logs were
 * rewritten. Recording names are comma-separated, with a yymmdd date first and the station name
 * fourth, and the expected folders are built from those two fields.
 */
using System.IO;
using System.Linq;
using Xunit;
using static COMTRADEArchive.Tests.Archive;

namespace COMTRADEArchive.Tests
{
    /// <summary>One test a mode: the program is started as the README says and the files it leaves are read.</summary>
    public class ModeTests
    {
        /// <summary>
        /// A dates to 2019-10 and B and C to 2019-11, under the stations TSOA and TSOB.
        /// </summary>
        const string A = "191016,022839123,-5,TSOA,RELAY1,TRIP";
        const string B = "191101,101010000,-5,TSOB,RELAY2,TRIP";
        const string C = "191102,101010000,-5,TSOB,RELAY3,TRIP";

        [Fact]
        public void MoveArchivesListedRecordingsAndRewritesTheList()
        {
            // twice is a year-month folder nested inside itself, so the test checks that paths
            // already archived once are straightened rather than nested deeper.
            string root = NewFolder(), data = root + "/data", twice = data + "/2019-12/2019-12";
            const string D = "191205,000000000,-5,TSOC,R4,TRIP", F = "191206,000000000,-5,TSOC,R5,TRIP", G = "191207,000000000,-5,TSOC,R6,TRIP";
            Recording(data, A, "DAT", "CFG", "HDR", "INF");
            Recording(data, B, "DAT", "HDR");
            Recording(data, C, "DAT", "CFG");
            Recording(twice, D, "DAT", "CFG", "HDR");
            Recording(twice, F, "DAT", "INF");
            Recording(twice, G, "DAT", "CFG");
            // G cannot be moved down a folder: a folder stands in its place.
            Directory.CreateDirectory($"{data}/2019-12/{G}.DAT");
            // List paths use '\' as the program expects, and the DATE column is month-first even
            // though the program runs day-first; C's row has priority 0 and must vanish from the
            // rewritten list.
            File.WriteAllLines(root + "/LIST.csv", new[] {
                "STATION,PRIORITY,DATE,FILE",
                $"TSOA,1,10/16/2019,\"{data}\\{A}.DAT\"",
                $"TSOB,2,11/01/2019,\"{data}\\{B}.DAT\"",
                $"TSOB,0,11/02/2019,\"{data}\\{C}.DAT\"",
                $"TSOC,1,12/05/2019,\"{data}\\2019-12\\2019-12\\{D}.DAT\"",
                $"TSOC,1,12/06/2019,\"{data}\\2019-12\\2019-12\\{F}.DAT\"",
                $"TSOC,1,12/07/2019,\"{data}\\2019-12\\2019-12\\{G}.DAT\"" });

            // LIST.csv is a relative path and resolves against root, the working folder.
            Run(root, "Move", "LIST.csv");

            // Every companion file present follows its .DAT into the year-month folder named by
            // the DATE column, whatever set of companions the recording has.
            AssertFiles(data + "/2019-10", A, "DAT", "CFG", "HDR", "INF");
            AssertFiles(data + "/2019-11", B, "DAT", "HDR");
            AssertFiles(data + "/2019-12", D, "DAT", "CFG", "HDR");
            AssertFiles(data + "/2019-12", F, "DAT", "INF");
            AssertFiles(twice, G, "DAT");
            // Exactly two files remain in the doubled folder, G's .DAT among them.
            Assert.Equal(2, Directory.GetFiles(twice).Length);
            // Moved rows carry their new folder, the unmovable G row keeps its old path, and C's
            // priority-0 row is gone.
            Assert.Equal(new[] {
                "STATION,PRIORITY,DATE,FILE",
                $"TSOA,1,10/16/2019,\"{data}\\2019-10\\{A}.DAT\"",
                $"TSOB,2,11/01/2019,\"{data}\\2019-11\\{B}.DAT\"",
                $"TSOC,1,12/05/2019,\"{data}\\2019-12\\{D}.DAT\"",
                $"TSOC,1,12/06/2019,\"{data}\\2019-12\\{F}.DAT\"",
                $"TSOC,1,12/07/2019,\"{data}\\2019-12\\2019-12\\{G}.DAT\"" }, File.ReadAllLines(root + "/LIST.csv"));
        }

        [Fact]
        public void MoveWWMovesNonEventsAndCopiesEvents()
        {
            string root = NewFolder(), input = root + "/in", data = root + "/data";
            string nonEvent = root + "/nonevent", events = root + "/event", logs = root + "/logs";
            Directory.CreateDirectory(input); Directory.CreateDirectory(nonEvent); Directory.CreateDirectory(logs);
            // The fault header is Station, LineGroup, F2 to F55 and Filename: 57 columns, matching
            // the 56 fields written per row plus the quoted path.
            var fault = new[] { string.Join(",", new[] { "Station", "LineGroup" }.Concat(Enumerable.Range(2, 54).Select(i => "F" + i))) + ",Filename" }.ToList();
            var prefault = new[] { "Station,LineGroup,F2,F3,PhaseA,PhaseB,Filename" }.ToList();
            var channels = new[] { "Station,LineGroup,C2,C3,C4,C5,C6,C7,C8,C9,C10,C11,Filename" }.ToList();
            // A: 3I0 of 1500, a system event; B: 3I0 of 900.75, no event; C: 1500 with a channel in use, an equipment event;
            // D: no event, with no .CFG; P: an event whose name is no COMNAME; E: no event, but its channel rows name other line groups.
            const string D = "191103,101010000,-5,TSOB,RELAY4,TRIP", E = "191104,101010000,-5,TSOB,RELAY5,TRIP";
            string P = "REC" + System.Guid.NewGuid().ToString("N");
            // Each tuple is the name, the current per phase, the C11 channel value and the
            // companion extension written next to .DAT and .HDR.
            var records = new[] { (A, "500", "0", "CFG"), (B, "300.25", "0", "CFG"), (C, "500", "3", "CFG"), (D, "10", "0", "INF"), (P, "500", "0", "CFG"), (E, "10", "0", "CFG") };
            // The rows of one record are not next to each other: each line group lists every record.
            foreach (string group in new[] { "L1", "L2" })
                foreach (var (name, amps, channel, companion) in records)
                {
                    // Written once per line group; the second write replaces the same files.
                    Recording(data, name, "DAT", companion, "HDR");
                    string path = $",\"{data}\\{name}.DAT\"";
                    string[] f = Enumerable.Repeat("0", 56).ToArray();
                    // Fields 48, 51 and 54 are the phase magnitudes, and their angle fields stay
                    // 0, so the phasors add in line: 3 × 500 = 1500 for A, C and P, 3 × 300.25 =
                    // 900.75 for B, and 3 × 10 = 30 for D and E.
                    f[0] = "STN"; f[1] = group; f[48] = f[51] = f[54] = amps;
                    fault.Add(string.Join(",", f) + path);
                    prefault.Add($"STN,{group},a,b,Normal,Normal" + path);
                    // E's line group becomes XL1 or XL2 in the channel report only, so its channel
                    // rows do not share its fault rows' groups.
                    channels.Add($"STN,{(name == E ? "X" : "")}{group},0,0,0,0,0,0,0,0,0,{channel}" + path);
                }
            File.WriteAllLines(input + "/DME_FAULT_REPORT.DIG", fault);
            File.WriteAllLines(input + "/DME_PREFAULT_REPORT.DIG", prefault);
            File.WriteAllLines(input + "/DME_CHANNELS_REPORT.DIG", channels);
            // The rule file is taken from the build output, so the events depend on the rules
            // shipped with the program.
            File.Copy(Path.Combine(Path.GetDirectoryName(Exe), "DME_Commands.INI"), root + "/DME_Commands.INI");
            // CA_Logs.txt points the program's log folder at logs.
            File.WriteAllText(root + "/CA_Logs.txt", "LOG=" + logs);

            Run(root, "MoveWW", input, nonEvent, events);

            // Non-events move with their .HDR and whichever companion they have.
            AssertFiles(nonEvent, B, "DAT", "CFG", "HDR");
            AssertFiles(nonEvent, D, "DAT", "INF", "HDR");
            Assert.False(File.Exists($"{data}/{B}.DAT"));
            // Events are copied under year, station, year-month and event kind, and the originals
            // stay in data.
            AssertFiles(events + "/DME_Events/2019/TSOA/2019-10/System Event", A, "DAT", "CFG", "HDR");
            AssertFiles(events + "/DME_Events/2019/TSOB/2019-11/Equipment Event", C, "DAT", "CFG", "HDR");
            AssertFiles(data, A, "DAT", "CFG", "HDR");
            AssertFiles(data, P, "DAT", "CFG", "HDR");
            // P's files stay in data, and nothing lands at the root of the file system under its
            // name.
            Assert.False(File.Exists($"/{P}.DAT"));
            AssertFiles(data, E, "DAT", "CFG", "HDR");
            foreach (string report in Directory.GetFiles(input))
            {
                string[] rows = File.ReadAllLines(report);
                // A header plus 12 rows means no row is dropped. Each kept record still has one
                // row per line group, and moved records point into nonEvent.
                Assert.Equal(13, rows.Length);
                foreach (string kept in new[] { $"{nonEvent}\\{B}", $"{nonEvent}\\{D}", $"{data}\\{A}", $"{data}\\{P}", $"{data}\\{E}" })
                    Assert.Equal(2, rows.Count(r => r.EndsWith($"\"{kept}.DAT\"")));
            }
            // The log file name holds the mode between commas, and exactly one such file is
            // expected.
            Assert.Contains("Copying record to Event folder " + A + ".DAT", File.ReadAllLines(Directory.GetFiles(logs, "*,MoveWW,*").Single()));
        }

        [Fact]
        public void CopyTakesOnlyRecordingsNewerThanTheStationsTime()
        {
            string root = NewFolder(), station = root + "/station", dest = root + "/dest";
            Directory.CreateDirectory(dest);
            Recording(station, A, "DAT", "CFG");
            Recording(station, B, "CFG");
            File.WriteAllText(station + "/notes.txt", "");
            // CA.INI holds one stored time per source folder; the OTHER line must survive
            // untouched.
            File.WriteAllText(root + "/CA.INI", "OTHER,01/01/2019 00:00:00\n");

            Run(root, "Copy", station, dest);

            // Three of the four files are copied, and the station's stored time becomes that of
            // the newest recording, B: 191101 and 101010000 give 11/01/2019 10:10:10.000.
            Assert.Equal(3, Directory.GetFiles(dest).Length);
            Assert.Equal(new[] { "OTHER,01/01/2019 00:00:00", station + ",11/01/2019 10:10:10.000" }, File.ReadAllLines(root + "/CA.INI"));

            // C is newer than the stored time and A and B are not, so the second run copies only
            // C.CFG.
            Recording(station, C, "CFG");
            foreach (string file in Directory.GetFiles(dest)) File.Delete(file);
            Run(root, "Copy", station, dest);

            Assert.Equal(new[] { C + ".CFG" }, Directory.GetFiles(dest).Select(Path.GetFileName));
            Assert.Equal(station + ",11/02/2019 10:10:10.000", File.ReadAllLines(root + "/CA.INI")[1]);

            // A copy that fails leaves the stored times as they were.
            Recording(station, "191103,101010000,-5,TSOB,RELAY4,TRIP", "CFG");
            // The destination does not exist here; Run still requires exit code 0.
            Run(root, "Copy", station, root + "/missing");
            Assert.Equal(new[] { "OTHER,01/01/2019 00:00:00", station + ",11/02/2019 10:10:10.000" }, File.ReadAllLines(root + "/CA.INI"));
        }

        [Fact]
        public void MoveCNSortsRecordingsAndDatedTextFiles()
        {
            string root = NewFolder(), input = root + "/in", dest = root + "/out";
            // A name whose last field holds NOTRIG is expected under No_Trip; the trigger list
            // comes from CA_TRIGS.txt.
            const string Triggered = "200301,101010000,-5,TSOB,RELAY2,XNOTRIG";
            Recording(input, A, "DAT", "CFG");
            Recording(input, Triggered, "DAT");
            File.WriteAllText(input + "/STN_20210317_REPORT.txt", "");
            File.WriteAllText(input + "/STN_20210317_HIS.txt", "");
            // Triggers follow TRIGS=, separated by commas, with spaces and mixed case.
            File.WriteAllText(root + "/CA_TRIGS.txt", "TRIGS=test, notrig,");

            Run(root, "MoveCN", input, dest);

            AssertFiles(dest + "/2019/2019-10", A, "DAT", "CFG");
            AssertFiles(dest + "/2020/2020-03/No_Trip", Triggered, "DAT");
            // Text files are dated by the yyyyMMdd part of their names, and the HIS file also ends
            // up with the .DIG extension.
            AssertFiles(dest + "/2021/2021-03/TXT", "STN_20210317_REPORT", "txt");
            AssertFiles(dest + "/2021/2021-03/TXT", "STN_20210317_HIS", "DIG");
            // Every input file is moved, leaving the folder empty.
            Assert.Empty(Directory.GetFiles(input));
        }

        [Fact]
        public void MoveCDSortsLogsAndEventsAndKeepsExcludedStations()
        {
            string root = NewFolder(), input = root + "/in", dest = root + "/out", logs = root + "/logs";
            // The -5t third field makes the month come out as 03 rather than the 07 of the date,
            // as GetYearOrMonth shows in RuleTests.
            const string Log = "240703,130509,-5t,PollingServer,IED1,STN1", Excluded = "240703,130509,-5t,PollingServer,IED2,STN2";
            const string Triggered = "200301,101010000,-5,TSOB,NOTRIG1,TRIP";
            Directory.CreateDirectory(logs);
            Recording(input, A, "DAT", "CFG");
            Recording(input, Triggered, "DAT");
            Recording(input, Log, "LOG");
            Recording(input, Excluded, "LOG");
            File.WriteAllText(root + "/CA_TRIGS.txt", "TRIGS=test, notrig,");
            File.WriteAllText(root + "/CA_Logs.txt", "LOG=" + logs);
            // The exclusion is written in lower case, yet the upper-case Excluded file is expected
            // to stay in the input folder.
            File.WriteAllText(root + "/CA_Exclued.txt", "EX=stn2.log");

            Run(root, "MoveCD", input, dest);

            AssertFiles(dest + "/Events/2019/TSOA/2019-10", A, "DAT", "CFG");
            // MoveCD files triggered recordings under No_Trig, while MoveCN uses No_Trip; here
            // NOTRIG1 sits in the fifth field.
            AssertFiles(dest + "/Events/2020/TSOB/2020-03/No_Trig", Triggered, "DAT");
            AssertFiles(dest + "/Logs/2024/PollingServer/2024-03", Log, "LOG");
            Assert.Equal(new[] { Excluded + ".LOG" }, Directory.GetFiles(input).Select(Path.GetFileName));
            // The summary is the only file in logs: a header line and five more lines.
            string[] summary = File.ReadAllLines(Directory.GetFiles(logs).Single());
            Assert.Equal("Filename|Destination Path|File Status|DateTime", summary[0]);
            Assert.Equal(6, summary.Length);
        }

        [Fact]
        public void CleanSDMovesTriggeredRecordingsTwoLevelsDown()
        {
            // Recordings are examined two levels below sd, as year/station.
            string root = NewFolder(), sd = root + "/sd", folder = sd + "/2019/TSOA";
            const string Triggered = "191016,022839123,-5,TSOA,RELAY1,XNOTRIGX";
            Recording(folder, A, "DAT");
            Recording(folder, Triggered, "DAT");
            Recording(sd + "/top", Triggered, "DAT");
            File.WriteAllText(root + "/CA_TRIGS.txt", "TRIGS=test, notrig,");

            Run(root, "CleanSD", sd);

            AssertFiles(folder + "/No_Trip", Triggered, "DAT");
            AssertFiles(folder, A, "DAT");
            Assert.False(File.Exists($"{folder}/{Triggered}.DAT"));
            // One level down, in sd/top, the triggered recording is not touched.
            AssertFiles(sd + "/top", Triggered, "DAT");
        }

        [Fact]
        public void HarmlessMistakesPrintUsageOrLogTheException()
        {
            string root = NewFolder();
            // Run still requires exit code 0. With no arguments the program prints the usage text,
            // and CleanSD without a folder prints nothing but logs the exception to ErrorLog.txt
            // in the working folder.
            Assert.Equal("Please provide the the application mode (Copy or Move).", Run(root).Trim());
            Assert.Equal("", Run(root, "CleanSD"));
            Assert.StartsWith("Exception encountered while acrhiving files: ", File.ReadAllText(root + "/ErrorLog.txt"));
        }
    }
}
