/*
 * Helpers shared by the tests. NewFolder gives each test a fresh temp folder, and Run starts the
 * built program under Mono there and requires exit code 0. Call and New reach the program's types
 * by reflection, while Recording and AssertFiles write and check recording files; the assembly
 * runs its tests one at a time.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace COMTRADEArchive.Tests
{
    /// <summary>
    /// Runs the built program as a process in a fresh working folder, under a day-first culture
    /// with ',' decimals, and calls its own (internal and private) methods by reflection.
    /// </summary>
    static class Archive
    {
        public static readonly string Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "COMTRADEArchive.exe");
        /// <summary>
        /// Loaded once, when the class is first used; every Call and New lookup goes through it.
        /// </summary>
        static readonly Assembly App = Assembly.LoadFrom(Exe);

        public static string NewFolder()
        {
            // The GUID keeps each folder unique; nothing removes it afterwards.
            string dir = Path.Combine(Path.GetTempPath(), "ca-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        public static string Run(string workingFolder, params string[] args)
        {
            // Each argument is wrapped in double quotes, so paths with spaces or commas stay
            // single arguments.
            var info = new ProcessStartInfo("mono", "\"" + Exe + "\" " + string.Join(" ", Array.ConvertAll(args, a => "\"" + a + "\"")))
            {
                WorkingDirectory = workingFolder,
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            // MONO_IOMAP=all lets Mono resolve the program's backslash paths and case differences
            // on Unix; LANG selects a day-first culture.
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            info.EnvironmentVariables["LANG"] = "de_DE.UTF-8";
            using (Process p = Process.Start(info))
            {
                // Output is read to the end before WaitForExit, so a full output pipe cannot stall
                // the child.
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                Assert.Equal(0, p.ExitCode);
                return output;
            }
        }

        public static object Call(string type, string method, params object[] args)
        {
            // Finds static methods of any visibility. An unknown type or method name ends in a
            // NullReferenceException.
            MethodInfo m = App.GetType("COMTRADEArchive." + type).GetMethod(method, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic);
            return m.Invoke(null, args);
        }

        /// <summary>
        /// true allows a non-public parameterless constructor.
        /// </summary>
        public static object New(string type) => Activator.CreateInstance(App.GetType("COMTRADEArchive." + type), true);

        /// <summary>Writes a recording's files, one per extension.</summary>
        public static void Recording(string folder, string name, params string[] extensions)
        {
            Directory.CreateDirectory(folder);
            // Each file's content is its own extension text, so a test can read back which file
            // landed where.
            foreach (string ext in extensions) File.WriteAllText(Path.Combine(folder, name + "." + ext), ext);
        }

        public static void AssertFiles(string folder, string name, params string[] extensions)
        {
            foreach (string ext in extensions) Assert.True(File.Exists(Path.Combine(folder, name + "." + ext)), Path.Combine(folder, name + "." + ext));
        }
    }
}
