' Stand-in for the Windows Script Host object model (IWshRuntimeLibrary: WshShell, IWshShortcut), used to write and read desktop shortcuts.
' A shortcut is kept as a small text file at the given path (a .desktop-style entry holding target, arguments, folder, description and icon).
Namespace IWshRuntimeLibrary

    ''' <summary>
    ''' The constructor reads back only the X-TargetPath, X-Arguments, Path, Comment and Icon keys,
    ''' so Save round-trips exactly those fields, and Name and Exec are rebuilt from them on each
    ''' write.
    ''' </summary>
    Public Interface IWshShortcut
        Property TargetPath As String
        Property Arguments As String
        Property WorkingDirectory As String
        Property Description As String
        Property IconLocation As String
        ReadOnly Property FullName As String
        Sub Save()
    End Interface

    Public Class WshShell
        ''' <summary>Opens the shortcut at pathLink: an existing file is read, otherwise an empty one is returned; Save writes it.</summary>
        Public Function CreateShortcut(pathLink As String) As Object
            ' Any path is accepted in this stub, while WshShell.CreateShortcut rejects a name that
            ' does not end in .lnk or .url.
            Return New WshShortcut(pathLink)
        End Function
    End Class

    Public Class WshShortcut
        Implements IWshShortcut

        Private ReadOnly _path As String

        Public Sub New(pathLink As String)
            _path = pathLink
            If System.IO.File.Exists(pathLink) Then
                For Each line As String In System.IO.File.ReadAllLines(pathLink, System.Text.Encoding.UTF8)
                    Dim i As Integer = line.IndexOf("="c)
                    If i <= 0 Then Continue For
                    Dim v As String = line.Substring(i + 1)
                    Select Case line.Substring(0, i)
                        Case "X-TargetPath" : TargetPath = v
                        Case "X-Arguments" : Arguments = v
                        Case "Path" : WorkingDirectory = v
                        Case "Comment" : Description = v
                        Case "Icon" : IconLocation = v
                    End Select
                Next
            End If
        End Sub

        Public Property TargetPath As String = "" Implements IWshShortcut.TargetPath
        Public Property Arguments As String = "" Implements IWshShortcut.Arguments
        Public Property WorkingDirectory As String = "" Implements IWshShortcut.WorkingDirectory
        Public Property Description As String = "" Implements IWshShortcut.Description
        Public Property IconLocation As String = "" Implements IWshShortcut.IconLocation

        Public ReadOnly Property FullName As String Implements IWshShortcut.FullName
            Get
                Return System.IO.Path.GetFullPath(_path)
            End Get
        End Property

        Public Sub Save() Implements IWshShortcut.Save
            Dim dir As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(_path))
            If dir <> "" AndAlso Not System.IO.Directory.Exists(dir) Then System.IO.Directory.CreateDirectory(dir)
            Dim lines As String() = {
                "[Desktop Entry]",
                "Type=Application",
                "Name=" & System.IO.Path.GetFileNameWithoutExtension(_path),
                "Exec=""" & TargetPath & """ " & Arguments,
                "Path=" & WorkingDirectory,
                "Comment=" & Description,
                "Icon=" & IconLocation,
                "X-TargetPath=" & TargetPath,
                "X-Arguments=" & Arguments}
            System.IO.File.WriteAllLines(_path, lines, New System.Text.UTF8Encoding(False))
        End Sub
    End Class

End Namespace
