' Runs FileSystemCOM.FsoOp through a fixed sequence of operations against a fresh, timestamped
' scratch directory and prints a PASS or FAIL line for each check. Both counters live in main and
' are passed ByRef to PassIf and Fail, which print the label and bump one of them. Each step
' builds on the files left by the earlier ones, so the expected counts and names depend on this
' exact order: creating, appending, copying, moving, renaming and deleting all change what later
' listings see. The run ends by recursively deleting the scratch root and printing the totals.
Imports System.IO

Namespace TestMode
Public Module TestFsoData

    Public Sub main()
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        Console.WriteLine("========== FileSystemCOM.FsoOp 全面功能测试 ==========")

        ' A single FileSystemCOM instance serves every call below; each call passes a path, an
        ' action string (optionally with a ":" suffix), an args value, a fourth value and a
        ' result-shape string such as "count" or "bool".
        Dim fso As New FileSystemCOM.FileSystemCOM()

        Dim ver As String = fso.Version()
        Console.WriteLine($" 版本号: {ver}")
        PassIf(ver.Contains("FsoOp"), passCount, failCount, "版本号含FsoOp标记")

        ' 准备测试目录
        ' VELREDEX_TEST_ROOT, when set, stands in for D:\ (a machine without a D: drive).
        Dim root As String = Path.Combine(If(Environment.GetEnvironmentVariable("VELREDEX_TEST_ROOT"), "D:\"), "FsoOpTest_" & Now.ToString("yyyyMMddHHmmss"))
        ' Every later path is built under this root, so this step must succeed before anything
        ' else can.
        fso.FsoOp(root, "makedirs", Nothing, Nothing, "")
        PassIf(Directory.Exists(root), passCount, failCount, "makedirs 创建测试目录")

        ' Here the file to write is given in the fourth argument and the first argument is the
        ' folder; the following writes put the target file in the first argument instead.
        fso.FsoOp(root, "write", "内容AAA", Path.Combine(root, "a.txt"), "")
        PassIf(File.Exists(Path.Combine(root, "a.txt")), passCount, failCount, "write 写入a.txt")
        fso.FsoOp(Path.Combine(root, "b.xlsx"), "write", "xlsx数据", Nothing, "")
        fso.FsoOp(Path.Combine(root, "c.log"), "write", "日志内容", Nothing, "")
        fso.FsoOp(Path.Combine(root, "sub"), "makedirs", Nothing, Nothing, "")
        fso.FsoOp(Path.Combine(root, "sub", "d.txt"), "write", "子目录文件", Nothing, "")
        ' The pause separates the setup writes in time from the later rewrite of c.log, so the
        ' timestamp-based checks can tell them apart.
        Threading.Thread.Sleep(200)

        Console.WriteLine()
        Console.WriteLine("--- list 族 ---")
        Dim home1 As ListCOM.ListCOM = CType(fso.FsoOp(root, "list", Nothing, Nothing, ""), ListCOM.ListCOM)
        ' Top level now holds a.txt, b.xlsx and c.log, with d.txt one level down in sub, so a
        ' plain list is expected to count 3 files and no folders.
        PassIf(home1.Count = 3, passCount, failCount, "list 默认返回3个文件")

        Dim logCount As Object = fso.FsoOp(root, "list:*.log", Nothing, Nothing, "count")
        PassIf(CInt(logCount) = 1, passCount, failCount, "list *.log count=1")

        Dim xlsxExists As Object = fso.FsoOp(root, "list:*.xlsx", Nothing, Nothing, "bool")
        PassIf(CBool(xlsxExists), passCount, failCount, "list *.xlsx bool=True")

        Dim argsCount As ListCOM.ListCOM = CType(fso.FsoOp(root, "list", "*.xlsx", Nothing, ""), ListCOM.ListCOM)
        PassIf(argsCount.Count = 1, passCount, failCount, "list args=*.xlsx → 1个")

        ' Passing a "~$" name as the args pattern is still expected to return all 3 ordinary
        ' files.
        Dim lockFilter As Object = fso.FsoOp(root, "list", "~$a.txt", Nothing, "")
        PassIf(CType(lockFilter, ListCOM.ListCOM).Count = 3, passCount, failCount, "list 默认排除~$锁文件")

        Dim recurseList As Object = fso.FsoOp(root, "list:recursive", Nothing, Nothing, "")
        ' Recursive listing adds sub\d.txt to the three top-level files, giving 4.
        PassIf(CType(recurseList, ListCOM.ListCOM).Count = 4, passCount, failCount, "list:recursive 含子目录=4个")

        Dim searchResult As Object = fso.FsoOp(root, "search:d.txt", Nothing, Nothing, "")
        PassIf(CType(searchResult, ListCOM.ListCOM).Count >= 1, passCount, failCount, "search d.txt 找到")

        Dim folderCount As Object = fso.FsoOp(root, "folders", Nothing, Nothing, "")
        PassIf(CType(folderCount, ListCOM.ListCOM).Count = 1, passCount, failCount, "folders 返回1个子目录")

        ' 时间族
        Console.WriteLine()
        Console.WriteLine("--- 时间族 ---")
        Threading.Thread.Sleep(200)
        ' Rewriting c.log after the pause makes it the most recently written file, while a.txt
        ' stays the oldest because it was written first.
        fso.FsoOp(Path.Combine(root, "c.log"), "write", "最新写入", Nothing, "")

        Dim newestLog As Object = fso.FsoOp(root, "newest:*.log", Nothing, Nothing, "")
        PassIf(CStr(newestLog).EndsWith("c.log"), passCount, failCount, "newest=c.log(最后写入)")

        Dim oldestAll As Object = fso.FsoOp(root, "oldest", Nothing, Nothing, "")
        PassIf(CStr(oldestAll).EndsWith("a.txt"), passCount, failCount, "oldest=a.txt")

        Dim recent As ListCOM.ListCOM = CType(fso.FsoOp(root, "recent:5", Nothing, Nothing, ""), ListCOM.ListCOM)
        ' Every file was written within the last few seconds, so at least the 3 top-level files
        ' fall inside a 5-minute window.
        PassIf(recent.Count >= 3, passCount, failCount, "recent:5分钟 ≥3个")

        ' 信息族
        Console.WriteLine()
        Console.WriteLine("--- 信息族 ---")
        Dim info As Object = fso.FsoOp(root, "info", "a.txt", Nothing, "")
        PassIf(TypeOf info Is DictionaryCOM.DictionaryCOM, passCount, failCount, "info 返回DictionaryCOM")
        PassIf(CStr(CType(info, DictionaryCOM.DictionaryCOM)("Name")) = "a.txt", passCount, failCount, "info Name=a.txt")

        Dim statsObj As Object = fso.FsoOp(root, "stats", Nothing, Nothing, "")
        PassIf(TypeOf statsObj Is DictionaryCOM.DictionaryCOM, passCount, failCount, "stats 返回DictionaryCOM")

        Dim szTotal As Object = fso.FsoOp(root, "size", Nothing, Nothing, "")
        PassIf(CLng(szTotal) > 0, passCount, failCount, "size>0")

        PassIf(CBool(fso.FsoOp(root, "exists", Nothing, Nothing, "")), passCount, failCount, "exists 目录=True")
        PassIf(Not CBool(fso.FsoOp(Path.Combine(root, "不存在.txt"), "exists", Nothing, Nothing, "")), passCount, failCount, "exists 不存在=False")

        ' 读写族
        Console.WriteLine()
        Console.WriteLine("--- 读写族 ---")
        Dim content As Object = fso.FsoOp(root, "read", "a.txt", Nothing, "")
        ' The args value "a.txt" is joined to the folder path before reading; the check expects
        ' exactly what was written, with nothing appended.
        PassIf(CStr(content) = "内容AAA", passCount, failCount, "read args拼接读取")

        Dim rlinesObj As Object = fso.FsoOp(root, "readlines", "a.txt", Nothing, "")
        ' The write put no line break in the text, so the file is expected to read back as a
        ' single line.
        PassIf(CType(rlinesObj, ListCOM.ListCOM).Count = 1, passCount, failCount, "readlines 1行")

        fso.FsoOp(Path.Combine(root, "a.txt"), "append", "追加行", Nothing, "")
        Dim content2 As Object = fso.FsoOp(root, "read", "a.txt", Nothing, "")
        PassIf(CStr(content2).Contains("追加行"), passCount, failCount, "append 追加成功")

        Dim gbkFile As String = Path.Combine(root, "gb.txt")
        ' Here the fourth argument carries the encoding name rather than a destination path, and
        ' the read below must use the same encoding for the round trip to match.
        fso.FsoOp(gbkFile, "write", "中文GBK", "gbk", "")
        Dim gbkRead As Object = fso.FsoOp(gbkFile, "read", Nothing, "gbk", "")
        PassIf(CStr(gbkRead) = "中文GBK", passCount, failCount, "write/read 编码gbk往返")

        ' 复制/移动族
        Console.WriteLine()
        Console.WriteLine("--- 复制/移动族 ---")
        fso.FsoOp(root, "copy", "a.txt", Path.Combine(root, "a_copy.txt"), "")
        PassIf(File.Exists(Path.Combine(root, "a_copy.txt")), passCount, failCount, "copy 文件")

        ' Copying a folder needs no recursive flag; the check looks for the nested d.txt inside
        ' the copy.
        fso.FsoOp(Path.Combine(root, "sub"), "copy", Nothing, Path.Combine(root, "sub_copy"), "")
        PassIf(File.Exists(Path.Combine(root, "sub_copy", "d.txt")), passCount, failCount, "copy 目录(自动递归)")

        fso.FsoOp(root, "move", "a_copy.txt", Path.Combine(root, "a_moved.txt"), "")
        PassIf(File.Exists(Path.Combine(root, "a_moved.txt")) AndAlso Not File.Exists(Path.Combine(root, "a_copy.txt")),
               passCount, failCount, "move 文件")

        ' 重命名/属性/哈希
        Console.WriteLine()
        Console.WriteLine("--- 重命名/属性/哈希 ---")
        fso.FsoOp(Path.Combine(root, "c.log"), "rename", "c_final.log", Nothing, "")
        PassIf(File.Exists(Path.Combine(root, "c_final.log")) AndAlso Not File.Exists(Path.Combine(root, "c.log")),
               passCount, failCount, "rename 成功")

        ' Readonly is cleared again after the check so that later hashing, renaming and the final
        ' delete are not blocked by the attribute.
        fso.FsoOp(Path.Combine(root, "b.xlsx"), "readonly", "true", Nothing, "")
        PassIf(CBool(fso.FsoOp(Path.Combine(root, "b.xlsx"), "readonly", Nothing, Nothing, "")), passCount, failCount, "readonly 设置+查询")
        fso.FsoOp(Path.Combine(root, "b.xlsx"), "readonly", "false", Nothing, "")

        Dim md5 As Object = fso.FsoOp(Path.Combine(root, "b.xlsx"), "hash", Nothing, Nothing, "")
        ' Hex output uses two characters per byte: a 16-byte MD5 digest gives 32 characters and a
        ' 32-byte SHA-256 digest gives 64.
        PassIf(CStr(md5).Length = 32, passCount, failCount, "hash md5 长度32")

        Dim sha256 As Object = fso.FsoOp(Path.Combine(root, "b.xlsx"), "hash:sha256", Nothing, Nothing, "")
        PassIf(CStr(sha256).Length = 64, passCount, failCount, "hash sha256 长度64")

        ' 删除族（先测安全机制）
        Console.WriteLine()
        Console.WriteLine("--- 删除族(安全) ---")
        ' At this point the .txt files at top level are a.txt, gb.txt and a_moved.txt (a_copy.txt
        ' was moved and d.txt sits in sub), so the expected deletion count is 3.
        Dim delFiles As Object = fso.FsoOp(root, "delete", "*.txt", Nothing, "")
        PassIf(CInt(delFiles) = 3, passCount, failCount, "delete *.txt 删除数=3")

        Try
            ' Deleting a non-empty folder without ":recursive" is expected to throw a message
            ' containing "FsoOp"; if it returns normally, Fail records the missing error.
            fso.FsoOp(Path.Combine(root, "sub_copy"), "delete", Nothing, Nothing, "")
            Fail(passCount, failCount, "delete 非空目录无recursive → 报错(安全)")
        Catch ex As Exception
            PassIf(ex.Message.Contains("FsoOp"), passCount, failCount, "delete 非空目录无recursive → 报错(安全)")
        End Try

        fso.FsoOp(Path.Combine(root, "sub_copy"), "delete:recursive", Nothing, Nothing, "")
        PassIf(Not Directory.Exists(Path.Combine(root, "sub_copy")), passCount, failCount, "delete:recursive 成功")

        ' 路径工具族
        Console.WriteLine()
        Console.WriteLine("--- 路径工具族 ---")
        ' These path-tool checks use literal strings; each expected value follows from the string
        ' alone, for example the parent of D:\Data\sub\a.txt is D:\Data\sub.
        PassIf(CStr(fso.FsoOp("D:\Data\a.txt", "name", Nothing, Nothing, "")) = "a.txt", passCount, failCount, "name")
        PassIf(CStr(fso.FsoOp("D:\Data\a.txt", "ext", Nothing, Nothing, "")) = ".txt", passCount, failCount, "ext")
        PassIf(CStr(fso.FsoOp("D:\Data\a.txt", "basename", Nothing, Nothing, "")) = "a", passCount, failCount, "basename")
        PassIf(CStr(fso.FsoOp("D:\Data\sub\a.txt", "parent", Nothing, Nothing, "")) = "D:\Data\sub", passCount, failCount, "parent")
        PassIf(CStr(fso.FsoOp("D:\Data", "build", "a.txt", Nothing, "")) = "D:\Data\a.txt", passCount, failCount, "build")
        PassIf(CStr(fso.FsoOp("", "special:temp", Nothing, Nothing, "")).Length > 0, passCount, failCount, "special:temp")
        PassIf(CStr(fso.FsoOp("", "tempname", Nothing, Nothing, "")).Length > 0, passCount, failCount, "tempname")
        PassIf(CType(fso.FsoOp("", "drives", Nothing, Nothing, ""), ListCOM.ListCOM).Count >= 1, passCount, failCount, "drives ≥1")

        ' 列举族类型维度：文件夹(含子目录)/文件夹(一层)/混合
        Console.WriteLine()
        Console.WriteLine("--- 列举族类型维度 ---")
        Dim foldersShallow = fso.FsoOp(root, "list:folders", Nothing, Nothing, "")
        ' After sub_copy was removed, sub is the only folder at top level, so a shallow folder
        ' listing expects 1.
        PassIf(CType(foldersShallow, ListCOM.ListCOM).Count = 1, passCount, failCount, "list:folders 一层=1个目录")

        Dim foldersAlias = fso.FsoOp(root, "list:文件夹", Nothing, Nothing, "")
        PassIf(CType(foldersAlias, ListCOM.ListCOM).Count = 1, passCount, failCount, "list:文件夹 中文别名")

        fso.FsoOp(Path.Combine(root, "sub", "deep"), "makedirs", Nothing, Nothing, "")
        Dim foldersRecurse = fso.FsoOp(root, "list:folders,含子目录", Nothing, Nothing, "")
        ' With sub\deep now created, a recursive folder listing expects sub and deep, giving 2.
        PassIf(CType(foldersRecurse, ListCOM.ListCOM).Count = 2, passCount, failCount, "list:folders,含子目录 递归=2个")

        fso.FsoOp(Path.Combine(root, "sub", "deep"), "write", "x", Path.Combine(root, "sub", "deep", "m.txt"), "")
        fso.FsoOp(Path.Combine(root, "z回归.txt"), "write", "回归", Nothing, "")
        Dim recursiveCn = fso.FsoOp(root, "list:递归", Nothing, Nothing, "")
        ' The files counted here are b.xlsx, c_final.log, z回归.txt, sub\d.txt and sub\deep\m.txt,
        ' giving 5.
        PassIf(CType(recursiveCn, ListCOM.ListCOM).Count = 5, passCount, failCount, "recursive 别名：list:递归 文件含子目录=5个")
        PassIf(CType(fso.FsoOp(root, "list:folders,递归", Nothing, Nothing, ""), ListCOM.ListCOM).Count = 2, passCount, failCount, "recursive 别名：list:folders,递归=2个")

        Dim allShallow = fso.FsoOp(root, "list:all", Nothing, Nothing, "")
        ' The mixed listing counts the 3 top-level files plus the single folder sub, giving 4.
        PassIf(CType(allShallow, ListCOM.ListCOM).Count = 4, passCount, failCount, "list:all 当前层=4项(3文件+1目录)")
        Dim mixedCount = fso.FsoOp(root, "list:混合", Nothing, Nothing, "count")
        PassIf(CInt(mixedCount) = 4, passCount, failCount, "list:混合 count=4")
        Dim allNames = fso.FsoOp(root, "list:all,name", Nothing, Nothing, "")
        Dim nameStr As String = CStr(CType(allNames, ListCOM.ListCOM)(0))
        ' The name-only form is expected to return entries without any backslash, unlike the full
        ' paths returned elsewhere.
        PassIf(nameStr.IndexOf("\"c) < 0, passCount, failCount, "list:all,name 返回名称非路径")

        Dim foldersAsAction = fso.FsoOp(root, "folders", Nothing, Nothing, "")
        PassIf(CType(foldersAsAction, ListCOM.ListCOM).Count = 1, passCount, failCount, "旧关键字 folders 回归")
        Dim mixedAsAction = fso.FsoOp(root, "mixed", Nothing, Nothing, "")
        PassIf(CType(mixedAsAction, ListCOM.ListCOM).Count = 4, passCount, failCount, "旧关键字 mixed 回归")
        Dim fileOnlyUnchanged = fso.FsoOp(root, "list", Nothing, Nothing, "")
        PassIf(CType(fileOnlyUnchanged, ListCOM.ListCOM).Count = 3, passCount, failCount, "list 无子参数 回归(仅文件)")

        ' 时间族新增：:folders
        Console.WriteLine()
        Console.WriteLine("--- 时间族 :folders ---")
        Threading.Thread.Sleep(200)
        ' A new file changes deep's last-write time; rewriting m.txt would not, and deep could tie with sub.
        fso.FsoOp(Path.Combine(root, "sub", "deep"), "write", "再更新", Path.Combine(root, "sub", "deep", "n.txt"), "")
        ' The new n.txt, written after the pause, updates deep's last-write time past sub's, so
        ' deep should be newest and sub oldest.
        Dim newestFolder = fso.FsoOp(root, "newest:folders", Nothing, Nothing, "")
        PassIf(CStr(newestFolder).EndsWith("deep"), passCount, failCount, "newest:folders=deep(最后写入)")
        Dim oldestFolder = fso.FsoOp(root, "oldest:folders", Nothing, Nothing, "")
        PassIf(CStr(oldestFolder).EndsWith("sub"), passCount, failCount, "oldest:folders=sub")

        ' 大小族新增：size:folders
        Console.WriteLine()
        Console.WriteLine("--- size:folders ---")
        Dim dirSize = fso.FsoOp(root, "size:folders", Nothing, Nothing, "")
        PassIf(CLng(dirSize) > 0, passCount, failCount, "size:folders 子目录总大小>0")
        Dim fullSize = fso.FsoOp(root, "size", Nothing, Nothing, "")
        ' The folder-only total covers the contents of subfolders, which are also part of the
        ' whole-tree total, so it can never exceed that total.
        PassIf(CLng(fullSize) >= CLng(dirSize), passCount, failCount, "size(整体) ≥ size:folders")

        ' 异常处理
        Console.WriteLine()
        Console.WriteLine("--- 异常处理 ---")
        Try
            ' An unrecognized action is expected to throw a message containing "未知"; reaching the
            ' next line means no exception was raised.
            fso.FsoOp(root, "不存在的操作xyz", Nothing, Nothing, "")
            Fail(passCount, failCount, "未知操作正确抛异常")
        Catch ex As Exception
            PassIf(ex.Message.Contains("未知"), passCount, failCount, "未知操作正确抛异常")
        End Try

        ' Removes the whole scratch tree, including everything the earlier steps left behind.
        fso.FsoOp(root, "delete:recursive", Nothing, Nothing, "")

        Console.WriteLine()
        Console.WriteLine("============================================")
        Console.WriteLine($" 测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
        ' Failures are only summarized here; each individual failure was already printed with its
        ' label as it happened.
        If failCount > 0 Then
            Console.WriteLine(" !! {0} 项失败，请检查上方 [FAIL] 标记", failCount)
        Else
            Console.WriteLine(" ★ 全部通过！")
        End If
        Console.WriteLine("============================================")
    End Sub

    ''' <summary>
    ''' The counters are ByRef so that the increments land in main's local tallies.
    ''' </summary>
    Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        If cond Then
            Console.WriteLine($" [PASS] {label}")
            passCount += 1
        Else
            Console.WriteLine($" [FAIL] {label}")
            failCount += 1
        End If
    End Sub

    ''' <summary>
    ''' Used when a call that should have thrown returned normally, so it always counts as a
    ''' failure.
    ''' </summary>
    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine($" [FAIL] {label}")
        failCount += 1
    End Sub

End Module
End Namespace
