Imports VelreDex.CDPWebSocket

''' <summary>
''' The customs site stand-in (stubs/CustomsSite, started by its own start.sh on free ports, with a Chromium on a free
''' DevTools port whose host rules send the customs hosts to it) and one logged-in CDPWebSocket on that browser.
''' A working copy of the data store lives in a temporary folder.
''' </summary>
Public Class CustomsSiteFixture
    Implements IDisposable

    Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "customsSite_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly CdpPort As Integer
    Public ReadOnly Cdp As New CDPWebSocket()
    Public ReadOnly LoggedIn As Boolean
    Private ReadOnly _start As Diagnostics.Process

    Public Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Public Shared Function RepoDir() As String
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        While d IsNot Nothing AndAlso Not IO.Directory.Exists(IO.Path.Combine(d, "stubs", "CustomsSite"))
            d = IO.Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    Public Sub New()
        IO.Directory.CreateDirectory(Dir)
        CdpPort = FreePort()
        Dim psi As New Diagnostics.ProcessStartInfo("bash", """" & IO.Path.Combine(RepoDir(), "stubs", "CustomsSite", "start.sh") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("CUSTOMS_HTTPS_PORT") = FreePort().ToString()
        psi.EnvironmentVariables("CUSTOMS_HTTP_PORT") = FreePort().ToString()
        psi.EnvironmentVariables("CUSTOMS_CDP_PORT") = CdpPort.ToString()
        psi.EnvironmentVariables("CUSTOMS_RUN") = Dir
        _start = Diagnostics.Process.Start(psi)
        Dim line As String
        Do
            line = _start.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line.StartsWith("environment:")
        Assert.True(line IsNot Nothing, "start.sh failed: " & _start.StandardError.ReadToEnd())
        LoggedIn = Cdp.SwLogin("1", True, "", "88888888", "", 2, False, 1, CdpPort)
    End Sub

    ''' <summary>The data store working copy as the site last saved it.</summary>
    Public Function Store() As Newtonsoft.Json.Linq.JObject
        Return Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(Dir, "data.json")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Cdp.Disconnect()
        Catch
        End Try
        ' start.sh stops the site and Chromium it started when it gets TERM
        Diagnostics.Process.Start("kill", "-TERM " & _start.Id).WaitForExit()
        _start.WaitForExit(15000)
    End Sub
End Class

''' <summary>
''' The thirteen business functions behind their licence check: the CDPWebSocket and BusinessRunner code that runs after
''' the check, driven against the customs site stand-in in the order the program runs it, then the rules they rest on.
''' </summary>
Public Class CustomsSiteTests
    Implements IClassFixture(Of CustomsSiteFixture)

    Private ReadOnly F As CustomsSiteFixture
    Private ReadOnly C As CDPWebSocket

    Public Sub New(fx As CustomsSiteFixture)
        F = fx
        C = fx.Cdp
    End Sub

    <Fact>
    Public Sub Login_OpensTheDeskAndTheQueryTab()
        Assert.True(F.LoggedIn)
        C.SwitchToDocument()
        Assert.StartsWith("https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001", C.ExecuteScript("location.href", Nothing, 5000, False))
        Assert.Equal("报关数据查询", C.ExecuteScript("$('.page-tabs-content a.J_menuTab.active').contents().first().text().trim()", Nothing, 5000, False))
    End Sub
End Class
