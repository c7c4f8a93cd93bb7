''' <summary>The export through the CAD with PDFs merged by Acrobat (TORTERIO.MelriTra.Acad).</summary>
Public Class ExportAndMergeTests
    Private ReadOnly Program As String = Path.Combine(Bin("TORTERIO.MelriTra.Acad"), "TORTERIOMelriTra.exe")

    ''' <summary>Runs the program on two drawings of one group and on the other drawings named; returns its folder.</summary>
    Private Function RunOnTwoDrawings(secondDrawing As String, ParamArray otherDrawings As String()) As String
        Dim root As String = NewFolder("in", "pdf", "temp", "dest")
        Dim first As String = Path.Combine(root, "in", "06.225-026D-A1007-00B.vorher_ganz.dwg")
        File.WriteAllText(first, "drawing")
        File.WriteAllText(Path.Combine(root, "in", "06.225-026D-A1007-00B.nachher.dwg"), secondDrawing)
        For Each other In otherDrawings
            File.WriteAllText(Path.Combine(root, "in", other), "drawing")
        Next
        RegisterBricsCAD()
        Run(Program, first, Path.Combine(root, "pdf"), Path.Combine(root, "temp"), Path.Combine(root, "dest"))
        Return root
    End Function

    <Fact>
    Public Sub DeliversOneMergedPdfAGroup()
        ' The third drawing is named as its own merged PDF, so its PDF is both source and destination.
        Dim root As String = RunOnTwoDrawings("drawing", "07.100-001A-B2000-.dwg")

        Assert.Empty(Directory.GetFiles(Path.Combine(root, "in"), "*.dwg"))
        Dim delivery As String = Directory.GetDirectories(Path.Combine(root, "dest"), "SYMBOLICA*").Single()
        Assert.Equal({"06.225-026D-A1007-.pdf", "07.100-001A-B2000-.pdf", "Symbolica01.csv"}, Directory.GetFiles(delivery).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(2, PdfReader.Open(Path.Combine(delivery, "06.225-026D-A1007-.pdf"), PdfDocumentOpenMode.Import).PageCount)
        Assert.Equal(1, PdfReader.Open(Path.Combine(delivery, "07.100-001A-B2000-.pdf"), PdfDocumentOpenMode.Import).PageCount)
        Dim rows As String() = File.ReadAllText(Path.Combine(delivery, "Symbolica01.csv")).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(3, rows.Length)
        Assert.Contains(rows, Function(r) r.StartsWith("06.225-026D-A1007-.PDF;"))
        Assert.Contains("07.100-001A-B2000-.PDF;07.100-001A-B2000-.dwg", rows)
    End Sub

    <Fact>
    Public Sub AnUnreadableDrawingStopsTheDelivery()
        Dim root As String = RunOnTwoDrawings("")

        Assert.Empty(Directory.GetFiles(Path.Combine(root, "dest"), "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub AFailedExportIsRetriedOnceInANewSession()
        ' The stand-in can't write the CSV beside a drawing named this long, so each export fails.
        Dim root As String = NewFolder("in", "pdf", "temp", "dest")
        Dim first As String = Path.Combine(root, "in", New String("L"c, 243) & ".dwg")
        File.WriteAllText(first, "drawing")
        RegisterBricsCAD()
        Run(Program, first, Path.Combine(root, "pdf"), Path.Combine(root, "temp"), Path.Combine(root, "dest"))

        Dim log As String = File.ReadAllText(first & ".ErrLog")
        Assert.Matches("(?s)initialize - succeeded.*retry follows.*initialize - succeeded.*EXPORT COMPLETELY INTERRUPTED", log)
    End Sub
End Class
