''' <summary>Serves ZalmeVel at the address of sharedFunctions until Enter is pressed.</summary>
Module Program
    Sub Main()
        Dim address As New Uri("http://" & sharedFunctions.getLocalHostAdr() & ":" & sharedFunctions.getPort() & "/" & sharedFunctions.getServiceName())
        Using host As New ServiceHost(GetType(ZalmeVel), address)
            ' An empty relative address places the endpoint exactly at the base address.
            host.AddServiceEndpoint(GetType(iZalmeVel), New BasicHttpBinding(), "")
            host.Open()
            Console.WriteLine("ZalmeVel listens at " & address.ToString() & " - Enter stops it.")
            ' Main blocks here. Leaving the Using block disposes the host, which stops the
            ' service.
            Console.ReadLine()
        End Using
    End Sub
End Module
