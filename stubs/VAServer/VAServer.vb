' Stand-in for the virtual airline's server: it prints the path and query of each request that
' MILALIX sends (PIREPs to the INI's Log address, position reports to its StatusSite) and answers
' "OK", the body that MILALIX counts as a PIREP received.
Module VAServer

    Const Address As String = "http://localhost:8077/"

    Sub Main()
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add(Address)
        listener.Start()
        Console.WriteLine("Listening on " + Address)
        While True
            Dim context As Net.HttpListenerContext = listener.GetContext()
            Console.WriteLine(context.Request.Url.PathAndQuery)
            Dim body As Byte() = Text.Encoding.ASCII.GetBytes("OK")
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        End While
    End Sub

End Module
