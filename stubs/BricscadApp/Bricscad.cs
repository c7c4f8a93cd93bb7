// Stand-in for BricsCAD and its export add-in, which can't run on these machines. It is no CAD
// system: it holds only what AcadInterface and ZalsaTro call of BricsCAD's automation
// interface, and its export commands write the files their callers read (a blank one-page PDF, the
// Symbolica CSV and the export logs). Run as bricscad.exe it is an idle process that stands for the
// running program; "/register" writes the install key that BricsCAD's installer writes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using PdfSharp.Pdf;

/// <summary>
/// Attaching to a running program with GetObject needs COM, which Mono lacks: for a null path this
/// makes the class whose ProgId or full name is Class. Binds before Microsoft.VisualBasic.Interaction
/// in C# files that import both, as it lies in the global namespace.
/// </summary>
public static class Interaction
{
    public static object GetObject(string PathName = null, string Class = null)
    {
        if (PathName == null) return Microsoft.VisualBasic.Interaction.CreateObject(Class);
        return Microsoft.VisualBasic.Interaction.GetObject(PathName, Class);
    }

    public static Microsoft.VisualBasic.MsgBoxResult MsgBox(object Prompt, Microsoft.VisualBasic.MsgBoxStyle Buttons = Microsoft.VisualBasic.MsgBoxStyle.OkOnly, object Title = null)
    {
        return Microsoft.VisualBasic.Interaction.MsgBox(Prompt, Buttons, Title);
    }
}

namespace BricscadApp
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            if (args.Length > 0 && args[0].Equals("/register", StringComparison.OrdinalIgnoreCase))
            {
                using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Bricsys\Bricscad\V23x64\en_US"))
                    key.SetValue("InstallDir", AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/', '\\'));
                return;
            }
            // Idle until the starting process has ended, when this one is handed to another parent.
            int parent = ParentId();
            while (ParentId() == parent) Thread.Sleep(1000);
        }

        private static int ParentId()
        {
            string stat = File.ReadAllText("/proc/self/stat");
            return int.Parse(stat.Substring(stat.LastIndexOf(')') + 2).Split(' ')[1]);
        }
    }

    public class AcadApplication
    {
        private string pTyped = "";
        private List<string> pDrawingList;

        public AcadApplication()
        {
            Documents = new AcadDocuments(this);
            ActiveDocument = Documents.Add("Drawing1.dwg");
        }

        public bool Visible { get; set; }
        public AcadDocuments Documents { get; }
        public AcadDocument ActiveDocument { get; internal set; }

        public void Quit()
        {
            foreach (AcadDocument doc in Documents) doc.Close(false);
        }

        /// <summary>Takes text as typed on the command line; each "\r" ends a line.</summary>
        internal void Type(AcadDocument doc, string text)
        {
            string[] parts = (pTyped + text).Split('\r');
            pTyped = parts[parts.Length - 1];
            for (int i = 0; i < parts.Length - 1; i++) Run(doc, parts[i]);
        }

        private void Run(AcadDocument doc, string line)
        {
            if (pDrawingList != null)
            {
                if (!line.Equals("EndOfList", StringComparison.OrdinalIgnoreCase)) { pDrawingList.Add(line); return; }
                foreach (string drawing in pDrawingList) Export(drawing, true);
                pDrawingList = null;
            }
            else if (line.Equals("ExportDms", StringComparison.OrdinalIgnoreCase)) Export(doc.FullName, false);
            else if (line.Equals("ExportDmsBRICS", StringComparison.OrdinalIgnoreCase)) pDrawingList = new List<string>();
        }

        /// <summary>
        /// Writes X.pdf, XSymbolica.csv and the export logs beside drawing X.dwg; ExportDmsBRICS
        /// names its error log XSymbolica_ExportErr.log. An empty drawing is logged as unreadable.
        /// </summary>
        private static void Export(string drawing, bool brics)
        {
            drawing = drawing.Replace('\\', Path.DirectorySeparatorChar);
            string name = Path.GetFileNameWithoutExtension(drawing);
            string body = Path.Combine(Path.GetDirectoryName(drawing), name);
            using (var pdf = new PdfDocument())
            {
                pdf.AddPage();
                pdf.Save(body + ".pdf");
            }
            File.WriteAllText(body + "Symbolica.csv", "PDF;DWG\r\n" + name + ".PDF;" + Path.GetFileName(drawing));
            string errors = !File.Exists(drawing) || new FileInfo(drawing).Length == 0
                ? "TORTERIOMsg_Error\t" + DateTime.Now + "\tExportDms\tdrawing could not be read: " + drawing + "\r\n" : "";
            File.WriteAllText(body + (brics ? "Symbolica_ExportErr.log" : "_ExportErr.log"), errors);
            if (!brics) File.WriteAllText(body + "_ExportAll.log", "TORTERIOMsg_Info\t" + DateTime.Now + "\tExportDms\texported " + drawing + "\r\n" + errors);
        }
    }

    /// <summary>What the ProgId of BricsCAD V23 makes.</summary>
    [ProgId("BricscadApp.AcadApplication.23.0")]
    public class AcadApplication23 : AcadApplication
    {
    }

    public class AcadDocuments : IEnumerable
    {
        private readonly AcadApplication pApplication;
        private readonly List<AcadDocument> pDocuments = new List<AcadDocument>();

        internal AcadDocuments(AcadApplication application)
        {
            pApplication = application;
        }

        public int Count => pDocuments.Count;

        public AcadDocument Item(int Index) => pDocuments[Index];

        public AcadDocument Open(string Name, object ReadOnly = null, object Password = null)
        {
            if (!File.Exists(Name)) throw new FileNotFoundException("Drawing not found", Name);
            return Add(Name);
        }

        internal AcadDocument Add(string name)
        {
            var doc = new AcadDocument(pApplication, name);
            pDocuments.Add(doc);
            return doc;
        }

        internal void Remove(AcadDocument doc)
        {
            pDocuments.Remove(doc);
            if (pApplication.ActiveDocument == doc) pApplication.ActiveDocument = pDocuments.Count > 0 ? pDocuments[pDocuments.Count - 1] : null;
        }

        // A copy, so that documents can be closed while they are listed.
        public IEnumerator GetEnumerator() => pDocuments.ToArray().GetEnumerator();
    }

    public class AcadDocument
    {
        private readonly AcadApplication pApplication;
        private readonly Dictionary<string, object> pVariables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal AcadDocument(AcadApplication application, string fullName)
        {
            pApplication = application;
            FullName = fullName;
        }

        public string FullName { get; }

        public void Activate() => pApplication.ActiveDocument = this;

        public void Close(object SaveChanges, object FileName = null) => pApplication.Documents.Remove(this);

        public void SetVariable(string Name, object Value) => pVariables[Name] = Value;

        public void SendCommand(string Command) => pApplication.Type(this, Command);
    }
}
