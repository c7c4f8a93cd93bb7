''' <summary>
''' The part of ZalmeVel that turns documents, and the wait for Acrobat Distiller. One instance serves
''' every call, so the Acrobat object of initAdobeObj is there for the calls after it.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Partial Public Class ZalmeVel

    ''' <summary>
    ''' Rotates every page of SourceFileName a quarter turn clockwise and saves the result as
    ''' DestFileName. Success is decided only by whether error messages were added during the call.
    ''' </summary>
    Public Function rotateDocument(SourceFileName As String, DestFileName As String) As Boolean Implements iZalmeVel.rotateDocument
        Dim bRetVal As Boolean = True
        ' This snapshot of the last error-message ID is compared at the end. Any error logged in
        ' between, from any step, makes the result False.
        Dim myErgCount As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrOnly)

        TORTERIOTools.TORTERIOMessaging.MessageAdd("AdobeInterface:rotateDocument - Start (Zieldatei: '" & DestFileName & "'", "TORTERIO.TORTERIOAdobeInterface.rotateDocument", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Meldung, False, Nothing)

        ' pAdobeAppObj is set by initAdobeObj, so that method must be called on this instance
        ' first.
        If pAdobeAppObj IsNot Nothing Then
            Dim myPdf As Acrobat.CAcroPDDoc = New Acrobat.AcroPDDoc
            Try
                If myPdf.Open(SourceFileName) Then
                    ' jede Seite eine Vierteldrehung im Uhrzeigersinn:
                    For myPageNo As Integer = 0 To myPdf.GetNumPages - 1
                        Dim myPage As Acrobat.CAcroPDPage = myPdf.AcquirePage(myPageNo)
                        ' The Mod keeps the rotation within 0 to 270. For example, a page at 270
                        ' becomes (270 + 90) Mod 360 = 0.
                        myPage.SetRotate((myPage.GetRotate + 90) Mod 360)
                    Next
                    ' A failed save is only logged here. The False result comes from the
                    ' message-ID check further down.
                    If myPdf.Save(1, DestFileName) = False Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("AdobeInterface:rotate - Error saving DestFileName  '" & DestFileName & "'", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.rotateDocument", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrOnly, False, Nothing)
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("AdobeInterface:rotate - Error opening '" & SourceFileName & "'", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.rotateDocument", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrOnly, False, Nothing)
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("AdobeInterface:rotate - unknown Error", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.rotateDocument", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrOnly, False, Nothing)
            Finally
                ' Close runs in every case, including when Open returned False or an exception was
                ' raised.
                myPdf.Close()
            End Try
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("AdobeInterface was not initialized", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.rotateDocument", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrOnly, False, Nothing)
        End If

        ' A failed open, a failed save, an exception or a missing Acrobat object each adds an
        ' error message, which raises the last ID above the snapshot.
        If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrOnly) > myErgCount Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("AdobeInterface:rotateDocument - End / failed (Zieldatei: '" & DestFileName & "'", "TORTERIO.TORTERIOAdobeInterface.rotateDocument", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgErrOnly, False, Nothing)
            bRetVal = False
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("AdobeInterface:rotateDocument - End / succeeded (Zieldatei: '" & DestFileName & "'", "TORTERIO.TORTERIOAdobeInterface.rotateDocument", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Meldung, False, Nothing)
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' Returns True as soon as the Acrobat Distiller processes use no more than 150 ms CPU in a 5 s
    ''' sample, False once TimeInSeconds of busy samples are used up, and True at once when none runs.
    ''' </summary>
    Public Shared Function WaitForQuiescent(TimeInSeconds As Integer) As Boolean
        ' The process list is taken once, so Distiller processes started after this call are not
        ' sampled.
        Dim myProcesses As Process() = Process.GetProcessesByName("acrodist")
        If myProcesses.Length = 0 Then Return True
        ' A value of zero or below skips the loop and gives False while Distiller runs.
        Dim TimeInMilliSeconds As Integer = TimeInSeconds * 1000
        While TimeInMilliSeconds > 0
            Dim t1 As Double = myProcesses.Sum(Function(p) p.TotalProcessorTime.TotalMilliseconds)
            Threading.Thread.Sleep(5000)
            Dim t2 As Double = myProcesses.Sum(Function(p) p.TotalProcessorTime.TotalMilliseconds)
            If t2 - t1 <= 150 Then Return True
            ' Each pass costs 5 s, so the total wait rounds up to a whole number of samples. For
            ' example, 12 s gives samples at 12000, 7000 and 2000 ms, which is 15 s in all.
            TimeInMilliSeconds -= 5000
        End While
        Return False
    End Function
End Class
