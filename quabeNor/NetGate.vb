''' <summary>
''' .NET Framework 版本门槛：低于 4.8（注册表 NDP\v4\Full 的 Release &lt; 528040）时不预拉服务器清单，
''' 界面出现后提示安装 .NET Framework 4.8。读不到该键（非 Windows 运行时）不算过低。
''' </summary>
Module NetGate
    Private Const NET48_RELEASE As Integer = 528040

    Public ReadOnly Property DotNetLow As Boolean
        Get
            Try
                Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
                    If k Is Nothing Then Return False
                    Dim rel = k.GetValue("Release")
                    If rel Is Nothing Then Return False
                    Return Convert.ToInt32(rel) < NET48_RELEASE
                End Using
            Catch
                Return False
            End Try
        End Get
    End Property

    Public Sub ShowDotNetLowPrompt()
        MessageBox.Show("本机 .NET Framework 版本低于 4.8，服务器下载清单等功能无法使用。" & vbCrLf & vbCrLf &
                        "请下载 .NET Framework 4.8 离线包（约 110MB）安装并重启电脑后再打开本程序。" & vbCrLf &
                        "下载地址见主页日志【.NET Framework 4.8 下载地址】。",
                        ".NET Framework 版本过低", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
End Module
