' Stand-in for Microsoft.Web.WebView2.Core CoreWebView2Settings, CoreWebView2Profile and CoreWebView2PreferredColorScheme
' (the members SWWebView2Controller reads and sets): settings with a DevTools counterpart are handed on to Chromium; the
' host-window switches (context menu, dev tools, status bar, zoom, autofill …) are kept as the control's own values.
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Web.WebView2.Core

    Public Enum CoreWebView2PreferredColorScheme
        Auto = 0
        Light = 1
        Dark = 2
    End Enum

    Public Class CoreWebView2Settings
        Private ReadOnly _ch As CdpChannel
        Private _scriptEnabled As Boolean = True
        Private _userAgent As String = Nothing

        Friend Sub New(ch As CdpChannel)
            _ch = ch
        End Sub

        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsBuiltInErrorPageEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
        Public Property IsGeneralAutofillEnabled As Boolean = True
        Public Property IsPasswordAutosaveEnabled As Boolean = False
        Public Property IsWebMessageEnabled As Boolean = True

        Public Property IsScriptEnabled As Boolean
            Get
                Return _scriptEnabled
            End Get
            Set(value As Boolean)
                ' The change reaches the current page at once through DevTools emulation, whereas
                ' WebView2 applies a new IsScriptEnabled value only from the next navigation.
                _ch.SendWait("Emulation.setScriptExecutionDisabled", New JObject From {{"value", Not value}}, 3000)
                _scriptEnabled = value
            End Set
        End Property

        Public Property UserAgent As String
            Get
                If _userAgent IsNot Nothing Then Return _userAgent
                Dim r = _ch.SendWait("Browser.getVersion", Nothing, 3000)
                Return If(r Is Nothing, "", CStr(r("userAgent")))
            End Get
            Set(value As String)
                _ch.SendWait("Emulation.setUserAgentOverride", New JObject From {{"userAgent", value}}, 3000)
                _userAgent = value
            End Set
        End Property
    End Class

    Public Class CoreWebView2Profile
        Private ReadOnly _ch As CdpChannel
        Private _downloadFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        Private _scheme As CoreWebView2PreferredColorScheme = CoreWebView2PreferredColorScheme.Auto

        Friend Sub New(ch As CdpChannel)
            _ch = ch
        End Sub

        Public Property DefaultDownloadFolderPath As String
            Get
                Return _downloadFolder
            End Get
            Set(value As String)
                _ch.SendWait("Browser.setDownloadBehavior", New JObject From {{"behavior", "allow"}, {"downloadPath", value}}, 3000)
                _downloadFolder = value
            End Set
        End Property

        Public Property PreferredColorScheme As CoreWebView2PreferredColorScheme
            Get
                Return _scheme
            End Get
            Set(value As CoreWebView2PreferredColorScheme)
                Dim v = If(value = CoreWebView2PreferredColorScheme.Light, "light", If(value = CoreWebView2PreferredColorScheme.Dark, "dark", ""))
                _ch.SendWait("Emulation.setEmulatedMedia", New JObject From {{"features", New JArray(New JObject From {{"name", "prefers-color-scheme"}, {"value", v}})}}, 3000)
                _scheme = value
            End Set
        End Property
    End Class

End Namespace
