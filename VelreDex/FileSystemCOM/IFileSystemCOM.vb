' Declares the COM-visible dual contract for file, folder, path and text-file operations. Paths
' travel as plain Strings. Batch members accept their file sets as Object, so a COM caller can
' hand over arrays, and multi-item results come back as ListCOM while per-item metadata comes back
' as DictionaryCOM. Operations with nothing to return are Subs, and the rest report through
' Boolean, Long, Date, Integer, String or Object.
Imports System.Runtime.InteropServices

Namespace FileSystemCOM
    ''' <summary>
    ''' The fixed Guid and dual interface type let COM clients bind either through the vtable or by
    ''' name. Changing the Guid or the member order would break clients built against it.
    ''' </summary>
    <ComVisible(True)>
    <Guid("7BE82B74-24A7-4022-A96E-B3F3C92572EB")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IFileSystemCOM

        Function FileExists(filePath As String) As Boolean

        ''' <summary>
        ''' overwrite defaults to False for CreateTextFile and the copy members, and force defaults
        ''' to False for DeleteFile.
        ''' </summary>
        Sub CreateTextFile(filePath As String, Optional overwrite As Boolean = False)

        Sub DeleteFile(filePath As String, Optional force As Boolean = False)

        Sub CopyFile(source As String, destination As String, Optional overwrite As Boolean = False)

        ''' <summary>
        ''' sources and destinations are typed Object so a COM caller can hand over arrays.
        ''' MoveFiles takes the same pair without an overwrite flag.
        ''' </summary>
        Sub CopyFiles(sources As Object, destinations As Object, Optional overwrite As Boolean = False)

        ''' <summary>
        ''' fileNames is an Object paired with a source and a destination folder. MoveFilesToFolder
        ''' has the same shape without overwrite.
        ''' </summary>
        Sub CopyFilesToFolder(fileNames As Object, sourceFolder As String, destFolder As String, Optional overwrite As Boolean = False)

        Sub MoveFile(source As String, destination As String)

        Sub MoveFiles(sources As Object, destinations As Object)

        Sub MoveFilesToFolder(fileNames As Object, sourceFolder As String, destFolder As String)

        ''' <summary>
        ''' Under the defaults, waitMode is 0, windowStyle 1 and fuzzyMatch False. timeoutMs of
        ''' 30000 equals 30 seconds.
        ''' </summary>
        Function OpenFile(filePath As String, Optional waitMode As Integer = 0, Optional windowStyle As Integer = 1, Optional fuzzyMatch As Boolean = False, Optional timeoutMs As Integer = 30000) As Boolean

        ''' <summary>
        ''' ReadAllText, WriteAllText and AppendAllText share an optional encodingName String.
        ''' </summary>
        Function ReadAllText(filePath As String, Optional encodingName As String = "") As String

        Sub WriteAllText(filePath As String, content As String, Optional encodingName As String = "")

        Sub AppendAllText(filePath As String, content As String, Optional encodingName As String = "")

        ''' <summary>
        ''' GetFileSize and GetFolderSize return Long, so sizes above Integer's 2,147,483,647 limit
        ''' still fit.
        ''' </summary>
        Function GetFileSize(filePath As String) As Long

        Function GetFileDateLastModified(filePath As String) As Date

        Function GetFileInfo(filePath As String) As DictionaryCOM.DictionaryCOM

        Function IsReadOnly(filePath As String) As Boolean

        Sub SetReadOnly(filePath As String, value As Boolean)

        Function IsHidden(filePath As String) As Boolean

        Sub SetHidden(filePath As String, value As Boolean)

        Function FolderExists(folderPath As String) As Boolean

        Sub CreateFolder(folderPath As String)

        Sub EnsureFolder(folderPath As String)

        ''' <summary>
        ''' recursive defaults to True, so a call that omits it passes True.
        ''' </summary>
        Sub DeleteFolder(folderPath As String, Optional recursive As Boolean = True)

        Sub CopyFolder(source As String, destination As String)

        Sub MoveFolder(source As String, destination As String)

        Function GetFolderSize(folderPath As String) As Long

        ''' <summary>
        ''' searchPattern2 defaults to Nothing rather than to a String literal, unlike every other
        ''' String default in this interface.
        ''' </summary>
        Function GetFiles(folderPath As String, Optional searchPattern As String = "*.*", Optional returnFullPath As Boolean = True, Optional includeTempFiles As Boolean = False, Optional searchPattern2 As String = Nothing) As ListCOM.ListCOM

        Function GetFileListEx(folderPath As String, Optional searchPattern As String = "*.*", Optional returnType As String = "FullName") As ListCOM.ListCOM

        Function GetFolderListEx(folderPath As String, Optional returnType As String = "FullName") As ListCOM.ListCOM

        ''' <summary>
        ''' sortByName defaults to False and foldersFirst to True.
        ''' </summary>
        Function GetMixedItems(folderPath As String, Optional sortByName As Boolean = False, Optional foldersFirst As Boolean = True) As ListCOM.ListCOM

        Function GetDirectoryStats(folderPath As String, Optional includeSubfolders As Boolean = True) As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' GetNewestFile and GetOldestFile each return a single path String rather than a list.
        ''' </summary>
        Function GetNewestFile(folderPath As String, Optional searchPattern As String = "*.*") As String

        Function GetOldestFile(folderPath As String, Optional searchPattern As String = "*.*") As String

        Function GetFilesRecursive(folderPath As String, Optional searchPattern As String = "*.*") As ListCOM.ListCOM

        Function GetSubFolders(folderPath As String) As ListCOM.ListCOM

        Function SearchFiles(folderPath As String, searchName As String, Optional includeSubfolders As Boolean = False) As ListCOM.ListCOM

        Function GetFileName(path As String) As String

        Function GetExtension(path As String) As String

        Function GetBaseName(path As String) As String

        Function GetParentFolder(path As String) As String

        Function BuildPath(parent As String, child As String) As String

        Function GetAbsolutePath(relativePath As String) As String

        Function GetSpecialFolderTemp() As String

        Function GetTempFileName() As String

        Function GetCurrentDirectory() As String

        Function SetCurrentDirectory(path As String) As Boolean

        Function GetDrives() As ListCOM.ListCOM

        Function ReadLines(filePath As String) As ListCOM.ListCOM

        Sub WriteLines(filePath As String, lines As Object)

        Sub RenameFile(filePath As String, newName As String)

        ''' <summary>
        ''' pattern and pattern2 both default to the text ".vb$", while value is typed Object with
        ''' the default ".txt". The result is a ListCOM.
        ''' </summary>
        Function RenameFiles(path As String, Optional pattern As String = ".vb$", Optional pattern2 As String = ".vb$", Optional value As Object = ".txt") As ListCOM.ListCOM

        Function GetSpecialFolder(folderType As String) As String

        Function DeleteFilesBatch(folderPath As String, searchName As String, Optional includeSubfolders As Boolean = False) As Integer

        Function GetFileHash(filePath As String, Optional algorithm As String = "MD5") As String

        ''' <summary>
        ''' minutes is a required Integer, and searchPattern defaults to "*.*" as in the other
        ''' listing members.
        ''' </summary>
        Function GetRecentFiles(folderPath As String, minutes As Integer, Optional searchPattern As String = "*.*") As ListCOM.ListCOM

        Function Version() As String

        ''' <summary>
        ''' with_ carries a trailing underscore because With is a reserved word in Visual Basic. op_
        ''' defaults to "list", and the result is a bare Object.
        ''' </summary>
        Function FsoOp(path As String, Optional op_ As String = "list", Optional args As Object = Nothing, Optional with_ As Object = Nothing, Optional returnMode As String = "") As Object

        ''' <summary>
        ''' Every parameter is optional. path and outputFolder default to fixed absolute folders,
        ''' fileName to a comma-separated list of names, overlapLines to 100 and totalLines to 7000.
        ''' </summary>
        Function SplitFile(
            Optional path As String = "D:\Microsoft Visual Studio\VS Project\VelreDex",
            Optional fileName As String = "CDPWebSocket,ArrayCOM,RangeCOM,excelhelper,jsoncom,listcom,FormControlCache",
            Optional outputFolder As String = "C:\Users\DemoUser\Desktop\代码文件",
            Optional overlapLines As Integer = 100,
            Optional totalLines As Integer = 7000
        ) As ListCOM.ListCOM

    End Interface
End Namespace
