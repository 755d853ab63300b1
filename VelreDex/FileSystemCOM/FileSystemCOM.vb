' Provides a COM-visible file-system helper whose members are reached through IFileSystemCOM.
' FsoOp is the single dispatcher: it normalises an operation string of the form
' "keyword:sub1,sub2" (English or Chinese aliases) into a canonical keyword plus sub-parameters,
' then routes to the public single-purpose methods or to the private cores ListItemsCore,
' ExtremumItemCore, WriteCore and SplitFileCore. WrapResult then reshapes list results according
' to returnMode. Paths are resolved through ResolveMainPath and ResolveFilePath, where fuzzy
' lookup picks the most recently modified matching file. SplitFile and the FsoOp "split" operation
' both go through ResolveSplitSource and SplitFileCore. The class has no instance fields, so the
' only state shared between calls is what is on disk and the process's current directory.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

Namespace FileSystemCOM

    ''' <summary>
    ''' Because ClassInterfaceType.None is combined with a default interface, COM clients, including
    ''' late-bound ones, see only the IFileSystemCOM members. The private helpers are never
    ''' reachable from COM.
    ''' </summary>
    <ComVisible(True)>
    <Guid("38487024-46C4-4FB7-86FA-B8C368F293A3")>
    <ProgId("VelreDex.FileSystemCOM")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(IFileSystemCOM))>
    Public Class FileSystemCOM
        Implements IFileSystemCOM

        ''' <summary>
        ''' Output folder for the FsoOp "split" operation when with_ is blank. SplitFile does not
        ''' use it; it takes its own outputFolder default, or the source's parent folder.
        ''' </summary>
        Private Const DefaultSplitOutputFolder As String = "C:\Users\devuser\Desktop\代码文件"
        ''' <summary>
        ''' Straight and curly quote characters that TrimQuoteMarks strips from both ends of
        ''' user-supplied names and paths.
        ''' </summary>
        Private Const QuoteCharList As String = """""‘’'"

        ''' <summary>
        ''' Maps the part of an operation string before the first colon to one canonical keyword,
        ''' matching case-insensitively. For example " Search:top,*.xlsx " becomes "search". A blank
        ''' string means "list". The keyword is not trimmed again after the colon split, so "search
        ''' :top" yields the unrecognised "search ".
        ''' </summary>
        Private Shared Function NormalizeFsoOpKeyword(s As String) As String
            If String.IsNullOrWhiteSpace(s) Then Return "list"

            s = s.Trim().ToLowerInvariant()

            Dim colon As Integer = s.IndexOf(":"c)
            Dim keyword As String = If(colon >= 0, s.Substring(0, colon), s)

            Select Case keyword
                Case "list", "ls", "列举", "文件" : Return "list"
                Case "search", "find", "搜索", "查找" : Return "search"
                Case "folders", "dirs", "子目录", "目录" : Return "folders"
                Case "mixed", "混合" : Return "mixed"
                Case "newest", "最新" : Return "newest"
                Case "oldest", "最久", "最早" : Return "oldest"
                Case "recent", "最近" : Return "recent"
                Case "info", "信息" : Return "info"
                Case "stats", "统计" : Return "stats"
                Case "size", "大小" : Return "size"
                Case "exists", "存在" : Return "exists"
                Case "read", "读取" : Return "read"
                Case "readlines", "按行读", "行" : Return "readlines"
                Case "write", "写入" : Return "write"
                Case "append", "追加" : Return "append"
                Case "copy", "复制" : Return "copy"
                Case "move", "移动" : Return "move"
                Case "delete", "删除" : Return "delete"
                Case "makedirs", "mkdir", "建目录" : Return "makedirs"
                Case "touch", "新建文件" : Return "touch"
                Case "split", "分片", "分割", "分拆" : Return "split"
                Case "open", "打开" : Return "open"
                Case "readonly", "只读" : Return "readonly"
                Case "hidden", "隐藏" : Return "hidden"
                Case "rename", "重命名" : Return "rename"
                Case "hash", "哈希" : Return "hash"
                Case "name", "文件名" : Return "name"
                Case "ext", "扩展名" : Return "ext"
                Case "basename", "基础名" : Return "basename"
                Case "parent", "父目录" : Return "parent"
                Case "build", "组合" : Return "build"
                Case "abs", "绝对路径" : Return "abs"
                Case "special", "特殊目录" : Return "special"
                Case "tempname", "临时文件" : Return "tempname"
                Case "drives", "驱动器" : Return "drives"
                Case "cwd", "当前目录" : Return "cwd"
                ' Unrecognised keywords return an empty string, and FsoOp turns that into an
                ' ArgumentException.
                Case Else : Return ""
            End Select
        End Function
        ''' <summary>
        ''' Splits the raw operation string into the canonical keyword and its comma-separated
        ''' sub-parameters. For example "list:recursive,*.txt" gives op "list" and subParams
        ''' {"recursive","*.txt"}. Sub-parameters keep their original letter case; every later
        ''' comparison of them ignores case. subParams is always assigned, never left Nothing.
        ''' </summary>
        Private Shared Sub ParseFsoOp(
            op_ As String,
            ByRef op As String,
            ByRef subParams() As String)

            op = NormalizeFsoOpKeyword(op_)
            subParams = New String() {}

            ' A blank op_ yields "list" with no sub-parameters, so FsoOp(path) on its own lists
            ' files.
            If String.IsNullOrWhiteSpace(op_) Then Return

            Dim s As String = op_.Trim()

            ' ── 2. 提取冒号后的自描述子参数，按逗号拆分 ──
            Dim colon As Integer = s.IndexOf(":"c)
            ' A trailing colon such as "list:" leaves subParams empty, because nothing follows the
            ' colon.
            If colon >= 0 AndAlso colon < s.Length - 1 Then
                Dim rest As String = s.Substring(colon + 1)
                ' 按逗号拆分，并逐段 Trim（兼容 search:top  /  search: top ）
                subParams = rest.Split(New Char() {","c}, System.StringSplitOptions.RemoveEmptyEntries)
                ' Empty entries are removed before trimming, so an entry made only of spaces ("a,
                ' ,b") survives as an empty string rather than disappearing.
                For i = 0 To subParams.Length - 1
                    subParams(i) = subParams(i).Trim()
                Next
            End If
        End Sub
        ''' <summary>
        ''' Converts an optional COM argument to text. Nothing and Reflection.Missing, which is what
        ''' an omitted optional Variant arrives as, both become "". Any other value goes through
        ''' ToString, so a Boolean True becomes "True" with a capital letter.
        ''' </summary>
        Private Shared Function ArgsToStr(args As Object) As String
            If args Is Nothing Then Return ""
            If TypeOf args Is Reflection.Missing Then Return ""
            Return If(args.ToString(), "")
        End Function
        ''' <summary>
        ''' Joins args onto path as a child name when args is non-empty; otherwise path is returned
        ''' unchanged. For example "C:\Data" plus "a.txt" gives "C:\Data\a.txt". Path.Combine
        ''' returns args alone when args is itself a rooted path.
        ''' </summary>
        Private Shared Function ResolveMainPath(path As String, _
                                                      args As Object) As String
            Dim arg As String = ArgsToStr(args)
            If String.IsNullOrEmpty(arg) Then Return path
            Return IO.Path.Combine(path, arg)
        End Function
        ''' <summary>
        ''' Shapes an operation's result for the caller. The returnMode comparison ignores case and
        ''' surrounding spaces, and an empty or unknown mode passes the result through unchanged.
        ''' Only the FsoOp branches that call this method honour returnMode.
        ''' </summary>
        Private Function WrapResult(result As Object, _
                                         returnMode As String) As Object
            Select Case (If(returnMode, "").Trim().ToLowerInvariant())
                Case "" : Return result
                ' "count" gives a list's item count. Any other non-null value counts as 1 and null
                ' counts as 0, except a string, which counts as 0 when empty. For example a list
                ' of 3 gives 3 and "" gives 0.
                Case "int", "count"
                    If TypeOf result Is ListCOM.ListCOM Then
                        Return DirectCast(result, ListCOM.ListCOM).Count
                    ElseIf TypeOf result Is String Then
                        Return If(String.IsNullOrEmpty(DirectCast(result, String)), 0, 1)
                    ElseIf result Is Nothing Then
                        Return 0
                    Else
                        Return 1
                    End If

                ' "first" gives the first list item as text, or "" for an empty list. A non-list
                ' result is returned as is, with null replaced by "".
                Case "str", "first"
                    If TypeOf result Is ListCOM.ListCOM Then
                        Dim lcom As ListCOM.ListCOM =
                            DirectCast(result, ListCOM.ListCOM)
                        Return If(lcom.Count > 0, CStr(lcom(0)), "")
                    End If
                    Return If(result, "")

                ' "bool" is True for a non-empty list. A Boolean result is kept, and any other
                ' result is True when it is not null.
                Case "bool"
                    If TypeOf result Is ListCOM.ListCOM Then
                        Return (DirectCast(result, ListCOM.ListCOM).Count > 0)
                    End If
                    If TypeOf result Is Boolean Then Return result
                    Return (result IsNot Nothing)

                Case Else
                    Return result
            End Select
        End Function
        ''' <summary>
        ''' Single COM entry point. op_ chooses the operation and carries flags after the colon.
        ''' args usually holds a child name, a wildcard pattern or content. with_ holds a
        ''' destination or an encoding name. Results are a ListCOM, a DictionaryCOM, a string, a
        ''' number or a Boolean, depending on the operation. Any failure reaches the caller as a
        ''' plain Exception whose message is prefixed with the raw op_.
        ''' </summary>
        Public Function FsoOp(path As String,
                                         Optional op_ As String = "list",
                                         Optional args As Object = Nothing,
                                         Optional with_ As Object = Nothing,
                                         Optional returnMode As String = "") As Object _
                                         Implements IFileSystemCOM.FsoOp
            Try
                Dim op As String = ""
                Dim subParams() As String = New String() {}

                ParseFsoOp(op_, op, subParams)

                ' This throw happens inside the Try, so the caller sees it rewrapped by the Catch
                ' at the end of the method.
                If op = "" Then Throw New ArgumentException _
            ($"未知的操作类型: ""{op_}""，详见 FsoOp 关键字文档")

                Dim argsStr As String = ArgsToStr(args)
                Dim withStr As String = ArgsToStr(with_)

                ' Case-insensitive check for a flag among the parsed sub-parameters, shared by
                ' every branch below.
                Dim hasSub As Func(Of String, Boolean) = Function(name As String) As Boolean
                                                             Return subParams.Any(Function(p) p.Equals(name, StringComparison.OrdinalIgnoreCase))
                                                         End Function

                Select Case op
                    ' Lists files by default. The kind and recursion come from sub-parameters such
                    ' as "folders", "all" and "recursive". For example
                    ' FsoOp("C:\Data","list:recursive,name","*.csv") returns the bare names of all
                    ' .csv files anywhere under C:\Data.
                    Case "list"
                        Dim itemKind As String = NormalizeItemKind(subParams, "files")
                        Dim recursive As Boolean = IsRecursive(subParams)
                        ' "name" alone gives bare names. When "basename" is also present, full
                        ' paths are kept at this stage, because the basename pass below has to
                        ' test each entry with Directory.Exists.
                        Dim nameMode As Boolean = hasSub("name") AndAlso Not hasSub("basename")

                        ' A wildcard in args takes priority over a wildcard sub-parameter. With
                        ' neither, "*.*" lists everything.
                        Dim pattern As String = "*.*"
                        If argsStr.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                            pattern = argsStr
                        Else
                            For Each sp In subParams
                                If sp.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                                    pattern = sp
                                    Exit For
                                End If
                            Next
                        End If

                        Dim result As ListCOM.ListCOM = ListItemsCore( _
                            path, pattern, itemKind, recursive, nameMode)

                        ' With basename the entries are listed as full paths, so folders can be
                        ' recognised. Folders are reduced to their bare name, and file names lose
                        ' their extension, e.g. "Report.xlsx" becomes "Report".
                        If hasSub("basename") Then
                            Dim baseResult As New ListCOM.ListCOM()
                            For Each itemPath As String In result
                                If IO.Directory.Exists(itemPath) Then
                                    baseResult.Add(IO.Path.GetFileName(itemPath))
                                Else
                                    baseResult.Add(IO.Path.GetFileNameWithoutExtension(itemPath))
                                End If
                            Next
                            result = baseResult
                        End If

                        Return WrapResult(result, returnMode)

                    ' Unlike list, search is recursive unless "top" is given, and its file kind
                    ' defaults to files.
                    Case "search"
                        Dim searchKind As String = NormalizeItemKind(subParams, "files")
                        ' A wildcard args wins. Otherwise the first wildcard sub-parameter, or else
                        ' the first one other than "top", is the search text, and with none
                        ' everything is searched.
                        Dim searchPattern As String = If((argsStr = "" OrElse argsStr.IndexOfAny(New Char() {"*"c, "?"c}) < 0),
                                                         If(subParams.FirstOrDefault(Function(p) p.IndexOfAny(New Char() {"*"c, "?"c}) >= 0),
                                                            If(subParams.FirstOrDefault(Function(p) Not p.Equals("top", StringComparison.OrdinalIgnoreCase)), "*.*")), argsStr)
                        ' Text without wildcards becomes a contains-match. For example
                        ' "search:report" searches "*report*". A kind word such as "folders" is
                        ' also the first non-"top" sub-parameter, so "search:folders" searches
                        ' folders for "*folders*".
                        If searchPattern.IndexOfAny(New Char() {"*"c, "?"c}) < 0 Then
                            searchPattern = "*" & searchPattern & "*"
                        End If

                        Dim searchRecursive As Boolean = Not hasSub("top")

                        Return WrapResult(ListItemsCore(path, searchPattern, searchKind, searchRecursive, False), returnMode)

                    ' Lists only subfolders. Either "name" or "basename" gives bare folder names,
                    ' since folders have no extension to drop.
                    Case "folders"
                        Dim recursive As Boolean = IsRecursive(subParams)
                        Dim nameMode As Boolean = hasSub("name") OrElse hasSub("basename")

                        Dim pattern As String = "*.*"
                        If argsStr.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                            pattern = argsStr
                        End If
                        ' "*.*" becomes Nothing so that ListItemsCore applies no name filter. A
                        ' wildcard args such as "*2024*" filters folder names through LikeMatch.
                        If pattern = "*.*" Then pattern = Nothing

                        Dim result As ListCOM.ListCOM = ListItemsCore( _
                            path, pattern, "folders", recursive, nameMode)

                        Return WrapResult(result, returnMode)

                    ' Returns files first and then folders, in enumeration order, because
                    ' ListItemsCore collects the two groups one after the other. No sorting is
                    ' done here.
                    Case "mixed"
                        Dim recursive As Boolean = IsRecursive(subParams)
                        Dim nameMode As Boolean = hasSub("name") OrElse hasSub("basename")

                        Dim pattern As String = "*.*"
                        If argsStr.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                            pattern = argsStr
                        End If
                        If pattern = "*.*" AndAlso hasSub("sort") Then
                            pattern = Nothing
                        End If

                        Dim result As ListCOM.ListCOM = ListItemsCore( _
                            path, pattern, "all", recursive, nameMode)

                        Return WrapResult(result, returnMode)


                    ' args is used as the file pattern whether or not it contains wildcards. The
                    ' search goes into subfolders, because ExtremumItemCore defaults to recursive.
                    Case "newest"
                        Dim newestKind As String = NormalizeItemKind(subParams, "files")
                        Dim newestPattern As String = If(argsStr <> "", argsStr, "*.*")
                        ' For folder or mixed kinds a plain "*.*" becomes Nothing, so every folder
                        ' is compared instead of being filtered by name.
                        If newestKind <> "files" AndAlso newestPattern = "*.*" Then newestPattern = Nothing

                        Return WrapResult(ExtremumItemCore(path, newestPattern, newestKind, True), returnMode)

                    Case "oldest"
                        Dim oldestKind As String = NormalizeItemKind(subParams, "files")
                        Dim oldestPattern As String = If(argsStr <> "", argsStr, "*.*")
                        If oldestKind <> "files" AndAlso oldestPattern = "*.*" Then oldestPattern = Nothing

                        Return WrapResult(ExtremumItemCore(path, oldestPattern, oldestKind, False), returnMode)

                    ' minutes defaults to 30. It is taken from the first sub-parameter and then
                    ' overridden by args. A failed Integer.TryParse still writes 0, so a
                    ' non-numeric value gives a 0-minute window, in which only files modified from
                    ' now on qualify.
                    Case "recent"
                        Dim minutes As Integer = 30
                        If subParams.Length > 0 Then Integer.TryParse(subParams(0), minutes)
                        If argsStr <> "" Then Integer.TryParse(argsStr, minutes)
                        Return WrapResult(GetRecentFiles(path, minutes, "*.*"), returnMode)
                    ' Resolves path plus args, allowing a fuzzy match, and falls back to path
                    ' itself. GetFileInfo returns Nothing for anything that is not an existing
                    ' file, directories included.
                    Case "info"
                        Dim targetPath As String = ResolveFilePath(
                            ResolveMainPath(path, args), True)
                        Return WrapResult(
                            GetFileInfo(If(String.IsNullOrEmpty(targetPath), _
                                           path, targetPath)), returnMode)

                    ' Statistics cover the whole tree unless the "top" sub-parameter limits them
                    ' to the immediate folder.
                    Case "stats"
                        Return WrapResult(GetDirectoryStats(path, Not hasSub("top")), returnMode)

                    ' The size result is a Long returned directly; returnMode is not applied.
                    Case "size"
                        Dim sizeKind As String = NormalizeItemKind(subParams, "files")
                        ' With "folders" the total is the sum of GetFolderSize over every subfolder
                        ' directly in path (each size already includes its nested folders); files
                        ' directly in path are not counted.
                        If sizeKind = "folders" Then
                            Dim total As Long = 0
                            For Each folderPath As String In ListItemsCore(path, Nothing, "folders", False, False)
                                total += GetFolderSize(folderPath)
                            Next
                            Return total
                        End If

                        ' Without a kind sub-parameter, a file gives its length, a folder gives
                        ' its recursive total, and a missing path throws.
                        If File.Exists(path) Then Return GetFileSize(path)
                        If Directory.Exists(path) Then Return GetFolderSize(path)
                        Throw New FileNotFoundException($"路径不存在: {path}")

                    ' path itself is tried before path combined with args, so an existing path
                    ' returns True even when args names something missing.
                    Case "exists"
                        If File.Exists(path) OrElse Directory.Exists(path) _
                            Then Return True
                        Dim fullPath As String = _
                            ResolveMainPath(path, args)
                        If File.Exists(fullPath) OrElse Directory.Exists(fullPath) _
                            Then Return True
                        Return False
                    ' The encoding comes from with_, or else from the first sub-parameter. An
                    ' empty name means File.ReadAllText's default detection. The text is returned
                    ' without WrapResult.
                    Case "read"
                        Dim readPath As String = ResolveMainPath(path, args)
                        Dim readEncodingName As String = withStr
                        If readEncodingName = "" AndAlso subParams.Length > 0 Then readEncodingName = subParams(0)
                        Return ReadAllText(readPath, readEncodingName)

                    Case "readlines"
                        Dim linesPath As String = ResolveMainPath(path, args)
                        Dim linesEncodingName As String = withStr
                        If linesEncodingName = "" AndAlso subParams.Length > 0 Then linesEncodingName = subParams(0)
                        ' With an explicit encoding the whole text is split on CRLF or LF, so
                        ' "a\r\nb\r\n" gives {"a","b",""}, ending with an empty line. The CRLF
                        ' separator is listed first, so one CRLF never produces two breaks.
                        If linesEncodingName <> "" Then
                            Dim text As String = ReadAllText(linesPath, linesEncodingName)
                            Dim result As New ListCOM.ListCOM()
                            For Each line In text.Split(New String() {vbCrLf, vbLf}, System.StringSplitOptions.None)
                                result.Add(line)
                            Next
                            Return WrapResult(result, returnMode)
                        Else
                            ' Without an encoding, ReadLines stops at the end of the stream, so
                            ' the same file gives {"a","b"} with no trailing empty line.
                            Return WrapResult(ReadLines(linesPath), returnMode)
                        End If

                    ' args is the content. with_ is either a target file path or an encoding name;
                    ' WriteCore decides which.
                    Case "write"
                        WriteCore(path, argsStr, withStr, subParams, False)
                        Return True

                    Case "append"
                        WriteCore(path, argsStr, withStr, subParams, True)
                        Return True

                    ' with_ is the destination. A directory source is copied recursively and
                    ' always overwrites. A file source overwrites only when "overwrite" or "覆盖" is
                    ' given.
                    Case "copy"
                        If withStr = "" Then Throw New ArgumentException(
                            "copy 需要 with_ 参数指定目标")
                        Dim copySource As String = ResolveMainPath(
                            path, args)
                        If Directory.Exists(copySource) Then
                            CopyFolder(copySource, withStr)
                        Else
                            CopyFile(copySource, withStr, _
                                hasSub("overwrite") OrElse _
                                hasSub("覆盖"))
                        End If
                        Return True

                    ' A folder is moved with Directory.Move. A file move goes through
                    ' MoveFileInternal, which replaces an existing destination file.
                    Case "move"
                        If withStr = "" Then Throw New ArgumentException(
                            "move 需要 with_ 参数指定目标")
                        Dim moveSource As String = ResolveMainPath(
                            path, args)
                        If Directory.Exists(moveSource) Then
                            MoveFolder(moveSource, withStr)
                        Else
                            MoveFile(moveSource, withStr)
                        End If
                        Return True

                    ' A wildcard args deletes matching files inside path and returns the count as
                    ' an Integer. Otherwise the result is True for a deletion and False when
                    ' nothing exists at the path.
                    Case "delete"
                        If argsStr.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                            Dim batchRecursive As Boolean = IsRecursive(subParams)
                            Return DeleteFilesBatch(path, argsStr, batchRecursive)
                        End If
                        Dim deletePath As String = ResolveMainPath(
                            path, args)
                        Dim forcedelete As Boolean = hasSub("force") OrElse hasSub("强制")
                        If File.Exists(deletePath) Then
                            DeleteFile(deletePath, forcedelete)
                            Return True
                        Else
                            If Directory.Exists(deletePath) Then
                                ' A folder is deleted non-recursively unless "recursive" is given,
                                ' so a non-empty folder makes Directory.Delete throw.
                                DeleteFolder(deletePath, IsRecursive(subParams))
                                Return True
                            Else
                                Return False
                            End If
                        End If

                    ' Creates path plus args and any missing parents. Nothing happens if the
                    ' folder already exists.
                    Case "makedirs"
                        Dim makePath As String = ResolveMainPath(
                            path, args)
                        EnsureFolder(makePath)
                        Return True

                    ' Creates an empty file. Without "overwrite", an existing file makes
                    ' CreateTextFile throw.
                    Case "touch"
                        Dim touchPath As String = ResolveMainPath(
                            path, args)
                        CreateTextFile(touchPath, hasSub("overwrite"))
                        Return True

                    ' Numeric sub-parameters give lines per part and then overlap lines. For
                    ' example "split:500,20" writes 500-line parts that each begin with the last
                    ' 20 lines of the previous part. A first value of 0 leaves the slot free, so
                    ' the next number also fills lines per part.
                    Case "split"
                        Dim totalLines As Integer = 0, overlapLines As Integer = 0
                        For Each p As String In subParams
                            Dim n As Integer
                            If Integer.TryParse(p, n) Then
                                If totalLines = 0 Then
                                    totalLines = n
                                ElseIf overlapLines = 0 Then
                                    overlapLines = n
                                End If
                            End If
                        Next
                        ' A positive integer in args overrides the lines-per-part sub-parameter;
                        ' the overlap is unaffected.
                        If argsStr <> "" Then
                            Dim argLines As Integer
                            If Integer.TryParse(argsStr.Trim(), argLines) AndAlso argLines > 0 Then totalLines = argLines
                        End If
                        ' Zero or negative lines per part falls back to 7000.
                        If totalLines <= 0 Then totalLines = 7000
                        If overlapLines < 0 Then overlapLines = 0

                        ' args is not used to locate the source. A fuzzy miss gives "", which
                        ' SplitFileCore rejects with FileNotFoundException.
                        Dim splitPath As String = ResolveFilePath(
                            ResolveMainPath(path, Nothing), True)
                        Dim splitOutput As String = If(
                            String.IsNullOrWhiteSpace(withStr),
                            DefaultSplitOutputFolder,
                            withStr)

                        Return WrapResult(SplitFileCore(
                            splitPath, totalLines, overlapLines,
                            splitOutput, "", 7000), returnMode)

                    ' "wait" waits for input idle (mode 1) and "close" waits for exit (mode 2).
                    ' When both are given, close wins because its check runs second. The timeout
                    ' is fixed at 30 seconds and the window style is normal.
                    Case "open"
                        Dim openPath As String = ResolveMainPath(path, args)
                        Dim openWait As Integer = 0
                        If hasSub("wait") OrElse hasSub("等待") Then openWait = 1
                        If hasSub("close") OrElse hasSub("等待关闭") Then openWait = 2
                        Dim openFuzzy As Boolean = hasSub("fuzzy") OrElse hasSub("模糊")
                        Return OpenFile(openPath, openWait, 1, openFuzzy, 30000)

                    Case "readonly"
                        ' A real Boolean args is tested first because ArgsToStr would turn it into
                        ' "True", which does not match the lowercase "true" compared below. Any
                        ' other value queries the read-only flag instead of setting it.
                        If TypeOf args Is Boolean Then
                            SetReadOnly(path, CBool(args)) : Return True
                        ElseIf argsStr = "true" OrElse argsStr = "1" Then
                            SetReadOnly(path, True) : Return True
                        ElseIf argsStr = "false" OrElse argsStr = "0" Then
                            SetReadOnly(path, False) : Return True
                        Else : Return IsReadOnly(path)
                        End If

                    ' Only the exact texts "true", "1", "false" and "0" change the flag. Anything
                    ' else, including a Boolean, whose text is "True", returns the current hidden
                    ' state.
                    Case "hidden"
                        If argsStr = "true" OrElse argsStr = "1" Then
                            SetHidden(path, True) : Return True
                        ElseIf argsStr = "false" OrElse argsStr = "0" Then
                            SetHidden(path, False) : Return True
                        Else : Return IsHidden(path)
                        End If

                    ' args is the new file name inside the same folder. The source may be matched
                    ' fuzzily, with path used as is when nothing matches.
                    Case "rename"
                        If argsStr = "" Then Throw New ArgumentException("rename 需要 args 参数指定新文件名")
                        Dim renameSource As String = ResolveFilePath(ResolveMainPath(path, Nothing), True)
                        RenameFile(If(String.IsNullOrEmpty(renameSource), path, renameSource), argsStr)
                        Return True

                    ' The algorithm defaults to the first sub-parameter, else MD5. When path is
                    ' not an existing file, a non-empty args replaces it as the algorithm name.
                    ' GetFileHash computes SHA256 for "SHA256" and MD5 for every other name.
                    Case "hash"
                        Dim algorithm As String = If(subParams.Length > 0, subParams(0), "MD5")
                        If argsStr <> "" AndAlso Not File.Exists(path) Then algorithm = argsStr
                        Dim hashPath As String = ResolveFilePath(ResolveMainPath(path, Nothing), True)
                        Return GetFileHash(If(String.IsNullOrEmpty(hashPath), path, hashPath), algorithm)
                    Case "name" : Return GetFileName(path)
                    Case "ext" : Return GetExtension(path)
                    Case "basename" : Return GetBaseName(path)
                    Case "parent" : Return GetParentFolder(path)
                    Case "build" : Return BuildPath(path, argsStr)
                    Case "abs" : Return GetAbsolutePath(path)
                    ' The folder type comes from the first sub-parameter, then args, then "temp".
                    Case "special"
                        Dim specialType As String = If(subParams.Length > 0, subParams(0),
                                       If(argsStr <> "", argsStr, "temp"))
                        Return GetSpecialFolder(specialType)
                    Case "tempname" : Return GetTempFileName()
                    Case "drives" : Return WrapResult(GetDrives(), returnMode)
                    Case "cwd" : Return GetCurrentDirectory()
                    Case Else
                        Throw New ArgumentException(
                            $"操作 ""{op}"" 尚未实现")
                End Select

            Catch ex As Exception
                ' Every exception, including the ArgumentExceptions thrown above, is replaced by a
                ' plain Exception carrying only the original message. Callers therefore cannot
                ' catch by the original type, and the original stack trace is not attached.
                Throw New Exception($"FsoOp error [{op_}]: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Decides the real target file and encoding for write and append. When with_ looks like a
        ''' path (it contains \, / or :, or has an extension) and path is a folder, with_ becomes
        ''' the target file. In every other case with_ is treated as an encoding name. For example
        ''' path "C:\Out" with with_ "C:\Out\a.txt" writes C:\Out\a.txt.
        ''' </summary>
        Private Sub WriteCore(path As String,
                                    content As String,
                                    withStr As String,
                                    subParams() As String,
                                    isAppend As Boolean)
            Dim targetPath As String = path
            Dim encName As String = ""

            If withStr <> "" Then
                If withStr.IndexOfAny(New Char() {"\"c, "/"c, ":"c}) >= 0 _
                   OrElse IO.Path.HasExtension(withStr) Then
                    If Directory.Exists(path) Then
                        targetPath = withStr
                    Else
                        encName = withStr
                    End If
                Else
                    encName = withStr
                End If
            End If
            ' Runs after target resolution, so writing to a folder without a file-like with_ is
            ' rejected instead of reaching File.WriteAllText.
            If Directory.Exists(targetPath) Then
                Throw New ArgumentException( _
                    If(isAppend, "append", "write") & " 的目标是一个目录。" & _
                    "请通过 with_ 传入完整文件路径，或让 path 直接指向文件")
            End If

            ' When with_ gave no encoding, the first sub-parameter is used, unless it looks like a
            ' path or is the "overwrite" flag.
            If encName = "" AndAlso subParams IsNot Nothing AndAlso
                subParams.Length > 0 Then
                Dim encCandidate As String = subParams(0)
                If encCandidate <> "" AndAlso
                    encCandidate.IndexOfAny(New Char() {"\"c, "/"c}) < 0 AndAlso
                    Not encCandidate.Equals("overwrite",
                                            StringComparison.OrdinalIgnoreCase) Then
                    encName = encCandidate
                End If
            End If
            ' Both writers default to UTF-8 with a BOM and create missing parent folders.
            If isAppend Then
                AppendAllText(targetPath, content, encName)
            Else
                WriteAllText(targetPath, content, encName)
            End If
        End Sub

        ''' <summary>
        ''' Case-insensitive exact membership test over the sub-parameters. A null array counts as
        ''' no match.
        ''' </summary>
        Private Shared Function HasSubParam(
            subParams() As String,
            name As String) As Boolean
            If subParams Is Nothing Then Return False
            For Each s In subParams
                If String.Equals(s, name,
                    StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Returns the first kind word found in sub-parameter order, else defaultKind. For example
        ''' {"recursive","dirs"} gives "folders", and {"all","files"} gives "all". Null entries are
        ''' skipped.
        ''' </summary>
        Private Shared Function NormalizeItemKind(
            subParams() As String,
            defaultKind As String) As String

            Dim result As String = defaultKind
            If subParams Is Nothing Then Return result

            For Each s In subParams
                If s Is Nothing Then Continue For

                Select Case s.Trim().ToLowerInvariant()
                    Case "files", "文件"
                        Return "files"

                    Case "folders", "dirs", "文件夹", "目录", "子目录"
                        Return "folders"

                    Case "all", "mixed", "混合", "全部"
                        Return "all"
                End Select
            Next

            Return result
        End Function
        ''' <summary>
        ''' True when any sub-parameter is "recursive", "递归" or "含子目录", ignoring case and
        ''' surrounding spaces. Null or empty input is False.
        ''' </summary>
        Private Shared Function IsRecursive(
            subParams() As String) As Boolean
            If subParams Is Nothing Then Return False
            For Each s In subParams
                If s Is Nothing Then Continue For
                Select Case s.Trim().ToLowerInvariant()
                    Case "recursive", "递归", "含子目录" : Return True
                End Select
            Next
            Return False
        End Function
        ''' <summary>
        ''' Lists files and/or folders under dir. itemKind is "files", "folders" or "all"; any other
        ''' value yields an empty list. All files come before all folders. nameMode returns bare
        ''' names instead of full paths.
        ''' </summary>
        Private Function ListItemsCore(
                                      dir As String,
                                      pattern As String,
                                      itemKind As String,
                                      recursive As Boolean,
                                      nameMode As Boolean) As ListCOM.ListCOM

            Dim result As New ListCOM.ListCOM()
            ' A missing directory gives an empty list instead of an exception, which newest,
            ' oldest and the size sum rely on.
            If Not IO.Directory.Exists(dir) Then Return result

            Dim cmp As StringComparison = StringComparison.OrdinalIgnoreCase

            ' An empty or Nothing pattern means every file.
            If itemKind = "files" OrElse itemKind = "all" Then
                Dim filePat As String =
            If(String.IsNullOrEmpty(pattern), "*.*", pattern)

                Dim fileEnum As IEnumerable(Of String) =
            If(recursive,
               IO.Directory.EnumerateFiles(dir, filePat, IO.SearchOption.AllDirectories),
               IO.Directory.EnumerateFiles(dir, filePat, IO.SearchOption.TopDirectoryOnly))

                For Each f As String In fileEnum
                    Dim fileName As String =
                IO.Path.GetFileName(f)

                    ' Names starting with "~$", the lock and temporary copies that document
                    ' editors leave beside open files, are always skipped.
                    If fileName.StartsWith("~$", cmp) Then
                        Continue For
                    End If

                    result.Add(If(nameMode, fileName, f))
                Next
            End If

            ' Folders are always enumerated with "*". The file pattern is applied to them
            ' separately below.
            If itemKind = "folders" OrElse itemKind = "all" Then

                Dim dirEnum As IEnumerable(Of String) =
            If(recursive,
               IO.Directory.EnumerateDirectories(dir, "*", IO.SearchOption.AllDirectories),
               IO.Directory.EnumerateDirectories(dir, "*", IO.SearchOption.TopDirectoryOnly))

                For Each d As String In dirEnum

                    ' Folder names are filtered only by a pattern with no extension. For example
                    ' "*2024*" filters folders, but "*.xlsx" and "*.*" let every folder through.
                    If Not String.IsNullOrEmpty(pattern) AndAlso pattern <> "*.*" AndAlso IO.Path.GetExtension(pattern) = "" AndAlso Not LikeMatch(IO.Path.GetFileName(d), pattern) Then Continue For
                    result.Add(If(nameMode, IO.Path.GetFileName(d), d))
                Next
            End If

            Return result
        End Function
        ''' <summary>
        ''' Converts a "*"/"?" wildcard into an anchored, case-insensitive regex after escaping
        ''' everything else. For example "rep*" becomes "^rep.*$", which matches "Report" but not
        ''' "MyReport". A null input string is matched as "".
        ''' </summary>
        Private Shared Function LikeMatch(s As String, pattern As String) As Boolean
            Dim regPat As String = "^" & Regex.Escape(pattern
                ).Replace("\*", ".*").Replace("\?", ".") & "$"
            Dim reg As New Regex(regPat, RegexOptions.IgnoreCase)
            Return reg.IsMatch(If(s, ""))
        End Function
        ''' <summary>
        ''' Returns the full path of the item with the latest (newest=True) or earliest last-write
        ''' time among what ListItemsCore finds, or Nothing when there are no items. Search is
        ''' recursive by default.
        ''' </summary>
        Overloads Private Function ExtremumItemCore(
            dir As String,
            pattern As String,
            itemKind As String,
            newest As Boolean,
            Optional recursive As Boolean = True) As String

            Dim items As ListCOM.ListCOM = ListItemsCore(dir, pattern, itemKind, _
                recursive, False)

            Dim bestPath As String = Nothing
            ' The sentinels make the first real item win the first comparison. The comparisons are
            ' strict, so on equal timestamps the first item enumerated is kept.
            Dim bestTime As DateTime = If(newest, DateTime.MinValue,
                                           DateTime.MaxValue)

            For Each p As String In items
                Dim t As DateTime
                ' An item deleted between listing and timing is skipped instead of failing the
                ' whole search.
                If IO.Directory.Exists(p) Then
                    t = IO.Directory.GetLastWriteTime(p)
                ElseIf IO.File.Exists(p) Then
                    t = IO.File.GetLastWriteTime(p)
                Else
                    Continue For
                End If

                If newest Then
                    If t > bestTime Then
                        bestTime = t
                        bestPath = p
                    End If
                Else
                    If t < bestTime Then
                        bestTime = t
                        bestPath = p
                    End If
                End If
            Next

            Return bestPath
        End Function

        ''' <summary>
        ''' A blank output folder means the source file's own folder; otherwise the trimmed value is
        ''' used.
        ''' </summary>
        Private Function ResolveOutputFolder(outputFolder As String,
                                             srcFilePath As String) As String
            If String.IsNullOrWhiteSpace(outputFolder) Then
                Return GetParentFolder(srcFilePath)
            End If
            Return outputFolder.Trim()
        End Function

        ''' <summary>
        ''' Splits a list of names on ASCII or full-width commas and semicolons and strips quotes
        ''' from each part. For example "\"a.vb\"，b" gives {"a.vb","b"}. Parts that end up empty are
        ''' dropped.
        ''' </summary>
        Private Shared Function SplitFileNameList(fileName As String) As List(Of String)
            Dim nameList As New List(Of String)
            If String.IsNullOrWhiteSpace(fileName) Then Return nameList

            Dim separators() As Char = {","c, "，"c, ";"c, "；"c}
            Dim parts() As String = fileName.Split(separators, System.StringSplitOptions.RemoveEmptyEntries)
            For Each p In parts
                Dim name As String = TrimQuoteMarks(p)
                If name <> "" Then nameList.Add(name)
            Next
            Return nameList
        End Function

        ''' <summary>
        ''' Splits each named source file into numbered part files and returns every part path,
        ''' source by source and in order. Each name is resolved against path by ResolveSplitSource.
        ''' totalLines is the number of lines per part, and overlapLines is the number of lines each
        ''' part repeats from the end of the previous one.
        ''' </summary>
        Public Function SplitFile(Optional path As String = "D:\Microsoft Visual Studio\VS Project\VelreDex",
                      Optional fileName As String = "CDPWebSocket,ArrayCOM,RangeCOM,excelhelper,jsoncom,listcom,FormControlCache",
                      Optional outputFolder As String = "C:\Users\DemoUser\Desktop\代码文件",
                      Optional overlapLines As Integer = 100,
                      Optional totalLines As Integer = 7000) As ListCOM.ListCOM _
            Implements IFileSystemCOM.SplitFile
            Dim allParts As New ListCOM.ListCOM()
            Dim fileNames As List(Of String) = SplitFileNameList(fileName)
            ' With no names given, one blank name is still processed, so path alone can name the
            ' file, or its last segment can be used as the name.
            If fileNames.Count = 0 Then
                fileNames.Add("")
            End If

            ' A negative overlap becomes 0. A too-large overlap is rejected later by
            ' SplitFileCore.
            If overlapLines < 0 Then overlapLines = 0

            For Each fName As String In fileNames
                Dim srcFilePath As String = ResolveSplitSource(path, fName)
                Dim outputDir As String = ResolveOutputFolder(outputFolder, srcFilePath)

                Dim parts As ListCOM.ListCOM = SplitFileCore(
                    srcFilePath, totalLines, overlapLines, outputDir, "", 7000)

                For Each p As String In parts
                    allParts.Add(p)
                Next
            Next
            Return allParts
        End Function

        ''' <summary>
        ''' Trims whitespace, then strips quote characters from both ends. Inner spaces are kept, so
        ''' "‘abc’" gives "abc" and "\" a \"" gives " a ". A string made only of quotes gives "".
        ''' </summary>
        Private Shared Function TrimQuoteMarks(
            s As String) As String
            If s Is Nothing Then s = ""
            s = s.Trim()
            Dim i As Integer = 0
            Dim j As Integer = s.Length - 1
            While i <= j AndAlso QuoteCharList.Contains(s(i))
                i = i + 1
            End While
            While j >= i AndAlso QuoteCharList.Contains(s(j))
                j = j - 1
            End While
            ' Returning here keeps an empty input away from Substring, which would otherwise
            ' receive a negative length.
            If s.Length = 0 Then Return ""
            Return s.Substring(i, j - i + 1)
        End Function
        ''' <summary>
        ''' Finds the file to split from a folder and a name, in a fixed order. First an existing
        ''' path-like name is taken, then path itself if it is a file, then folder+name, then the
        ''' most recently modified file in the folder whose name contains the name. A blank path
        ''' falls back to a fixed default folder.
        ''' </summary>
        Private Function ResolveSplitSource(
            path As String,
            fileName As String) As String

            Dim dir As String = TrimQuoteMarks(If(path, ""))
            Dim fname As String = TrimQuoteMarks(If(fileName, ""))

            If dir = "" Then dir = "D:\Microsoft Visual Studio\VS Project\VelreDex"

            ' An explicit existing path in fileName wins over path entirely.
            If fname <> "" AndAlso
               (fname.IndexOfAny(New Char() {"\"c, "/"c, ":"c}) >= 0) AndAlso
               File.Exists(fname) Then
                Return fname
            End If

            If File.Exists(dir) Then Return dir

            Dim dirNorm As String = dir.TrimEnd("\"c, "/"c)
            Dim targetName As String = fname

            ' With no name, the last segment of a path that is not an existing folder becomes the
            ' name. For example "D:\Proj\Foo" gives folder "D:\Proj" and name "Foo", which a fuzzy
            ' match can then resolve to Foo.vb.
            If targetName = "" Then
                Dim nfile As String = IO.Path.GetFileName(dirNorm)
                Dim parent As String = IO.Path.GetDirectoryName(dirNorm)
                If nfile <> "" AndAlso parent <> "" AndAlso
                    Directory.Exists(parent) AndAlso
                    Not Directory.Exists(dirNorm) Then
                    targetName = nfile
                    dirNorm = parent
                End If
            End If

            ' Having no name to look for is an error rather than a request to split every file in
            ' the folder.
            If targetName = "" OrElse targetName = dirNorm Then
                Throw New ArgumentException(
                  "无法确定待分片的文件名。用法：" & vbCrLf &
                  "  SplitFile(""D:\Proj\BgdDataCom.vb"")          ← 完整路径" &
                  vbCrLf &
                  "  SplitFile(""D:\Proj"", ""BgdDataCom"")         ← 目录+名称(可模糊)"
                )
            End If

            If Not Directory.Exists(dirNorm) Then
                Throw New DirectoryNotFoundException(
                    "文件夹不存在: " & dirNorm)
            End If

            ' The exact name is tried before the fuzzy match, so "A.vb" is never replaced by a
            ' newer "A.vb.bak".
            Dim exact As String = IO.Path.Combine(dirNorm, targetName)
            If File.Exists(exact) Then Return exact

            ' A fuzzy match searches only the top level of the folder, matching the name as a
            ' case-insensitive substring, and picks the newest match.
            Dim fuzzy As String = ResolveFilePath(exact, True)
            If Not String.IsNullOrEmpty(fuzzy) AndAlso File.Exists(fuzzy) _
                Then Return fuzzy

            Throw New IO.FileNotFoundException(
                $"在 ""{dirNorm}"" 下未能精确定位，也找不到与 ""{IO.Path.GetFileName(exact)}"" 模糊匹配的文件（文件可能不存在或关键词不匹配）。",
                exact)
        End Function

        Private Function SplitFileCore(
            filePath As String,
            linesPerFile As Integer,
            overlapLines As Integer,
            outputFolder As String,
            encodingName As String,
            Optional totalLines As Integer = 7000) _
            As ListCOM.ListCOM
            Dim result As New ListCOM.ListCOM()
            If Not File.Exists(filePath) Then
                Throw New IO.FileNotFoundException("源文件不存在: " & filePath)
            End If
            ' A lines-per-part value below 2 falls back to totalLines (7000 from both callers).
            If linesPerFile < 2 Then linesPerFile = totalLines
            If overlapLines < 0 Then overlapLines = 0
            ' An overlap of at least the part size would let repeated lines fill every part, so
            ' the source would never advance.
            If overlapLines >= linesPerFile Then
                Throw New ArgumentException(
                    $"overlapLines({overlapLines}) 必须小于 linesPerFile({linesPerFile})，否则分片将全部为重复内容")
            End If

            ' A blank output folder means the source's own folder. The folder is created if
            ' missing.
            Dim outDir As String = If(
                String.IsNullOrWhiteSpace(outputFolder),
                GetParentFolder(filePath),
                outputFolder.Trim())
            EnsureFolder(outDir)

            Dim baseName As String = GetBaseName(filePath)
            Dim ext As String = GetExtension(filePath)
            Dim reader As IO.StreamReader = Nothing

            Try
                ' The StreamReader is opened with UTF-8 and BOM detection, and is disposed in
                ' Finally even when writing a part fails.
                reader = New IO.StreamReader(filePath,
                                                 System.Text.Encoding.UTF8,
                                                 True)

                ' The encoding is taken before any line has been read. An explicit encodingName
                ' overrides it for writing; both callers pass "".
                Dim enc As System.Text.Encoding = reader.CurrentEncoding
                If Not String.IsNullOrEmpty(encodingName) Then
                    enc = System.Text.Encoding.GetEncoding(encodingName)
                End If

                ' Holds only the last overlapLines lines read, across part boundaries, so the next
                ' part can start with them.
                Dim tailCache As New Queue(Of String)(Math.Max(overlapLines, 1))
                Dim partNo As Integer = 0
                Dim sourceExhausted As Boolean = False

                Do While Not sourceExhausted
                    partNo += 1
                    ' The part number is zero-padded to three digits, e.g. Foo_part001.vb, so the
                    ' parts sort correctly by name up to part 999.
                    Dim partPath As String = Path.Combine(
                        outDir, baseName & "_part" &
                        partNo.ToString("D3") & ext)
                    Dim writtenInThisPart As Integer = 0

                    Using writer As New IO.StreamWriter(
                            partPath, False, enc)
                        If partNo > 1 AndAlso overlapLines > 0 Then
                            For Each overlapLine As String In tailCache
                                writer.WriteLine(overlapLine)
                            Next
                        End If

                        ' The overlap lines already written count toward the part size, so every
                        ' part has at most linesPerFile lines in total.
                        Dim writtenCount As Integer =
                                If(partNo > 1,
                                   Math.Min(tailCache.Count,
                                            overlapLines),
                                   0)

                        Do While writtenCount < linesPerFile
                            Dim currentLine As String =
                                    reader.ReadLine()

                            If currentLine Is Nothing Then
                                sourceExhausted = True
                                Exit Do
                            End If

                            writer.WriteLine(currentLine)
                            writtenCount += 1
                            writtenInThisPart += 1

                            ' Each new line goes into the cache, and the oldest one is dropped
                            ' once overlapLines lines are held.
                            If overlapLines > 0 Then
                                If tailCache.Count >= overlapLines Then
                                    tailCache.Dequeue()
                                End If
                                tailCache.Enqueue(currentLine)
                            End If
                        Loop
                    End Using

                    ' A source that ended inside the first part is not split. The part file is
                    ' discarded and the result is a copy named like the source in the output
                    ' folder, replacing any existing file there. When the output folder is the
                    ' source's own folder, the source path itself is returned.
                    If partNo = 1 AndAlso sourceExhausted Then
                        IO.File.Delete(partPath)

                        Dim restorePath As String = Path.Combine(
                            outDir, baseName & ext)
                        If String.Equals(
                            Path.GetFullPath(restorePath),
                            Path.GetFullPath(filePath),
                            StringComparison.OrdinalIgnoreCase) Then
                            result.Add(filePath)
                        Else
                            If File.Exists(restorePath) Then
                                File.Delete(restorePath)
                            End If
                            File.Copy(filePath, restorePath)
                            result.Add(restorePath)
                        End If

                        Exit Do
                    End If

                    ' A later part that received no new source lines, because the previous part
                    ' ended exactly at end of file, is deleted and its number reused. For example
                    ' a file of exactly linesPerFile lines gives only Foo_part001.
                    If partNo > 1 AndAlso writtenInThisPart = 0 Then
                        IO.File.Delete(partPath)
                        partNo -= 1
                    Else
                        result.Add(partPath)
                    End If
                Loop

                Return result

            Catch ex As Exception
                Throw New Exception(
                    $"SplitFile error [{filePath}]: {ex.Message}")
            Finally
                If reader IsNot Nothing Then reader.Dispose()
            End Try
        End Function


        Public Function Version() As String Implements IFileSystemCOM.Version
            Return "2026-08-20-FsoOp版"
        End Function
        ''' <summary>
        ''' Thin wrapper over File.Exists. A directory path returns False.
        ''' </summary>
        Public Function FileExists(filePath As String) As Boolean Implements IFileSystemCOM.FileExists
            Return File.Exists(filePath)
        End Function
        ''' <summary>
        ''' Creates or truncates the file to zero length. When overwrite is False, an existing file
        ''' makes it throw.
        ''' </summary>
        Public Sub CreateTextFile(filePath As String, _
         Optional overwrite As Boolean = False) Implements IFileSystemCOM.CreateTextFile
            If Not overwrite AndAlso File.Exists(filePath) Then _
                Throw New IOException("文件已存在且 overwrite=False")
            File.WriteAllText(filePath, String.Empty)
        End Sub

        ''' <summary>
        ''' A missing file is silently ignored.
        ''' </summary>
        Public Sub DeleteFile(filePath As String, _
         Optional force As Boolean = False) Implements IFileSystemCOM.DeleteFile
            If Not File.Exists(filePath) Then Return
            Dim fi As New FileInfo(filePath)
            ' force resets all attributes to Normal, which clears read-only so that File.Delete
            ' can remove the file.
            If force Then fi.Attributes = FileAttributes.Normal
            File.Delete(filePath)
        End Sub

        Public Sub CopyFile(source As String, destination As String, _
         Optional overwrite As Boolean = False) Implements IFileSystemCOM.CopyFile
            CopyFileInternal(source, destination, overwrite)
        End Sub

        ''' <summary>
        ''' sources and destinations can each be one value or any non-string enumerable. Pairs are
        ''' matched by position and copied in order, so a failure part-way leaves the earlier copies
        ''' in place.
        ''' </summary>
        Public Sub CopyFiles(sources As Object, destinations As Object, Optional overwrite As Boolean = False) Implements IFileSystemCOM.CopyFiles
            Dim srcList As List(Of String) = ConvertToStringList(sources)
            Dim destList As List(Of String) = ConvertToStringList(destinations)
            ' An empty source list returns before the counts are compared, so a non-empty
            ' destinations value is then ignored.
            If srcList.Count = 0 Then Return
            If srcList.Count <> destList.Count Then
                Throw New ArgumentException(
                    $"源文件数量({srcList.Count})与目标路径数量({destList.Count})不匹配")
            End If
            For i As Integer = 0 To srcList.Count - 1
                CopyFileInternal(srcList(i), destList(i), overwrite)
            Next
        End Sub

        ''' <summary>
        ''' fileNames are relative to sourceFolder. The destination keeps only the file name part,
        ''' so "sub\a.txt" is copied to destFolder\a.txt.
        ''' </summary>
        Public Sub CopyFilesToFolder(fileNames As Object, sourceFolder As String, destFolder As String, Optional overwrite As Boolean = False) Implements IFileSystemCOM.CopyFilesToFolder
            Dim fileList As List(Of String) = ConvertToStringList(fileNames)
            If fileList.Count = 0 Then Return
            If String.IsNullOrEmpty(sourceFolder) Then
                Throw New ArgumentException("sourceFolder 不能为空")
            End If
            If String.IsNullOrEmpty(destFolder) Then
                Throw New ArgumentException("destFolder 不能为空")
            End If
            If Not Directory.Exists(sourceFolder) Then
                Throw New ArgumentException($"源文件夹不存在: {sourceFolder}")
            End If
            For Each fileName As String In fileList
                Dim srcFull As String = Path.Combine(sourceFolder, fileName)
                Dim destFull As String = Path.Combine(destFolder, Path.GetFileName(fileName))
                CopyFileInternal(srcFull, destFull, overwrite)
            Next
        End Sub

        ''' <summary>
        ''' Validates both paths and requires the source to exist, then creates the destination
        ''' folder when needed before File.Copy.
        ''' </summary>
        Private Sub CopyFileInternal(source As String, destination As String, overwrite As Boolean)
            If String.IsNullOrEmpty(source) Then Throw New ArgumentException("源路径不能为空")
            If String.IsNullOrEmpty(destination) Then Throw New ArgumentException("目标路径不能为空")
            If Not File.Exists(source) Then
                Throw New FileNotFoundException($"源文件不存在: {source}")
            End If
            Dim destDir As String = Path.GetDirectoryName(destination)
            If Not String.IsNullOrEmpty(destDir) AndAlso Not Directory.Exists(destDir) Then
                Directory.CreateDirectory(destDir)
            End If
            File.Copy(source, destination, overwrite)
        End Sub

        Public Sub MoveFile(source As String, destination As String) Implements IFileSystemCOM.MoveFile
            MoveFileInternal(source, destination)
        End Sub

        ''' <summary>
        ''' Moves pairs in order, like CopyFiles. Each destination that already exists is replaced.
        ''' </summary>
        Public Sub MoveFiles(sources As Object, destinations As Object) Implements IFileSystemCOM.MoveFiles
            Dim srcList As List(Of String) = ConvertToStringList(sources)
            Dim destList As List(Of String) = ConvertToStringList(destinations)
            If srcList.Count = 0 Then Return
            If srcList.Count <> destList.Count Then
                Throw New ArgumentException(
                    $"源文件数量({srcList.Count})与目标路径数量({destList.Count})不匹配")
            End If
            For i As Integer = 0 To srcList.Count - 1
                MoveFileInternal(srcList(i), destList(i))
            Next
        End Sub

        ''' <summary>
        ''' Same path rules as CopyFilesToFolder: the source is relative to sourceFolder and the
        ''' destination keeps only the file name.
        ''' </summary>
        Public Sub MoveFilesToFolder(fileNames As Object, sourceFolder As String, destFolder As String) Implements IFileSystemCOM.MoveFilesToFolder
            Dim fileList As List(Of String) = ConvertToStringList(fileNames)
            If fileList.Count = 0 Then Return
            If String.IsNullOrEmpty(sourceFolder) Then
                Throw New ArgumentException("sourceFolder 不能为空")
            End If
            If String.IsNullOrEmpty(destFolder) Then
                Throw New ArgumentException("destFolder 不能为空")
            End If
            If Not Directory.Exists(sourceFolder) Then
                Throw New ArgumentException($"源文件夹不存在: {sourceFolder}")
            End If
            For Each fileName As String In fileList
                Dim srcFull As String = Path.Combine(sourceFolder, fileName)
                Dim destFull As String = Path.Combine(destFolder, Path.GetFileName(fileName))
                MoveFileInternal(srcFull, destFull)
            Next
        End Sub

        ''' <summary>
        ''' Validates both paths, requires the source file to exist and creates the destination
        ''' folder when needed.
        ''' </summary>
        Private Sub MoveFileInternal(source As String, destination As String)
            If String.IsNullOrEmpty(source) Then Throw New ArgumentException("源路径不能为空")
            If String.IsNullOrEmpty(destination) Then Throw New ArgumentException("目标路径不能为空")
            If Not File.Exists(source) Then
                Throw New FileNotFoundException($"源文件不存在: {source}")
            End If
            Dim destDir As String = Path.GetDirectoryName(destination)
            If Not String.IsNullOrEmpty(destDir) AndAlso Not Directory.Exists(destDir) Then
                Directory.CreateDirectory(destDir)
            End If
            ' Any existing destination file is set aside first and restored if the move fails, so
            ' a move always replaces it.
            If File.Exists(destination) Then
                ' A random GUID suffix keeps the backup name from colliding with an existing file.
                Dim backupPath As String = destination & "." & Guid.NewGuid().ToString("N") & ".bak"
                File.Move(destination, backupPath)
                Try
                    File.Move(source, destination)
                Catch
                    File.Move(backupPath, destination)
                    Throw
                End Try
                ' The backup is removed only after the new file is in place.
                File.Delete(backupPath)
                Return
            End If
            File.Move(source, destination)
        End Sub

        ''' <summary>
        ''' Normalises a COM argument to a list of strings. Nothing gives an empty list. A string,
        ''' or any other non-enumerable value, gives a single entry.
        ''' </summary>
        Private Function ConvertToStringList(obj As Object) As List(Of String)
            Dim result As New List(Of String)
            If obj Is Nothing Then Return result
            ' An array of any rank and lower bound (as COM arrays are) is read in order as an enumerable.
            If TypeOf obj Is IEnumerable AndAlso Not (TypeOf obj Is String) Then
                For Each item As Object In CType(obj, IEnumerable)
                    ' Convert.ToString turns a null item into "".
                    result.Add(Convert.ToString(item))
                Next
            Else
                result.Add(Convert.ToString(obj))
            End If
            Return result
        End Function

        ''' <summary>
        ''' Opens a file with its associated program, or a folder in the shell, after resolving the
        ''' path. With fuzzyMatch only files are searched, so a folder path cannot be resolved that
        ''' way. Returns False instead of throwing on every failure path. waitMode 0 returns at
        ''' once, 1 waits until the program is ready and 2 waits for it to exit.
        ''' </summary>
        Public Function OpenFile(filePath As String,
                                Optional waitMode As Integer = 0,
                                Optional windowStyle As Integer = 1,
                                Optional fuzzyMatch As Boolean = False,
                                Optional timeoutMs As Integer = 30000) _
                                As Boolean Implements IFileSystemCOM.OpenFile
            Try
                Dim actualFilePath As String = ResolveFilePath(filePath,
                                                               fuzzyMatch)

                ' An unresolved path returns False; the failure log is not written in this case.
                If String.IsNullOrEmpty(actualFilePath) Then Return False
                Dim isFolder As Boolean = Directory.Exists(actualFilePath)
                Dim psi As New ProcessStartInfo

                ' Shell.Application is tried first. If it fails, the failure is logged and the
                ' code falls back to starting explorer.exe with the folder as its argument.
                If isFolder Then
                    Try
                        Dim shellApp As Object = CreateObject("Shell.Application")
                        shellApp.GetType().InvokeMember("Open", System.Reflection.BindingFlags.InvokeMethod, Nothing, shellApp, New Object() {actualFilePath})
                        Return True
                    Catch ex As Exception
                        WriteOpenFileFailLog(actualFilePath, "Shell.Application: " & ex.Message)
                    End Try

                    psi.FileName = "explorer.exe"
                    psi.Arguments = actualFilePath
                Else
                    psi.FileName = actualFilePath
                End If

                ' UseShellExecute is required so that a document path starts its associated
                ' program instead of being run as an executable.
                psi.UseShellExecute = True
                psi.WindowStyle = GetWindowStyle(windowStyle)

                Dim proc As Process = Process.Start(psi)
                ' With shell execution, Process.Start can return Nothing when no new process is
                ' started, for example when an already running program takes the file. That case
                ' is reported as False.
                If proc Is Nothing Then Return False

                Select Case waitMode
                    ' Mode 1 waits for input idle for at most 5 seconds, then pauses 800 ms. For
                    ' spreadsheet, word-processing and presentation files it also polls until the
                    ' file can be opened. Errors here are swallowed and the method still returns
                    ' True.
                    Case 1
                        Try
                            If timeoutMs > 0 Then
                                proc.WaitForInputIdle(Math.Min(timeoutMs, 5000))
                            Else
                                proc.WaitForInputIdle()
                            End If

                            Dim waitSec As Integer = 800
                            Threading.Thread.Sleep(waitSec)

                            If IsOfficeFile(actualFilePath) Then
                                Dim fileReady As Boolean =
                            WaitForFileReady(actualFilePath,
                                Math.Max(timeoutMs - waitSec, 2000))
                            End If

                        Catch ex As Exception
                        End Try
                    ' Mode 2 returns False when the process is still running after timeoutMs. A
                    ' timeoutMs of 0 or less waits without limit.
                    Case 2
                        If timeoutMs > 0 Then
                            If Not proc.WaitForExit(timeoutMs) Then Return False
                        Else
                            proc.WaitForExit()
                        End If
                End Select

                Return True

            Catch ex As Exception
                Console.WriteLine($"OpenFile 失败: {ex.Message}")
                WriteOpenFileFailLog(filePath, "主流程: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends a timestamped line to a log file in the temp folder. Errors while logging are
        ''' ignored so they cannot hide the original failure.
        ''' </summary>
        Private Sub WriteOpenFileFailLog(p As String, msg As String)
            Try
                Dim logPath As String = Path.Combine(
                    Path.GetTempPath(),
                    "VelreDex_OpenFile_fail.log")

                File.AppendAllText(logPath,
                    Now.ToString("yyyy-MM-dd HH:mm:ss") &
                    "  path=" & p & "  err=" & msg & vbCrLf)

            Catch

            End Try
        End Sub

        ''' <summary>
        ''' Turns a path into an existing file or folder path, or "". Without fuzzy matching or
        ''' wildcards it only checks existence. With wildcards it matches the pattern in the parent
        ''' folder. With fuzzyMatch and no wildcard it looks for names containing the file-name
        ''' part. When several match, the most recently modified wins. Any exception gives "".
        ''' </summary>
        Private Function ResolveFilePath(filePath As String,
                                         fuzzyMatch As Boolean) As String

            Try
                ' A file that exists under the exact name is taken before any fuzzy match.
                If IO.File.Exists(filePath) Then Return filePath
                Dim hasWildcard As Boolean =
                    fuzzyMatch OrElse
                    filePath.Contains("*") OrElse
                    filePath.Contains("?")

                ' Only this plain-existence branch can return a folder. The fuzzy and wildcard
                ' branches below search files only.
                If Not hasWildcard Then
                    If IO.File.Exists(filePath) Then Return filePath
                    If IO.Directory.Exists(filePath) Then Return filePath
                    Return ""
                End If

                Dim folder As String = IO.Path.GetDirectoryName(filePath)
                Dim searchName As String = IO.Path.GetFileName(filePath)

                ' A bare name with no folder part is searched in the process's current directory,
                ' which SetCurrentDirectory changes.
                If String.IsNullOrEmpty(folder) Then
                    folder = Environment.CurrentDirectory
                End If
                If Not IO.Directory.Exists(folder) Then Return ""

                Dim matches() As String

                ' Fuzzy mode uses case-insensitive substring matching over every top-level file.
                ' For example "rep" matches "Q1_Report.xlsx".
                If fuzzyMatch AndAlso
                   Not filePath.Contains("*") AndAlso
                   Not filePath.Contains("?") Then

                    Dim allFiles() As String =
                        IO.Directory.GetFiles(
                            folder, "*.*",
                            IO.SearchOption.TopDirectoryOnly)

                    matches = allFiles.Where(
                        Function(f)
                            Return IO.Path.GetFileName(f) _
                            .IndexOf(searchName,
                            StringComparison.OrdinalIgnoreCase) >= 0
                        End Function).ToArray()
                Else
                    ' Wildcards use the platform's own pattern matching, limited to the top-level
                    ' folder.
                    matches = IO.Directory.GetFiles(
                        folder, searchName,
                        IO.SearchOption.TopDirectoryOnly)
                End If

                If matches.Length = 0 Then Return ""
                If matches.Length = 1 Then Return matches(0)

                ' Ties between several matches are settled by last-write time, newest first. For
                ' example "C:\Data\rep*.xlsx" matching two files returns the more recently saved
                ' one.
                Dim sortedMatches() As String =
                    matches.OrderByDescending(Function(f As String) _
                        IO.File.GetLastWriteTime(f)).ToArray()

                Return sortedMatches(0)

            Catch ex As Exception
                Console.WriteLine($"ResolveFilePath 异常: {ex.Message}")
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Recognises spreadsheet, word-processing and presentation extensions, ignoring case.
        ''' </summary>
        Private Function IsOfficeFile(filePath As String) As Boolean
            If String.IsNullOrEmpty(filePath) Then Return False

            Dim ext As String = Path.GetExtension(filePath).ToLower()
            Return ext = ".xlsx" OrElse ext = ".xls" OrElse ext = ".xlsm" OrElse
                   ext = ".docx" OrElse ext = ".doc" OrElse ext = ".docm" OrElse
                   ext = ".pptx" OrElse ext = ".ppt"
        End Function

        ''' <summary>
        ''' Polls every 200 ms until the file can be opened for reading with read/write sharing, or
        ''' until timeoutMs passes. Only IOException, such as a sharing violation, is retried; any
        ''' other error returns False immediately.
        ''' </summary>
        Private Function WaitForFileReady(filePath As String, timeoutMs As Integer) As Boolean
            Dim sw As New Stopwatch()
            sw.Start()

            Do While sw.ElapsedMilliseconds < timeoutMs
                Try
                    Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Return True
                    End Using
                Catch ex As IOException
                    Threading.Thread.Sleep(200)
                Catch ex As Exception
                    Return False
                End Try
            Loop

            Return False
        End Function

        ''' <summary>
        ''' Maps 0 to hidden, 2 to minimised and 3 to maximised. 1 and every other value mean a
        ''' normal window.
        ''' </summary>
        Private Function GetWindowStyle(style As Integer) As ProcessWindowStyle
            Select Case style
                Case 0 : Return ProcessWindowStyle.Hidden
                Case 2 : Return ProcessWindowStyle.Minimized
                Case 3 : Return ProcessWindowStyle.Maximized
                Case Else : Return ProcessWindowStyle.Normal
            End Select
        End Function
        ''' <summary>
        ''' An empty encoding name uses File.ReadAllText's own detection. Any other name goes
        ''' through GetEncodingByName.
        ''' </summary>
        Public Function ReadAllText(filePath As String, _
         Optional encodingName As String = "") As String Implements IFileSystemCOM.ReadAllText
            If String.IsNullOrEmpty(encodingName) Then
                Return File.ReadAllText(filePath)
            Else
                Dim enc As Encoding = GetEncodingByName(encodingName)
                Return File.ReadAllText(filePath, enc)
            End If
        End Function

        ''' <summary>
        ''' Replaces the file's content, creating missing parent folders. The default encoding is
        ''' UTF-8 with a BOM.
        ''' </summary>
        Public Sub WriteAllText(filePath As String, content As String, _
        Optional encodingName As String = "") Implements IFileSystemCOM.WriteAllText
            Dim enc As Encoding = If(String.IsNullOrEmpty(encodingName),
                                          New UTF8Encoding(True),
                                          GetEncodingByName(encodingName))
            Dim dir As String = Path.GetDirectoryName(filePath)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
            File.WriteAllText(filePath, content, enc)
        End Sub

        ''' <summary>
        ''' Appends to the file, creating it and any missing parent folders. The default encoding is
        ''' UTF-8 with a BOM.
        ''' </summary>
        Public Sub AppendAllText(filePath As String, content As String, _
        Optional encodingName As String = "") Implements IFileSystemCOM.AppendAllText
            Dim enc As Encoding = If(String.IsNullOrEmpty(encodingName),
                                          New UTF8Encoding(True),
                                          GetEncodingByName(encodingName))
            Dim dir As String = Path.GetDirectoryName(filePath)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
            File.AppendAllText(filePath, content, enc)
        End Sub
        ''' <summary>
        ''' Maps friendly names, ignoring case and spaces, to encodings. The GB names all map to
        ''' GB18030. Other names go to Encoding.GetEncoding, and an unknown name silently becomes
        ''' UTF-8 with a BOM.
        ''' </summary>
        Private Function GetEncodingByName(encodingName As String) As Encoding
            If String.IsNullOrEmpty(encodingName) Then Return New UTF8Encoding(True)

            Dim encodingType As String = encodingName.Trim().ToLower()

            Select Case encodingType
                Case "utf-8", "utf8", "utf-8-bom", "utf8bom"
                    Return New UTF8Encoding(True)
                Case "utf-8-nobom", "utf8nobom"
                    Return New UTF8Encoding(False)
                Case "gb2312", "gbk", "gb18030"
                    Return Encoding.GetEncoding("GB18030")
                Case "unicode", "utf-16", "utf16"
                    Return Encoding.Unicode
                Case "ascii"
                    Return Encoding.ASCII
                Case Else
                    Try
                        Return Encoding.GetEncoding(encodingName)
                    Catch
                        Return New UTF8Encoding(True)
                    End Try
            End Select
        End Function

        ''' <summary>
        ''' FileInfo.Length throws for a missing file.
        ''' </summary>
        Public Function GetFileSize(filePath As String) As Long Implements IFileSystemCOM.GetFileSize
            Return New FileInfo(filePath).Length
        End Function

        Public Function GetFileDateLastModified(filePath As String) As DateTime Implements IFileSystemCOM.GetFileDateLastModified
            Return File.GetLastWriteTime(filePath)
        End Function

        ''' <summary>
        ''' Returns Nothing for a missing path or a directory. Otherwise it returns a dictionary of
        ''' name, path, size, extension, timestamps and flags; "Attributes" holds the raw
        ''' FileAttributes bit mask as an Integer.
        ''' </summary>
        Public Function GetFileInfo(filePath As String) As DictionaryCOM.DictionaryCOM Implements IFileSystemCOM.GetFileInfo
            Dim fi As New FileInfo(filePath)
            If Not fi.Exists Then Return Nothing
            Dim result As New DictionaryCOM.DictionaryCOM()
            result.Add("Name", fi.Name, False)
            result.Add("FullName", fi.FullName, False)
            result.Add("Size", fi.Length, False)
            result.Add("Extension", fi.Extension, False)
            result.Add("Created", fi.CreationTime, False)
            result.Add("Modified", fi.LastWriteTime, False)
            result.Add("Accessed", fi.LastAccessTime, False)
            result.Add("IsReadOnly", fi.IsReadOnly, False)
            result.Add("IsHidden", (fi.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden, False)
            result.Add("Attributes", CInt(fi.Attributes), False)
            Return result
        End Function

        Public Function IsReadOnly(filePath As String) As Boolean Implements IFileSystemCOM.IsReadOnly
            Return New FileInfo(filePath).IsReadOnly
        End Function

        Public Sub SetReadOnly(filePath As String, value As Boolean) Implements IFileSystemCOM.SetReadOnly
            Dim fi As New FileInfo(filePath)
            fi.IsReadOnly = value
        End Sub

        Public Function IsHidden(filePath As String) As Boolean Implements IFileSystemCOM.IsHidden
            Dim fi As New FileInfo(filePath)
            Return (fi.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden
        End Function

        ''' <summary>
        ''' Sets or clears only the Hidden bit, leaving the other attributes unchanged.
        ''' </summary>
        Public Sub SetHidden(filePath As String, value As Boolean) Implements IFileSystemCOM.SetHidden
            Dim fi As New FileInfo(filePath)
            If value Then
                fi.Attributes = fi.Attributes Or FileAttributes.Hidden
            Else
                fi.Attributes = fi.Attributes And Not FileAttributes.Hidden
            End If
        End Sub

        Public Function FolderExists(folderPath As String) As Boolean Implements IFileSystemCOM.FolderExists
            Return Directory.Exists(folderPath)
        End Function

        Public Sub CreateFolder(folderPath As String) Implements IFileSystemCOM.CreateFolder
            Directory.CreateDirectory(folderPath)
        End Sub
        ''' <summary>
        ''' Does nothing when the folder exists; otherwise it creates the folder and any missing
        ''' parents.
        ''' </summary>
        Public Sub EnsureFolder(folderPath As String) Implements IFileSystemCOM.EnsureFolder
            If Not Directory.Exists(folderPath) Then Directory.CreateDirectory(folderPath)
        End Sub
        ''' <summary>
        ''' recursive defaults to True here. FsoOp passes True only when the "recursive" flag is
        ''' present.
        ''' </summary>
        Public Sub DeleteFolder(folderPath As String, _
         Optional recursive As Boolean = True) Implements IFileSystemCOM.DeleteFolder
            Directory.Delete(folderPath, recursive)
        End Sub

        ''' <summary>
        ''' Copies every file under source into the same relative location under destination,
        ''' overwriting existing files. Folders that contain no files anywhere beneath them are not
        ''' recreated.
        ''' </summary>
        Public Sub CopyFolder(source As String, destination As String) Implements IFileSystemCOM.CopyFolder
            Directory.CreateDirectory(destination)
            For Each filePath As String In Directory.GetFiles(source, "*.*", SearchOption.AllDirectories)
                ' The relative part is the text after the source prefix without leading
                ' separators. For example source "C:\A" and file "C:\A\x\y.txt" give "x\y.txt".
                Dim relPath As String = filePath.Substring(source.Length) _
                                        .TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                Dim destFile As String = Path.Combine(destination, relPath)
                Directory.CreateDirectory(Path.GetDirectoryName(destFile))
                File.Copy(filePath, destFile, True)
            Next
        End Sub

        ''' <summary>
        ''' Directory.Move fails when the destination exists or lies on a different volume.
        ''' </summary>
        Public Sub MoveFolder(source As String, destination As String) Implements IFileSystemCOM.MoveFolder
            Directory.Move(source, destination)
        End Sub

        ''' <summary>
        ''' Sums file lengths in this folder, then recurses into each subfolder, so the total covers
        ''' the whole tree.
        ''' </summary>
        Public Function GetFolderSize(folderPath As String) As Long Implements IFileSystemCOM.GetFolderSize
            Dim size As Long = 0
            For Each filePath As String In Directory.GetFiles(folderPath, "*.*", SearchOption.TopDirectoryOnly)
                size += New FileInfo(filePath).Length
            Next
            For Each dirPath As String In Directory.GetDirectories(folderPath)
                size += GetFolderSize(dirPath)
            Next
            Return size
        End Function

        ''' <summary>
        ''' Searches the top level only, with fallbacks. When a wildcard-free pattern finds nothing
        ''' it is retried as "*pattern*", and searchPattern2 gets the same treatment only if the
        ''' first pattern found nothing. For example "report" finds "Q1 report.xlsx" when no file is
        ''' named exactly "report".
        ''' </summary>
        Public Function GetFiles(folderPath As String, _
         Optional searchPattern As String = "*.*", _
         Optional returnFullPath As Boolean = True, _
         Optional includeTempFiles As Boolean = False, _
         Optional searchPattern2 As String = Nothing) As ListCOM.ListCOM Implements IFileSystemCOM.GetFiles

            Dim result As New ListCOM.ListCOM()
            Dim foundFiles As String() = New String() {}
            foundFiles = Directory.GetFiles(folderPath, searchPattern, SearchOption.TopDirectoryOnly)
            If foundFiles.Length = 0 AndAlso
                Not searchPattern.Contains("*") AndAlso
                Not searchPattern.Contains("?") Then
                foundFiles = Directory.GetFiles(folderPath, "*" & searchPattern & "*", SearchOption.TopDirectoryOnly)
            End If
            If foundFiles.Length = 0 AndAlso Not String.IsNullOrEmpty(searchPattern2) Then
                foundFiles = Directory.GetFiles(folderPath, searchPattern2, SearchOption.TopDirectoryOnly)
                If foundFiles.Length = 0 AndAlso
                    Not searchPattern2.Contains("*") AndAlso
                    Not searchPattern2.Contains("?") Then
                    foundFiles = Directory.GetFiles(folderPath, "*" & searchPattern2 & "*", SearchOption.TopDirectoryOnly)
                End If
            End If

            For Each filePath As String In foundFiles
                If Not includeTempFiles Then
                    Dim fileName As String = Path.GetFileName(filePath)
                    ' The "~$" temporary files are skipped unless includeTempFiles is True; the
                    ' test is case-sensitive.
                    If fileName.StartsWith("~$") Then Continue For
                End If
                If returnFullPath Then
                    result.Add(filePath)
                Else
                    result.Add(Path.GetFileName(filePath))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' returnType is "name"/"filename" for names, "basename" for names without extension,
        ''' anything else for full paths. A missing folder throws, because Directory.GetFiles
        ''' throws.
        ''' </summary>
        Public Function GetFileListEx(folderPath As String, _
        Optional searchPattern As String = "*.*", _
        Optional returnType As String = "FullName") As ListCOM.ListCOM Implements IFileSystemCOM.GetFileListEx
            Dim files() As String = Directory.GetFiles(folderPath, searchPattern, SearchOption.TopDirectoryOnly)
            Dim result As New ListCOM.ListCOM()

            Select Case returnType.ToLower()
                Case "filename", "name"
                    For Each f As String In files
                        result.Add(Path.GetFileName(f))
                    Next
                Case "basename"
                    For Each f As String In files
                        result.Add(Path.GetFileNameWithoutExtension(f))
                    Next
                Case Else
                    For Each f As String In files
                        result.Add(f)
                    Next
            End Select
            Return result
        End Function

        ''' <summary>
        ''' A missing folder gives an empty list. The name modes return the bare folder name; other
        ''' values return full paths.
        ''' </summary>
        Public Function GetFolderListEx(folderPath As String, _
                Optional returnType As String = "FullName") As ListCOM.ListCOM Implements IFileSystemCOM.GetFolderListEx
            If Not Directory.Exists(folderPath) Then Return New ListCOM.ListCOM()

            Dim dirs() As String = Directory.GetDirectories(folderPath)
            Dim result As New ListCOM.ListCOM()

            Select Case returnType.ToLower()
                Case "foldername", "name", "basename"
                    For Each dir As String In dirs
                        result.Add(Path.GetFileName(dir))
                    Next
                Case Else
                    For Each dir As String In dirs
                        result.Add(dir)
                    Next
            End Select
            Return result
        End Function

        ''' <summary>
        ''' Returns one dictionary per entry, with Name, Type ("Folder" or "File") and FullPath.
        ''' Without sorting, folders come before files in enumeration order.
        ''' </summary>
        Public Function GetMixedItems(folderPath As String, Optional sortByName As Boolean = False, Optional foldersFirst As Boolean = True) As ListCOM.ListCOM Implements IFileSystemCOM.GetMixedItems
            Dim result As New ListCOM.ListCOM()
            If Not Directory.Exists(folderPath) Then Return result

            Dim allItems As New List(Of KeyValuePair(Of String, String))
            Dim typeMap As New Dictionary(Of String, String)

            For Each dirPath As String In Directory.GetDirectories(folderPath)
                Dim dirName As String = Path.GetFileName(dirPath)
                allItems.Add(New KeyValuePair(Of String, String)(dirName, dirPath))
                typeMap.Add(dirPath, "Folder")
            Next

            For Each filePath As String In Directory.GetFiles(folderPath, "*.*")
                Dim fileName As String = Path.GetFileName(filePath)
                allItems.Add(New KeyValuePair(Of String, String)(fileName, filePath))
                typeMap.Add(filePath, "File")
            Next

            If sortByName Then
                If foldersFirst Then
                    ' Sorting by type descending puts folders first because "Folder" sorts after
                    ' "File". Names are then compared with the default string comparer.
                    Dim sortedItems = allItems.OrderByDescending(Function(x) typeMap(x.Value)).ThenBy(Function(x) x.Key).ToList()
                    allItems = sortedItems
                Else
                    allItems = allItems.OrderBy(Function(x) x.Key).ToList()
                End If
            End If

            For Each kvp As KeyValuePair(Of String, String) In allItems
                Dim dict As New DictionaryCOM.DictionaryCOM()
                dict.Add("Name", kvp.Key, False)
                dict.Add("Type", typeMap(kvp.Value), False)
                dict.Add("FullPath", kvp.Value, False)
                result.Add(dict)
            Next
            Return result
        End Function

        ''' <summary>
        ''' A missing folder or an enumeration error is reported through an "Error" key instead of
        ''' an exception. After an error, the totals keys are not added.
        ''' </summary>
        Public Function GetDirectoryStats(folderPath As String, _
         Optional includeSubfolders As Boolean = True) As DictionaryCOM.DictionaryCOM Implements IFileSystemCOM.GetDirectoryStats
            Dim result As New DictionaryCOM.DictionaryCOM()
            If Not Directory.Exists(folderPath) Then
                result.Add("Error", "目录不存在", False)
                Return result
            End If

            Dim searchOpt As SearchOption = If(includeSubfolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            Dim totalFiles As Integer = 0
            Dim totalFolders As Integer = 0
            Dim totalSize As Long = 0
            Dim oldestDate As DateTime = DateTime.MaxValue
            Dim newestDate As DateTime = DateTime.MinValue
            Dim oldestFile As String = ""
            Dim newestFile As String = ""

            Try
                For Each filePath As String In Directory.GetFiles(folderPath, "*.*", searchOpt)
                    totalFiles += 1
                    Dim fi As New FileInfo(filePath)
                    totalSize += fi.Length
                    Dim modDate As DateTime = fi.LastWriteTime
                    If modDate < oldestDate Then
                        oldestDate = modDate
                        oldestFile = filePath
                    End If
                    If modDate > newestDate Then
                        newestDate = modDate
                        newestFile = filePath
                    End If
                Next

                If includeSubfolders Then
                    totalFolders = Directory.GetDirectories(folderPath, "*", SearchOption.AllDirectories).Length
                Else
                    totalFolders = Directory.GetDirectories(folderPath).Length
                End If

                result.Add("TotalFiles", totalFiles, False)
                result.Add("TotalFolders", totalFolders, False)
                result.Add("TotalSize", totalSize, False)
                ' The size in megabytes is rounded to two decimals; for example 5,242,880 bytes
                ' gives 5.
                result.Add("TotalSizeMB", Math.Round(totalSize / 1024 / 1024, 2), False)

                ' The oldest and newest entries are empty strings and Nothing when no files were
                ' found, so the sentinel dates never reach the caller.
                If totalFiles > 0 Then
                    result.Add("OldestFile", oldestFile, False)
                    result.Add("OldestTime", oldestDate, False)
                    result.Add("NewestFile", newestFile, False)
                    result.Add("NewestTime", newestDate, False)
                Else
                    result.Add("OldestFile", "", False)
                    result.Add("OldestTime", Nothing, False)
                    result.Add("NewestFile", "", False)
                    result.Add("NewestTime", Nothing, False)
                End If

            Catch ex As Exception
                result.Add("Error", ex.Message, False)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Searches the top level only. Returns Nothing for a missing folder or no match; with
        ''' equal timestamps the first file listed wins.
        ''' </summary>
        Public Function GetNewestFile(folderPath As String, _
         Optional searchPattern As String = "*.*") As String Implements IFileSystemCOM.GetNewestFile
            If Not Directory.Exists(folderPath) Then Return Nothing
            Dim files() As String = Directory.GetFiles(folderPath, searchPattern, SearchOption.TopDirectoryOnly)
            If files.Length = 0 Then Return Nothing

            Dim newestFile As String = files(0)
            Dim newestTime As DateTime = File.GetLastWriteTime(newestFile)
            For Each filePath As String In files
                Dim modTime As DateTime = File.GetLastWriteTime(filePath)
                If modTime > newestTime Then
                    newestTime = modTime
                    newestFile = filePath
                End If
            Next
            Return newestFile
        End Function

        ''' <summary>
        ''' Mirror of GetNewestFile, with the earliest last-write time winning.
        ''' </summary>
        Public Function GetOldestFile(folderPath As String, _
         Optional searchPattern As String = "*.*") As String Implements IFileSystemCOM.GetOldestFile
            If Not Directory.Exists(folderPath) Then Return Nothing
            Dim files() As String = Directory.GetFiles(folderPath, searchPattern, SearchOption.TopDirectoryOnly)
            If files.Length = 0 Then Return Nothing

            Dim oldestFile As String = files(0)
            Dim oldestTime As DateTime = File.GetLastWriteTime(oldestFile)
            For Each filePath As String In files
                Dim modTime As DateTime = File.GetLastWriteTime(filePath)
                If modTime < oldestTime Then
                    oldestTime = modTime
                    oldestFile = filePath
                End If
            Next
            Return oldestFile
        End Function

        Public Function GetFilesRecursive(folderPath As String,
         Optional searchPattern As String = "*.*") As ListCOM.ListCOM Implements IFileSystemCOM.GetFilesRecursive
            Dim files() As String = Directory.GetFiles(folderPath, searchPattern, SearchOption.AllDirectories)
            Dim result As New ListCOM.ListCOM()
            For Each filePath As String In files
                result.Add(filePath)
            Next
            Return result
        End Function

        Public Function GetSubFolders(folderPath As String) As ListCOM.ListCOM Implements IFileSystemCOM.GetSubFolders
            Dim dirs() As String = Directory.GetDirectories(folderPath)
            Dim result As New ListCOM.ListCOM()
            For Each dirPath As String In dirs
                result.Add(dirPath)
            Next
            Return result
        End Function

        ''' <summary>
        ''' searchName is passed to the platform unchanged, so a plain name matches only files with
        ''' that exact name.
        ''' </summary>
        Public Function SearchFiles(folderPath As String, _
                searchName As String, _
                Optional includeSubfolders As Boolean = False) As ListCOM.ListCOM Implements IFileSystemCOM.SearchFiles
            Dim searchOpt As SearchOption = If(includeSubfolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            Dim files() As String = Directory.GetFiles(folderPath, searchName, searchOpt)
            Dim result As New ListCOM.ListCOM()
            For Each filePath As String In files
                result.Add(filePath)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Reads the file with StreamReader's default UTF-8 with BOM detection, one list item per
        ''' line, with no trailing empty item for a final newline.
        ''' </summary>
        Public Function ReadLines(ByVal filePath As String) As ListCOM.ListCOM Implements IFileSystemCOM.ReadLines
            Dim result As New ListCOM.ListCOM()
            Using reader As New StreamReader(filePath)
                While Not reader.EndOfStream
                    result.Add(reader.ReadLine)
                End While
            End Using
            Return result
        End Function

        ''' <summary>
        ''' A non-string enumerable writes one line per item, and any other value writes a single
        ''' line. Null items and a null value become empty lines.
        ''' </summary>
        Public Sub WriteLines(ByVal filePath As String,
                              ByVal lines As Object) Implements IFileSystemCOM.WriteLines
            Dim ls As New List(Of String)()
            If TypeOf lines Is System.Collections.IEnumerable AndAlso
               Not TypeOf lines Is String Then
                For Each item As Object In CType(lines, System.Collections.IEnumerable)
                    ls.Add(If(item IsNot Nothing, item.ToString(), Nothing))
                Next
            Else
                ls.Add(If(lines IsNot Nothing, lines.ToString(), Nothing))
            End If
            File.WriteAllLines(filePath, ls.ToArray())
        End Sub

        ''' <summary>
        ''' The new name is combined with the file's folder, so a rooted newName makes Path.Combine
        ''' return it and the file moves there.
        ''' </summary>
        Public Sub RenameFile(filePath As String, newName As String) Implements IFileSystemCOM.RenameFile
            Dim folder As String = Path.GetDirectoryName(filePath)
            Dim newPath As String = Path.Combine(folder, newName)
            File.Move(filePath, newPath)
        End Sub

        ''' <summary>
        ''' Renames files in the top level of path. pattern chooses files by name, and pattern2 is
        ''' replaced with value; both are case-insensitive regexes. When pattern2 is empty, pattern
        ''' is replaced instead. With the defaults, "Form1.vb" becomes "Form1.txt". Returns the
        ''' resulting name for each matched file. Returns Nothing for a missing folder, an invalid
        ''' regex, an unreadable value or a mismatched count.
        ''' </summary>
        Public Function RenameFiles(path As String,
                                        Optional pattern As String = ".vb$",
                                        Optional pattern2 As String = ".vb$",
                                        Optional value As Object = ".txt") As ListCOM.ListCOM Implements IFileSystemCOM.RenameFiles
            If String.IsNullOrWhiteSpace(path) OrElse Not Directory.Exists(path) Then
                Return Nothing
            End If

            Dim searchRegex As Regex = Nothing
            Try
                If String.IsNullOrEmpty(pattern) Then
                    searchRegex = New Regex(".*", RegexOptions.IgnoreCase)
                Else
                    searchRegex = New Regex(pattern, RegexOptions.IgnoreCase)
                End If
            Catch ex As ArgumentException
                Return Nothing
            End Try

            Dim renameRegex As Regex = Nothing
            Dim needBatchRename As Boolean = True

            ' When both patterns are empty every file matches but none is renamed, so the result
            ' simply lists the names.
            If String.IsNullOrEmpty(pattern2) Then
                If String.IsNullOrEmpty(pattern) Then
                    needBatchRename = False
                Else
                    Try
                        renameRegex = New Regex(pattern, RegexOptions.IgnoreCase)
                    Catch ex As ArgumentException
                        Return Nothing
                    End Try
                End If
            Else
                Try
                    renameRegex = New Regex(pattern2, RegexOptions.IgnoreCase)
                Catch ex As ArgumentException
                    Return Nothing
                End Try
            End If

            Dim matchedFullPaths As New List(Of String)()
            Dim matchedBaseNames As New List(Of String)()

            Try
                ' Replacements pair with files in the order Directory.GetFiles returns them.
                For Each fullPathItem As String In Directory.GetFiles(path)
                    Dim baseName As String = IO.Path.GetFileName(fullPathItem)
                    If searchRegex.IsMatch(baseName) Then
                        matchedFullPaths.Add(fullPathItem)
                        matchedBaseNames.Add(baseName)
                    End If
                Next
            Catch ex As Exception
                Return Nothing
            End Try

            If matchedFullPaths.Count = 0 Then
                Return New ListCOM.ListCOM()
            End If

            Dim replacements As List(Of String) = Nothing

            Try
                ' value may be Nothing (replace with ""), a string or value type (one replacement
                ' for every file), an array, or a COM collection exposing Count or Length and
                ' Item.
                If value Is Nothing Then
                    replacements = New List(Of String)() From {String.Empty}

                ElseIf TypeOf value Is String OrElse value.GetType().IsPrimitive OrElse value.GetType().IsValueType Then
                    replacements = New List(Of String)() From {value.ToString()}

                Else
                    Dim arr As Array = TryCast(value, Array)
                    If arr IsNot Nothing Then
                        replacements = New List(Of String)()
                        For Each item As Object In arr
                            replacements.Add(If(item Is Nothing, String.Empty, item.ToString()))
                        Next

                    Else
                        Dim comObj As Object = value
                        Dim cnt As Integer = -1

                        Try
                            cnt = CInt(CallByName(comObj, "Count", CallType.Get))
                        Catch
                            Try
                                cnt = CInt(CallByName(comObj, "Length", CallType.Get))
                            Catch
                                Return Nothing
                            End Try
                        End Try

                        If cnt >= 0 Then
                            replacements = New List(Of String)()
                            Dim baseIndex As Integer = 0
                            ' Item(0) is probed first through CallByName and then through the
                            ' default property. If both fail, the collection is read as 1-based.
                            If cnt > 0 Then
                                Try
                                    CallByName(comObj, "Item", CallType.Get, 0)
                                Catch
                                    Try
                                        Dim probe As Object = comObj(0)
                                    Catch
                                        baseIndex = 1
                                    End Try
                                End Try
                            End If
                            For i As Integer = 0 To cnt - 1
                                Dim item As Object = Nothing
                                Try
                                    ' Item is called from index 0, or from 1 when index 0 cannot
                                    ' be read.
                                    item = CallByName(comObj, "Item", CallType.Get, i + baseIndex)
                                Catch
                                    Try
                                        item = comObj(i + baseIndex)
                                    Catch
                                        item = Nothing
                                    End Try
                                End Try
                                replacements.Add(If(item Is Nothing, String.Empty, item.ToString()))
                            Next
                        Else
                            Return Nothing
                        End If
                    End If
                End If

                ' A list of several replacements must have exactly one per matched file. A single
                ' replacement is applied to every file.
                If replacements.Count > 1 AndAlso replacements.Count <> matchedFullPaths.Count Then
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try

            Dim result As New ListCOM.ListCOM()
            Dim isSingleReplacement As Boolean = (replacements.Count = 1)

            For i As Integer = 0 To matchedFullPaths.Count - 1

                Dim fullPath As String = matchedFullPaths(i)
                Dim oldBaseName As String = matchedBaseNames(i)
                Dim newBaseName As String = oldBaseName

                Dim replacement As String
                If isSingleReplacement Then
                    replacement = replacements(0)
                Else
                    replacement = replacements(i)
                End If

                ' Regex.Replace replaces every match in the name, and the replacement can use
                ' substitutions such as $1. A failed replacement keeps the old name.
                If needBatchRename Then
                    Try
                        newBaseName = renameRegex.Replace(oldBaseName, replacement)
                    Catch ex As Exception
                        newBaseName = oldBaseName
                    End Try
                End If

                If newBaseName <> oldBaseName Then

                    Dim newFullPath As String = IO.Path.Combine(path, newBaseName)

                    ' An existing target, or a failed move, leaves the file unchanged and reports
                    ' its old name in the result.
                    If File.Exists(newFullPath) Then
                        result.Add(oldBaseName)
                        Continue For
                    End If

                    Try
                        File.Move(fullPath, newFullPath)
                    Catch ex As Exception
                        result.Add(oldBaseName)
                        Continue For
                    End Try
                End If

                result.Add(newBaseName)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Folder names are case-insensitive. "downloads" is built as the profile folder plus
        ''' "Downloads". An unknown name throws.
        ''' </summary>
        Public Function GetSpecialFolder(folderType As String) As String Implements IFileSystemCOM.GetSpecialFolder
            Select Case folderType.ToLower()
                Case "desktop" : Return Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                Case "documents", "mydocuments" : Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                Case "downloads" : Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
                Case "localappdata" : Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                Case "userprofile" : Return Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                Case "temp" : Return Path.GetTempPath()
                Case Else : Throw New ArgumentException("不支持的文件夹类型: " & folderType)
            End Select
        End Function

        ''' <summary>
        ''' Deletes files matching searchName, in the top level or the whole tree. Returns the
        ''' number actually deleted; files that cannot be deleted are skipped without an error.
        ''' </summary>
        Public Function DeleteFilesBatch(folderPath As String, searchName As String, Optional includeSubfolders As Boolean = False) As Integer Implements IFileSystemCOM.DeleteFilesBatch
            If Not Directory.Exists(folderPath) Then Return 0
            Dim searchOpt As SearchOption = If(includeSubfolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            Dim files() As String = Directory.GetFiles(folderPath, searchName, searchOpt)
            Dim deletedCount As Integer = 0
            For Each filePath As String In files
                Try
                    File.Delete(filePath)
                    deletedCount += 1
                Catch ex As Exception
                End Try
            Next
            Return deletedCount
        End Function

        ''' <summary>
        ''' Hashes the file as a stream, so its size does not matter. "SHA256" (any case) selects
        ''' SHA-256 and every other name selects MD5.
        ''' </summary>
        Public Function GetFileHash(filePath As String, Optional algorithm As String = "MD5") As String Implements IFileSystemCOM.GetFileHash
            Using hashStream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim hashBytes() As Byte
                Select Case algorithm.ToUpper()
                    Case "SHA256"
                        Using sha256Alg As SHA256 = SHA256.Create()
                            hashBytes = sha256Alg.ComputeHash(hashStream)
                        End Using
                    Case Else
                        Using md5Alg As MD5 = MD5.Create()
                            hashBytes = md5Alg.ComputeHash(hashStream)
                        End Using
                End Select
                ' The bytes become lowercase hex without separators; for example bytes AB 01
                ' become "ab01".
                Return BitConverter.ToString(hashBytes).Replace("-", "").ToLower()
            End Using
        End Function

        ''' <summary>
        ''' Returns top-level files modified at or after now minus minutes, newest first. For
        ''' example at 10:00 with 30 minutes, files saved at 09:30 or later are returned.
        ''' </summary>
        Public Function GetRecentFiles(folderPath As String, minutes As Integer, Optional searchPattern As String = "*.*") As ListCOM.ListCOM Implements IFileSystemCOM.GetRecentFiles
            Dim result As New ListCOM.ListCOM()
            If Not Directory.Exists(folderPath) Then Return result
            Dim currentDate As DateTime = DateTime.Now.AddMinutes(-minutes)
            Dim files() As String = Directory.GetFiles(folderPath, searchPattern, SearchOption.TopDirectoryOnly)
            Dim tempList As New List(Of KeyValuePair(Of DateTime, String))
            For Each filePath As String In files
                Dim modDate As DateTime = File.GetLastWriteTime(filePath)
                If modDate >= currentDate Then
                    tempList.Add(New KeyValuePair(Of DateTime, String)(modDate, filePath))
                End If
            Next
            tempList = tempList.OrderByDescending(Function(x) x.Key).ToList()
            For Each kvp As KeyValuePair(Of DateTime, String) In tempList
                result.Add(kvp.Value)
            Next
            Return result
        End Function

        Public Function GetFileName(path As String) As String Implements IFileSystemCOM.GetFileName
            Return IO.Path.GetFileName(path)
        End Function

        Public Function GetExtension(path As String) As String Implements IFileSystemCOM.GetExtension
            Return IO.Path.GetExtension(path)
        End Function

        Public Function GetBaseName(path As String) As String Implements IFileSystemCOM.GetBaseName
            Return IO.Path.GetFileNameWithoutExtension(path)
        End Function

        ''' <summary>
        ''' Returns the folder part of a path. For example "C:\a\b.txt" gives "C:\a". In the
        ''' backslash-only branch a trailing backslash is ignored, so "C:\a\b\" gives "C:\a" and a
        ''' root such as "C:\" gives "".
        ''' </summary>
        Public Function GetParentFolder(path As String) As String Implements IFileSystemCOM.GetParentFolder
            ' Where "/" is the separator (Mono on Linux), a Windows path keeps its backslashes.
            If IO.Path.DirectorySeparatorChar = "/"c AndAlso path.Contains("\") AndAlso Not path.Contains("/") Then Return path.Substring(0, Math.Max(0, path.TrimEnd("\"c).LastIndexOf("\"c)))
            Return IO.Path.GetDirectoryName(path)
        End Function

        ''' <summary>
        ''' Joins parent and child. In the backslash-only branch exactly one backslash is placed
        ''' between them, so "C:\a\" and "\b.txt" give "C:\a\b.txt". Path.Combine instead returns
        ''' child alone when child is rooted.
        ''' </summary>
        Public Function BuildPath(parent As String, child As String) As String Implements IFileSystemCOM.BuildPath
            If Path.DirectorySeparatorChar = "/"c AndAlso parent.Contains("\") AndAlso Not parent.Contains("/") Then Return parent.TrimEnd("\"c) & "\" & child.TrimStart("\"c)
            Return Path.Combine(parent, child)
        End Function

        ''' <summary>
        ''' A relative path is resolved against the process's current directory, which
        ''' SetCurrentDirectory changes.
        ''' </summary>
        Public Function GetAbsolutePath(relativePath As String) As String Implements IFileSystemCOM.GetAbsolutePath
            Return Path.GetFullPath(relativePath)
        End Function

        Public Function GetSpecialFolderTemp() As String Implements IFileSystemCOM.GetSpecialFolderTemp
            Return Path.GetTempPath()
        End Function

        ''' <summary>
        ''' Path.GetTempFileName also creates the zero-byte file, so the returned path already
        ''' exists.
        ''' </summary>
        Public Function GetTempFileName() As String Implements IFileSystemCOM.GetTempFileName
            Return Path.GetTempFileName()
        End Function

        Public Function GetCurrentDirectory() As String Implements IFileSystemCOM.GetCurrentDirectory
            Return Directory.GetCurrentDirectory()
        End Function

        ''' <summary>
        ''' Changes the process-wide current directory used by relative paths and bare-name lookups.
        ''' Returns False on any failure instead of throwing.
        ''' </summary>
        Public Function SetCurrentDirectory(path As String) As Boolean Implements IFileSystemCOM.SetCurrentDirectory
            Try
                Directory.SetCurrentDirectory(path)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the root path of each ready drive. Drives that report not ready, such as an
        ''' empty card reader, are left out.
        ''' </summary>
        Public Function GetDrives() As ListCOM.ListCOM Implements IFileSystemCOM.GetDrives
            Dim result As New ListCOM.ListCOM()
            Dim drives() As DriveInfo = DriveInfo.GetDrives()
            For Each drive As DriveInfo In drives
                If drive.IsReady Then result.Add(drive.RootDirectory.FullName)
            Next
            Return result
        End Function
    End Class
End Namespace
