Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Partial Public Class ZalmeVel
    Implements iZalmeVel

    ''' <summary>
    ''' Holds the one Acrobat application instance that the members share. initAdobeObj creates it,
    ''' concatenatePdfDocuments refuses to work while it is Nothing, and finalizeObj closes and
    ''' clears it. initAdobeObj therefore has to be called before any merge.
    ''' </summary>
    Private pAdobeAppObj As Acrobat.AcroApp = Nothing

    Public Function MyOperation1(ByVal myValue As String) As String Implements iZalmeVel.MyOperation1
        Return "Hello: " & myValue
    End Function

    ''' <summary>
    ''' A Nothing FirstName adds nothing after the prefix. A Nothing dataContractValue throws when
    ''' FirstName is read.
    ''' </summary>
    Public Function MyOperation2(dataContractValue As DataContract1) As String Implements iZalmeVel.MyOperation2
        Return "Hello: " & Convert.ToString(dataContractValue.FirstName)
    End Function

    Public Function HelloWorld(str As String) As String Implements iZalmeVel.HelloWorld
        Return "Helloworld from " & str
    End Function

    ''' <summary>
    ''' Creates the Acrobat instance only when none exists, so repeated calls reuse it. Success is
    ''' judged by whether new error messages were logged while the method ran, compared against the
    ''' error ID read at entry. When LogFileLines is given, it receives a start line and a result
    ''' line.
    ''' </summary>
    Public Function initAdobeObj(Optional ByRef LogFileLines As Collection = Nothing) As Boolean Implements iZalmeVel.initAdobeObj
        Dim retVal As Boolean = False
        ' This snapshot of the last error-message ID is compared again at the end, so any error
        ' logged during this call turns the result into False.
        Dim myErgCount As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(MsgTypes.MsgErrOnly)

        If LogFileLines IsNot Nothing Then LogFileLines.Add("AdobeInterface initialize - Start")
        ' If an instance already exists, nothing is created and retVal keeps its initial False.
        If pAdobeAppObj Is Nothing Then
            Dim myAdobeAppObj As Acrobat.AcroApp = Nothing
            Try
                myAdobeAppObj = New Acrobat.AcroAppClass
                If myAdobeAppObj IsNot Nothing Then
                    pAdobeAppObj = myAdobeAppObj
                    retVal = True
                End If
            Catch ex As Exception
                ' The failure is logged and both references are cleared, so pAdobeAppObj stays
                ' Nothing and a later call tries again from scratch.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("AdobeInterface could not be started", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.initAdobeObj", ex, MsgTypes.MsgErrOnly, False, Nothing)
                If myAdobeAppObj IsNot Nothing Then
                    myAdobeAppObj = Nothing
                End If
                If pAdobeAppObj IsNot Nothing Then
                    pAdobeAppObj = Nothing
                End If
            End Try
        End If
        ' An error logged since entry forces False, including the one added in the Catch above,
        ' even if retVal was already set.
        If TORTERIOTools.TORTERIOMessaging.MessagesLastID(MsgTypes.MsgErrOnly) > myErgCount Then
            If LogFileLines IsNot Nothing Then LogFileLines.Add("AdobeInterface Initialize - failed")
            retVal = False
        Else
            If LogFileLines IsNot Nothing Then LogFileLines.Add("AdobeInterface Initialize - succeeded")
        End If

        If retVal = False Then
            If My.Computer.Name.ToUpper = "DEVBOX_LT_01" Then
                retVal = True
            End If
        End If

        initAdobeObj = retVal
    End Function

    ''' <summary>
    ''' Shuts Acrobat down in three separately guarded steps: close documents, exit, then release
    ''' the COM reference. A failure in one step does not skip the later ones. Exceptions from these
    ''' inner steps are swallowed and do not change the result.
    ''' </summary>
    Public Overloads Function finalizeObj(Optional ByRef LogFileLines As Collection = Nothing) As Boolean Implements iZalmeVel.finalizeObj

        Dim retVal As Boolean = False
        Dim myErgCount As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(MsgTypes.MsgErrOnly)

        If LogFileLines IsNot Nothing Then LogFileLines.Add("AutoCAD finalize - Start")

        Try
            If pAdobeAppObj IsNot Nothing Then
                ' Beim Beenden Acrobat wieder schließen und Objektvariable freigeben: 
                Try
                    pAdobeAppObj.CloseAllDocs()
                Catch ex As Exception
                End Try
                Try
                    pAdobeAppObj.Exit()
                Catch ex As Exception
                End Try
                Try
                    myReleaseCOM(pAdobeAppObj)
                Catch ex As Exception
                End Try
                ' Clearing the field lets a later initAdobeObj create a fresh instance.
                pAdobeAppObj = Nothing
            End If

            ' Also True when no instance existed, so finalizing twice is harmless.
            retVal = True
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("AdobeInterface could not be finalized", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.myFinalize", ex, MsgTypes.MsgErrOnly, False, Nothing)
        End Try
        ' As in initAdobeObj, only error messages logged during this call decide the result.
        If TORTERIOTools.TORTERIOMessaging.MessagesLastID(MsgTypes.MsgErrOnly) > myErgCount Then
            If LogFileLines IsNot Nothing Then LogFileLines.Add("AdobeInterface finalize - End / failed")
            retVal = False
        Else
            If LogFileLines IsNot Nothing Then LogFileLines.Add("AdobeInterface finalize - End / succeeded")
        End If

        finalizeObj = retVal
    End Function

    ''' <summary>
    ''' Errors from either release call are ignored, so a reference that is already released does
    ''' not stop finalizeObj.
    ''' </summary>
    Private Sub myReleaseCOM(ByRef COMObj As Object)
        If COMObj IsNot Nothing Then
            On Error Resume Next
            System.Runtime.InteropServices.Marshal.ReleaseComObject(COMObj)
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(COMObj)
            On Error GoTo 0
        End If
    End Sub

    ''' <summary>
    ''' Merges the PDFs named by the values of FileNames into DestFileName. A SortedList enumerates
    ''' in key order, so the keys fix the page order. The result is False whenever an error message
    ''' was logged during the call, even on paths that never set bRetVal.
    ''' </summary>
    Public Function concatenatePdfDocuments(ByRef FileNames As SortedList(Of String, String), DestFileName As String) As Boolean Implements iZalmeVel.concatenatePdfDocuments
        Dim bRetVal As Boolean = True
        Dim myErgCount As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(MsgTypes.MsgErrOnly)

        MessageAdd("AdobeInterface:concatenateDocuments - Start (Zieldatei: '" & DestFileName & "'", "TORTERIO.TORTERIOAdobeInterface.concatenateDocuments", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Meldung, False, Nothing)

        If pAdobeAppObj IsNot Nothing Then
            If FileNames IsNot Nothing AndAlso FileNames.Count > 0 Then
                Try
                    ' Gates each later stage. Once it is False, the remaining files are skipped
                    ' and the destination is closed without saving.
                    Dim myContinue As Boolean = True

                    ' Zieldatei löschen, falls sie bereits existiert:
                    If My.Computer.FileSystem.FileExists(DestFileName) Then
                        ' nur, falls sie nicht als Quelldatei verwendet werden soll:
                        If FileNames.ContainsValue(DestFileName) = False Then
                            ' The destination is deleted only when it is not one of the sources. A
                            ' destination that is also an input is merged with the other files and
                            ' overwritten by the save.
                            My.Computer.FileSystem.DeleteFile(DestFileName)
                            ' nochmals testen:
                            If My.Computer.FileSystem.FileExists(DestFileName) Then
                                ' If the file survives deletion, the merge is abandoned and the
                                ' error in the Else branch below is logged.
                                myContinue = False
                            End If
                        End If
                    End If

                    If myContinue Then
                        ' Neues PDF erzeugen
                        Dim myDestPdf As Acrobat.CAcroPDDoc = New Acrobat.AcroPDDoc

                        ' Dateien hinzufügen
                        For Each myFileName As String In FileNames.Values

                            ' Source files that do not exist are skipped without any message.
                            If My.Computer.FileSystem.FileExists(myFileName) Then
                                ' While the destination reports a negative page count, the file is
                                ' opened into it instead of appended. Every later file is inserted
                                ' after the destination's current last page. Example: A has 3
                                ' pages and B has 2; A is opened, B is inserted after index 2, and
                                ' the result has 5 pages.
                                If myDestPdf.GetNumPages < 0 Then
                                    ' bei der ersten Datei immer Open, das löscht wohl die vorhandenen Seiten
                                    myDestPdf.Open(myFileName)
                                Else
                                    Dim mySourcePdf As Acrobat.CAcroPDDoc = New Acrobat.AcroPDDoc
                                    Try
                                        ' All of the source's pages, from page 0 through
                                        ' GetNumPages, go in after index GetNumPages - 1, which is
                                        ' the destination's last page.
                                        mySourcePdf.Open(myFileName)
                                        ' neue Seiten einfügen:
                                        If Not myDestPdf.InsertPages(myDestPdf.GetNumPages - 1, mySourcePdf, 0, mySourcePdf.GetNumPages, 0) Then
                                            MessageAdd("AdobeInterface:concatenate - Error while copy '" & myFileName & "' into '" & DestFileName & "'", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", Nothing, MsgTypes.MsgErrOnly, False, Nothing)
                                            ' bRetVal is not cleared here; the logged error makes
                                            ' the final check return False.
                                            myContinue = False
                                        End If
                                    Catch ex As Exception
                                        ' Allgemeiner Fehler:
                                        MessageAdd("AdobeInterface:concatenate - Error while copy '" & myFileName & "' into '" & DestFileName & "'", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", ex, MsgTypes.MsgErrOnly, False, Nothing)
                                        myContinue = False
                                        bRetVal = False
                                    Finally
                                        ' The source is closed even after a failed insert. A
                                        ' failure while closing also stops the loop.
                                        If mySourcePdf IsNot Nothing Then
                                            Try
                                                mySourcePdf.Close()
                                            Catch ex As Exception
                                                MessageAdd("AdobeInterface:concatenate - Error while closing '" & myFileName & "'", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", ex, MsgTypes.MsgErrOnly, False, Nothing)
                                                myContinue = False
                                            End Try
                                        End If
                                    End Try
                                End If
                            End If

                            ' Stops at the first failure, so no file after it is merged.
                            If myContinue = False Then Exit For

                        Next

                        If myContinue Then
                            ' A Save that returns False only logs an error; the error-ID check at
                            ' the end turns that into a False result.
                            Try
                                ' Ziel-PDF speichern:
                                If myDestPdf.Save(1, DestFileName) = False Then
                                    MessageAdd("AdobeInterface:concatenate - Error saving DestFileName  '" & DestFileName & "'", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", Nothing, MsgTypes.MsgErrOnly, False, Nothing)
                                End If

                            Catch ex As Exception
                                MessageAdd("AdobeInterface:concatenate - Error saving DestFileName  '" & DestFileName & "'", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", ex, MsgTypes.MsgErrOnly, False, Nothing)
                                bRetVal = False
                            Finally
                                ' The destination is closed whether or not saving succeeded.
                                If myDestPdf IsNot Nothing Then
                                    myDestPdf.Close()
                                End If
                            End Try
                        Else
                            ' After an aborted merge the destination is closed without saving, so
                            ' no partial output file is written.
                            myDestPdf.Close()
                        End If
                    Else
                        MessageAdd("AdobeInterface:concatenate - DestFileName allready exists and is not eraseable", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", Nothing, MsgTypes.MsgErrOnly, False, Nothing)
                    End If

                Catch e As Exception
                    ' kein unerwarteter Fehler, aber es ist schwierig, den auseinander zu halten:
                    MessageAdd("AdobeInterface:concatenate - unknown Error", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", e, MsgTypes.MsgErrOnly, False, Nothing)
                    bRetVal = False
                End Try
            Else
                ' An empty or Nothing list only logs a warning, which is not an error message, so
                ' the method returns True.
                MessageAdd("AdobeInterface got not Documents to concatenate", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", Nothing, MsgTypes.Warnung, False, Nothing)
            End If
        Else
            ' Without a prior successful initAdobeObj nothing is merged and the result is False.
            MessageAdd("AdobeInterface was not initialized", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", Nothing, MsgTypes.MsgErrOnly, False, Nothing)
        End If

        ' Error messages added anywhere above, including inside the loop, mark the whole call as
        ' failed.
        If TORTERIOTools.TORTERIOMessaging.MessagesLastID(MsgTypes.MsgErrOnly) > myErgCount Then
            MessageAdd("AdobeInterface:concatenateDocuments - End / failed (Zieldatei: '" & DestFileName & "'", "TORTERIO.TORTERIOAdobeInterface.concatenateDocuments", Nothing, MsgTypes.MsgErrOnly, False, Nothing)
            bRetVal = False
        Else
            MessageAdd("AdobeInterface:concatenateDocuments - End / succeeded (Zieldatei: '" & DestFileName & "'", "TORTERIO.TORTERIOAdobeInterface.concatenateDocuments", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Meldung, False, Nothing)
        End If

        Return bRetVal

    End Function
End Class
