/*
 * Runs BricsCAD unattended on one drawing. It reads switches from the command line, ends old
 * BricsCAD instances and other copies of this program, starts a fresh BricsCAD through its COM
 * automation object, opens the source drawing and sends each line of Commands.cfg to it as a
 * command. Main fills the static fields of Module1 from the switches first, and the later steps
 * read them. GetBrics is the only place an application object is obtained, and KillBricsCAD runs
 * both at the start and after the commands. Progress and errors go into one log text, which the
 * finally block writes to the log file however the run ended.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using ZalsaTro.My;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using BricscadApp;
using System.IO;

namespace ZalsaTro
{
    [StandardModule]
    internal sealed class Module1
    {
        /// <summary>
        /// Path of the drawing to open, set by -F. Main checks that it exists before starting
        /// BricsCAD.
        /// </summary>
        public static string SourceFile;
        /// <summary>
        /// Set by -S and put in place of %SOURCEPATH% in each command line.
        /// </summary>
        public static string SourcePath;
        /// <summary>
        /// Set by -T with a backslash appended, so "-Tc:\out" gives "c:\out\". It is put in place
        /// of %DESTPATH% in each command line.
        /// </summary>
        public static string DestPath;
        private static string destfold;
        private static string DWGFileNameExtLess;
        /// <summary>
        /// Set to true by -O. Main only writes it to the log.
        /// </summary>
        public static bool Overwrite = false;
        /// <summary>
        /// Log file from -L. When it stays null, Main falls back to ZalsaTro.log in the application
        /// directory.
        /// </summary>
        public static FileInfo tLogFile = null;
        public static bool FullLog = false;
        /// <summary>
        /// When true, an exception caught in Main is also shown in a message box.
        /// </summary>
        public static bool Loudmodus = true;
        /// <summary>
        /// Layoutname comes from -N and Batchfile from -E. Main only stores them.
        /// </summary>
        public static string Layoutname = "";
        public static string Batchfile = "";

        /// <summary>
        /// Closes the documents of oldBrics without saving, quits it, then kills every process
        /// named "BricsCAD". It also kills every other process named "ZalsaTro", so only this run
        /// remains.
        /// </summary>
        private static void KillBricsCAD(AcadApplication oldBrics)
        {
            try
            {
                // With null, as at program start, the close-and-quit step is skipped and only the
                // process kills run.
                if (oldBrics != null)
                {
                    try
                    {
                        IEnumerator enumerator = default(IEnumerator);
                        try
                        {
                            enumerator = ((IEnumerable)oldBrics.Documents).GetEnumerator();
                            while (enumerator.MoveNext())
                            {
                                AcadDocument current = (AcadDocument)(enumerator.Current);
                                current.Close(false, Missing.Value);
                            }
                        }
                        finally
                        {
                            if (enumerator is IDisposable)
                                (enumerator as IDisposable).Dispose();
                        }
                        oldBrics.Quit();
                    }
                    catch (Exception ex)
                    {
                        // A failure while closing or quitting is dropped, so the process kills
                        // below still run.
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }
                    oldBrics = null;
                    // The five second pause gives the quitting instance time to exit before
                    // processes are looked up by name.
                    Thread.Sleep(5000);
                }
                Process[] processesByName = Process.GetProcessesByName("BricsCAD");
                // The process list is taken before this pause, so a BricsCAD started during it is
                // not killed.
                Thread.Sleep(2000);
                int num = checked(processesByName.Length - 1);
                int index = 0;
                while (index <= num)
                {
                    try
                    {
                        // A process that already exited or cannot be killed throws here. The
                        // exception is dropped so the loop moves on to the next process.
                        processesByName[index].Kill();
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }
                    checked { ++index; }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Only a failure outside the per-process tries reaches this message box, which
                // shows the full exception text.
                Interaction.MsgBox("Fehler beim beenden alter Bricscad Instanzen\r\n\r\n" + ex.ToString());
                ProjectData.ClearProjectError();
            }
            try
            {
                Process[] processesByName = Process.GetProcessesByName("ZalsaTro");
                int num = checked(processesByName.Length - 1);
                int index = 0;
                while (index <= num)
                {
                    Process process = processesByName[index];
                    // Comparing process ids keeps the running process alive.
                    if (process.Id != Process.GetCurrentProcess().Id)
                        process.Kill();
                    checked { ++index; }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Kills any running BricsCAD, starts the executable at BricsExePath with the Param setting
        /// as arguments, and waits for its automation object to register. The ref argument is not
        /// changed here; Main passes the BricsCADPath setting and stores it back. The result is
        /// null if no object could be attached.
        /// </summary>
        public static AcadApplication GetBrics(ref string BricsExePath, AcadApplication oldBrics)
        {
            unchecked
            {
                // Documents of a passed instance are closed through late binding, with false as
                // the only argument. Main always passes null here.
                if (oldBrics != null)
                {
                    try
                    {
                        IEnumerator enumerator = default(IEnumerator);
                        try
                        {
                            enumerator = ((IEnumerable)oldBrics.Documents).GetEnumerator();
                            while (enumerator.MoveNext())
                            {
                                object document = enumerator.Current;
                                NewLateBinding.LateCall(document, null, "Close", new object[] { false }, null, null, null, true);
                            }
                        }
                        finally
                        {
                            if (enumerator is IDisposable)
                                (enumerator as IDisposable).Dispose();
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }
                    oldBrics = null;
                }
                Process[] processes = Process.GetProcesses();
                for (int index = 0; index < processes.Length; ++index)
                {
                    Process process = processes[index];
                    // Matching uses the upper-cased name against the pattern BRICSCAD*, so any
                    // process whose name starts with BricsCAD in any case is killed. This is wider
                    // than the exact name used in KillBricsCAD.
                    if (LikeOperator.LikeString(process.ProcessName.ToUpper(), "BRICSCAD*", CompareMethod.Binary))
                        process.Kill();
                }
                Process.Start(BricsExePath, MySettingsProperty.Settings.Param);
                AcadApplication brics = null;
                int num = 0;
                // num starts at 0 and the loop runs while num is at most 120, so there are up to
                // 121 tries one second apart, about two minutes. A successful GetObject leaves
                // through break and skips the increment.
                do
                {
                    Thread.Sleep(1000);
                    try
                    {
                        brics = (AcadApplication)Interaction.GetObject(null, "BricscadApp.AcadApplication");
                        // The window is made visible, and two more seconds pass before the object
                        // is returned.
                        brics.Visible = true;
                        Thread.Sleep(2000);
                        break;
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }
                    checked { ++num; }
                }
                while (num <= 120);
                return brics;
            }
        }

        [STAThread]
        public static void Main(string[] args)
        {
            unchecked
            {
                string logText = "";
                StringCollection stringCollection = new StringCollection();
                // Old BricsCAD instances and other copies of this program are ended before
                // anything else, with no document to close.
                Module1.KillBricsCAD(null);
                try
                {
                    int num = checked(args.Length - 1);
                    for (int index = 0; index <= num; ++index)
                    {
                        // The first two characters of each argument, upper-cased, select the
                        // switch, and the rest with no separator is its value, so "-fC:\a.dwg"
                        // sets SourceFile to "C:\a.dwg". Unknown switches are ignored and a later
                        // repeat overrides an earlier one. An argument shorter than two characters
                        // throws into the catch below.
                        string UpperCase = args[index].Substring(0, 2).ToUpper();
                        if (Operators.CompareString(UpperCase, "-F", false) == 0)
                            Module1.SourceFile = args[index].Substring(2);
                        else if (Operators.CompareString(UpperCase, "-S", false) == 0)
                            Module1.SourcePath = args[index].Substring(2);
                        else if (Operators.CompareString(UpperCase, "-T", false) == 0)
                        {
                            Module1.DestPath = args[index].Substring(2) + "\\";
                        }
                        else if (Operators.CompareString(UpperCase, "-O", false) == 0)
                            Module1.Overwrite = true;
                        else if (Operators.CompareString(UpperCase, "-L", false) == 0)
                            Module1.tLogFile = new FileInfo(args[index].Substring(2));
                        else if (Operators.CompareString(UpperCase, "-K", false) == 0)
                            Module1.FullLog = true;
                        else if (Operators.CompareString(UpperCase, "-N", false) == 0)
                            Module1.Layoutname = args[index].Substring(2);
                        else if (Operators.CompareString(UpperCase, "-E", false) == 0)
                            Module1.Batchfile = args[index].Substring(2);
                    }
                    // Forced to true after parsing, so the switch values are logged whether or not
                    // -K was given.
                    Module1.FullLog = true;
                    if (Module1.tLogFile == null)
                        Module1.tLogFile = new FileInfo(Path.Combine(MyProject.Application.Info.DirectoryPath, "ZalsaTro.log"));
                    if (Module1.FullLog)
                    {
                        // The timestamp header is written by whichever step logs first; the same
                        // check comes before each later entry.
                        if (Operators.CompareString(logText, "", false) == 0)
                            logText = "###" + Strings.Format(DateAndTime.Now, "yyyyMMdd_HHmmss") + "####";
                        logText =
                            logText +
                            "\r\nSourceFile: " + Module1.SourceFile;
                        logText +=
                            "\r\nSourcePath: " + Module1.SourcePath;
                        logText +=
                            "\r\nDestPath: " + Module1.DestPath;
                        logText +=
                            "\r\nOverwrite: " + Module1.Overwrite.ToString();
                        logText +=
                            "\r\ntLogFile: " + Module1.tLogFile.FullName;
                    }
                    // A missing drawing is only logged. BricsCAD is not started and no message box
                    // appears.
                    if (!File.Exists(Module1.SourceFile))
                    {
                        if (Operators.CompareString(logText, "", false) == 0)
                            logText = "###" + Strings.Format(DateAndTime.Now, "yyyyMMdd_HHmmss") + "####";
                        logText = logText + "\r\nDatei nicht gefunden. (" + Module1.SourceFile + ")";
                    }
                    else
                    {
                        // Commands.cfg must sit in the application directory; each of its lines is
                        // sent as one command.
                        string path = Path.Combine(MyProject.Application.Info.DirectoryPath, "Commands.cfg");
                        if (File.Exists(path))
                        {
                            string bricsPath = MySettingsProperty.Settings.BricsCADPath;
                            AcadApplication acadApplication = Module1.GetBrics(ref bricsPath, null);
                            MySettingsProperty.Settings.BricsCADPath = bricsPath;
                            AcadDocument doc = null;
                            bool opened = false;
                            // num now counts open attempts, five in all.
                            num = 5;
                            while (!opened & num > 0)
                            {
                                try
                                {
                                    doc = acadApplication.Documents.Open(Module1.SourceFile, true, Missing.Value);
                                    opened = true;
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    int index = 0;
                                    // After a failed open, GetBrics runs 11 times (index 0 to 10).
                                    // Each call kills the instance from the previous call, so only
                                    // the last started instance is kept for the next open attempt.
                                    do
                                    {
                                        Thread.Sleep(500);
                                        bricsPath = MySettingsProperty.Settings.BricsCADPath;
                                        acadApplication = Module1.GetBrics(ref bricsPath, null);
                                        MySettingsProperty.Settings.BricsCADPath = bricsPath;
                                        checked { ++index; }
                                    }
                                    while (index <= 10);

                                    // After five failed opens, the loop ends with opened still
                                    // false.
                                    num = checked(num - 1);
                                    ProjectData.ClearProjectError();
                                }
                            }
                            if (!opened)
                            {
                                Interaction.MsgBox("Datei: \r\n" + Module1.SourceFile + "\r\nkonnte nicht geöffnet werden");
                            }
                            else
                            {
                                string[] readcommands = File.ReadAllLines(path);
                                for (int i = 0; i < readcommands.Length; i++)
                                {
                                    string cmd = readcommands[i];
                                    // Placeholders are replaced, each semicolon becomes a carriage
                                    // return and one more is added at the end. So "ZOOM;E" is sent
                                    // as "ZOOM\rE\r", two entries on the command line.
                                    bool sent = Module1.TORTERIOSendCommand(doc, cmd.Replace("%SOURCEPATH%", Module1.SourcePath).Replace("%DESTPATH%", Module1.DestPath).Replace(";", "\r") + "\r");
                                    // The log keeps the semicolons and gets no carriage returns,
                                    // so it shows the command line as written in the file, marked
                                    // when it could not be sent.
                                    logText = logText + "\r\n" + (sent ? "" : "Befehl nicht gesendet: ") + cmd.Replace("%SOURCEPATH%", Module1.SourcePath).Replace("%DESTPATH%", Module1.DestPath);
                                }
                            }
                            // The instance is closed and killed even when the drawing could not be
                            // opened.
                            Module1.KillBricsCAD(acadApplication);
                        }
                        else
                        {
                            Interaction.MsgBox("Commandfile nicht gefunden -- " + path);
                        }
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    if (Module1.Loudmodus)
                        Interaction.MsgBox(ex.ToString());
                    if (Operators.CompareString(logText, "", false) == 0)
                        logText = "###" + Strings.Format(DateAndTime.Now, "yyyyMMdd_HHmmss") + "####";
                    // Any exception in the steps above ends the run here and is appended to the
                    // log with its full text.
                    logText = logText + "\r\nFehler beim erstellen der DWF Dateien. (" + ex.ToString() + ")";
                    ProjectData.ClearProjectError();
                }
                finally
                {
                    // This runs on success and on error alike, with the default log file when an
                    // error came before it was set. It replaces the whole log file instead of
                    // appending to it.
                    File.WriteAllText((Module1.tLogFile ?? new FileInfo(Path.Combine(MyProject.Application.Info.DirectoryPath, "ZalsaTro.log"))).FullName, logText);
                }
            }
        }

        /// <summary>
        /// Sends one command string to doc and returns whether an attempt succeeded, so Main can
        /// mark the log line when it was not sent.
        /// </summary>
        private static bool TORTERIOSendCommand(AcadDocument doc, string cmd)
        {
            // There are up to 10 tries with a 2 second pause after each failure. If all fail, the
            // command is dropped, false is returned and the next one is sent.
            int triesLeft = 10;
            bool sent = false;
            while (!sent && triesLeft > 0)
            {
                try
                {
                    doc.SendCommand(cmd);
                    sent = true;
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    triesLeft = checked(triesLeft - 1);
                    Thread.Sleep(2000);
                    ProjectData.ClearProjectError();
                }
            }
            return sent;
        }
    }
}
