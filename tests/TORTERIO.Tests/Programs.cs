using System;
using System.Diagnostics;
using System.IO;

namespace TORTERIO.Tests
{
    /// <summary>Finds the built programs and starts them under Mono, as a user would.</summary>
    internal static class Programs
    {
        private static readonly DirectoryInfo TestBin = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);

        public static string Root
        {
            get
            {
                var dir = TestBin;
                while (!File.Exists(Path.Combine(dir.FullName, "TORTERIO.sln"))) dir = dir.Parent;
                return dir.FullName;
            }
        }

        /// <summary>The output folder of a project, in the configuration the tests were built in.</summary>
        public static string Bin(string projectDir) => Path.Combine(Root, projectDir, "bin", TestBin.Parent.Name, "net48");

        public static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), "torterio-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>Without a display, a message box can't show, so none waits for a click.</summary>
        public static void Run(string exe, string arguments, bool display = true)
        {
            var start = new ProcessStartInfo("mono", "\"" + exe + "\" " + arguments) { UseShellExecute = false, WorkingDirectory = Path.GetDirectoryName(exe) };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            if (!display) start.EnvironmentVariables.Remove("DISPLAY");
            using (var process = Process.Start(start))
                if (!process.WaitForExit(600000)) { process.Kill(); throw new TimeoutException(exe); }
        }
    }
}
