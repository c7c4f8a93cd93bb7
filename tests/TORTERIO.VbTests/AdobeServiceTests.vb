''' <summary>The Acrobat service ZalmeVel, served by its example host.</summary>
Public Class AdobeServiceTests

    ''' <summary>The example host, started as the README says, and a channel to it; Enter ends it.</summary>
    Private NotInheritable Class ExampleHost
        Implements IDisposable
        ''' <summary>
        ''' The host process: its input is redirected so Dispose can send the Enter that ends it,
        ''' and its output so the constructor can wait for its first line.
        ''' </summary>
        Private ReadOnly pProcess As Process
        Public ReadOnly Service As iZalmeVel

        Public Sub New()
            ' Starts the host executable under mono with its path in quotes, so a path with spaces
            ' stays one argument; shell execution is off because redirecting the streams requires
            ' it.
            Dim start As New ProcessStartInfo("mono", """" & Path.Combine(Bin("TORTERIO.AdobeRemoteService.Host"), "ZalmeVelHost.exe") & """") With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            pProcess = Process.Start(start)
            ' ReadLine blocks until the host prints its first line, so the channel is only opened
            ' once the host reports it is listening; any other first line fails the test here.
            Assert.StartsWith("ZalmeVel listens at http://localhost:8000/ZalmeVel", pProcess.StandardOutput.ReadLine())
            Service = New ChannelFactory(Of iZalmeVel)(New BasicHttpBinding(), "http://localhost:8000/ZalmeVel").CreateChannel()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The empty line is the Enter that stops the host; WaitForExit then blocks until it
            ' has quit, so the process is released only after the host is gone.
            pProcess.StandardInput.WriteLine()
            pProcess.WaitForExit()
            pProcess.Dispose()
        End Sub
    End Class

    ''' <summary>A new PDF of blank pages of the given width.</summary>
    Private Shared Function NewPdf(pages As Integer, width As Integer) As String
        Dim file As String = Path.Combine(NewFolder(), "pages.pdf")
        Using doc As New PdfDocument()
            For page As Integer = 1 To pages
                ' Widths are in points, so NewPdf(2, 200) makes two pages 200 points wide;
                ' distinct widths let the merge test tell which source each page came from.
                doc.AddPage().Width = PdfSharp.Drawing.XUnit.FromPoint(width)
            Next
            doc.Save(file)
        End Using
        Return file
    End Function

    Private Shared Function Pages(file As String) As IEnumerable(Of PdfPage)
        Return PdfReader.Open(file, PdfDocumentOpenMode.Import).Pages.Cast(Of PdfPage)()
    End Function

    <Fact>
    Public Sub MergesAndTurnsPdfs()
        Using host As New ExampleHost()
            Assert.Equal("Helloworld from test", host.Service.HelloWorld("test"))
            ' The service must be initialised before concatenating; ConcatenateBeforeInitFails
            ' checks the other case.
            Assert.True(host.Service.initAdobeObj())
            Dim onePage As String = NewPdf(1, 100), twoPages As String = NewPdf(2, 200)
            Dim merged As String = Path.Combine(NewFolder(), "merged.pdf"), turned As String = Path.Combine(NewFolder(), "turned.pdf")

            ' A SortedList orders its entries by key, so "a" (one page) is merged before "b" (two
            ' pages).
            Assert.True(host.Service.concatenatePdfDocuments(New SortedList(Of String, String) From {{"a", onePage}, {"b", twoPages}}, merged))
            ' 100, 200, 200 means the one-page file comes first, followed by both pages of the
            ' second, so both order and page count are kept.
            Assert.Equal({100.0, 200.0, 200.0}, Pages(merged).Select(Function(p) p.Width.Point))
            Assert.True(host.Service.rotateDocument(twoPages, turned))
            Assert.Equal({90, 90}, Pages(turned).Select(Function(p) p.Rotate))
            Assert.True(host.Service.finalizeObj())
        End Using
    End Sub

    <Fact>
    Public Sub ConcatenateBeforeInitFails()
        Using host As New ExampleHost()
            ' Without initAdobeObj first, concatenation must report False.
            Assert.False(host.Service.concatenatePdfDocuments(New SortedList(Of String, String) From {{"a", NewPdf(1, 100)}}, Path.Combine(NewFolder(), "merged.pdf")))
        End Using
    End Sub
End Class
