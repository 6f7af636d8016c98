Imports SMS_Gateway_Clickatell_PI
Imports Xunit

''' <summary>Sends through PI against the Clickatell stand-in (stubs/ClickatellServer) on port 8443.</summary>
Public Class SendTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own server process; the
    ''' arguments are the port, API id, user and password, which match the settings built in Plugin.
    ''' </summary>
    Private ReadOnly Server As Process = Process.Start(New ProcessStartInfo("mono", "ClickatellServer.exe 8443 42 ann secret") With
                                                       {.UseShellExecute = False, .RedirectStandardOutput = True})

    Public Sub New()
        ' Waiting for the server's first output line ensures the listener is up before any test
        ' sends a request.
        Assert.Equal("Listening on port 8443", Server.StandardOutput.ReadLine())
    End Sub

    Private Shared Function Plugin(Optional password As String = "secret") As PI
        ' The settings reach the plug-in only through TestHost, which stores them as the "General"
        ' XML that the plug-in loads via SettingsAction.
        Return New TestHost(New clsPluginSettings With {.APIID = 42, .UserName = "ann", .Password = password, .From = "Shop", .LocalCountryCode = 44,
                            .LocalMobileNumberLength = 10, .SplitIntoSubGroupSize = 2, .ServiceAddress = "https://localhost:8443/soap/webservice.php"}).Plugin
    End Function

    ''' <summary>What the server printed: one "sendmsg" line per request.</summary>
    Private Function Sent() As String()
        ' The server is killed first because ReadToEnd returns only once the output stream closes;
        ' each request prints one "sendmsg" line plus one "  to" line per number.
        Server.Kill()
        Server.WaitForExit()
        Return Server.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then Server.Kill()
    End Sub

    <Fact>
    Public Sub OneTextToManyInGroups()
        Dim sms = <SMS SendType="MultipleMsgPerReq" Message="Sale today">
                      <To Mobile="7123456789"/><To Mobile="447000000001"/><To Mobile="33612345678"/>
                  </SMS>
        Plugin().SendSMS(sms)
        ' "7123456789" has 10 digits, which equals LocalMobileNumberLength, and it comes back with
        ' country code 44 in front as 447123456789; the other numbers are not checked.
        Assert.Equal("447123456789", sms.<To>(0).@Mobile)
        Assert.All(sms.<To>, Sub(t) Assert.StartsWith("ID: ", t.@Response))
        ' With SplitIntoSubGroupSize set to 2, the three recipients are sent as groups of 2 and 1,
        ' so exactly two sendmsg lines carry the same text.
        Assert.Equal(2, Sent().Count(Function(l) l = "sendmsg from Shop: Sale today"))
    End Sub

    <Fact>
    Public Sub PersonalisedTextEach()
        ' %Name% is expected to take each recipient's VS_Name value, giving one message per
        ' recipient: "Hi Ann" and "Hi Bob".
        Dim sms = <SMS SendType="SingleMsgPerReq" Message="Hi %Name%">
                      <To Mobile="447000000001" VS_Name="Ann"/><To Mobile="447000000002" VS_Name="Bob"/>
                  </SMS>
        Plugin().SendSMS(sms)
        Assert.All(sms.<To>, Sub(t) Assert.StartsWith("ID: ", t.@Response))
        Dim lines = Sent()
        Assert.Contains("sendmsg from Shop: Hi Ann", lines)
        Assert.Contains("sendmsg from Shop: Hi Bob", lines)
    End Sub

    <Fact>
    Public Sub AuthRefusedThrowsAndSendsNothing()
        Dim sms = <SMS SendType="MultipleMsgPerReq" Message="Hi"><To Mobile="447000000001"/></SMS>
        ' Assert.Throws matches the exact type, so a refused login must raise a plain Exception
        ' rather than a subclass.
        Assert.Throws(Of Exception)(Sub() Plugin("wrong").SendSMS(sms))
        ' This reads the Response attribute of the first To element, which is Nothing when it was
        ' never written.
        Assert.Null(sms.<To>.@Response)
        Assert.Empty(Sent())
    End Sub

    <Fact>
    Public Sub UnknownSendTypeThrows()
        Dim sms = <SMS SendType="7" Message="Hi"><To Mobile="447000000001"/></SMS>
        ' A numeric SendType that names neither member of enumSMSSendType must raise exactly
        ' NotImplementedException.
        Assert.Throws(Of NotImplementedException)(Sub() Plugin().SendSMS(sms))
    End Sub
End Class
