' Converts a folder of drawings into merged PDF and CSV output. Main moves every .dwg file from
' the first argument's folder into a new timestamped temp directory, then opens, exports and
' closes each one in a CAD session obtained through getAcadInterface. It then groups the resulting
' PDFs by name prefix, merges each group through a ZalmeVel object, and moves the results and one
' combined CSV into a new timestamped folder under the destination directory. The Boolean bRet
' gates each processing stage, so the first failure skips the later stages, while session cleanup
' and the final log step still run. Messages logged during the run, plus any export-error logs
' left over, end up in a ".ErrLog" file named after the first argument.
Imports System
Imports System.Runtime.InteropServices.Marshal
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Module M_Main

    ''' <summary>
    ''' Used when writing the merged CSV and log files and when reading each group CSV for the final
    ''' combination; the per-group CSV rewrite reads its source with plain ReadAllText and no
    ''' encoding argument.
    ''' </summary>
    Public CSVFileEncoding As System.Text.Encoding = System.Text.Encoding.UTF8

    ''' <summary>
    ''' Arguments by position: 0 is a file inside the source drawing folder, 1 a PDF directory, 2
    ''' the base for the temp directory and 3 the destination base; options start at index 4.
    ''' Nothing is returned; the outcome is reported only through the messaging queue and the
    ''' .ErrLog file written at the end.
    ''' </summary>
    Public Sub Main()
        Dim cmndLnArgs = My.Application.CommandLineArgs
        ' Taken before this run logs anything, and passed to exportMessages at the end together
        ' with the message export.
        Dim LastMessageID As Long = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)            'last ID of the TORTERIOMessaging- queue

        Dim sFirstFileName As String = ""
        If cmndLnArgs.Count > 0 Then
            sFirstFileName = cmndLnArgs.Item(0)
        End If
        Dim sPdfFiledirectory As String = ""
        If cmndLnArgs.Count > 1 Then
            sPdfFiledirectory = cmndLnArgs.Item(1)
        End If
        Dim sTempDirectoryName As String = ""
        If cmndLnArgs.Count > 2 Then
            sTempDirectoryName = cmndLnArgs.Item(2)
        End If
        Dim destDirectory As String = ""
        If cmndLnArgs.Count > 3 Then
            destDirectory = cmndLnArgs.Item(3)
        End If
        Dim acadTimeout As Integer = 120    'max value from former aksi-tests
        Dim TesterWithMsgBox As Boolean = False
        Dim iAcadTimeoutFactor As Integer = 10
        Dim singleDrawingMode As Boolean = False
        Dim radWPerSingleDrawing As Integer = 1
        Dim testMode As Boolean = False
        ' Options: "-T5" reads from the third character, so Val("5") gives factor 5, and zero or
        ' non-numeric text keeps 10. Because -T is tested first, "-TR2" counts only as a timeout
        ' option.
        For i = 4 To cmndLnArgs.Count - 1
            If cmndLnArgs.Item(i).ToUpper.StartsWith("-T") Then    'timeout factor for acad-timeouts
                Dim iDmp As Integer = Val(Mid(cmndLnArgs.Item(i), 3))
                If iDmp > 0 Then iAcadTimeoutFactor = iDmp
            ElseIf cmndLnArgs.Item(i).StartsWith("-") Then  'SingleDrawing-Param
                If cmndLnArgs.Item(i).ToUpper.Contains("R") Then    'RadW if Item like ".*R\d.*"
                    ' IndexOf is zero-based and Mid is one-based, so +2 starts just after the R.
                    ' For "-R3" the R is at index 1, and Mid(..., 3) gives "3". A value of 1 or
                    ' less keeps one drawing per session but still turns on single-drawing mode.
                    Dim iRdmp As Integer = Val(Mid(cmndLnArgs.Item(i), cmndLnArgs.Item(i).ToUpper.IndexOf("R") + 2))
                    If iRdmp > 1 Then radWPerSingleDrawing = iRdmp
                    singleDrawingMode = True
                End If
                ' Every dash option reassigns testMode, so a later dash option without an L turns
                ' it off again.
                testMode = cmndLnArgs.Item(i).ToUpper.Contains("L")
            Else    'Indicator for Testmode with MessageBox
                ' Any other argument containing an X turns on a message box at each numbered error
                ' point below.
                If cmndLnArgs.Item(i).ToUpper.Contains("X") Then TesterWithMsgBox = True
            End If
        Next
        If testMode Then
            LogFormActive = True
            LogFormOnTop = True
        End If

        Dim bRet As Boolean = True
        ' Preconditions, checked in order: the first file must exist, then a destination and a
        ' temp base must be given. A missing first file fails without a message.
        If bRet Then bRet = sFirstFileName.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(sFirstFileName)
        If bRet Then
            bRet = destDirectory.Trim.Length > 0
            If bRet = False Then TORTERIOTools.TORTERIOMessaging.MessageAdd("No destination-directory given in parameters", "TORTERIO.MelriTra.Main")
        End If
        If bRet Then
            bRet = sTempDirectoryName.Trim.Length > 0
            If bRet = False Then TORTERIOTools.TORTERIOMessaging.MessageAdd("No temporary-directory-name given in parameters", "TORTERIO.MelriTra.Main")
        End If
        Dim sTempDirectory As String = ""
        If bRet Then
            ' The timestamp goes down to hundredths of a second, so repeated runs on the same base
            ' get separate subfolders.
            sTempDirectory = sTempDirectoryName + "\" + Format(Now, "yyyyMMddHHmmssff")
            Try
                My.Computer.FileSystem.CreateDirectory(sTempDirectory)
                If My.Computer.FileSystem.DirectoryExists(sTempDirectory) = False Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Error creating Temp-Directory '" + sTempDirectory + "'", "TORTERIO.MelriTra.M_Main.Main")
                    bRet = False
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error creating Temp-Directory '" + sTempDirectory + "'", "TORTERIO.MelriTra.M_Main.Main", ex)
                bRet = False
            End Try
        End If
        If bRet Then
            'all dwg-files into temp-Dir
            Try
                Dim FileDir As String = My.Computer.FileSystem.GetFileInfo(sFirstFileName).DirectoryName
                ' Drawings are moved, not copied, so the source folder loses them. Those that fail
                ' to export stay in the temp directory. A folder with no drawings ends the run
                ' here without a message.
                Dim FileList As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(FileDir, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.dwg"})
                If Not FileList Is Nothing AndAlso FileList.Count > 0 Then
                    For Each dwg In FileList
                        My.Computer.FileSystem.MoveFile(dwg, sTempDirectory + "\" + My.Computer.FileSystem.GetFileInfo(dwg).Name)
                    Next
                Else
                    bRet = False
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error moving Files to Temp-Directory '" + sTempDirectory + "'", "TORTERIO.MelriTra.M_Main.Main", ex)
                bRet = False
            End Try
        End If

        Dim Acad As AcadInterface = Nothing
        If bRet Then
            bRet = False
            Try
                'start one central session
                Acad = getAcadInterface(iAcadTimeoutFactor)
                ' The first session must become idle within acadTimeout, or no drawing is
                ' processed.
                bRet = Not Acad Is Nothing AndAlso
                       Acad.WaitForQuiescent(acadTimeout)
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error occured (AcadProcess-Start for complete application)", "TORTERIO.MelriTra.Main", ex)
            End Try
        End If

        'dwg-files to acad open-close
        If bRet Then
            Dim dwgFileList As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(sTempDirectory, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.dwg"})
            Dim sDwgFileName As String = ""
            Try
                ' Counts drawings left in the current session. With "-R3", each session handles
                ' three drawings and is then finalized at the check further down. Without
                ' single-drawing mode, the count starts at Int32.MaxValue and never reaches zero.
                Dim iRadWMax As Integer = radWPerSingleDrawing
                If Not singleDrawingMode Then iRadWMax = Int32.MaxValue
                For Each dwg In dwgFileList
                    ' Setting ixTry to -1 ends the While loop for this drawing; each failed attempt
                    ' counts it down, so a drawing gets at most two.
                    Dim ixTry As Integer = 2    'only 2 attempts for hang-situation with accadHasFreezed
                    While ixTry > 0
                        If Acad Is Nothing Then
                            Try
                                'start one central session when acad was finalized
                                Acad = getAcadInterface(iAcadTimeoutFactor)
                                ' A restarted session gets a shorter idle wait of 10 times the
                                ' factor, and the per-session drawing count starts over.
                                bRet = Not Acad Is Nothing AndAlso
                                       Acad.WaitForQuiescent(10 * iAcadTimeoutFactor)
                                iRadWMax = radWPerSingleDrawing
                                If Not singleDrawingMode Then iRadWMax = Int32.MaxValue
                            Catch ex As Exception
                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error occured (AcadProcess-Start for SingleDrawing)", "TORTERIO.MelriTra.Main", ex)
                            End Try
                        End If
                        ' If no idle session is available, the Else branch counts one attempt
                        ' without killing any process.
                        If Not Acad Is Nothing AndAlso Acad.WaitForQuiescent(acadTimeout) Then
                            iRadWMax -= 1
                            sDwgFileName = dwg
                            Dim lastMsgID As Int64 = MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)              'last ID of the TORTERIOMessaging- queue
                            ' Each step first waits for the session to be idle, and AndAlso skips
                            ' the step when it doesn't become idle. Any false result falls through
                            ' to the hang handling below.
                            bRet = Acad.WaitForQuiescent(acadTimeout) AndAlso Acad.openDocument(dwg)
                            If bRet = False Then
                                Debug.Print("Err01")
                                If TesterWithMsgBox Then MsgBox("Err01")
                            End If
                            If bRet Then
                                bRet = Acad.WaitForQuiescent(acadTimeout) AndAlso Acad.exportDocument_ACAD(dwg)
                            End If
                            If bRet = False Then
                                Debug.Print("Err02")
                                If TesterWithMsgBox Then MsgBox("Err02")
                            End If
                            If bRet Then
                                ' Called on the ZalmeVel type, not on a session, between export
                                ' and close. With the default factor of 10, the argument is 2000.
                                bRet = ZalmeVel.WaitForQuiescent(iAcadTimeoutFactor * 200)    '=10.iAcadTimeoutFactor*20
                            End If
                            If bRet = False Then
                                Debug.Print("Err03")
                                If TesterWithMsgBox Then MsgBox("Err03")
                            End If
                            If bRet Then
                                bRet = Acad.WaitForQuiescent(acadTimeout) AndAlso Acad.closeDocument(dwg)
                            End If
                            If bRet = False Then
                                Debug.Print("Err04")
                                If TesterWithMsgBox Then MsgBox("Err04")
                            End If
                            ' A drawing counts as done only if the session is idle again after
                            ' closing; anything else is handled as a hang.
                            If bRet AndAlso Acad.WaitForQuiescent(acadTimeout) Then
                                ' Finalizing and clearing Acad here makes the next drawing start a
                                ' fresh session through the Acad Is Nothing branch.
                                If iRadWMax <= 0 Then
                                    Acad.myFinalize()
                                    Acad = Nothing
                                End If
                                ' A drawing's temp copy is deleted only after it succeeds, so
                                ' drawings that fail remain in the temp directory.
                                Try
                                    'delete temp-DWG
                                    If My.Computer.FileSystem.FileExists(dwg) Then My.Computer.FileSystem.DeleteFile(dwg)
                                Catch ex As Exception
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Error deleting temp-DwgFile '" + dwg + "'", "TORTERIO.MelriTra.Main")
                                    If TesterWithMsgBox Then MsgBox("Err11")
                                End Try
                                ixTry = -1
                            Else
                                ' AcadProcess hangs on File dwg -> kill all acads in same session as this program
                                Dim ProgSessionID As Integer = Process.GetCurrentProcess.SessionId
                                ' This kills every process of the CAD program in this program's
                                ' Windows session, including instances not started by this tool.
                                Dim acads() As Process = Process.GetProcessesByName(AcadVersionSpecific.AppProcessName)
                                If Not acads Is Nothing AndAlso acads.Length > 0 Then
                                    For Each acd In acads
                                        Try
                                            'prevent coponinuing problems after killing the hangig process
                                            If acd.SessionId = ProgSessionID Then acd.Kill()
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                                ' ixTry is 2 on the first hang, which gives one retry. A hang on
                                ' the retry, with ixTry at 1, ends the whole export.
                                If ixTry > 1 Then
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("AutoCAD hangs on exporting the file '" + dwg + "', retry follows.", "TORTERIO.MelriTra.Main", , TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                                    If TesterWithMsgBox Then MsgBox("Err11 " + ixTry.ToString)
                                    ixTry -= 1
                                    ' The killed session is dropped, so the retry starts a new one.
                                    Acad = Nothing
                                Else
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("AutoCAD hangs on exporting the file '" + dwg + "', EXPORT COMPLETELY INTERRUPTED", "TORTERIO.MelriTra.Main")
                                    If TesterWithMsgBox Then MsgBox("Err12 " + ixTry.ToString)
                                    ixTry = -1
                                    bRet = False
                                    ' Exit For leaves the drawing loop with bRet False, which
                                    ' skips merging and the copy to the destination. Unprocessed
                                    ' drawings remain in the temp directory.
                                    Exit For
                                End If
                            End If
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error occured (AcadProcess not started for handling file:'" + dwg + "')", "TORTERIO.MelriTra.Main")
                            ixTry -= 1
                        End If
                    End While
                Next
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error occured with drawing '" & sDwgFileName & "' during export, JOB WAS INTERRUPTED COMPLETELY!", "TORTERIO.MelriTra.Main", ex)
                bRet = False
            End Try
        End If
        ' Runs whether or not the export succeeded, so a session left open is always finalized.
        If Not Acad Is Nothing Then
            Try
                Acad.myFinalize()
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error occured closing AutoCAD", "TORTERIO.MelriTra.Main", ex)
            Finally
                Acad = Nothing
            End Try
        End If

        'adobe-Interface
        Dim Adobe As ZalmeVel = Nothing
        If bRet Then
            bRet = False
            Try
                Adobe = New ZalmeVel
                ' Initialization failure leaves bRet False, so no merging is attempted, but
                ' finalizeObj below still runs on the created object.
                bRet = Adobe.initAdobeObj(Nothing)
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error during AdobeInterface - initialization", "TORTERIO.MelriTra.M_Main.Main", ex)
            End Try
        End If

        ' Becomes true only if PDFs were found and no exception escaped the merge loop. Groups
        ' whose merge returned False do not clear it.
        Dim bAllDwgProcsOK As Boolean = False
        If bRet Then
            'concatenate Pdf's to one and nother Files
            Try
                Dim pdFlist As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(sTempDirectory, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.pdf"})
                If Not pdFlist Is Nothing AndAlso pdFlist.Count > 0 Then
                    For Each lastPDF In pdFlist
                        ' Members of a group already merged were deleted, so they are skipped when
                        ' the outer loop reaches them.
                        If My.Computer.FileSystem.FileExists(lastPDF) Then
                            ' The SortedList orders the group by file name, which sets the merge
                            ' order and decides whose CSV is kept below. Names in one directory
                            ' are unique, so Add cannot meet a duplicate key.
                            Dim pdLst As New SortedList(Of String, String)
                            Dim key As String = My.Computer.FileSystem.GetFileInfo(lastPDF).Name
                            pdLst.Add(key, lastPDF)
                            For Each plst In pdFlist
                                Dim fn As String = My.Computer.FileSystem.GetFileInfo(plst).Name
                                ' 06.225-026D-A1007-00B.vorher_ganz.pdf
                                If key <> fn AndAlso Left(key, 21) = Left(fn, 21) Then pdLst.Add(My.Computer.FileSystem.GetFileInfo(plst).Name, plst)
                            Next
                            key = My.Computer.FileSystem.GetFileInfo(lastPDF).DirectoryName
                            ' Output names take the first 18 characters of the current PDF's name:
                            ' that prefix plus ".pdf", "Symbolica.csv", "Symbolica_ExportErr.log"
                            ' and "Symbolica_ExportAll.log".
                            Dim NewPDFname As String = My.Computer.FileSystem.CombinePath(key, Left(My.Computer.FileSystem.GetFileInfo(lastPDF).Name, 18) + ".pdf")
                            Dim NewCsvName As String = My.Computer.FileSystem.CombinePath(key, Left(My.Computer.FileSystem.GetFileInfo(lastPDF).Name, 18) + "Symbolica.csv")
                            Dim NewErrLog As String = My.Computer.FileSystem.CombinePath(key, Left(My.Computer.FileSystem.GetFileInfo(lastPDF).Name, 18) + "Symbolica_ExportErr.log")
                            Dim NewAllLog As String = My.Computer.FileSystem.CombinePath(key, Left(My.Computer.FileSystem.GetFileInfo(lastPDF).Name, 18) + "Symbolica_ExportAll.log")
                            ' If the merge fails, every member's PDF and CSV gets
                            ' "_RenamedToError" inserted before its suffix, and the rest of the
                            ' group handling is skipped.
                            If Adobe.concatenatePdfDocuments(pdLst, NewPDFname) = False Then
                                For Each pErr In pdLst.Values
                                    Try
                                        ' 06.225-026D-A1007-00B.vorher_ganz.pdf
                                        Dim filePath As String = Left(pErr, pErr.Length - 4)
                                        Dim newFilebody As String = filePath & "_RenamedToError"
                                        If My.Computer.FileSystem.FileExists(filePath & ".pdf") Then
                                            ' An existing target is deleted first because
                                            ' RenameFile throws when the new name is taken.
                                            ' RenameFile accepts only a name, hence GetName.
                                            If My.Computer.FileSystem.FileExists(newFilebody & ".pdf") Then My.Computer.FileSystem.DeleteFile(newFilebody & ".pdf")
                                            My.Computer.FileSystem.RenameFile(filePath & ".pdf", My.Computer.FileSystem.GetName(newFilebody & ".pdf"))
                                        End If
                                        If My.Computer.FileSystem.FileExists(filePath & "Symbolica.csv") Then
                                            If My.Computer.FileSystem.FileExists(newFilebody & "Symbolica.csv") Then My.Computer.FileSystem.DeleteFile(newFilebody & "Symbolica.csv")
                                            My.Computer.FileSystem.RenameFile(filePath & "Symbolica.csv", My.Computer.FileSystem.GetName(newFilebody & "Symbolica.csv"))
                                        End If
                                    Catch ex As Exception
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Error renaming to '*_renamedToError.*'", "TORTERIO.MelriTra.M_Main.Main", ex)
                                    End Try
                                Next
                            Else
                                Dim newCsvCreated As Boolean = False
                                ' Old merged logs are removed so that the appends below start from
                                ' empty files.
                                If My.Computer.FileSystem.FileExists(NewErrLog) Then My.Computer.FileSystem.DeleteFile(NewErrLog)
                                If My.Computer.FileSystem.FileExists(NewAllLog) Then My.Computer.FileSystem.DeleteFile(NewAllLog)
                                For Each pfss In pdLst.Values
                                    Try
                                        ' Member PDFs are deleted unless one already carries the
                                        ' output name (case-insensitive), since that file is the
                                        ' merged result.
                                        If NewPDFname.ToUpper <> pfss.ToUpper Then My.Computer.FileSystem.DeleteFile(pfss)
                                        ' Only the first member's CSV, by sorted name, is kept.
                                        ' Rows that start after a line break with that member's
                                        ' PDF name and a semicolon are renamed case-insensitively,
                                        ' so "\r\nA.PDF;" becomes "\r\nB.PDF;" when B.pdf is the
                                        ' output. The first row has no preceding break and is not
                                        ' matched.
                                        If newCsvCreated = False Then
                                            Dim sOld As String = vbCrLf + My.Computer.FileSystem.GetFileInfo(pfss).Name.ToUpper + ";"
                                            Dim sNew As String = vbCrLf + My.Computer.FileSystem.GetFileInfo(NewPDFname).Name.ToUpper + ";"
                                            Dim s As String = My.Computer.FileSystem.ReadAllText(pfss.Replace(".pdf", "Symbolica.csv"))
                                            s = Replace(s, sOld, sNew, , , CompareMethod.Text)
                                            My.Computer.FileSystem.WriteAllText(NewCsvName, s, False, CSVFileEncoding)
                                            newCsvCreated = True
                                        End If
                                        ' Member CSVs other than the merged one are deleted after
                                        ' the first has been copied.
                                        If pfss.Replace(".pdf", "Symbolica.csv") <> NewCsvName Then My.Computer.FileSystem.DeleteFile(pfss.Replace(".pdf", "Symbolica.csv"))
                                        Dim exportErrFilename As String = pfss.Replace(".pdf", "_ExportErr.log")
                                        ' A missing log makes ReadAllText throw into this member's
                                        ' Catch, which skips the remaining log steps for that
                                        ' member only.
                                        Dim s2 As String = My.Computer.FileSystem.ReadAllText(exportErrFilename)
                                        If s2.Trim.Length > 0 Then
                                            s2 = exportErrFilename + vbCrLf + s2
                                            ' A single pass: two consecutive breaks become one,
                                            ' but three become two.
                                            s2 = s2.Replace(vbCrLf + vbCrLf, vbCrLf)
                                            My.Computer.FileSystem.WriteAllText(NewErrLog, s2 + vbCrLf, True, CSVFileEncoding)
                                        End If
                                        My.Computer.FileSystem.DeleteFile(exportErrFilename)
                                        Dim exportallLogFilename As String = pfss.Replace(".pdf", "_ExportAll.log")
                                        Dim s3 As String = My.Computer.FileSystem.ReadAllText(exportallLogFilename)
                                        s3 = exportallLogFilename + vbCrLf + s3
                                        s3 = s3.Replace(vbCrLf + vbCrLf, vbCrLf)
                                        My.Computer.FileSystem.WriteAllText(NewAllLog, s3 + vbCrLf, True, CSVFileEncoding)
                                        My.Computer.FileSystem.DeleteFile(exportallLogFilename)
                                    Catch ex As Exception
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Error deleting PDF/CSV/ExportLog '" + pfss + "' after PDF-Concatenation", "TORTERIO.MelriTra.M_Main.Main", ex)
                                    End Try
                                Next
                            End If
                        End If
                    Next
                    ' Reached even when some groups failed to merge and were renamed.
                    bAllDwgProcsOK = True
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error occured (concatenate PDF's and CSV's)", "TORTERIO.MelriTra.Main", ex)
            End Try
        End If

        If Not Adobe Is Nothing Then
            Try
                Adobe.finalizeObj()
            Catch ex As Exception
            Finally
                Adobe = Nothing
            End Try
        End If

        If bAllDwgProcsOK Then
            Dim pdFlist As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(sTempDirectory, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.pdf"})
            If Not pdFlist Is Nothing AndAlso pdFlist.Count > 0 Then
                If My.Computer.FileSystem.DirectoryExists(destDirectory) Then
                    Try
                        ' The name is precise to the second. If the folder already exists, waiting
                        ' two seconds moves the timestamp past it before the name is built again.
                        Dim SymbolicaDestDir As String = destDirectory & "\" & "SYMBOLICA" & Format(Now, "yyyyMMddHHmmss")
                        If My.Computer.FileSystem.DirectoryExists(SymbolicaDestDir) Then
                            System.Threading.Thread.Sleep(2000)
                            SymbolicaDestDir = destDirectory & "\" & "SYMBOLICA" & Format(Now, "yyyyMMddHHmmss")
                        End If
                        My.Computer.FileSystem.CreateDirectory(SymbolicaDestDir)
                        If My.Computer.FileSystem.DirectoryExists(SymbolicaDestDir) Then
                            Dim MoveOrRenameOK As Boolean = True
                            ' Once any error log contains the marker, MoveOrRenameOK stays false,
                            ' so no further files are moved and the rollback below runs.
                            For Each pf In pdFlist
                                ' For a merged "X.pdf" this gives "XSymbolica_ExportErr.log", the
                                ' merged error log built for that group.
                                Dim sErrLg As String = Replace(pf, ".PDF", "Symbolica_ExportErr.log", , , CompareMethod.Text)
                                If My.Computer.FileSystem.FileExists(sErrLg) Then
                                    If My.Computer.FileSystem.ReadAllText(sErrLg).ToUpper.Contains("TORTERIOMsg_Error".ToUpper) Then
                                        MoveOrRenameOK = False
                                    End If
                                End If
                                If MoveOrRenameOK Then
                                    My.Computer.FileSystem.MoveFile(pf, SymbolicaDestDir & "\" & My.Computer.FileSystem.GetFileInfo(pf).Name)
                                End If
                            Next
                            Dim csvlist As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(sTempDirectory, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.csv"})
                            Dim allCsvText As String = ""
                            Dim csvError As Boolean = False
                            For Each cf In csvlist
                                ' "XSymbolica.csv" maps to "XSymbolica_ExportErr.log", the
                                ' same merged error log that was built next to the merged PDF.
                                Dim sErrLg As String = Replace(cf, ".CSV", "_ExportErr.log", , , CompareMethod.Text)
                                If My.Computer.FileSystem.FileExists(sErrLg) Then
                                    ' Logs are only read while no marker has been found yet. The
                                    ' flag may already be false from the PDF loop.
                                    If MoveOrRenameOK Then
                                        If My.Computer.FileSystem.ReadAllText(sErrLg).ToUpper.Contains("TORTERIOMsg_Error".ToUpper) Then
                                            MoveOrRenameOK = False
                                        End If
                                    End If
                                End If
                                If MoveOrRenameOK Then
                                    ' The first accepted CSV is copied whole, header included.
                                    ' Each later one must contribute only its data row.
                                    Dim InsertCsv As String = My.Computer.FileSystem.ReadAllText(cf, CSVFileEncoding)
                                    If allCsvText = "" Then
                                        allCsvText &= InsertCsv
                                    Else
                                        Dim CsvRows() As String = Split(InsertCsv, vbCrLf, , CompareMethod.Binary)
                                        ' "H\r\nD" splits into two parts and adds "D".
                                        ' "H\r\nD\r\n" or a CSV with several data rows splits into
                                        ' three or more parts and is rejected.
                                        If CsvRows.GetLength(0) = 2 Then
                                            allCsvText &= vbCrLf & CsvRows(1)
                                        Else
                                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Incorrect CSV-File as input ('" + cf + "')", "TORTERIO.MelriTra.Main")
                                            csvError = True
                                        End If
                                    End If
                                End If
                                If MoveOrRenameOK Then
                                    If My.Computer.FileSystem.FileExists(cf) Then My.Computer.FileSystem.DeleteFile(cf)
                                End If
                            Next
                            If MoveOrRenameOK AndAlso csvError = False Then
                                ' The same single-pass collapse: two consecutive breaks become
                                ' one, three become two.
                                allCsvText = Replace(allCsvText, vbCrLf + vbCrLf, vbCrLf, , , CompareMethod.Binary)
                                My.Computer.FileSystem.WriteAllText(SymbolicaDestDir & "\Symbolica01.csv", allCsvText, False, CSVFileEncoding)
                                ' A missing output file is also treated as a CSV error, which
                                ' triggers the rollback below.
                                csvError = Not My.Computer.FileSystem.FileExists(SymbolicaDestDir & "\Symbolica01.csv")
                            End If
                            If Not MoveOrRenameOK OrElse csvError Then
                                ' Rollback deletes every PDF and CSV in the new destination
                                ' folder, including those moved earlier in this run. The empty
                                ' folder itself remains.
                                Dim rejFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(SymbolicaDestDir, FileIO.SearchOption.SearchTopLevelOnly, "*.pdf", "*.csv")
                                For Each ritm In rejFiles
                                    Try
                                        My.Computer.FileSystem.DeleteFile(ritm)
                                    Catch ex As Exception

                                    End Try
                                Next
                            End If
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error creating destination directory ('" + SymbolicaDestDir + "')", "TORTERIO.MelriTra.Main")
                        End If
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Copying data to SambaShare failed with unknown error", "TORTERIO.MelriTra.Main", ex)
                    End Try
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("DestinationDirectory does not exist/not accessable ('" + destDirectory + "')", "TORTERIO.MelriTra.Main")
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("No PDF's created", "TORTERIO.MelriTra.Main")
            End If
        End If

        'finish
        'create error-log for runner-begleitdatei
        Dim retrieverTempfile As String = My.Computer.FileSystem.GetTempFileName
        ' The drawing itself was moved away, so this log sits at the first file's original path
        ' with ".ErrLog" appended.
        Dim Mes03ErrLogFile As String = sFirstFileName + ".ErrLog"
        ' Only if the export succeeds. The first write passes False and overwrites any earlier
        ' log, and the appends that follow add to it.
        If TORTERIOTools.TORTERIOMessaging.exportMessages(retrieverTempfile, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, False, LastMessageID) Then
            Try
                My.Computer.FileSystem.WriteAllText(Mes03ErrLogFile, vbCrLf & "TORTERIOMessagingExport for (First-)File '" & sFirstFileName & "':" + vbCrLf + My.Computer.FileSystem.ReadAllText(retrieverTempfile), False)
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving TORTERIOMessaging-Export into LogFile", "TORTERIO.MelriTra.Main")
            End Try
            Try
                ' What matches here are the merged group logs and the member logs of groups whose
                ' merge failed. Each is appended with its path as a header, then deleted.
                Dim ErrLgFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(sTempDirectory, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*ExportErr.log"})
                If Not ErrLgFiles Is Nothing AndAlso ErrLgFiles.Count > 0 Then
                    For Each szFN In ErrLgFiles
                        Dim sNextContent = My.Computer.FileSystem.ReadAllText(szFN)
                        My.Computer.FileSystem.WriteAllText(Mes03ErrLogFile, vbCrLf & "ExportErrLog of " & szFN & vbCrLf & sNextContent, True)
                        My.Computer.FileSystem.DeleteFile(szFN)
                    Next
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving ExportErr.log-Files into  global LogFile", "TORTERIO.MelriTra.Main")
            End Try
        End If
        'delete temp-file for TORTERIOMessagingExport
        If My.Computer.FileSystem.FileExists(retrieverTempfile) Then
            Try
                My.Computer.FileSystem.DeleteFile(retrieverTempfile)
            Catch ex As Exception
            End Try
        End If
        ' Turns off the log form that test mode turned on.
        If LogFormActive Then LogFormActive = False

    End Sub

    ''' <summary>
    ''' The only place sessions are created. It returns the session only when initAcadObj succeeds;
    ''' otherwise it finalizes the partly set-up object and returns Nothing, and exceptions are
    ''' logged, also giving Nothing. Every caller checks for Nothing.
    ''' </summary>
    Private Function getAcadInterface(WaitTimeSeconds As Integer) As AcadInterface
        getAcadInterface = Nothing
        Try
            Dim myAcad As New AcadInterface
            If myAcad.initAcadObj(WaitTimeSeconds) Then getAcadInterface = myAcad Else myAcad.myFinalize()
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("ExportDms01 - getAcadInterface failed", "TORTERIO.MelriTra.getAcadInterface", ex)
        End Try
    End Function

End Module
