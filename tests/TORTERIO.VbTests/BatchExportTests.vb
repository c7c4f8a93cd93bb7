''' <summary>The batch export through BricsCAD (TORTERIO.MelriTra.Brics).</summary>
Public Class BatchExportTests
    Private ReadOnly Program As String = Path.Combine(Bin("TORTERIO.MelriTra.Brics"), "TORTERIOMelriTra.exe")

    <Fact>
    Public Sub DeliversThePdfsAndOneCsvRenamedByGroup()
        ' A fresh temp folder with subfolders for the drawings, PDFs, working files and delivery
        ' share.
        Dim root As String = NewFolder("in", "pdf", "work", "share")
        Dim first As String = Path.Combine(root, "in", "ABC-12_34_PART_A_0001.dwg")
        File.WriteAllText(first, "drawing A")
        File.WriteAllText(Path.Combine(root, "in", "ABC-12_34_PART_B_0001.dwg"), "drawing B")
        ' Needed before Run so the program can find BricsCAD.
        RegisterBricsCAD()

        ' Only the first drawing is named, yet the second drawing in the same folder is exported
        ' too.
        Run(Program, first, Path.Combine(root, "pdf"), Path.Combine(root, "work"), Path.Combine(root, "share"))

        Assert.Empty(Directory.GetFiles(Path.Combine(root, "in"), "*.dwg"))
        Dim delivery As String = Directory.GetDirectories(Path.Combine(root, "share"), "SYMBOLICA*").Single()
        Assert.Equal({"ABC-12_34_PART_A_0001.pdf", "ABC-12_34_PART_B_0001.pdf", "Symbolica01.csv"}, Directory.GetFiles(delivery).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        ' Splitting on CRLF gives exactly three parts, a header and two rows, so there is no
        ' trailing line break.
        Dim rows As String() = File.ReadAllText(Path.Combine(delivery, "Symbolica01.csv")).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(3, rows.Length)
        ' Each row pairs the upper-cased PDF name without its "ABC-12_34_" prefix with the
        ' original drawing name.
        Assert.Equal({"PART_A_0001.PDF;ABC-12_34_PART_A_0001.dwg", "PART_B_0001.PDF;ABC-12_34_PART_B_0001.dwg"}, rows.Skip(1).OrderBy(Function(r) r))
        Assert.Contains("BricsCAD initialize - succeeded", File.ReadAllText(first & ".ErrLog"))
    End Sub

    <Fact>
    Public Sub WithoutAShareDirectoryTheDrawingsStay()
        Dim root As String = NewFolder("in", "pdf", "work")
        Dim first As String = Path.Combine(root, "in", "ABC-12_34_PART_A_0001.dwg")
        File.WriteAllText(first, "drawing A")

        ' No share argument is passed, so the drawings stay in place and the log records it.
        Run(Program, first, Path.Combine(root, "pdf"), Path.Combine(root, "work"))

        Assert.True(File.Exists(first))
        Assert.Contains("No destination-directory given in parameters", File.ReadAllText(first & ".ErrLog"))
    End Sub
End Class
