using System.IO;
using Xunit;

namespace TORTERIO.Tests
{
    public class ZalsaTroTests
    {
        /// <summary>A copy of ZalsaTro's program folder, set up as the README says.</summary>
        private static string Install()
        {
            string app = Programs.NewFolder();
            string bin = Programs.Bin("ZalsaTro");
            foreach (string file in Directory.GetFiles(bin)) File.Copy(file, Path.Combine(app, Path.GetFileName(file)));
            string config = Path.Combine(app, "ZalsaTro.exe.config");
            // Puts the path of the stub's bricscad.exe in place of this text in the config.
            File.WriteAllText(config, File.ReadAllText(config).Replace("24.0.Bricscad (x64 Cnt)", Path.Combine(Programs.Bin("stubs/BricscadApp"), "bricscad.exe")));
            File.WriteAllLines(Path.Combine(app, "Commands.cfg"), new[] { "_OPEN %SOURCEPATH%plan.dwg;", "_SAVEAS %DESTPATH%plan.dxf;;" });
            return app;
        }

        [Fact]
        public void RunsTheCommandFileOnTheDrawing()
        {
            string app = Install(), data = Programs.NewFolder(), log = Path.Combine(data, "run.log");
            string drawing = Path.Combine(data, "plan.dwg");
            File.WriteAllText(drawing, "drawing");

            // Each flag is quoted together with its path, so a path with spaces stays one
            // argument.
            Programs.Run(Path.Combine(app, "ZalsaTro.exe"), $"\"-F{drawing}\" \"-S{data}/\" \"-T{data}/out\" \"-L{log}\"");

            string text = File.ReadAllText(log);
            Assert.StartsWith("###", text);
            Assert.Contains("\r\nSourceFile: " + drawing, text);
            // %SOURCEPATH% takes -S as given, trailing slash included. %DESTPATH% gets -T plus a
            // backslash, so {data}/out becomes {data}/out\plan.dxf.
            Assert.Contains($"\r\n_OPEN {data}/plan.dwg;\r\n_SAVEAS {data}/out\\plan.dxf;;", text);
        }

        [Fact]
        public void LogsADrawingThatDoesNotExist()
        {
            string app = Install(), data = Programs.NewFolder(), log = Path.Combine(data, "run.log");
            string drawing = Path.Combine(data, "missing.dwg");

            Programs.Run(Path.Combine(app, "ZalsaTro.exe"), $"\"-F{drawing}\" \"-S{data}/\" \"-T{data}/out\" \"-L{log}\"");

            Assert.Contains("Datei nicht gefunden. (" + drawing + ")", File.ReadAllText(log));
        }

        [Fact]
        public void AnArgumentTooShortStillWritesTheDefaultLog()
        {
            string app = Install();

            // With DISPLAY removed, no message box can wait for a click, and the default
            // ZalsaTro.log must still appear in the program folder.
            Programs.Run(Path.Combine(app, "ZalsaTro.exe"), "-", display: false);

            Assert.True(File.Exists(Path.Combine(app, "ZalsaTro.log")));
        }
    }
}
