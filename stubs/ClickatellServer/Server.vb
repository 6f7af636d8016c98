' Stand-in for Clickatell's SOAP server: one account, the auth and sendmsg operations that the plug-in calls.
' Usage: mono ClickatellServer.exe PORT API_ID USER PASSWORD (the certificate comes from stubs/cert.sh).
Module Server
    ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    ReadOnly Arrays As XNamespace = "http://schemas.microsoft.com/2003/10/Serialization/Arrays"
    ReadOnly Sessions As New HashSet(Of String)

    Sub Main(args As String())
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("https://localhost:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on port " & args(0))
        Do
            Dim ctx = listener.GetContext()
            Dim op = XElement.Load(ctx.Request.InputStream).Element(Soap + "Body").Elements().First()
            Dim arg = Function(name As String) op.Elements().First(Function(e) e.Name.LocalName = name)
            Dim ns = op.Name.Namespace, opName = op.Name.LocalName
            Dim result As Object
            If opName = "auth" Then
                result = Auth(arg("api_id").Value = args(1) AndAlso arg("user").Value = args(2) AndAlso arg("password").Value = args(3))
            Else
                result = SendMsg(arg("session_id").Value, arg("to").Elements().Select(Function(e) e.Value), arg("from").Value, arg("text").Value)
            End If
            Dim reply As New XElement(Soap + "Envelope", New XElement(Soap + "Body",
                New XElement(ns + (opName & "Response"), New XElement(ns + (opName & "Result"), result))))
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            Using w As New IO.StreamWriter(ctx.Response.OutputStream)
                w.Write(reply.ToString(SaveOptions.DisableFormatting))
            End Using
        Loop
    End Sub

    Function Auth(valid As Boolean) As String
        If Not valid Then Return "ERR: 001, Authentication failed"
        Dim id = Guid.NewGuid().ToString("N")
        Sessions.Add(" " & id)
        Return "OK: " & id
    End Function

    Function SendMsg(session As String, numbers As IEnumerable(Of String), from As String, text As String) As IEnumerable(Of XElement)
        ' Sessions here never expire, so this reply comes only for an id that was never issued;
        ' Clickatell's own sessions do time out.
        If Not Sessions.Contains(session) Then Return {New XElement(Arrays + "string", "ERR: 003, Session ID expired")}
        Console.WriteLine("sendmsg from {0}: {1}", from, text)
        Return numbers.Select(Function(n)
                                  Dim reply = "ERR: 105, Invalid Destination Address"
                                  If n <> "" AndAlso n.All(AddressOf Char.IsDigit) Then reply = "ID: " & Guid.NewGuid().ToString("N")
                                  Console.WriteLine("  to {0}: {1}", n, reply)
                                  Return New XElement(Arrays + "string", reply)
                              End Function).ToList()
    End Function
End Module
