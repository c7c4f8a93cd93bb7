''' <summary>The export through the CAD with PDFs merged by Acrobat (002).</summary>
Public Class ExportAndMergeTests
    Private ReadOnly Program As String = Path.Combine(Bin("002_TORTERIOMelriTra/src"), "TORTERIOMelriTra.exe")

    ''' <summary>Runs the program on two drawings of one group; returns its folder.</summary>
    Private Function RunOnTwoDrawings(secondDrawing As String) As String
        Dim root As String = NewFolder("in", "pdf", "temp", "dest")
        Dim first As String = Path.Combine(root, "in", "06.225-026D-A1007-00B.vorher_ganz.dwg")
        File.WriteAllText(first, "drawing")
        File.WriteAllText(Path.Combine(root, "in", "06.225-026D-A1007-00B.nachher.dwg"), secondDrawing)
        RegisterBricsCAD()
        Run(Program, first, Path.Combine(root, "pdf"), Path.Combine(root, "temp"), Path.Combine(root, "dest"))
        Return root
    End Function

    <Fact>
    Public Sub DeliversOneMergedPdfAGroup()
        Dim root As String = RunOnTwoDrawings("drawing")

        Assert.Empty(Directory.GetFiles(Path.Combine(root, "in"), "*.dwg"))
        Dim delivery As String = Directory.GetDirectories(Path.Combine(root, "dest"), "SYMBOLICA*").Single()
        Assert.Equal({"06.225-026D-A1007-.pdf", "Symbolica01.csv"}, Directory.GetFiles(delivery).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(2, PdfReader.Open(Path.Combine(delivery, "06.225-026D-A1007-.pdf"), PdfDocumentOpenMode.Import).PageCount)
        Dim rows As String() = File.ReadAllText(Path.Combine(delivery, "Symbolica01.csv")).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(2, rows.Length)
        Assert.StartsWith("06.225-026D-A1007-.PDF;", rows(1))
    End Sub

    <Fact>
    Public Sub AnUnreadableDrawingStopsTheDelivery()
        Dim root As String = RunOnTwoDrawings("")

        Assert.Empty(Directory.GetFiles(Path.Combine(root, "dest"), "*", SearchOption.AllDirectories))
    End Sub
End Class
