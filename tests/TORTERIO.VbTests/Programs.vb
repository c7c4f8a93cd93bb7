''' <summary>Finds the built programs and starts them under Mono, as a user would.</summary>
Friend Module Programs
    Private ReadOnly TestBin As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)

    ''' <summary>The output folder of a project, in the configuration the tests were built in.</summary>
    Public Function Bin(projectDir As String) As String
        Dim root As DirectoryInfo = TestBin
        Do Until File.Exists(Path.Combine(root.FullName, "TORTERIO.sln"))
            root = root.Parent
        Loop
        Return Path.Combine(root.FullName, projectDir, "bin", TestBin.Parent.Name, "net48")
    End Function

    Public Function NewFolder(ParamArray subFolders As String()) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "torterio-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each subFolder In subFolders
            Directory.CreateDirectory(Path.Combine(dir, subFolder))
        Next
        Return dir
    End Function

    Public Sub Run(exe As String, ParamArray arguments As String())
        Dim start As New ProcessStartInfo("mono", """" & exe & """ """ & String.Join(""" """, arguments) & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using process As Process = Process.Start(start)
            If Not process.WaitForExit(600000) Then
                process.Kill()
                Throw New TimeoutException(exe)
            End If
        End Using
    End Sub

    ''' <summary>What BricsCAD's installer does, so that AcadInterface finds the stand-in.</summary>
    Public Sub RegisterBricsCAD()
        Run(Path.Combine(Bin("stubs/BricscadApp"), "bricscad.exe"), "/register")
    End Sub
End Module
