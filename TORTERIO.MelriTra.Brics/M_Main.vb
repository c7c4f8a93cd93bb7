' Runs one unattended batch. It reads a source DWG path, a work-folder root and a share root from
' the command line, moves every DWG beside the source into a new timestamped work folder, and
' calls exportDocument_BRICS on each group of those DWGs through AcadInterface. After each group
' it writes the first Symbolica CSV it finds under a name derived by getFileName. It then moves
' the PDFs to a new timestamped folder on the share and merges the CSVs there into
' Symbolica01.csv. A single tOK flag carries success from stage to stage; once it is false, every
' later stage is skipped except closing the CAD session and writing the ErrLog beside the source
' file.
Imports System.Text

#Const DEBUG = 1
Module M_Main
    Private Const isDebugMode As Boolean = False

    ''' <summary>
    ''' Used only to name the CAD product in log messages.
    ''' </summary>
    Private Const CADProductName As String = "BricsCAD"
    ''' <summary>
    ''' Shared by the CSV rewrite and the merge step: every CSV written here uses this encoding, and
    ''' each CSV is read with it at merge time.
    ''' </summary>
    Public CSVFileEncoding As Encoding = Encoding.UTF8

    Sub Main()
        Dim tCmdArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
        ' Records the newest message ID before any work starts, so the export at the end contains
        ' only messages logged during this run.
        Dim tTORTERIOMsgFromID As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Dim tFileNameSource As String = ""
        ' Positional arguments: 0 is the source DWG path, 1 a PDF directory, 2 the root for the
        ' work folder and 3 the share root. Missing ones stay empty, and the checks below stop the
        ' run when 0, 2 or 3 is empty.
        If tCmdArgs.Count > 0 Then
            tFileNameSource = tCmdArgs.Item(0)
        End If
        Dim tPDFDestinationDir As String = ""
        If tCmdArgs.Count > 1 Then
            tPDFDestinationDir = tCmdArgs.Item(1)
        End If
        Dim tWorkDirName As String = ""
        If tCmdArgs.Count > 2 Then
            tWorkDirName = tCmdArgs.Item(2)
        End If
        Dim tToSambaShareDir As String = ""
        If tCmdArgs.Count > 3 Then
            tToSambaShareDir = tCmdArgs.Item(3)
        End If

        ' Passed to every WaitForQuiescent call: once after the session starts and again before
        ' each group.
        Dim tWaitTimeSecondsBricsCADStart As Integer = 20
        Dim tNoExit As Boolean = False
        ' Passed to initAcadObj through getAcadInterface; the -T option overrides it.
        Dim tWaitTimeSecondsBricsCADInit As Integer = 10
        Dim tRunDayOfWeek As Boolean = False
        Dim tRunTime As Integer = 1
        Dim tRunLogActive As Boolean = False
        ' X - Don't Exit BricsCAD-processes (for tests)
        ' T8 - Sets WaitTimeSecondsBricsCADInit = 8
        ' R5 - Runs on any day, but if there's other actions, not later than Hour 5 (from 0 to 5)
        ' L - Logging on Userdesktop
        If tCmdArgs.Count > 4 Then
            Dim tTmpInt As Integer
            For tZ As Integer = 4 To tCmdArgs.Count - 1
                If tCmdArgs.Item(tZ).ToUpper.StartsWith("-T") Then
                    ' Mid from position 3 skips "-T", so "-T8" gives 8. "-T" or "-Tx" gives 0,
                    ' which keeps the default of 10.
                    tTmpInt = CInt(Val(Mid(tCmdArgs.Item(tZ), 3)))
                    If tTmpInt > 0 Then tWaitTimeSecondsBricsCADInit = tTmpInt
                ElseIf tCmdArgs.Item(tZ).StartsWith("-") Then
                    If tCmdArgs.Item(tZ).ToUpper.Contains("R") Then
                        ' IndexOf is zero-based and Mid is one-based, so adding 2 starts just
                        ' after the R. For "-LR3" the R is at index 2, Mid starts at 4 and the
                        ' result is 3. R0 or R1 leaves tRunTime at 1.
                        tTmpInt = CInt(Val(Mid(tCmdArgs.Item(tZ), tCmdArgs.Item(tZ).ToUpper.IndexOf("R") + 2)))
                        If tTmpInt > 1 Then tRunTime = tTmpInt
                        tRunDayOfWeek = True
                    ElseIf tCmdArgs.Item(tZ).ToUpper.Contains("C") Then
                        Shell("C:\WORK\TORTERIOAcadAppsBaseNET\SymbolicaNET_RobotServerAddONs\TORTERIO_ExportDms04_TestAN_BC_23_00_x64_C_manuallyPrepare2.bat", AppWinStyle.NormalFocus, True)
                    End If
                    ' Set again by every dash argument other than -T, so when several are given,
                    ' the last one decides whether logging is on.
                    tRunLogActive = tCmdArgs.Item(tZ).ToUpper.Contains("L")
                Else
                    If tCmdArgs.Item(tZ).ToUpper.Contains("X") Then tNoExit = True
                End If
            Next
        End If
        ' Set before any work so that later messages reach the log form; the flag is cleared again
        ' at the end of Main.
        If tRunLogActive Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.LogFormActive = True
            TORTERIO.TORTERIOTools.TORTERIOMessaging.LogFormOnTop = True
        End If

        Dim tOK As Boolean = True

        ' A missing or nonexistent source file stops the run without adding a message, while each
        ' later check logs one.
        If tOK Then tOK = tFileNameSource.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(tFileNameSource)
        If tOK Then
            tOK = tToSambaShareDir.Trim.Length > 0
            If Not tOK Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("No destination-directory given in parameters", "TORTERIO.MelriTra.Main", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If

        If tOK Then
            tOK = tWorkDirName.Trim.Length > 0
            If Not tOK Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("No temporary-directory-name given in parameters", "TORTERIO.MelriTra.Main", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If

        'Create working dir
        Dim tWorkDir As String = ""
        If tOK Then
            ' The "ff" part adds hundredths of a second, so two runs started within the same
            ' second still get separate folders.
            tWorkDir = tWorkDirName & "\" & Format(Now, "yyyyMMddHHmmssff")
            Try
                My.Computer.FileSystem.CreateDirectory(tWorkDir)
                If My.Computer.FileSystem.DirectoryExists(tWorkDir) = False Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error creating Temp-Directory '" & tWorkDir & "'", "TORTERIO.MelriTra.M_Main.Main", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    tOK = False
                End If
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error creating Temp-Directory '" & tWorkDir & "'", "TORTERIO.MelriTra.M_Main.Main", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                tOK = False
            End Try
        End If

        'Move every DWG in Filename-Source-Dir into workdir
        If tOK Then
            Try
                ' The whole top level of the source file's directory is taken, not just the named
                ' file, so every DWG there moves into the work folder. If there is no DWG at all,
                ' the run ends without a message.
                Dim tBaseDir As String = My.Computer.FileSystem.GetFileInfo(tFileNameSource).DirectoryName()
                Dim tRoboFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(tBaseDir, FileIO.SearchOption.SearchTopLevelOnly, "*.dwg")
                If tRoboFiles IsNot Nothing AndAlso tRoboFiles.Count > 0 Then
                    For Each tRoboFil As String In tRoboFiles
                        My.Computer.FileSystem.MoveFile(tRoboFil, tWorkDir & "\" & My.Computer.FileSystem.GetFileInfo(tRoboFil).Name)
                    Next
                Else
                    tOK = False
                End If
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown Error moving Files to Temp-Directory '" & tWorkDir & "'", "TORTERIO.MelriTra.M_Main.Main", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                tOK = False
            End Try
        End If

        'CREATE PDF
        Dim tAcadInterface As AcadInterface = Nothing
        If tOK Then
            'New BICS-instance needed?
            Try
                Dim tSrcFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(tWorkDir, FileIO.SearchOption.SearchTopLevelOnly, "*.dwg")
                If tSrcFiles IsNot Nothing AndAlso tSrcFiles.Count > 0 Then
                    Dim tSortedListDWGFiles As New SortedDictionary(Of String, SortedList(Of String, String))
                    Dim tSortedListFiles As SortedList(Of String, String) = Nothing
                    For Each tFileIn As String In tSrcFiles
                        Dim tFileInShort As String = My.Computer.FileSystem.GetFileInfo(tFileIn).Name
                        ' Groups are keyed by the first 21 characters in upper case; Left returns
                        ' the whole name when it is shorter. For example,
                        ' PLANT01-ISO_00001_BL01.dwg and PLANT01-ISO_00001_BL02.dwg both give
                        ' PLANT01-ISO_00001_BL0 and are exported together.
                        Dim tFileInLeft As String = Left(tFileInShort, 21).ToUpper
                        If tSortedListDWGFiles.ContainsKey(tFileInLeft) Then
                            tSortedListFiles = tSortedListDWGFiles.Item(tFileInLeft)
                        Else
                            tSortedListFiles = New SortedList(Of String, String)
                            tSortedListDWGFiles.Add(tFileInLeft, tSortedListFiles)
                        End If
                        ' Full paths are unique, so Add cannot collide, and each group's files are
                        ' kept in sorted path order.
                        tSortedListFiles.Add(tFileIn, tFileIn)
                    Next
                    Debug.Print("YY")
                    If tSortedListDWGFiles IsNot Nothing AndAlso tSortedListDWGFiles.Count > 0 Then


                        Try
                            ' If the session cannot be set up, tOK turns false and the loop below
                            ' skips every group. The AndAlso keeps a Nothing interface from being
                            ' called.
                            tAcadInterface = getAcadInterface(tWaitTimeSecondsBricsCADInit)
                            tOK = (tAcadInterface IsNot Nothing) AndAlso tAcadInterface.WaitForQuiescent(tWaitTimeSecondsBricsCADStart, False)
                        Catch ex As Exception
                            tOK = False
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error occured (" & CADProductName & " Process-Start for complete application)", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End Try


                        ' Groups are processed in sorted key order. The first group whose wait or
                        ' export fails sets tOK to false, and every later group is skipped.
                        For Each tDwgGroup As SortedList(Of String, String) In tSortedListDWGFiles.Values
                            If tOK Then
                                ' Copies the group's paths into an array sized to the count,
                                ' because the export call takes an array.
                                Dim tGroupFiles(tDwgGroup.Values.Count - 1) As String
                                tDwgGroup.Values.CopyTo(tGroupFiles, 0)
                                tOK = tAcadInterface.WaitForQuiescent(tWaitTimeSecondsBricsCADStart, False) AndAlso tAcadInterface.exportDocument_BRICS(tGroupFiles)
                                Debug.Print("xxx")
                                Dim tSuccessExport As Boolean = False
                                For Each tFileIn As String In tGroupFiles
                                    ' The CAD export is expected to write the CSV beside the DWG.
                                    ' For example, A.DWG becomes ASymbolica.csv; the extension is
                                    ' matched in any case.
                                    Dim tSymbolicaCsvFile As String = Replace(tFileIn, ".DWG", "Symbolica.csv", , , CompareMethod.Text)
                                    If My.Computer.FileSystem.FileExists(tSymbolicaCsvFile) Then

                                        ' Only the first Symbolica CSV found in a group is
                                        ' rewritten into the target CSV; those for the rest of the
                                        ' group are only deleted below.
                                        If tSuccessExport = False Then
                                            Dim tFileName As String = getFileName(tFileIn)
                                            ' Drops the four characters ".dwg" that getFileName
                                            ' appends, keeping the directory and the derived base
                                            ' name.
                                            Dim tFileNameTmp As String = Left(tFileName, tFileName.Length - 4)

                                            ' A row matches only when the PDF name follows a line
                                            ' break and ends at a semicolon, so a name on the
                                            ' file's first line stays unchanged. Using the ISO
                                            ' example in getFileName, CRLF +
                                            ' PLANT01-L100_ISO_BL01.PDF; becomes CRLF +
                                            ' PLANT01-L100_ISO.PDF;.
                                            Dim tFileNameTmpOldSearch As String = vbCrLf & My.Computer.FileSystem.GetFileInfo(tFileIn).Name.ToUpper.Replace(".DWG", ".PDF") & ";"
                                            Dim tFileNameTmpNewReplace As String = vbCrLf & My.Computer.FileSystem.GetFileInfo(tFileNameTmp & ".PDF").Name.ToUpper & ";"

                                            Dim tFileContent = My.Computer.FileSystem.ReadAllText(tSymbolicaCsvFile)
                                            tFileContent = Replace(tFileContent, tFileNameTmpOldSearch, tFileNameTmpNewReplace, , , CompareMethod.Text)

                                            ' Written to the work folder as the derived name plus
                                            ' .csv, replacing any file of that name; the merge
                                            ' step reads it later.
                                            My.Computer.FileSystem.WriteAllText(tFileNameTmp & ".csv", tFileContent, False, CSVFileEncoding)
                                            tSuccessExport = True
                                        End If

                                        ' Deleted whether or not it was rewritten, so no Symbolica
                                        ' CSV is left for the merge step.
                                        My.Computer.FileSystem.DeleteFile(tSymbolicaCsvFile)
                                    End If
                                Next
                            End If
                        Next
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting DWG-files to convert to PDF '*_renamedToError.*'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                End If
            Catch ex As Exception
                ' Any exception during grouping, export or CSV rewrite ends up here and sets tOK
                ' to false, so nothing is copied to the share.
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error converting DWG-files to PDF '*_renamedToError.*'", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                tOK = False
            End Try
        End If
        ' Runs whatever the export result was, so a session that was set up is still finalized
        ' after a failure. Errors while closing are logged and do not change tOK.
        If tAcadInterface IsNot Nothing Then
            Try
                Try
                    tAcadInterface.myFinalize()
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error occured closing " & CADProductName, ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try
            Finally
                tAcadInterface = Nothing
            End Try
        End If


        'Copy data to SambaShare
        Dim tCopySuccess As Boolean = tOK
        ' Copying happens only when every earlier stage succeeded.
        If tCopySuccess Then
            Dim tFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(tWorkDir, FileIO.SearchOption.SearchTopLevelOnly, "*.pdf")

            If tFiles IsNot Nothing AndAlso tFiles.Count > 0 Then
                If My.Computer.FileSystem.DirectoryExists(tToSambaShareDir) Then
                    Try
                        ' The timestamp is accurate to the second. If the folder already exists,
                        ' waiting two seconds and recomputing gives a later name, which is not
                        ' checked again.
                        Dim tDestinationDir As String = tToSambaShareDir & "\SYMBOLICA" & Format(Now, "yyyyMMddHHmmss")
                        If My.Computer.FileSystem.DirectoryExists(tDestinationDir) Then
                            Threading.Thread.Sleep(2000)
                            tDestinationDir = tToSambaShareDir & "\SYMBOLICA" & Format(Now, "yyyyMMddHHmmss")
                        End If
                        My.Computer.FileSystem.CreateDirectory(tDestinationDir)
                        If My.Computer.FileSystem.DirectoryExists(tDestinationDir) Then
                            ' tMoveFile is never reset. Once a marked error log is found, that PDF
                            ' and every later one stay in the work folder, and the cleanup below
                            ' deletes the PDFs already moved.
                            Dim tMoveFile As Boolean = True
                            For Each tPDFFile As String In tFiles
                                ' Each PDF's error log is named by replacing ".PDF", in any
                                ' case, with "Symbolica_ExportErr.log". The marker text is
                                ' compared case-insensitively.
                                Dim tErrFile As String = Replace(tPDFFile, ".PDF", "Symbolica_ExportErr.log", , , CompareMethod.Text)

                                If My.Computer.FileSystem.FileExists(tErrFile) Then
                                    If My.Computer.FileSystem.ReadAllText(tErrFile).ToUpper.Contains("TORTERIOMsg_Error".ToUpper) Then tMoveFile = False
                                End If
                                If tMoveFile Then
                                    My.Computer.FileSystem.MoveFile(tPDFFile, My.Computer.FileSystem.CombinePath(tDestinationDir, My.Computer.FileSystem.GetFileInfo(tPDFFile).Name))
                                End If
                            Next


                            'Rescue existing csv-files-content
                            Dim tCsvFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(tWorkDir, FileIO.SearchOption.SearchTopLevelOnly, "*.csv")
                            ' CSVs are merged only if no PDF error was found, and each CSV's own
                            ' error log can also stop the merge.
                            Dim tCsvFilesContent As String = ""
                            Dim tCsvFilesContentError As Boolean = False
                            For Each tCsvFile As String In tCsvFiles
                                ' CSV error logs use the suffix "_ExportErr.log", not the
                                ' Symbolica one used for PDFs.
                                Dim tErrFile As String = Replace(tCsvFile, ".CSV", "_ExportErr.log", , , CompareMethod.Text)
                                If My.Computer.FileSystem.FileExists(tErrFile) Then
                                    If tMoveFile AndAlso My.Computer.FileSystem.ReadAllText(tErrFile).ToUpper.Contains("TORTERIOMsg_Error".ToUpper) Then tMoveFile = False
                                End If

                                If tMoveFile Then
                                    Dim tCsv As String = My.Computer.FileSystem.ReadAllText(tCsvFile, CSVFileEncoding)

                                    ' The first non-empty CSV is taken whole, header included.
                                    ' Each later CSV must split on CRLF into exactly two parts,
                                    ' and only the second is appended. For example, "H" CRLF "D"
                                    ' gives two parts and D is appended, while a trailing CRLF
                                    ' gives three parts and marks the merge as failed.
                                    If tCsvFilesContent = "" Then
                                        tCsvFilesContent &= tCsv
                                    Else
                                        Dim tCsvArr As String() = Split(tCsv, vbCrLf)
                                        If tCsvArr.GetLength(0) = 2 Then
                                            tCsvFilesContent &= vbCrLf & tCsvArr(1)
                                        Else
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Incorrect CSV-File as input ('" & tCsvFile & "')", "TORTERIO.MelriTra.Main", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            tCsvFilesContentError = True
                                        End If
                                    End If
                                End If
                                ' CSVs are deleted from the work folder only while no error has
                                ' been found; otherwise they stay for inspection.
                                If tMoveFile AndAlso My.Computer.FileSystem.FileExists(tCsvFile) Then
                                    My.Computer.FileSystem.DeleteFile(tCsvFile)
                                End If
                            Next

                            If tMoveFile AndAlso tCsvFilesContentError = False Then
                                ' A single pass: two line breaks in a row become one, but a run of
                                ' three becomes two.
                                tCsvFilesContent = Replace(tCsvFilesContent, vbCrLf & vbCrLf, vbCrLf)
                                My.Computer.FileSystem.WriteAllText(tDestinationDir & "\Symbolica01.csv", tCsvFilesContent, False, CSVFileEncoding)
                                ' From here on, the flag also reports whether the merged file was
                                ' written.
                                tCsvFilesContentError = My.Computer.FileSystem.FileExists(tDestinationDir & "\Symbolica01.csv") = False
                            End If
                            ' On any error, the PDFs and CSVs already in the share folder are
                            ' deleted one by one and failures are ignored; the folder itself
                            ' remains.
                            If (tMoveFile = False) OrElse (tCsvFilesContentError) Then
                                Dim tFilesToDelete As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(tDestinationDir, FileIO.SearchOption.SearchTopLevelOnly, "*.pdf", "*.csv")
                                For Each tFile As String In tFilesToDelete
                                    Try
                                        My.Computer.FileSystem.DeleteFile(tFile)
                                    Catch ex As Exception
                                        'nothing
                                    End Try
                                Next
                            End If
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error creating destination directory ('" & tDestinationDir & "')", "TORTERIO.MelriTra.Main", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                    Catch ex As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Copying data to SambaShare failed with unknown error", "TORTERIO.MelriTra.Main", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End Try
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("DestinationDirectory does not exist/not accessable ('" & tToSambaShareDir & "')", "TORTERIO.MelriTra.Main", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("No PDF's created", "TORTERIO.MelriTra.Main", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End If

        ' GetTempFileName creates an empty temporary file, which exportMessages fills and which is
        ' deleted at the end.
        Dim tTmpFileName As String = My.Computer.FileSystem.GetTempFileName
        ' The full source path with .ErrLog appended, so X.dwg gets X.dwg.ErrLog.
        Dim tErrLogFilenameTmp As String = tFileNameSource & ".ErrLog"
        ' The export starts after tTORTERIOMsgFromID. The ErrLog beside the source file is
        ' overwritten first, and the per-file export logs are then appended.
        If TORTERIO.TORTERIOTools.TORTERIOMessaging.exportMessages(tTmpFileName, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, False, tTORTERIOMsgFromID) Then
            Try
                My.Computer.FileSystem.WriteAllText(tErrLogFilenameTmp, vbCrLf & "TORTERIOMessagingExport for (First-)File '" & tFileNameSource & "':" & vbCrLf & My.Computer.FileSystem.ReadAllText(tTmpFileName), False)
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving TORTERIOMessaging-Export into LogFile", "TORTERIO.MelriTra.Main", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
            Try
                ' The pattern matches both the PDF error logs and the CSV error logs. Each one is
                ' appended to the ErrLog and then deleted from the work folder.
                Dim tExportErrFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(tWorkDir, FileIO.SearchOption.SearchTopLevelOnly, "*ExportErr.log")
                If tExportErrFiles IsNot Nothing AndAlso tExportErrFiles.Count > 0 Then
                    For Each tExportErrFile As String In tExportErrFiles
                        My.Computer.FileSystem.WriteAllText(tErrLogFilenameTmp, vbCrLf & "ExportErrLog of " & tExportErrFile & vbCrLf & My.Computer.FileSystem.ReadAllText(tExportErrFile), True)
                        My.Computer.FileSystem.DeleteFile(tExportErrFile)
                    Next
                End If
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving ExportErr.log-Files into  global LogFile", "TORTERIO.MelriTra.Main", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
        End If
        If My.Computer.FileSystem.FileExists(tTmpFileName) Then
            Try
                My.Computer.FileSystem.DeleteFile(tTmpFileName)
            Catch ex As Exception

            End Try
        End If
        ' Clears the log-form flag that the L option may have set.
        If TORTERIO.TORTERIOTools.TORTERIOMessaging.LogFormActive = True Then TORTERIO.TORTERIOTools.TORTERIOMessaging.LogFormActive = False

    End Sub

    ''' <summary>
    ''' Derives the target DWG path from a drawing name of the form prefix, dash, then
    ''' underscore-separated parts; it is called from Main's CSV rewrite. The directory is kept, and
    ''' the name comes back in upper case with a lowercase ".dwg".
    ''' </summary>
    Private Function getFileName(tFileNameSource As String) As String
        getFileName = tFileNameSource
        Dim tCurDir As String = My.Computer.FileSystem.GetFileInfo(tFileNameSource).DirectoryName()
        Dim tCurFileName As String = My.Computer.FileSystem.GetFileInfo(tFileNameSource).Name().ToUpper.Replace(".DWG", "")
        Dim tSystemTmp As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(tCurFileName, 0, "-")
        ' Starting Mid at the prefix length plus 2 skips the prefix and the one character after
        ' it. If the returned prefix is PLANT01, PLANT01-L100_ISO_BL01 leaves L100_ISO_BL01.
        Dim tFileNameTmp As String = Mid(tCurFileName, tSystemTmp.Length + 2)
        Dim tFileSplit As String() = tFileNameTmp.Split({"_"c})

        ' The test looks at the full path. In the ISO example, the parts L100, ISO and BL01 give
        ' PLANT01-L100_ISO.dwg.
        If tFileNameSource.ToUpper.Contains("_ISO") AndAlso tFileNameSource.ToUpper.Contains("_BL") Then
            Dim tTmpFileName As String = tFileSplit(0)
            ' An upper bound above 1 means at least three parts; with exactly two, only the first
            ' part is kept.
            If tFileSplit.GetUpperBound(0) > 1 Then
                tTmpFileName &= "_" & tFileSplit(1)
            End If
            Dim tTmpFileName2 As String = tSystemTmp & "-" & tTmpFileName
            getFileName = My.Computer.FileSystem.CombinePath(tCurDir, tTmpFileName2 & ".dwg")
        Else
            Dim tTmpFileName2 As String = ""
            ' Parts from index 2 onward are joined with underscores and the prefix is dropped. For
            ' example, L100_A_B_C gives B_C.dwg; with fewer than three parts the name is empty and
            ' only ".dwg" remains.
            For tZ As Integer = 2 To tFileSplit.GetUpperBound(0)
                tTmpFileName2 &= tFileSplit(tZ) & "_"
            Next
            Do While tTmpFileName2.EndsWith("_")
                tTmpFileName2 = Left(tTmpFileName2, tTmpFileName2.Length - 1)
            Loop
            getFileName = My.Computer.FileSystem.CombinePath(tCurDir, tTmpFileName2 & ".dwg")
        End If
    End Function

    ''' <summary>
    ''' Returns a ready interface or Nothing. Main treats Nothing as failure, so a caller never
    ''' receives a half-initialized instance.
    ''' </summary>
    Private Function getAcadInterface(WaitTimeSeconds As Integer) As AcadInterface
        getAcadInterface = Nothing
        Try
            Dim tAcadInterface As New AcadInterface
            If tAcadInterface.initAcadObj(WaitTimeSeconds) Then
                getAcadInterface = tAcadInterface
            Else
                ' When initialization reports failure, the new instance is finalized here, because
                ' Main only finalizes interfaces it receives.
                tAcadInterface.myFinalize()
            End If
        Catch ex As Exception
            ' Exceptions are logged and the function returns Nothing, which makes Main set tOK to
            ' false.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("ExportDms01 - getAcadInterface failed", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Function
End Module
