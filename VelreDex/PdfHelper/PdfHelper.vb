' Exposes a COM-visible PDF toolkit built on iTextSharp for merging, splitting, page extraction,
' text extraction, text and PDF-page watermarks, metadata, rotation, encryption, page deletion,
' page numbering and shell printing. The entry points that take a list of inputs share one
' pipeline: ConvertToStringList turns a string, ListCOM, collection or array into paths,
' ExpandFolderIfNeeded replaces a lone folder with its filtered files, and ResolvePathChain
' completes relative and wildcard entries against earlier ones. Editing methods write into a
' GetTempFileName file and hand it to AtomicReplace, which deletes the target and moves the temp
' file in; their catch blocks delete the temp file and rethrow. Methods that take one path that
' may be a folder loop over ScanPdfFiles results and call a private Core method per file. They
' swallow per-file exceptions and return False if any file failed.
Imports System.IO
Imports System.Text           ' 加密密码 UTF8
Imports System.Runtime.InteropServices

Namespace PdfHelper
    ''' <summary>
    ''' PDF 处理工具类
    ''' 合并、拆分、提取文本、页码解析、批量处理
    ''' 延续通配符筛选规范（ScanPdfFiles / MatchFilePattern / ResolvePathChain / ConvertToStringList）
    ''' </summary>
    <ComVisible(True)>
    <Guid("B5EFFD5D-71E3-47C6-87A4-BF2AF05126F4")>
    <ProgId("VelreDex.PdfHelper")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class PdfHelper
        Implements IPdfHelper

        ''' <summary>
        ''' 合并多个 PDF 文件为单一文件
        ''' 支持 通配符筛选 + 路径链式补齐
        ''' </summary>
        ''' <param name="outputPdfPath">合并后 PDF 输出路径（必须为完整文件路径，不能仅为目录）</param>
        ''' <param name="inputPdfPaths">输入源：
        '''   单个文件路径（字符串，如 "a.pdf"）、
        '''   多个逗号分隔路径（如 "a.pdf,b.pdf"）、
        '''   ListCOM 列表（支持通配符 + 路径链）、
        '''   普通数组（string()）。
        '''   若为目录路径（仅一个且是目录），将自动展开内部符合 fileFilter 的 PDF 并按文件名排序。
        '''   多路径时支持通配符筛选（不符合跳过）和路径链式补齐（基于第一个文件完整路径解析）。
        ''' </param>
        ''' <param name="deleteSourceFiles">合并成功后是否删除原始源文件（默认 false）。仅在合并成功时执行，目标文件若与源文件同名则跳过删除。</param>
        ''' <param name="fileFilter">文件筛选规则（仅作用于目录展开、通配符模式），默认 "*.pdf"。</param>
        ''' <returns>是否成功</returns>
        ''' <exception cref="ArgumentException">参数无效（无输入、路径链解析失败等）</exception>
        ''' <exception cref="IO.FileNotFoundException">输入 PDF 不存在</exception>
        ''' <exception cref="IOException">文件写入失败</exception>
        Public Function MergePdfs(outputPdfPath As String,
                                 inputPdfPaths As Object,
                                 Optional deleteSourceFiles As Boolean = False,
                                 Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.MergePdfs

            ' 1 收集并展开输入列表
            Dim inputList As List(Of String) = ConvertToStringList(inputPdfPaths)
            ' An empty list only comes from Nothing, an empty collection or a string made only of
            ' commas; a plain empty string still yields one entry and fails later at the existence
            ' check.
            If inputList.Count = 0 Then
                Throw New ArgumentException("至少需要提供一个输入 PDF 路径")
            End If

            ' 展开目录
            inputList = ExpandFolderIfNeeded(inputList, fileFilter)

            ' 2. 路径链式补齐：若含多个路径
            If inputList.Count > 1 Then
                ' Chain resolution only runs with two or more entries, so a single relative path
                ' is used as given, and File.Exists resolves it against the process's current
                ' directory.
                inputList = ResolvePathChain(inputList)
            End If

            ' 3. 验证所有文件存在
            For Each f In inputList
                ' Every path is checked before the temp file is created, so one missing input
                ' aborts the whole merge with FileNotFoundException and nothing is written. Later
                ' wildcard entries that matched nothing were already dropped by ResolvePathChain
                ' and never reach this check.
                If Not File.Exists(f) Then
                    Throw New FileNotFoundException("PDF 文件不存在", f)
                End If
            Next

            ' 4 执行合并（写入临时文件再替换，减少句柄占用窗口）
            Dim tempOutputPath As String = System.IO.Path.GetTempFileName()
            ' Two nested Try blocks split the cleanup: the inner one closes the iTextSharp objects
            ' and the outer one deletes the temp file, so both happen on any failure, including
            ' one raised by AtomicReplace.
            Try
                ' Declared before the inner Try so its catch block can see whichever of the three
                ' objects were created before the failure.
                Dim document As iTextSharp.text.Document = Nothing
                Dim copy As iTextSharp.text.pdf.PdfCopy = Nothing
                Dim reader As iTextSharp.text.pdf.PdfReader = Nothing
                Try
                    document = New iTextSharp.text.Document()
                    ' PdfCopy copies whole pages unchanged into the document opened on the temp
                    ' file; FileMode.Create truncates the zero-byte file that GetTempFileName has
                    ' already created.
                    copy = New iTextSharp.text.pdf.PdfCopy(document, New FileStream(tempOutputPath, FileMode.Create))
                    document.Open()

                    ' Inputs are appended in list order, so page order follows the caller's order
                    ' or the folder scan order. Example: a.pdf with 2 pages and b.pdf with 3 give
                    ' a1, a2, b1, b2, b3.
                    For Each inputFile In inputList
                        ' Only one reader is open at a time; it is closed and set to Nothing once
                        ' its pages are copied, so the catch block does not close it a second
                        ' time.
                        reader = New iTextSharp.text.pdf.PdfReader(inputFile)
                        Dim pageCount As Integer = reader.NumberOfPages
                        For i As Integer = 1 To pageCount
                            copy.AddPage(copy.GetImportedPage(reader, i))
                        Next
                        reader.Close()
                        reader = Nothing
                    Next

                    ' The document and copy are closed before AtomicReplace because the temp file
                    ' must be complete and released before it can be moved over the output path.
                    document.Close()
                    copy.Close()

                    ' 原子替换：将临时文件替换到目标路径
                    AtomicReplace(tempOutputPath, outputPdfPath, False)

                    ' 删除源文件（安全：若目标与源同名，先比较完整路径排除）
                    If deleteSourceFiles Then
                        ' Source deletion happens only after the output has been moved into place,
                        ' and is skipped entirely if the output file is not found at that point.
                        If File.Exists(outputPdfPath) Then
                            For Each srcPath In inputList
                                ' Each deletion has its own Try, so a locked or read-only source
                                ' stays in place, the loop continues with the rest, and MergePdfs
                                ' still returns True.
                                Try
                                    ' 若源文件与输出文件是同一文件，跳过（不区分大小写比较）
                                    If String.Equals(System.IO.Path.GetFullPath(srcPath), System.IO.Path.GetFullPath(outputPdfPath), StringComparison.OrdinalIgnoreCase) Then
                                        ' Full paths are compared case-insensitively to cover
                                        ' merging into one of the inputs, e.g. output
                                        ' C:\docs\A.pdf with input c:\docs\a.pdf, which would
                                        ' otherwise delete the freshly written result.
                                        Continue For
                                    End If
                                    If File.Exists(srcPath) Then
                                        File.Delete(srcPath)
                                    End If
                                Catch ex As Exception
                                    ' 删除失败不影响合并结果，静默忽略
                                End Try
                            Next
                        End If
                    End If

                    Return True
                Catch ex As Exception
                    ' 合并失败时关闭所有资源（reader 可能已赋值但未 Close）
                    If reader IsNot Nothing Then reader.Close()
                    ' IsOpen avoids closing a document that was already closed before the failure,
                    ' for example when AtomicReplace is the step that throws.
                    If document IsNot Nothing AndAlso document.IsOpen() Then
                        document.Close()
                    End If
                    If copy IsNot Nothing Then copy.Close()
                    ' Throw without an argument rethrows the same exception with its stack trace,
                    ' so the outer handler can delete the temp file and pass it on.
                    Throw
                End Try
            Catch ex As Exception
                ' 合并失败时删除临时文件
                If File.Exists(tempOutputPath) Then
                    ' A failed delete of the temp file is suppressed so the original exception is
                    ' the one the caller sees.
                    Try : File.Delete(tempOutputPath) : Catch : End Try
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' 内部解析页码列表（容错处理，返回去重升序的有效页码列表）
        ''' </summary>
        Private Function ParsePageListCore(pageList As String, totalPages As Integer) As List(Of Integer)
            ' 空 → 全部页
            If String.IsNullOrWhiteSpace(pageList) Then
                ' Only the empty-string case checks totalPages; with a non-empty list a zero or
                ' negative total leaves every page out of range, and the method then throws for
                ' lack of valid pages.
                If totalPages <= 0 Then
                    Throw New ArgumentException("PDF 页面数无效，无法生成全页列表")
                End If
                Return Enumerable.Range(1, totalPages).ToList()
            End If

            Dim pageSet As New HashSet(Of Integer)()
            ' Commas separate segments, and empty segments from doubled or trailing commas are
            ' dropped. Example with totalPages 9: "1, 3-5 ,8:10" gives segments 1, 3-5 and 8:10,
            ' and the result is 1, 3, 4, 5, 8, 9.
            Dim segments As String() = pageList.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

            For Each seg As String In segments
                Dim trimmed As String = seg.Trim()
                ' 预处理：兼容冒号，统一替换为连字符
                Dim normalized As String = trimmed.Replace(":"c, "-"c)
                ' Whitespace-only segments such as the middle of "1, ,2" are empty after trimming
                ' and are skipped rather than rejected.
                If String.IsNullOrEmpty(normalized) Then Continue For

                If normalized.Contains("-") Then
                    ' Splitting with a count of 2 keeps everything after the first hyphen
                    ' together, so "-3" yields "" and "3" and fails TryParse, while "2--5" yields
                    ' 2 and -5 and is rejected by the start check below.
                    Dim parts() As String = normalized.Split(New Char() {"-"c}, 2)
                    If parts.Length <> 2 Then Continue For
                    Dim startPage As Integer
                    Dim endPage As Integer
                    If Not Integer.TryParse(parts(0).Trim(), startPage) OrElse Not Integer.TryParse(parts(1).Trim(), endPage) Then
                        Throw New ArgumentException($"页码区间格式错误: '{seg}'")
                    End If
                    ' Reversed ranges are accepted: "5-2" becomes 2 through 5. The upper end is
                    ' clamped to totalPages, so "8-20" on a 10-page file adds 8, 9 and 10, and a
                    ' range starting past the end adds nothing.
                    Dim actualStart As Integer = Math.Min(startPage, endPage)
                    Dim actualEnd As Integer = Math.Max(startPage, endPage)
                    ' A zero at either end, as in "0-3" or "3-0", makes actualStart 0 and throws
                    ' instead of quietly starting at page 1.
                    If actualStart < 1 Then Throw New ArgumentException($"起始页码不能小于1: {actualStart}")
                    For i As Integer = actualStart To Math.Min(actualEnd, totalPages)
                        pageSet.Add(i)
                    Next
                Else
                    Dim value As Integer
                    If Not Integer.TryParse(normalized, value) Then
                        Throw New ArgumentException($"无效页码: '{seg}'")
                    End If
                    ' Single pages below 1 throw, while pages above totalPages are skipped: "0" is
                    ' an error, but "99" on a 10-page file is just ignored unless it leaves the
                    ' set empty.
                    If value < 1 Then Throw New ArgumentException($"页码不能小于1: {value}")
                    If value <= totalPages Then pageSet.Add(value)
                End If
            Next

            ' Fires only when nothing survived at all, e.g. "50,60" on a 10-page file.
            If pageSet.Count = 0 Then
                Throw New ArgumentException("未解析到有效页码")
            End If

            ' The HashSet removes duplicates such as those in "2,1-3" and the sort restores
            ' ascending order, so callers get unique page numbers in increasing order however the
            ' string was written.
            Dim result As List(Of Integer) = pageSet.ToList()
            result.Sort()
            Return result
        End Function

        ''' <summary>
        ''' 解析复杂页码字符串，支持单页、逗号分隔、区间、自动容错
        ''' 支持冒号分隔区间（如"1:4"），自动转换为连字符（"1-4"）
        ''' </summary>
        ''' <param name="pageList">页码字符串，如 "1,3-5,8:10"（冒号自动转连字符）</param>
        ''' <param name="totalPages">PDF 总页数（用于校验上限）</param>
        ''' <returns>去重排序后的页码列表，若解析失败抛出 ArgumentException</returns>
        Public Function ParsePageList(pageList As String, totalPages As Integer) As ListCOM.ListCOM Implements IPdfHelper.ParsePageList
            ' Same rules and exceptions as the core parser; the ascending page numbers are copied
            ' one by one into a ListCOM for COM callers.
            Dim pages As List(Of Integer) = ParsePageListCore(pageList, totalPages)
            Dim result As New ListCOM.ListCOM
            For Each p In pages
                result.Add(p)
            Next
            Return result
        End Function

        ''' <summary>
        ''' 从 PDF 文件自动获取总页数后解析页码
        ''' </summary>
        ''' <param name="pageList">页码字符串</param>
        ''' <param name="pdfPath">PDF 文件路径</param>
        ''' <returns>去重排序后的页码列表</returns>
        Public Function ParsePageListFromPdf(pageList As String, pdfPath As String) As ListCOM.ListCOM Implements IPdfHelper.ParsePageListFromPdf
            ' The file is opened only to read its page count, and the reader is released before
            ' parsing, so an invalid page string throws without holding the file open.
            If Not File.Exists(pdfPath) Then
                Throw New IO.FileNotFoundException("PDF 文件不存在", pdfPath)
            End If
            Dim pageCount As Integer
            Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                pageCount = reader.NumberOfPages
            End Using
            Return ParsePageList(pageList, pageCount)
        End Function

        ''' <summary>
        ''' 按页拆分 PDF
        ''' 支持传入页码字符串，仅拆分指定的页面
        ''' </summary>
        ''' <param name="sourcePdfPath">源 PDF 文件路径</param>
        ''' <param name="outputFolder">输出文件夹（默认和源文件同目录）</param>
        ''' <param name="pageList">要拆分的页码，如 "1,3,5-10"，为空则拆分全部</param>
        ''' <param name="baseFileName">输出文件名基础部分（默认使用原文件名）</param>
        ''' <returns>生成的文件路径列表</returns>
        Public Function SplitPdf(sourcePdfPath As String,
                                 Optional outputFolder As String = "",
                                 Optional pageList As String = "",
                                 Optional baseFileName As String = "") As ListCOM.ListCOM Implements IPdfHelper.SplitPdf
            ' The source must exist before anything is created; the output folder is only created
            ' when one is given, since the default is the source's own directory.
            If Not File.Exists(sourcePdfPath) Then
                Throw New FileNotFoundException("源 PDF 不存在", sourcePdfPath)
            End If
            If String.IsNullOrWhiteSpace(outputFolder) Then
                outputFolder = System.IO.Path.GetDirectoryName(sourcePdfPath)
            ElseIf Not Directory.Exists(outputFolder) Then
                Directory.CreateDirectory(outputFolder)
            End If
            If String.IsNullOrWhiteSpace(baseFileName) Then
                baseFileName = System.IO.Path.GetFileNameWithoutExtension(sourcePdfPath)
            End If

            Dim generatedFiles As New ListCOM.ListCOM()

            ' 使用 using 自动释放源 Reader
            Using reader As New iTextSharp.text.pdf.PdfReader(sourcePdfPath)
                ' One reader on the source serves every output file: each selected page is
                ' imported into a fresh single-page document, and the reader closes only after all
                ' pages are done. An empty pageList selects every page.
                Dim pageCount As Integer = reader.NumberOfPages

                ' 解析页码
                Dim pages As List(Of Integer) = ParsePageListCore(pageList, pageCount)

                For pageIndex As Integer = 0 To pages.Count - 1
                    Dim pageNumber As Integer = pages(pageIndex)
                    ' Output names are numbered by position in the selected list, not by source
                    ' page. Example: pageList "4,9" with baseFileName report writes report_001.pdf
                    ' holding page 4 and report_002.pdf holding page 9; past 999 the number simply
                    ' grows to four digits.
                    Dim outputFileName As String = System.IO.Path.Combine(outputFolder, $"{baseFileName}_{(pageIndex + 1).ToString("000")}.pdf")
                    ' Each page gets its own temp file, so a failure leaves the outputs already
                    ' written in place and only the current temp file to clean up.
                    Dim tempOutputPath As String = System.IO.Path.GetTempFileName()
                    Try
                        ' 写入临时文件，完成后再替换
                        Using fs As New FileStream(tempOutputPath, FileMode.Create)
                            ' The nested Using blocks dispose the copy, then the document, then
                            ' the stream, so the temp file is finished and closed before it is
                            ' moved below.
                            Using document As New iTextSharp.text.Document()
                                Using copy As New iTextSharp.text.pdf.PdfCopy(document, fs)
                                    document.Open()
                                    copy.AddPage(copy.GetImportedPage(reader, pageNumber))
                                End Using
                            End Using
                        End Using
                        ' 替换
                        File.Delete(outputFileName)
                        ' The move only succeeds because the previous statement removed any file
                        ' of the same name; File.Move refuses to overwrite, and File.Delete is
                        ' silent when nothing is there.
                        File.Move(tempOutputPath, outputFileName)
                        generatedFiles.Add(outputFileName)
                    Catch ex As Exception
                        ' 失败时清理临时文件
                        SafeDelete(tempOutputPath)
                        ' The error names the source page number; files already produced for
                        ' earlier pages stay on disk but are not returned, because the method
                        ' exits by throwing.
                        Throw New InvalidOperationException($"分割第 {pageNumber} 页失败: {ex.Message}", ex)
                    End Try
                Next
            End Using

            Return generatedFiles
        End Function

        ''' <summary>
        ''' 提取指定页码生成新 PDF
        ''' </summary>
        ''' <param name="sourcePdfPath">源 PDF 文件路径</param>
        ''' <param name="outputPath">输出文件名（仅取文件名部分，写入 outputFolder；为空时为源文件名_extracted.pdf）</param>
        ''' <param name="pageList">要提取的页码，如 "1,3-5"</param>
        ''' <param name="outputFolder">输出文件夹（默认和源文件同目录）</param>
        ''' <returns>生成的完整文件路径</returns>
        ''' <exception cref="IO.FileNotFoundException">源文件不存在</exception>
        ''' <exception cref="ArgumentException">页码格式无效或无有效页码</exception>
        Public Function ExtractPages(sourcePdfPath As String,
                                    outputPath As String,
                                    Optional pageList As String = "",
                                    Optional outputFolder As String = "") As String Implements IPdfHelper.ExtractPages
            If Not File.Exists(sourcePdfPath) Then
                Throw New FileNotFoundException("源 PDF 不存在", sourcePdfPath)
            End If

            If String.IsNullOrWhiteSpace(outputFolder) Then
                outputFolder = System.IO.Path.GetDirectoryName(sourcePdfPath)
            ElseIf Not Directory.Exists(outputFolder) Then
                Directory.CreateDirectory(outputFolder)
            End If

            ' Only the file-name part of outputPath is used and its folder is ignored in favour of
            ' outputFolder. Example: outputPath C:\other\out.pdf with an empty outputFolder writes
            ' out.pdf next to the source.
            Dim outputFileName As String = System.IO.Path.GetFileName(outputPath)
            If String.IsNullOrWhiteSpace(outputFileName) Then
                ' An empty or folder-like outputPath such as "" or "C:\out\" has no file name, so
                ' the name becomes the source name followed by _extracted.pdf.
                outputFileName = System.IO.Path.GetFileNameWithoutExtension(sourcePdfPath) & "_extracted.pdf"
            End If
            Dim fullOutputPath As String = System.IO.Path.Combine(outputFolder, outputFileName)

            Dim selectedPages As List(Of Integer)
            Dim tempOutputPath As String = System.IO.Path.GetTempFileName()
            ' Parsing happens inside this Try, so a bad page string reaches the caller as
            ' InvalidOperationException with the ArgumentException as inner exception, the same as
            ' read or write failures.
            Try
                Using reader As New iTextSharp.text.pdf.PdfReader(sourcePdfPath)
                    selectedPages = ParsePageListCore(pageList, reader.NumberOfPages)
                    Using fs As New FileStream(tempOutputPath, FileMode.Create)
                        Using document As New iTextSharp.text.Document()
                            Using copy As New iTextSharp.text.pdf.PdfCopy(document, fs)
                                document.Open()
                                ' Pages come in ascending order from ParsePageListCore, so "5,1"
                                ' produces page 1 followed by page 5; the string cannot reorder
                                ' pages.
                                For Each p In selectedPages
                                    copy.AddPage(copy.GetImportedPage(reader, p))
                                Next
                            End Using
                        End Using
                    End Using
                End Using
                ' 原子替换：先删除目标（若存在），再移动临时文件
                If File.Exists(fullOutputPath) Then
                    File.Delete(fullOutputPath)
                End If
                ' All Using blocks have ended here, so the temp file is closed and can be moved;
                ' the existing target was deleted first because File.Move does not overwrite.
                File.Move(tempOutputPath, fullOutputPath)
            Catch ex As Exception
                ' 出错时删除临时文件
                SafeDelete(tempOutputPath)
                Throw New InvalidOperationException($"提取页面失败: {ex.Message}", ex)
            End Try

            ' The returned path is the combined folder and name, so callers learn the real
            ' location even when outputPath named a different folder.
            Return fullOutputPath
        End Function

        ' ==================================================================================
        ' 批量文件拆分 / 页面提取（支持通配符筛选 + 路径链式补齐）
        ' ==================================================================================

        ''' <summary>
        ''' 批量分割 PDF 文件（逐文件处理，失败跳过，不中断整体）
        ''' 支持文件夹自动展开、文件通配符筛选、路径链式补齐
        ''' </summary>
        ''' <param name="sourcePdfPaths">
        '''   源 PDF 输入源：
        '''   1 单个文件路径（String，如 "a.pdf"）
        '''   2 多个逗号分隔路径（String，如 "a.pdf,b.pdf"）
        '''   3 文件夹路径（String，如 "C:\pdfs"，自动展开文件夹下符合条件的 PDF）
        '''   4 代表通配符路径链（String，如 "1.pdf,*.pdf"）
        '''   5 ListCOM（集合内每个元素同上，支持混合文件夹、通配符、链式补齐）
        ''' </param>
        ''' <param name="outputFolder">输出文件夹（默认和源文件同目录，若为空则逐文件取源文件同目录）</param>
        ''' <param name="pageList">页码字符串，如 "1-3,5"（空为全部页）</param>
        ''' <param name="baseFileNamePrefix">输出文件名前缀（非空时：prefix_原文件名_NNN.pdf）</param>
        ''' <param name="fileFilter">文件筛选规则（仅作用于文件夹展开、通配符路径），默认 "*.pdf"</param>
        ''' <returns>DictionaryCOM：源文件路径 → ListCOM（生成的文件路径列表）</returns>
        ''' <remarks>
        ''' 跳过不存在的文件；单个文件失败不影响其他文件；展开后路径链式补齐后的文件正常处理
        ''' </remarks>
        Public Function SplitPdfBatch(sourcePdfPaths As Object,
                                     Optional outputFolder As String = "",
                                     Optional pageList As String = "",
                                     Optional baseFileNamePrefix As String = "",
                                     Optional fileFilter As String = "*.pdf") As DictionaryCOM.DictionaryCOM Implements IPdfHelper.SplitPdfBatch
            ' 1. 收集路径列表
            Dim pathList As List(Of String) = ConvertToStringList(sourcePdfPaths)
            ' Besides this check, only folder expansion, chain resolution and creating the output
            ' folder can throw; anything failing inside the per-file loop is swallowed.
            If pathList.Count = 0 Then
                Throw New ArgumentException("至少需要提供一个源 PDF 路径")
            End If

            ' 文件夹自动展开
            pathList = ExpandFolderIfNeeded(pathList, fileFilter)

            ' 2. 路径链式补齐
            If pathList.Count > 1 Then
                pathList = ResolvePathChain(pathList)
            End If

            ' 3. 创建输出目录（如果需要）
            If Not String.IsNullOrWhiteSpace(outputFolder) AndAlso Not Directory.Exists(outputFolder) Then
                ' The shared folder is created once before the loop; per-file calls then find it
                ' already there.
                Directory.CreateDirectory(outputFolder)
            End If

            Dim result As New DictionaryCOM.DictionaryCOM()

            ' 4. 逐文件处理
            For Each singlePath In pathList
                ' Each file runs in its own Try, so a missing, unreadable or badly numbered file
                ' is simply left out of the result, and callers detect failures only by absent
                ' keys.
                Try
                    If Not File.Exists(singlePath) Then
                        Continue For
                    End If

                    ' 确定输出文件夹
                    Dim perOutputFolder As String
                    If String.IsNullOrWhiteSpace(outputFolder) Then
                        perOutputFolder = System.IO.Path.GetDirectoryName(singlePath)
                    Else
                        perOutputFolder = outputFolder
                    End If

                    ' 确定输出文件名前缀
                    Dim baseFileName As String
                    ' With prefix scan and source invoice.pdf, baseFileName becomes scan_invoice
                    ' and SplitPdf writes scan_invoice_001.pdf onwards; without a prefix it is
                    ' just invoice.
                    Dim sourceFileName As String = System.IO.Path.GetFileNameWithoutExtension(singlePath)
                    If String.IsNullOrWhiteSpace(baseFileNamePrefix) Then
                        baseFileName = sourceFileName
                    Else
                        baseFileName = $"{baseFileNamePrefix}_{sourceFileName}"
                    End If

                    Dim splitResult As ListCOM.ListCOM = SplitPdf(singlePath, perOutputFolder, pageList, baseFileName)
                    ' Keys are the resolved source paths, each mapped to the ListCOM of files
                    ' SplitPdf produced for it.
                    result.Add(singlePath, splitResult, False)
                Catch ex As Exception
                    ' 单个失败不影响其他
                End Try
            Next

            Return result
        End Function

        ''' <summary>
        ''' 批量提取 PDF 页面到独立文件（逐文件，失败跳过，不中断整体）
        ''' 支持文件夹自动展开、文件通配符筛选、路径链式补齐
        ''' </summary>
        ''' <param name="sourcePdfPaths">
        '''   源 PDF 输入源：
        '''   1 单个文件路径（String，如 "a.pdf"）
        '''   2 多个逗号分隔路径（String，如 "a.pdf,b.pdf"）
        '''   3 文件夹路径（String，如 "C:\pdfs"，自动展开文件夹下符合条件的 PDF）
        '''   4 代表通配符路径链（String，如 "1.pdf,*.pdf"）
        '''   5 ListCOM（集合内每个元素同上，支持混合文件夹、通配符、链式补齐）
        ''' </param>
        ''' <param name="pageList">要提取的页码，如 "1,3-5"（空为全部页）</param>
        ''' <param name="outputFolder">输出文件夹（默认和源文件同目录，每个源文件提取后的页保存到此文件夹）</param>
        ''' <param name="fileNameSuffix">输出文件名后缀（输出文件名="原文件名+后缀+.pdf"，默认 "_extracted"）</param>
        ''' <param name="fileFilter">文件筛选规则（仅作用于文件夹展开、通配符路径），默认 "*.pdf"</param>
        ''' <returns>DictionaryCOM：源文件路径 → 生成的文件完整路径 String，失败则不输出 Key</returns>
        ''' <remarks>
        ''' 若目标文件已存在则覆盖<br/>
        ''' 跳过不存在的文件；单个文件失败不影响其他文件
        ''' </remarks>
        Public Function ExtractPagesBatch(sourcePdfPaths As Object,
                                         Optional pageList As String = "",
                                         Optional outputFolder As String = "",
                                         Optional fileNameSuffix As String = "",
                                         Optional fileFilter As String = "*.pdf") As DictionaryCOM.DictionaryCOM Implements IPdfHelper.ExtractPagesBatch
            ' 确保输出目录存在
            If Not String.IsNullOrWhiteSpace(outputFolder) AndAlso Not Directory.Exists(outputFolder) Then
                ' The output folder is created before the inputs are even collected, so it exists
                ' even when the call then fails for lack of paths.
                Directory.CreateDirectory(outputFolder)
            End If

            ' 收集路径列表
            Dim pathList As List(Of String) = ConvertToStringList(sourcePdfPaths)
            If pathList.Count = 0 Then
                Throw New ArgumentException("至少需要提供一个源 PDF 路径")
            End If

            ' 文件夹自动展开
            pathList = ExpandFolderIfNeeded(pathList, fileFilter)

            ' 路径链式补齐
            If pathList.Count > 1 Then
                pathList = ResolvePathChain(pathList)
            End If

            Dim result As New DictionaryCOM.DictionaryCOM()

            ' 逐文件处理
            For Each singlePath In pathList
                Try
                    If Not File.Exists(singlePath) Then
                        Continue For
                    End If

                    ' 确定输出文件名
                    Dim sourceFileName As String = System.IO.Path.GetFileNameWithoutExtension(singlePath)
                    ' A blank suffix falls back to _extracted, so report.pdf becomes
                    ' report_extracted.pdf, while a suffix of _p1 gives report_p1.pdf.
                    Dim suffix As String = If(String.IsNullOrWhiteSpace(fileNameSuffix), "_extracted", fileNameSuffix)
                    Dim outputFileName As String = $"{sourceFileName}{suffix}.pdf"

                    ' 确定输出文件夹
                    Dim perOutputFolder As String
                    If String.IsNullOrWhiteSpace(outputFolder) Then
                        perOutputFolder = System.IO.Path.GetDirectoryName(singlePath)
                    Else
                        perOutputFolder = outputFolder
                    End If

                    ' The full path is built for the result; ExtractPages keeps only its file name
                    ' and writes into perOutputFolder, the same folder, so the recorded path
                    ' matches the written file.
                    Dim outputPath As String = System.IO.Path.Combine(perOutputFolder, outputFileName)

                    ' 调用 ExtractPages
                    ExtractPages(singlePath, outputPath, pageList, perOutputFolder)
                    ' The key is added only after ExtractPages returned without throwing, so every
                    ' value names a file that was actually written.
                    result.Add(singlePath, outputPath, False)
                Catch ex As Exception
                    ' 单个失败不影响其他
                End Try
            Next

            Return result
        End Function

        ''' <summary>
        ''' 获取 PDF 总页数
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径</param>
        ''' <returns>页数，文件不存在时返回 0</returns>
        Public Function GetTotalPages(pdfPath As String) As Integer
            ' Unlike GetPageCount, a missing file returns 0 instead of throwing; read errors from
            ' PdfReader still propagate. This method is not part of IPdfHelper.
            If Not File.Exists(pdfPath) Then Return 0
            Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                Return reader.NumberOfPages
            End Using
        End Function

        ''' <summary>
        ''' 安全删除临时文件，忽略一切异常
        ''' </summary>
        Private Sub SafeDelete(path As String)
            ' Used by SplitPdf and ExtractPages in their catch blocks so that a cleanup error
            ' cannot replace the exception being reported.
            Try
                If File.Exists(path) Then
                    File.Delete(path)
                End If
            Catch
                ' 静默忽略
            End Try
        End Sub

        ' ==================================================================================
        ' 文本提取增强
        ' ==================================================================================

        ''' <summary>
        ''' 提取 PDF 每页的文本内容（逐页精确提取，保留原始换行）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径</param>
        ''' <returns>ListCOM，每个元素为一页的字符串</returns>
        ''' <exception cref="IO.FileNotFoundException">PDF 不存在</exception>
        Public Function ExtractText(pdfPath As String) As ListCOM.ListCOM Implements IPdfHelper.ExtractText
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)
            Dim result As New ListCOM.ListCOM()
            Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                Dim pageCount As Integer = reader.NumberOfPages
                For i As Integer = 1 To pageCount
                    ' A new strategy is created for every page because a
                    ' LocationTextExtractionStrategy collects the text chunks it is fed, and
                    ' reusing one would carry earlier pages into later results.
                    Dim strategy As New iTextSharp.text.pdf.parser.LocationTextExtractionStrategy()
                    Dim text As String = iTextSharp.text.pdf.parser.PdfTextExtractor.GetTextFromPage(reader, i, strategy)
                    ' One string per page in page order, so item 0 is page 1; a page without text
                    ' adds an empty string rather than being skipped.
                    result.Add(text)
                Next
            End Using
            Return result
        End Function

        ''' <summary>
        ''' 提取 PDF 每页的文本，返回"页码→文本"字典
        ''' 键名为页码（从 1 开始的字符串），值为每页的文本内容
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径</param>
        ''' <returns>DictionaryCOM，键=页码，值=文本</returns>
        ''' <exception cref="IO.FileNotFoundException">PDF 不存在</exception>
        Public Function ExtractTextMap(pdfPath As String) As DictionaryCOM.DictionaryCOM Implements IPdfHelper.ExtractTextMap
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)
            Dim result As New DictionaryCOM.DictionaryCOM()
            Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                Dim pageCount As Integer = reader.NumberOfPages
                For i As Integer = 1 To pageCount
                    Dim strategy As New iTextSharp.text.pdf.parser.LocationTextExtractionStrategy()
                    Dim text As String = iTextSharp.text.pdf.parser.PdfTextExtractor.GetTextFromPage(reader, i, strategy)
                    ' Keys are 1-based page numbers as strings, e.g. "1", "2", "3" for a
                    ' three-page file, unlike the 0-based positions of ExtractText's list.
                    result.Add(i.ToString(), text, False)
                Next
            End Using
            Return result
        End Function

        ' ==================================================================================
        ' 批量文本提取
        ' ==================================================================================

        ''' <summary>
        ''' 批量提取 PDF 文本（逐文件处理，失败跳过，不中断整体）
        ''' 支持文件夹自动展开、文件通配符筛选、路径链式补齐
        ''' </summary>
        ''' <param name="pdfPaths">
        '''   PDF 输入源：
        '''   1 单个文件路径（String，如 "a.pdf"）
        '''   2 多个逗号分隔路径（String，如 "a.pdf,b.pdf"）
        '''   3 文件夹路径（String，如 "C:\pdfs"，自动展开文件夹下符合条件的 PDF）
        '''   4 代表通配符路径链（String，如 "1.pdf,*.pdf"）
        '''   5 ListCOM（集合内每个元素同上，支持混合文件夹、通配符、链式补齐）
        ''' </param>
        ''' <param name="fileFilter">文件筛选规则（仅作用于文件夹展开、通配符路径），默认 "*.pdf"</param>
        ''' <returns>ListCOM，每个元素为对应 PDF 的提取内容</returns>
        ''' <remarks>
        ''' 跳过不存在的文件（输出空 ListCOM）；单个失败不影响其他文件；输出顺序与输入一致
        ''' </remarks>
        Public Function ExtractTextBatch(pdfPaths As Object, Optional fileFilter As String = "*.pdf") As ListCOM.ListCOM Implements IPdfHelper.ExtractTextBatch
            ' 1. 收集路径列表
            Dim pathList As List(Of String) = ConvertToStringList(pdfPaths)
            If pathList.Count = 0 Then
                Throw New ArgumentException("至少需要提供一个 PDF 路径")
            End If

            ' 文件夹自动展开
            pathList = ExpandFolderIfNeeded(pathList, fileFilter)

            ' 2. 路径链式补齐
            If pathList.Count > 1 Then
                pathList = ResolvePathChain(pathList)
            End If

            Dim result As New ListCOM.ListCOM()

            ' 3. 逐文件提取
            For Each singlePath In pathList
                Try
                    If Not File.Exists(singlePath) Then
                        ' Missing and failing files both add an empty ListCOM instead of being
                        ' skipped, so item n always belongs to resolved path n;
                        ' ExtractTextMapBatch instead leaves such paths out.
                        result.Add(New ListCOM.ListCOM())
                        Continue For
                    End If
                    Dim textList As ListCOM.ListCOM = ExtractText(singlePath)
                    result.Add(textList)
                Catch ex As Exception
                    ' 单个失败 → 添加空 ListCOM
                    result.Add(New ListCOM.ListCOM())
                End Try
            Next

            Return result
        End Function

        ''' <summary>
        ''' 批量提取 PDF 文本（页码映射模式，逐文件，失败跳过，不中断整体）
        ''' 支持文件夹自动展开、文件通配符筛选、路径链式补齐
        ''' </summary>
        ''' <param name="pdfPaths">
        '''   PDF 输入源：
        '''   1 单个文件路径（String，如 "a.pdf"）
        '''   2 多个逗号分隔路径（String，如 "a.pdf,b.pdf"）
        '''   3 文件夹路径（String，如 "C:\pdfs"，自动展开文件夹下符合条件的 PDF）
        '''   4 代表通配符路径链（String，如 "1.pdf,*.pdf"）
        '''   5 ListCOM（集合内每个元素同上，支持混合文件夹、通配符、链式补齐）
        ''' </param>
        ''' <param name="fileFilter">文件筛选规则（仅作用于文件夹展开、通配符路径），默认 "*.pdf"</param>
        ''' <returns>DictionaryCOM：PDF源文件路径 → DictionaryCOM(页码 → 文本)，失败则不输出 Key</returns>
        ''' <remarks>
        ''' 跳过不存在的文件；单个失败不影响其他文件
        ''' 每个源文件的 value 为 DictionaryCOM，键=页码，值=文本，复用 ExtractTextMap 逻辑
        ''' </remarks>
        Public Function ExtractTextMapBatch(pdfPaths As Object, Optional fileFilter As String = "*.pdf") As DictionaryCOM.DictionaryCOM Implements IPdfHelper.ExtractTextMapBatch
            ' 1. 收集路径列表
            Dim pathList As List(Of String) = ConvertToStringList(pdfPaths)
            If pathList.Count = 0 Then
                Throw New ArgumentException("至少需要提供一个 PDF 路径")
            End If

            ' 文件夹自动展开
            pathList = ExpandFolderIfNeeded(pathList, fileFilter)

            ' 2. 路径链式补齐
            If pathList.Count > 1 Then
                pathList = ResolvePathChain(pathList)
            End If

            Dim result As New DictionaryCOM.DictionaryCOM()

            ' 3. 逐文件页码映射提取
            For Each singlePath In pathList
                Try
                    ' Missing files and files that fail to read leave no key, so the keys are
                    ' exactly the paths whose text was extracted.
                    If Not File.Exists(singlePath) Then
                        Continue For
                    End If
                    Dim textMap As DictionaryCOM.DictionaryCOM = ExtractTextMap(singlePath)
                    result.Add(singlePath, textMap, False)
                Catch ex As Exception
                    ' 单个失败不影响其他
                End Try
            Next

            Return result
        End Function

        ''' <summary>
        ''' 一键添加文本水印到 PDF（支持文件/文件夹，自动批量）
        ''' </summary>
        ''' <param name="targetPdfPath">目标 PDF 文件路径（单文件）或文件夹路径（批量时自动扫描）</param>
        ''' <param name="text">水印文字内容</param>
        ''' <param name="options">
        ''' 可选配置（DictionaryCOM）:
        '''   - FontName (String): 字体路径或名称，默认 "HELVETICA"（PDF 内置字体）
        '''   - FontSize (Single): 字体大小，默认 48
        '''   - Color (Integer): ARGB 值或带透明度整数（如 &amp;H60FF0000），默认 &amp;H80FF0000
        '''   - Rotation (Single): 旋转角度（度），默认 45
        '''   - Opacity (Single): 透明度 0.0~1.0，默认 0.5
        '''   - X (Single): 中心点 X 坐标（PDF 点数，下左为原点），默认 -1（页面中心）
        '''   - Y (Single): 中心点 Y 坐标，默认 -1（页面中心）
        '''   - Pages (Object): 页码选项（"all"/"odd"/"even"/单个页码/页码集合），默认 "all"
        '''   - UnderContent (Boolean): true=水印在内容下层（衬底模式），默认 false
        '''   - OutputPath (String): 输出路径（仅单文件时有效），默认覆盖原文件
        ''' </param>
        ''' <param name="fileFilter">文件筛选规则（仅在传入文件夹路径时有效），默认 "*.pdf"</param>
        ''' <returns>单文件：成功返回 True；批量：任一文件失败返回 False</returns>
        Public Function AddTextWatermark(targetPdfPath As String, text As String,
                                          options As Object,
                                          Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.AddTextWatermark
            ' Checked first, so empty text fails even for a folder and no file is touched.
            If String.IsNullOrEmpty(text) Then Throw New ArgumentException("水印文字不能为空")

            ' 文件夹 → 批量
            If Directory.Exists(targetPdfPath) Then
                ' The folder is scanned directly with ScanPdfFiles; this method takes one path
                ' string, not the list and chain inputs of the batch methods.
                Dim scanList As List(Of String) = ScanPdfFiles(targetPdfPath, fileFilter)
                If scanList.Count = 0 Then
                    Throw New ArgumentException($"指定目录未找到匹配 '{fileFilter}' 的文件: {targetPdfPath}")
                End If
                ' 批量模式与单文件模式互斥：清除 OutputPath（内部逻辑会覆盖到原文件，避免批量同一输出文件互相覆盖）
                Dim batchOpts As Object = options
                ' The caller's dictionary is left unchanged; a new one receives every key but
                ' OutputPath, read through KeysAsList. Options that are not a DictionaryCOM, or
                ' that lack OutputPath, are passed on as they are.
                Dim optTemp As DictionaryCOM.DictionaryCOM = TryCast(options, DictionaryCOM.DictionaryCOM)
                If optTemp IsNot Nothing AndAlso optTemp.Exists("OutputPath") Then
                    Dim filteredOpts As New DictionaryCOM.DictionaryCOM()
                    Dim listOpt As ListCOM.ListCOM = optTemp.KeysAsList()
                    For ik As Integer = 0 To listOpt.Count - 1
                        Dim key As String = CStr(listOpt(ik))
                        If key <> "OutputPath" Then
                            filteredOpts.Add(key, optTemp(key), False)
                        End If
                    Next
                    batchOpts = filteredOpts
                End If
                Dim anyFailed As Boolean = False
                ' Files are processed one after another; an exception only sets anyFailed, so
                ' later files are still stamped and earlier changes are kept.
                For Each singlePath In scanList
                    Try
                        AddTextWatermarkCore(singlePath, text, batchOpts)
                    Catch ex As Exception
                        anyFailed = True
                    End Try
                Next
                ' The result cannot say which files failed; it is True only if every scanned file
                ' succeeded. A single file instead propagates the core's exceptions.
                Return Not anyFailed
            End If

            ' 单文件
            Return AddTextWatermarkCore(targetPdfPath, text, options)
        End Function

        ''' <summary>
        ''' Stamps one text string onto the selected pages of one file. Options are read through
        ''' GetOpt with built-in defaults, the text is drawn with a rotation matrix around an anchor
        ''' point, and the stamped temp copy replaces the source or goes to OutputPath. Any options
        ''' value that is not a DictionaryCOM, including Nothing, means all defaults.
        ''' </summary>
        Private Function AddTextWatermarkCore(targetPdfPath As String, text As String, options As Object) As Boolean
            Dim opt As DictionaryCOM.DictionaryCOM = TryCast(options, DictionaryCOM.DictionaryCOM)
            If Not File.Exists(targetPdfPath) Then
                Throw New FileNotFoundException("目标 PDF 不存在", targetPdfPath)
            End If

            ' Returns the caller's value when the key exists and the default otherwise; the
            ' conversions below then throw InvalidCastException for values that cannot be
            ' converted, e.g. FontSize set to "big".
            Dim GetOpt As Func(Of String, Object, Object) =
                Function(key As String, defaultVal As Object) As Object
                    If opt Is Nothing Then Return defaultVal
                    Return If(opt.Exists(key), opt(key), defaultVal)
                End Function

            Dim X As Single = CSng(GetOpt("X", -1.0F))
            Dim Y As Single = CSng(GetOpt("Y", -1.0F))
            Dim FontName As String = CStr(GetOpt("FontName", "HELVETICA"))
            Dim FontSize As Single = CSng(GetOpt("FontSize", 48.0F))
            ' &H80FF0000 is a negative Integer, so ConvertColor keeps only its low 24 bits and the
            ' default draws opaque red; transparency comes from Opacity through the graphics
            ' state, not from this value.
            Dim Color As Integer = CInt(GetOpt("Color", &H80FF0000))
            Dim Rotation As Single = CSng(GetOpt("Rotation", 45.0F))
            Dim Opacity As Single = CSng(GetOpt("Opacity", 0.5F))
            Dim Pages As Object = GetOpt("Pages", "all")
            Dim UnderContent As Boolean = CBool(GetOpt("UnderContent", False))
            Dim OutputPath As String = CStr(GetOpt("OutputPath", ""))

            ' 加载 BaseFont
            Dim baseFont As iTextSharp.text.pdf.BaseFont
            ' Only a FontName that names an existing file is loaded, embedded with Identity-H
            ' encoding; any other value, including a font name such as Arial, falls back to
            ' unembedded Helvetica with Cp1252, which limits the text to that character set.
            If File.Exists(FontName) Then
                baseFont = iTextSharp.text.pdf.BaseFont.CreateFont(FontName, "Identity-H", True)
            Else
                baseFont = iTextSharp.text.pdf.BaseFont.CreateFont("Helvetica", "Cp1252", False)
            End If

            Dim outputTarget As String = If(String.IsNullOrEmpty(OutputPath), targetPdfPath, OutputPath)

            Dim tempOutputPath As String = System.IO.Path.GetTempFileName()
            Try
                Using reader As New iTextSharp.text.pdf.PdfReader(targetPdfPath)
                    Using fs As New FileStream(tempOutputPath, FileMode.Create)
                        ' The stamper and stream close before AtomicReplace below, so the temp
                        ' file is complete and unlocked when it is moved.
                        Using stamper As New iTextSharp.text.pdf.PdfStamper(reader, fs)
                            Dim pageCount As Integer = reader.NumberOfPages

                            For pageNum As Integer = 1 To pageCount
                                ' Pages defaults to "all"; ShouldProcessPage also accepts "odd",
                                ' "even", a numeric string or a collection of page numbers.
                                If Not ShouldProcessPage(pageNum, pageCount, Pages) Then Continue For

                                ' Over-content draws on top of the existing page; with
                                ' UnderContent the text lies beneath it and can be hidden by
                                ' opaque page content such as full-page images.
                                Dim cb As iTextSharp.text.pdf.PdfContentByte = If(UnderContent,
                                    stamper.GetUnderContent(pageNum),
                                    stamper.GetOverContent(pageNum))

                                Dim pageSize As iTextSharp.text.Rectangle = reader.GetPageSize(pageNum)
                                Dim pageWidth As Single = pageSize.Width
                                Dim pageHeight As Single = pageSize.Height

                                ' X/Y 自动居中：负数表示居中，文字中心对齐页面中心
                                Dim anchorX As Single = If(X < 0, pageWidth / 2.0F, X)
                                ' A negative Y puts the text baseline at mid-height; unlike X
                                ' there is no offset, so the glyphs sit above the centre line.
                                ' Explicit X and Y are absolute points from the lower-left corner
                                ' and are not clamped to the page.
                                Dim anchorY As Single = If(Y < 0, pageHeight / 2.0F, Y)

                                ' SaveState and RestoreState bracket the drawing so the
                                ' transparency, colour and font set for the watermark do not carry
                                ' over to content added later to the same layer.
                                cb.SaveState()

                                ' 透明度 (PdfGState)
                                Dim gState As New iTextSharp.text.pdf.PdfGState()
                                ' Fill and stroke get the same opacity; the value is passed
                                ' through unchecked, so callers must keep it within 0 to 1.
                                gState.FillOpacity = Opacity
                                gState.StrokeOpacity = Opacity
                                cb.SetGState(gState)

                                ' 颜色
                                cb.SetColorFill(ConvertColor(Color))

                                ' 字体
                                cb.SetFontAndSize(baseFont, FontSize)

                                ' 文字宽度（用于居中偏移）
                                Dim textWidth As Single = baseFont.GetWidthPoint(text, FontSize)

                                ' 自动居中时，文字中心应对齐 anchor 点，需偏移文本宽度的一半
                                Dim centerOffsetX As Single = If(X < 0, -textWidth / 2.0F, 0.0F)

                                ' 旋转矩阵
                                Dim radians As Double = Rotation * Math.PI / 180.0
                                ' Positive angles turn the text counter-clockwise. Example:
                                ' Rotation 45 gives cosA and sinA of about 0.7071; with
                                ' centerOffsetX -100 the origin moves by about -70.7 in both x and
                                ' y, sliding back along the tilted baseline.
                                Dim cosA As Single = CSng(Math.Cos(radians))
                                Dim sinA As Single = CSng(Math.Sin(radians))

                                ' BeginText → SetTextMatrix → ShowText → EndText
                                cb.BeginText()
                                ' Example: on a page 612 wide, with text 200 wide and X = -1,
                                ' anchorX is 306. The text starts 100 back from 306 along its
                                ' rotated baseline, so its midpoint lands on the anchor.
                                cb.SetTextMatrix(cosA, sinA, -sinA, cosA, anchorX + centerOffsetX * cosA, anchorY + centerOffsetX * sinA)
                                ' ShowText draws at the origin set by the text matrix, so every
                                ' page starts from the same absolute position rather than
                                ' accumulating offsets.
                                cb.ShowText(text)
                                cb.EndText()

                                cb.RestoreState()
                            Next
                        End Using
                    End Using

                    ' 原子替换
                    If String.IsNullOrEmpty(OutputPath) Then
                        ' With no OutputPath the source itself is replaced; otherwise the source
                        ' is left unchanged and the stamped copy is moved to OutputPath, replacing
                        ' any file already there.
                        AtomicReplace(tempOutputPath, targetPdfPath, True)
                    Else
                        AtomicReplace(tempOutputPath, OutputPath, False)
                    End If
                End Using

                Return True
            Catch ex As Exception
                ' Only the temp file is removed; since the source is replaced only after a
                ' complete write, a failure while stamping leaves the source as it was.
                If File.Exists(tempOutputPath) Then
                    Try : File.Delete(tempOutputPath) : Catch : End Try
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' 简化版文本水印（以参数代替选项字典）
        ''' </summary>
        ''' <param name="targetPdfPath">目标 PDF 文件路径（单文件）或文件夹路径（批量时自动扫描）</param>
        ''' <param name="text">水印文字内容</param>
        ''' <param name="x">中心点 X 坐标，默认 -1（页面中心）</param>
        ''' <param name="y">中心点 Y 坐标，默认 -1（页面中心）</param>
        ''' <param name="fontSize">字体大小，默认 48</param>
        ''' <param name="colorArgb">ARGB 颜色，默认 &amp;H80FF0000</param>
        ''' <param name="fileFilter">文件筛选规则（仅在传入文件夹路径时有效），默认 "*.pdf"</param>
        ''' <returns>单文件：成功返回 True；批量：任一文件失败返回 False</returns>
        Public Function AddTextWatermarkSimple(targetPdfPath As String, text As String,
                                               Optional x As Single = -1.0F,
                                               Optional y As Single = -1.0F,
                                               Optional fontSize As Single = 48.0F,
                                               Optional colorArgb As Integer = &H80FF0000,
                                               Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.AddTextWatermarkSimple
            ' Builds a dictionary holding just these four keys and delegates, so rotation,
            ' opacity, font and page selection keep AddTextWatermark's defaults and a folder path
            ' still triggers batch mode.
            Dim simpleOpts As New DictionaryCOM.DictionaryCOM()
            simpleOpts.Add("X", x, False)
            simpleOpts.Add("Y", y, False)
            simpleOpts.Add("FontSize", fontSize, False)
            simpleOpts.Add("Color", colorArgb, False)
            Return AddTextWatermark(targetPdfPath, text, simpleOpts, fileFilter)
        End Function

        ''' <summary>
        ''' 一键添加 PDF Logo 水印到目标 PDF（支持文件/文件夹，自动批量）
        ''' </summary>
        ''' <param name="targetPdfPath">目标 PDF 文件路径（单文件）或文件夹路径（批量时自动扫描）</param>
        ''' <param name="watermarkPdfPath">水印 PDF 文件路径（取第一页，复用到所有页）</param>
        ''' <param name="options">
        ''' 可选配置（DictionaryCOM）:
        '''   - Opacity (Single): 透明度 0.0~1.0，默认 1.0（完全显示）
        '''   - Rotation (Single): 旋转角度（0~360 度），默认 0；
        '''                         宽页面且未传入选项时自动补偿 90°
        '''   - X (Single): 左下角 X 偏移，PDF 点数，默认 0
        '''   - Y (Single): 左下角 Y 偏移，PDF 点数，默认 0
        '''   - Scale (Single): 缩放比例，默认 1.0
        '''   - Pages (Object): 页码选项（"all"/"odd"/"even"/单个页码/页码集合），默认 "all"
        '''   - OutputPath (String): 输出路径（仅单文件时有效），默认覆盖原文件
        ''' </param>
        ''' <param name="fileFilter">文件筛选规则（仅在传入文件夹路径时有效），默认 "*.pdf"</param>
        ''' <returns>单文件：成功返回 True；批量：任一文件失败返回 False</returns>
        Public Function AddPdfWatermark(targetPdfPath As String, watermarkPdfPath As String,
                                         Optional options As Object = Nothing,
                                         Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.AddPdfWatermark
            ' Both paths are only checked for emptiness; existence is checked per file in the
            ' core, so in folder mode a missing watermark makes every file fail and the method
            ' returns False instead of throwing.
            If String.IsNullOrEmpty(targetPdfPath) OrElse String.IsNullOrEmpty(watermarkPdfPath) Then
                Throw New ArgumentException("文件路径不能为空")
            End If

            ' 文件夹 → 批量
            If Directory.Exists(targetPdfPath) Then
                Dim scanList As List(Of String) = ScanPdfFiles(targetPdfPath, fileFilter)
                If scanList.Count = 0 Then
                    Throw New ArgumentException($"指定目录未找到匹配 '{fileFilter}' 的文件: {targetPdfPath}")
                End If

                ' 批量模式与单文件模式互斥：清除 OutputPath（内部逻辑会覆盖到原文件，避免批量同一输出文件互相覆盖）
                Dim batchOpts As Object = options
                ' Mirrors the OutputPath filtering of AddTextWatermark; options that are not a
                ' DictionaryCOM pass through unchanged.
                Dim optTemp As DictionaryCOM.DictionaryCOM = TryCast(options, DictionaryCOM.DictionaryCOM)
                If optTemp IsNot Nothing AndAlso optTemp.Exists("OutputPath") Then
                    Dim filteredOpts As New DictionaryCOM.DictionaryCOM()
                    Dim listOpt As ListCOM.ListCOM = optTemp.KeysAsList()
                    For i As Integer = 0 To listOpt.Count - 1
                        Dim key As String = CStr(listOpt(i))
                        If key <> "OutputPath" Then
                            filteredOpts.Add(key, optTemp(key), False)
                        End If
                    Next
                    batchOpts = filteredOpts
                End If

                Dim anyFailed As Boolean = False
                For Each singlePath In scanList
                    Try
                        AddPdfWatermarkCore(singlePath, watermarkPdfPath, batchOpts)
                    Catch ex As Exception
                        anyFailed = True
                    End Try
                Next
                Return Not anyFailed
            End If

            ' 单文件
            Return AddPdfWatermarkCore(targetPdfPath, watermarkPdfPath, options)
        End Function

        ''' <summary>
        ''' 单个 PDF 添加 Logo 水印（核心逻辑，复制自 AddTextWatermark 框架）
        ''' </summary>
        Private Function AddPdfWatermarkCore(targetPdfPath As String, watermarkPdfPath As String, options As Object) As Boolean
            ' Places page 1 of a watermark PDF beneath the content of the selected pages of one
            ' file. The watermark is imported once as a template and reused on every page, so its
            ' content is stored once in the output. Options come from GetOpt, and the temp copy
            ' replaces the source or goes to OutputPath.
            Dim opt As DictionaryCOM.DictionaryCOM = TryCast(options, DictionaryCOM.DictionaryCOM)
            If Not File.Exists(targetPdfPath) Then
                Throw New FileNotFoundException("目标 PDF 不存在", targetPdfPath)
            End If
            ' The watermark is checked before a temp file exists, so a missing watermark leaves
            ' nothing to clean up.
            If Not File.Exists(watermarkPdfPath) Then
                Throw New FileNotFoundException("水印 PDF 不存在", watermarkPdfPath)
            End If

            Dim GetOpt As Func(Of String, Object, Object) =
                Function(key As String, defaultVal As Object) As Object
                    If opt Is Nothing Then Return defaultVal
                    Return If(opt.Exists(key), opt(key), defaultVal)
                End Function

            Dim Opacity As Single = CSng(GetOpt("Opacity", 1.0F))
            Dim Rotation As Single = CSng(GetOpt("Rotation", 0.0F))
            Dim X As Single = CSng(GetOpt("X", 0.0F))
            Dim Y As Single = CSng(GetOpt("Y", 0.0F))
            Dim Scale As Single = CSng(GetOpt("Scale", 1.0F))
            Dim Pages As Object = GetOpt("Pages", "all")
            Dim OutputPath As String = CStr(GetOpt("OutputPath", ""))

            Dim outputTarget As String = If(String.IsNullOrEmpty(OutputPath), targetPdfPath, OutputPath)

            Dim tempOutputPath As String = System.IO.Path.GetTempFileName()
            ' Declared outside the Using blocks so both the success path and the catch block can
            ' close it; it stays open until after the stamper has been disposed, which is when the
            ' imported page is written out.
            Dim watermarkReader As iTextSharp.text.pdf.PdfReader = Nothing
            Try
                Using reader As New iTextSharp.text.pdf.PdfReader(targetPdfPath)
                    Using fs As New FileStream(tempOutputPath, FileMode.Create)
                        Using stamper As New iTextSharp.text.pdf.PdfStamper(reader, fs)
                            ' 打开水印 PDF（作为模板源）
                            watermarkReader = New iTextSharp.text.pdf.PdfReader(watermarkPdfPath)
                            ' Only the first page of the watermark PDF is used; any further pages
                            ' are ignored.
                            Dim wmTemplate As iTextSharp.text.pdf.PdfImportedPage = stamper.GetImportedPage(watermarkReader, 1)

                            Dim pageCount As Integer = reader.NumberOfPages
                            For pageNum As Integer = 1 To pageCount
                                If Not ShouldProcessPage(pageNum, pageCount, Pages) Then Continue For

                                Dim pageSize As iTextSharp.text.Rectangle = reader.GetPageSize(pageNum)
                                ' 水印始终放在底层（UnderContent），不遮挡正文
                                Dim cb As iTextSharp.text.pdf.PdfContentByte = stamper.GetUnderContent(pageNum)

                                cb.SaveState()

                                ' 透明度
                                If Opacity < 1.0F Then
                                    ' The graphics state is only set below 1, so at the default of
                                    ' 1.0 no extra state resource is added to the page.
                                    Dim gState As New iTextSharp.text.pdf.PdfGState()
                                    gState.FillOpacity = Opacity
                                    gState.StrokeOpacity = Opacity
                                    cb.SetGState(gState)
                                End If

                                ' 旋转角度自动修正：宽页面（Width > Height）且未传入选项时补偿 90°
                                Dim isWideMode As Boolean = pageSize.Width > pageSize.Height
                                ' The automatic turn applies only when options is not a
                                ' DictionaryCOM, Nothing included; passing any dictionary, even an
                                ' empty one, disables it. Example: an 842 by 595 landscape page
                                ' with no options gets effectiveRotation 90.
                                Dim compensate As Single = If(isWideMode AndAlso opt Is Nothing, 90.0F, 0.0F)
                                Dim effectiveRotation As Single = Rotation + compensate

                                ' 优化：无旋转无缩放时跳过 CTM 变换，直接用 AddTemplate 自动对齐
                                If effectiveRotation <> 0.0F OrElse Scale <> 1.0F OrElse X <> 0.0F OrElse Y <> 0.0F Then
                                    ' Scale is folded into the matrix terms, so the template is
                                    ' scaled and rotated about its own origin before the
                                    ' translation. Example: Rotation 0 and Scale 0.5 give cosA 0.5
                                    ' and sinA 0, a half-size watermark whose lower-left corner
                                    ' lands at X, Y.
                                    Dim radians As Double = effectiveRotation * Math.PI / 180.0
                                    Dim cosA As Single = CSng(Math.Cos(radians) * Scale)
                                    ' At the automatic 90 degrees cosA is about 0 and sinA equals
                                    ' Scale, so the template extends to the left of its origin;
                                    ' e.g. a portrait template with top 842 at scale 1 is shifted
                                    ' 842 points right.
                                    Dim sinA As Single = CSng(Math.Sin(radians) * Scale)
                                    ' PDF CTM: [cosA, sinA, -sinA, cosA, x_offset, y_offset]
                                    ' The automatic 90 degree turn also shifts right by the template top so it stays on the page.
                                    cb.AddTemplate(wmTemplate, cosA, sinA, -sinA, cosA, X + If(compensate <> 0.0F, wmTemplate.BoundingBox.Top * Scale, 0.0F), Y)
                                Else
                                    ' 零旋转零缩放：iTextSharp 自动对齐到模板原始坐标
                                    cb.AddTemplate(wmTemplate, X, Y)
                                End If

                                cb.RestoreState()
                            Next
                        End Using
                    End Using
                End Using

                ' 关闭水印 PDF Reader 以释放文件锁
                If watermarkReader IsNot Nothing Then
                    ' Closed and cleared here so the catch block does not close it a second time
                    ' if AtomicReplace fails.
                    watermarkReader.Close()
                    watermarkReader = Nothing
                End If

                ' 原子替换
                If String.IsNullOrEmpty(OutputPath) Then
                    AtomicReplace(tempOutputPath, targetPdfPath, True)
                Else
                    AtomicReplace(tempOutputPath, OutputPath, False)
                End If

                Return True
            Catch ex As Exception
                ' 关闭水印 PDF Reader 以释放文件锁
                If watermarkReader IsNot Nothing Then
                    ' Closing is wrapped so a secondary error cannot hide the original exception
                    ' rethrown below.
                    Try : watermarkReader.Close() : Catch : End Try
                    watermarkReader = Nothing
                End If
                If File.Exists(tempOutputPath) Then
                    Try : File.Delete(tempOutputPath) : Catch : End Try
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' 批量添加 PDF Logo 水印
        ''' </summary>
        ''' <param name="targetPdfPaths">
        ''' 目标 PDF 路径集合。输入源：
        '''   1 单个文件路径（String，如 "a.pdf"）
        '''   2 多个逗号分隔路径（String，如 "a.pdf,b.pdf"）
        '''   3 文件夹路径（String，如 "C:\pdfs"，自动展开文件夹下符合条件的 PDF）
        '''   4 代表通配符路径链（String，如 "1.pdf,*.pdf"，第一个路径须为完整路径，后续可省略目录）
        '''   5 ListCOM（集合内每个元素同上，支持混合文件夹、通配符、链式补齐）
        ''' </param>
        ''' <param name="watermarkPdfPath">水印 PDF 文件路径（取第一页，复用到所有页）</param>
        ''' <param name="options">
        ''' 可选配置（DictionaryCOM）:
        '''   - Opacity (Single): 透明度 0.0~1.0，默认 1.0（完全显示）
        '''   - Rotation (Single): 旋转角度（0~360 度），默认 0
        '''   - X (Single): 左下角 X 偏移，PDF 点数，默认 0
        '''   - Y (Single): 左下角 Y 偏移，PDF 点数，默认 0
        '''   - Scale (Single): 缩放比例，默认 1.0
        '''   - Pages (Object): 页码选项（"all"/"odd"/"even"/单个页码/页码集合），默认 "all"
        '''   - OutputPath 由方法自动管理：指定 outputFolder 时自动设置，复用用户其他选项
        ''' </param>
        ''' <param name="outputFolder">
        ''' 输出文件夹（默认 ""）：
        '''   - 空：覆盖原文件（OutputPath 不设置）
        '''   - 非空：自动将每个文件的 OutputPath 设为 outputFolder\原文件名
        ''' </param>
        ''' <param name="fileFilter">文件筛选规则（仅在传入文件夹路径时有效），默认 "*.pdf"</param>
        ''' <returns>处理成功的文件路径 ListCOM</returns>
        Public Function AddPdfWatermarkBatch(targetPdfPaths As Object, watermarkPdfPath As String,
                                              Optional options As Object = Nothing,
                                              Optional outputFolder As String = "",
                                              Optional fileFilter As String = "*.pdf") As ListCOM.ListCOM Implements IPdfHelper.AddPdfWatermarkBatch
            ' 1 收集路径列表
            Dim pathList As List(Of String) = ConvertToStringList(targetPdfPaths)
            ' Unlike AddPdfWatermark, this accepts every input form of ConvertToStringList and
            ' resolves folders and path chains before any file is touched.
            If pathList.Count = 0 Then
                Throw New ArgumentException("未提供任何 PDF 文件路径")
            End If

            ' 2 展开文件夹
            pathList = ExpandFolderIfNeeded(pathList, fileFilter)

            ' 3 路径链式补齐
            If pathList.Count > 1 Then
                pathList = ResolvePathChain(pathList)
            End If

            ' 4 逐文件处理
            Dim result As New ListCOM.ListCOM()
            Dim opt As DictionaryCOM.DictionaryCOM = TryCast(options, DictionaryCOM.DictionaryCOM)

            ' 预先创建输出文件夹（避免 PDF 库写入时报错）
            If Not String.IsNullOrEmpty(outputFolder) Then
                ' Failing to create the output folder is fatal for the whole batch, unlike the
                ' per-file errors later, since every output would otherwise fail the same way.
                If Not Directory.Exists(outputFolder) Then
                    Try
                        Directory.CreateDirectory(outputFolder)
                    Catch ex As Exception
                        Throw New InvalidOperationException($"创建输出目录失败: {outputFolder}", ex)
                    End Try
                End If
            End If

            For Each singlePath In pathList
                Try
                    If Not File.Exists(singlePath) Then Continue For

                    ' perFileOptions starts as the caller's object and is only replaced when an
                    ' output folder is set or the caller supplied OutputPath; otherwise the
                    ' options pass through unchanged.
                    Dim perFileOptions As Object = options
                    Dim perFileOutputTarget As String = ""

                    ' 输出文件夹处理：自动设置 OutputPath（顺带保留用户其他选项）
                    If Not String.IsNullOrEmpty(outputFolder) OrElse (opt IsNot Nothing AndAlso opt.Exists("OutputPath")) Then
                        ' Example: outputFolder D:\out and source C:\in\a.pdf give D:\out\a.pdf,
                        ' keeping the source file name.
                        If Not String.IsNullOrEmpty(outputFolder) Then perFileOutputTarget = System.IO.Path.Combine(outputFolder, System.IO.Path.GetFileName(singlePath))
                        ' 创建带 OutputPath 的临时 DictionaryCOM，复制用户选项
                        Dim perFileDict As New DictionaryCOM.DictionaryCOM()
                        If opt IsNot Nothing Then
                            ' 复制除 OutputPath 外的所有已有选项
                            Try
                                ' Keys is read through a late-bound InvokeMember call; if it
                                ' throws, the error is swallowed and perFileDict holds only what
                                ' was copied before the failure plus OutputPath.
                                Dim keys As Object = opt.GetType().InvokeMember("Keys",
                                    System.Reflection.BindingFlags.InvokeMethod, Nothing, opt, Nothing)
                                If keys IsNot Nothing Then
                                    For Each k As Object In CType(keys, IEnumerable)
                                        ' OutputPath is matched case-insensitively here, so any
                                        ' spelling of the caller's own OutputPath is replaced by
                                        ' the per-folder target, or dropped when no folder is set.
                                        If Not String.Equals(CType(k, String), "OutputPath", StringComparison.OrdinalIgnoreCase) Then
                                            perFileDict.Add(CType(k, String), opt(CType(k, String)), False)
                                        End If
                                    Next
                                End If
                            Catch
                                ' 静默忽略
                            End Try
                        End If
                        If Not String.IsNullOrEmpty(perFileOutputTarget) Then perFileDict.Add("OutputPath", perFileOutputTarget, False)
                        ' From here on the core receives a DictionaryCOM, so its automatic 90
                        ' degree turn for wide pages does not apply to these files.
                        perFileOptions = perFileDict
                    End If

                    ' perFileOutputTarget 仅用于记录成功路径（结果集），不控制 Core 的输出行为
                    ' Core 的 OutputPath 设置由 perFileDict 决定（已注入 perFileOutputTarget）

                    If AddPdfWatermark(singlePath, watermarkPdfPath, perFileOptions, "*.pdf") Then
                        ' AddPdfWatermark takes the single-file route for a file path and throws
                        ' on error, which the catch below turns into an omission, so the list
                        ' holds only successful outputs: the overwritten source or its copy in
                        ' outputFolder.
                        result.Add(If(String.IsNullOrEmpty(outputFolder), singlePath, perFileOutputTarget))
                    End If
                Catch ex As Exception
                    ' 单个失败不影响整体
                End Try
            Next

            Return result
        End Function

        ''' <summary>将入参转为 List(Of String)，支持单路径、逗号分隔、集合、数组，可选路径链补齐</summary>
        Private Function ConvertToStringList(input As Object, Optional ChainPadding As Boolean = False) As List(Of String)
            ' A string is split on commas and each part trimmed; other inputs are read item by
            ' item. Example: "C:\a\1.pdf, 2.pdf" gives two entries. Commas always separate, so a
            ' single path containing a comma cannot be passed as a plain string.
            Dim result As New List(Of String)()
            If input Is Nothing Then Return result
            If TypeOf input Is String Then
                ' A string without commas becomes one entry even when empty, so "" yields a
                ' one-item list that fails later rather than at the callers' count check.
                Dim s As String = CStr(input).Trim()
                If s.Contains(",") Then
                    ' Parts made only of spaces, as in "a.pdf, ,b.pdf", survive RemoveEmptyEntries
                    ' and become empty strings after Trim; ResolvePathChain then rejects them with
                    ' its empty-path error.
                    Dim parts() As String = s.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each p In parts
                        result.Add(p.Trim())
                    Next
                    Return result
                Else
                    result.Add(s)
                    Return result
                End If
            End If

            ' ListCOM
            If TypeOf input Is ListCOM.ListCOM Then
                Dim list As ListCOM.ListCOM = CType(input, ListCOM.ListCOM)
                For i As Integer = 0 To list.Count - 1
                    ' Items are read by index from 0 to Count - 1 and converted with CStr, so
                    ' non-string items such as numbers become their string form.
                    result.Add(CStr(list(i)))
                Next
                Return result
            End If

            ' 其他集合 / 数组
            Try
                ' Arrays implement ICollection, so this branch handles them too; Nothing items are
                ' skipped rather than turned into empty paths.
                If TypeOf input Is ICollection Then
                    For Each item In CType(input, ICollection)
                        If item IsNot Nothing Then result.Add(CStr(item))
                    Next
                    Return result
                End If
                If TypeOf input Is Array Then
                    For Each item In CType(input, Array)
                        If item IsNot Nothing Then result.Add(CStr(item))
                    Next
                    Return result
                End If
            Catch
                ' 忽略转换异常
            End Try

            ' 单个字符串
            result.Add(CStr(input))
            Return result
        End Function

        ' ==================================================================================
        ' 文件扫描与路径链式补齐（提取自 MergePdfs，延用通配符筛选规范）
        ' ==================================================================================

        ''' <summary>如果路径列表只包含一个目录路径，自动展开为目录下符合筛选的 PDF 文件列表</summary>
        Private Function ExpandFolderIfNeeded(paths As List(Of String), fileFilter As String) As List(Of String)
            ' 仅在只有一个路径且该路径是目录时才自动展开
            If paths Is Nothing OrElse paths.Count <> 1 Then Return paths
            ' Expansion only happens for a lone entry; a folder mixed with other paths stays a
            ' plain path and later fails the existence checks or is skipped by the batch loops.
            If Not Directory.Exists(paths(0)) Then Return paths
            Dim scanList As List(Of String) = ScanPdfFiles(paths(0), fileFilter)
            If scanList.Count = 0 Then
                ' An empty match is an error rather than an empty list, so callers never proceed
                ' with zero files from a folder.
                Throw New ArgumentException($"指定目录未找到匹配 '{fileFilter}' 的文件: {paths(0)}")
            End If
            Return scanList
        End Function

        ''' <summary>扫描指定文件夹，返回符合筛选条件的 PDF 完整路径</summary>
        Private Function ScanPdfFiles(folder As String, fileFilter As String) As List(Of String)
            Dim filter As String = If(String.IsNullOrWhiteSpace(fileFilter), "*.pdf", fileFilter)
            ' Every top-level file is listed and filtered in code rather than by GetFiles, which
            ' lets the filter use ext:, re: and exclusions; subfolders are not searched and the
            ' result keeps the order GetFiles returns.
            Dim allFiles As String() = Directory.GetFiles(folder, "*.*", SearchOption.TopDirectoryOnly)
            If allFiles.Length = 0 Then Return New List(Of String)()

            Dim includePatterns As New List(Of String)()
            Dim excludePatterns As New List(Of String)()

            ' Example: "*.pdf,-draft*" includes every PDF except names starting with draft. A
            ' filter made only of exclusions, such as "-old*", falls back to including *.pdf
            ' before the exclusions apply.
            Dim patterns() As String = filter.Split(New Char() {","c})
            For Each pattern In patterns
                Dim p As String = pattern.Trim()
                If String.IsNullOrEmpty(p) Then Continue For
                ' A leading hyphen marks an exclusion; the rest of the entry is matched by
                ' MatchFilePattern exactly like an include pattern.
                If p.StartsWith("-") Then
                    excludePatterns.Add(p.Substring(1))
                Else
                    includePatterns.Add(p)
                End If
            Next
            If includePatterns.Count = 0 Then includePatterns.Add("*.pdf")

            Dim result As New List(Of String)()
            For Each filePath In allFiles
                Dim fileName As String = System.IO.Path.GetFileName(filePath)
                Dim matched As Boolean = False
                For Each pat In includePatterns
                    If MatchFilePattern(fileName, pat) Then
                        matched = True
                        Exit For
                    End If
                Next
                ' A file must match at least one include pattern and no exclude pattern, so an
                ' exclusion wins over any inclusion.
                If Not matched Then Continue For

                Dim excluded As Boolean = False
                For Each pat In excludePatterns
                    If MatchFilePattern(fileName, pat) Then
                        excluded = True
                        Exit For
                    End If
                Next
                If excluded Then Continue For
                result.Add(filePath)
            Next

            Return result
        End Function

        ''' <summary>通配符匹配（支持 Like 通配符 * ? 以及 ext: re:）</summary>
        Private Function MatchFilePattern(fileName As String, pattern As String) As Boolean
            If String.IsNullOrEmpty(pattern) Then Return True
            ' ext: takes extensions without dots, compared case-insensitively, so ext:pdf matches
            ' Report.PDF; a file without extension yields an empty ext and matches only an empty
            ' list entry.
            If pattern.StartsWith("ext:", StringComparison.OrdinalIgnoreCase) Then
                Dim exts() As String = pattern.Substring(4).Split(New Char() {","c})
                Dim ext As String = System.IO.Path.GetExtension(fileName).TrimStart(New Char() {"."c}).ToLowerInvariant()
                For Each e In exts
                    If String.Equals(e.Trim().ToLowerInvariant(), ext, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                Next
                Return False
            End If
            If pattern.StartsWith("re:", StringComparison.OrdinalIgnoreCase) Then
                ' The expression is matched case-insensitively anywhere in the file name, so
                ' re:^inv\d+\.pdf$ needs its anchors to require a full match; an invalid
                ' expression counts as no match instead of throwing.
                Dim regexStr As String = pattern.Substring(3)
                Try
                    Return System.Text.RegularExpressions.Regex.IsMatch(fileName, regexStr, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Catch
                    Return False
                End Try
            End If
            ' Other patterns use the VB Like operator, where * and ? are wildcards and # and
            ' bracketed character lists are also recognised; case sensitivity follows the
            ' project's Option Compare setting.
            Return fileName Like pattern
        End Function

        ''' <summary>路径链式补齐：后续不完整路径自动拼上前一个绝对路径的目录</summary>
        Private Function ResolvePathChain(paths As List(Of String)) As List(Of String)
            If paths Is Nothing Then Throw New ArgumentNullException(NameOf(paths))
            If paths.Count = 0 Then Return New List(Of String)()
            ' A single path is copied unchanged, even if relative or a wildcard; chaining and
            ' expansion only start with two entries.
            If paths.Count = 1 Then Return New List(Of String)(paths)

            Dim firstPath As String = paths(0)?.Trim()
            If String.IsNullOrWhiteSpace(firstPath) Then
                Throw New ArgumentException("多路径模式下，第一个路径不能为空")
            End If
            ' The first entry anchors the chain and must be a file path, not a folder; only its
            ' folder must exist here, and the file itself is checked later by the caller.
            If Directory.Exists(firstPath) Then
                Throw New ArgumentException("路径链式补齐要求第一个路径必须是文件完整路径，不能是目录")
            End If

            ' A relative first entry such as "1.pdf" has no folder part, so GetDirectoryName
            ' returns empty and the chain is rejected; the first path must include its folder.
            Dim firstDir As String = System.IO.Path.GetDirectoryName(firstPath)
            If String.IsNullOrEmpty(firstDir) OrElse Not Directory.Exists(firstDir) Then
                Throw New ArgumentException($"路径链锚点无效或所在目录不存在: {firstPath}")
            End If

            Dim resolved As New List(Of String)(paths.Count)
            resolved.Add(firstPath)

            ' Example: C:\a\1.pdf, sub\2.pdf, 3.pdf resolves to C:\a\1.pdf, C:\a\sub\2.pdf and
            ' C:\a\sub\3.pdf, because each relative entry joins the folder of the entry resolved
            ' just before it, not the first one.
            For i = 1 To paths.Count - 1
                Dim currentPath As String = paths(i)?.Trim()
                If String.IsNullOrEmpty(currentPath) Then
                    Throw New ArgumentException($"第 {i + 1} 个路径为空")
                End If

                Dim entryName As String = System.IO.Path.GetFileName(currentPath)
                ' Only the file-name part is tested for * and ?, so wildcards in folder names are
                ' not expanded.
                Dim isWildcard As Boolean = entryName.Contains("*") OrElse entryName.Contains("?")
                If System.IO.Path.IsPathRooted(currentPath) Then
                    If isWildcard Then
                        ' A wildcard entry can add zero, one or many paths; when it adds none, the
                        ' next relative entry is based on whatever was resolved before it.
                        resolved.AddRange(ExpandWildcardEntry(currentPath, resolved))
                    Else
                        ' Absolute entries without wildcards are taken as written, without
                        ' GetFullPath normalisation, and become the base for the relative entries
                        ' that follow.
                        resolved.Add(currentPath)
                    End If
                Else
                    ' 相对路径：基于前一个已解析的路径目录拼接（支持相对子目录链）
                    Dim prevPath As String = resolved(resolved.Count - 1)
                    Dim baseDir As String = System.IO.Path.GetDirectoryName(prevPath)
                    If String.IsNullOrEmpty(baseDir) Then
                        ' The previous entry can lack a folder, for example a root such as C:\;
                        ' the fallback then keeps the chain on the first entry's folder.
                        baseDir = firstDir
                    End If
                    Try
                        Dim combinedPath As String = System.IO.Path.Combine(baseDir, currentPath)
                        If isWildcard Then
                            resolved.AddRange(ExpandWildcardEntry(combinedPath, resolved))
                        Else
                            ' Relative entries are normalised, so "..\x.pdf" after C:\a\sub\2.pdf
                            ' becomes C:\a\x.pdf.
                            Dim normalizedPath As String = System.IO.Path.GetFullPath(combinedPath)
                            resolved.Add(normalizedPath)
                        End If
                    Catch ex As Exception
                        ' Combine or GetFullPath can throw for illegal characters; the error is
                        ' rethrown as ArgumentException naming the item's 1-based position and its
                        ' base folder.
                        Throw New ArgumentException($"路径链解析失败：无法将第 {i + 1} 项 '{currentPath}' 基于 '{baseDir}' 解析", ex)
                    End Try
                End If
            Next

            Return resolved
        End Function

        ''' <summary>展开文件名含 * 或 ? 的路径项为匹配的文件（按文件名排序），已在 known 中的文件不再加入，不匹配则不返回任何项</summary>
        Private Function ExpandWildcardEntry(fullPattern As String, known As List(Of String)) As List(Of String)
            Dim matches As New List(Of String)()
            ' The pattern is split into folder and name; the folder is made absolute and listed at
            ' top level only, and each file name is tested with MatchFilePattern, not with the
            ' caller's fileFilter.
            Dim dir As String = System.IO.Path.GetDirectoryName(fullPattern)
            Dim namePattern As String = System.IO.Path.GetFileName(fullPattern)
            If String.IsNullOrEmpty(dir) Then Return matches
            dir = System.IO.Path.GetFullPath(dir)
            If Not Directory.Exists(dir) Then Return matches
            For Each f In Directory.GetFiles(dir, "*.*", SearchOption.TopDirectoryOnly)
                ' Files already in the resolved list are skipped with a case-insensitive
                ' comparison, so "C:\a\1.pdf,*.pdf" keeps 1.pdf first and appends the remaining
                ' files of C:\a after it.
                If MatchFilePattern(System.IO.Path.GetFileName(f), namePattern) AndAlso Not known.Contains(f, StringComparer.OrdinalIgnoreCase) Then matches.Add(f)
            Next
            ' Sorting full paths case-insensitively orders the matches of one folder by file name.
            matches.Sort(StringComparer.OrdinalIgnoreCase)
            Return matches
        End Function

        ' ==================================================================================
        ' 打印功能
        ' ==================================================================================

        ''' <summary>
        ''' 调用系统默认 PDF 阅读器打印指定 PDF
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径</param>
        ''' <param name="printerName">打印机名称（当前未使用，始终使用默认打印机）</param>
        ''' <param name="waitForExit">是否等待打印进程退出（默认 false，仅启动）</param>
        ''' <returns>是否已成功提交打印任务</returns>
        ''' <exception cref="IO.FileNotFoundException">PDF 不存在</exception>
        ''' <exception cref="InvalidOperationException">打印失败（未检测到 PDF 阅读器或命令执行异常）</exception>
        Public Function PrintPdf(pdfPath As String, Optional printerName As String = "", Optional waitForExit As Boolean = False) As Boolean Implements IPdfHelper.PrintPdf
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)

            Try
                Dim psi As New Diagnostics.ProcessStartInfo()
                ' The shell print verb hands the file to whichever program is registered for
                ' printing PDFs; a Verb only takes effect when UseShellExecute is True.
                psi.FileName = pdfPath
                psi.Verb = "print"
                psi.UseShellExecute = True
                psi.CreateNoWindow = True

                If Not String.IsNullOrEmpty(printerName) Then
                    ' ShellExecute 的 print 动作不接受打印机名称，使用默认打印机
                End If

                ' Process.Start can return Nothing when the shell reuses an already running
                ' program, hence the guard; True means the request was handed off, not that
                ' printing finished.
                Dim printProcess As Diagnostics.Process = Diagnostics.Process.Start(psi)
                If waitForExit AndAlso printProcess IsNot Nothing Then
                    ' The wait is capped at 10 seconds and its result ignored, so a slow printing
                    ' program does not make the call fail.
                    printProcess.WaitForExit(10000)
                End If
                Return True
            Catch ex As Exception
                Throw New InvalidOperationException($"打印失败: {ex.Message}", ex)
            End Try
        End Function

        ''' <summary>
        ''' 静默打印 PDF（使用 Adobe Acrobat 命令行 /t 模式，需 Acrobat 已安装）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径</param>
        ''' <param name="acrobatPath">Acrobat.exe 完整路径（为空或不存在时改用默认打印）</param>
        ''' <returns>是否成功</returns>
        Public Function PrintPdfSilent(pdfPath As String, Optional acrobatPath As String = "") As Boolean Implements IPdfHelper.PrintPdfSilent
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)
            ' Without a usable program path this falls back to the shell print verb, so the file
            ' is still printed, just not through the given program.
            If String.IsNullOrEmpty(acrobatPath) OrElse Not File.Exists(acrobatPath) Then
                Return PrintPdf(pdfPath, "", False)
            End If

            Try
                Dim psi As New Diagnostics.ProcessStartInfo()
                psi.FileName = acrobatPath
                ' The path is quoted so paths containing spaces reach the program as a single
                ' argument.
                psi.Arguments = $"/t ""{pdfPath}"""
                psi.UseShellExecute = False
                psi.CreateNoWindow = True
                Dim printProcess As Diagnostics.Process = Diagnostics.Process.Start(psi)
                If printProcess IsNot Nothing Then
                    ' The wait is capped at 30 seconds, and True is returned whether or not the
                    ' program exited in that time.
                    printProcess.WaitForExit(30000)
                End If
                Return True
            Catch ex As Exception
                Throw New InvalidOperationException($"静默打印失败: {ex.Message}", ex)
            End Try
        End Function

        ' ==================================================================================
        ' PDF 文档属性与加解密
        ' ==================================================================================

        ''' <summary>
        ''' 获取 PDF 文档属性（标题、作者、主题、关键词、创建者、生产者、日期、加密状态等）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径</param>
        ''' <returns>DictionaryCOM，包含各属性键值对</returns>
        ''' <exception cref="IO.FileNotFoundException">PDF 不存在</exception>
        Public Function GetMetadata(pdfPath As String) As DictionaryCOM.DictionaryCOM Implements IPdfHelper.GetMetadata
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)

            Dim result As New DictionaryCOM.DictionaryCOM()
            Dim fi As New System.IO.FileInfo(pdfPath)

            Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                ' PageCount, FileSize in bytes from FileInfo, and the caller's path are always
                ' present, followed by the standard info keys.
                result.Add("PageCount", reader.NumberOfPages, False)
                result.Add("FileSize", fi.Length, False)
                result.Add("FilePath", pdfPath, False)

                ' 读取文档信息字典
                Dim info As System.Collections.Generic.IDictionary(Of String, String) = reader.Info
                ' Each standard key is written even when the file lacks it, as an empty string, so
                ' callers can read every key without checking; dates come back as the stored
                ' strings, unparsed.
                result.Add("Title", If(info.ContainsKey("Title"), info("Title"), ""), False)
                result.Add("Author", If(info.ContainsKey("Author"), info("Author"), ""), False)
                result.Add("Subject", If(info.ContainsKey("Subject"), info("Subject"), ""), False)
                result.Add("Keywords", If(info.ContainsKey("Keywords"), info("Keywords"), ""), False)
                result.Add("Creator", If(info.ContainsKey("Creator"), info("Creator"), ""), False)
                result.Add("Producer", If(info.ContainsKey("Producer"), info("Producer"), ""), False)
                result.Add("CreationDate", If(info.ContainsKey("CreationDate"), info("CreationDate"), ""), False)
                result.Add("ModDate", If(info.ContainsKey("ModDate"), info("ModDate"), ""), False)
                result.Add("Trapped", If(info.ContainsKey("Trapped"), info("Trapped"), ""), False)

                ' 加密状态
                result.Add("IsEncrypted", reader.IsEncrypted(), False)
            End Using

            Return result
        End Function

        ''' <summary>
        ''' 设置 PDF 文档属性（标题、作者、主题、关键词、创建者、生产者）
        ''' 支持文件/文件夹（自动批量）、非破坏性合并（只改传入的字段，不影响其他已有属性）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径（单文件）或文件夹路径（批量时自动扫描）</param>
        ''' <param name="metadata">
        '''   元数据键值对，DictionaryCOM 实例：
        '''     Title — 文档标题
        '''     Author — 作者
        '''     Subject — 主题/描述
        '''     Keywords — 关键词（逗号或空格分隔）
        '''     Creator — 创建程序
        '''     Producer — 生产程序
        '''   注：CreationDate/ModDate（日期型属性）由库自动管理，不建议手动设置
        ''' </param>
        ''' <param name="outputPath">输出 PDF 文件路径（仅单文件时有效，为空则覆盖原文件）</param>
        ''' <param name="fileFilter">文件筛选规则（仅在传入文件夹路径时有效），默认 "*.pdf"</param>
        ''' <returns>单文件：成功返回 True；批量：任一文件失败返回 False，全部成功返回 True</returns>
        ''' <exception cref="IO.FileNotFoundException">PDF 不存在</exception>
        Public Function SetMetadata(pdfPath As String, metadata As Object, Optional outputPath As String = "",
                                     Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.SetMetadata

            ' 文件夹 → 批量
            If Directory.Exists(pdfPath) Then
                ' A folder applies the same metadata to every matching file in place; outputPath
                ' is ignored in that mode.
                Dim scanList As List(Of String) = ScanPdfFiles(pdfPath, fileFilter)
                If scanList.Count = 0 Then
                    Throw New ArgumentException($"指定目录未找到匹配 '{fileFilter}' 的文件: {pdfPath}")
                End If
                Dim anyFailed As Boolean = False
                For Each singlePath In scanList
                    Try
                        SetMetadataCore(singlePath, metadata, "")
                    Catch ex As Exception
                        anyFailed = True
                    End Try
                Next
                Return Not anyFailed
            End If

            ' 单文件
            Return SetMetadataCore(pdfPath, metadata, outputPath)
        End Function

        ''' <summary>
        ''' Merges caller-supplied entries into one file's existing document info and writes it
        ''' through a PdfStamper into a temp file that replaces the source or goes to outputPath.
        ''' Keys that are not supplied keep their stored values, supplied keys overwrite, and any
        ''' key name is accepted, not just the six documented ones.
        ''' </summary>
        Private Function SetMetadataCore(pdfPath As String, metadata As Object, outputPath As String) As Boolean
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)

            Dim metaDict As DictionaryCOM.DictionaryCOM = TryCast(metadata, DictionaryCOM.DictionaryCOM)
            ' Only a DictionaryCOM is accepted; anything else, Nothing included, throws before a
            ' temp file is created.
            If metaDict Is Nothing Then
                Throw New ArgumentException("metadata 必须是 DictionaryCOM 对象")
            End If

            Dim targetPath As String = If(String.IsNullOrEmpty(outputPath), pdfPath, outputPath)
            Dim tempOutputPath As String = System.IO.Path.GetTempFileName()

            Try
                Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                    Using fs As New FileStream(tempOutputPath, FileMode.Create)
                        Using stamper As New iTextSharp.text.pdf.PdfStamper(reader, fs)
                            ' 先读取已有的 Metadata 字典，合并传入的值（非破坏性更新）
                            Dim infoDict As New System.util.NullValueDictionary(Of String, String)(reader.Info)

                            ' 尝试通过反射遍历所有 Key
                            Try
                                ' Keys is fetched by a late-bound InvokeMember call, and each
                                ' value is converted with CStr into the copy of the existing info,
                                ' so a supplied empty string replaces a stored value with an empty
                                ' one.
                                Dim keysProp As Object = metaDict.GetType().InvokeMember("Keys",
                                    System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.OptionalParamBinding, Nothing, metaDict, Nothing)
                                If keysProp IsNot Nothing Then
                                    Dim keysEnumerable As IEnumerable = CType(keysProp, IEnumerable)
                                    For Each key As Object In keysEnumerable
                                        Dim keyStr As String = CStr(key)
                                        Dim valueStr As String = CStr(metaDict(keyStr))
                                        ' 只更新传入的字段，其余保留原已有值
                                        infoDict(keyStr) = valueStr
                                    Next
                                End If
                            Catch
                                ' .NET COM 视图可能需要迭代接口
                                Try
                                    For Each item As Object In CType(CObj(metaDict), IEnumerable)
                                    Next
                                Catch ex2 As Exception
                                    Throw New InvalidOperationException(
                                        "无法遍历 DictionaryCOM，请确保其实现了 Keys 方法或 IEnumerable", ex2)
                                End Try
                            End Try

                            ' MoreInfo is set before the stamper closes, because the info
                            ' dictionary is written out when the stamper finishes the file.
                            stamper.MoreInfo = infoDict
                        End Using
                    End Using

                    ' 原子替换
                    If String.IsNullOrEmpty(outputPath) Then
                        AtomicReplace(tempOutputPath, pdfPath, True)
                    Else
                        AtomicReplace(tempOutputPath, outputPath, False)
                    End If
                End Using
                Return True
            Catch ex As Exception
                If File.Exists(tempOutputPath) Then
                    Try : File.Delete(tempOutputPath) : Catch : End Try
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' 获取 PDF 页数（轻量级接口，用于 API 路由校验页码有效性）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径</param>
        ''' <returns>总页数</returns>
        ''' <exception cref="IO.FileNotFoundException">文件不存在</exception>
        Public Function GetPageCount(pdfPath As String) As Integer Implements IPdfHelper.GetPageCount
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)
            Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                Return reader.NumberOfPages
            End Using
        End Function

        ' ==================================================================================
        ' 旋转、加密、解密、删页、页码叠加
        ' ==================================================================================

        ''' <summary>
        ''' 旋转 PDF 页面（支持指定页码和方向）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径（文件夹时自动批量）</param>
        ''' <param name="pageList">页码字符串，空表示全部页</param>
        ''' <param name="degrees">旋转角度（90/180/270），增量方式传入</param>
        ''' <param name="outputPath">输出路径（仅单文件时有效）</param>
        ''' <param name="fileFilter">文件筛选（仅文件夹批量时有效）</param>
        ''' <returns>单文件：成功返回 True；批量：任一失败返回 False</returns>
        Public Function RotatePages(pdfPath As String, Optional pageList As String = "",
                                   Optional degrees As Integer = 0, Optional outputPath As String = "",
                                   Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.RotatePages
            ' Validated before folder handling, so a bad angle fails the whole call; the default
            ' of 0 fails too, so callers must always pass 90, 180 or 270.
            If degrees <> 90 AndAlso degrees <> 180 AndAlso degrees <> 270 Then
                Throw New ArgumentException("degrees 必须是 90/180/270", NameOf(degrees))
            End If

            ' 文件夹 → 批量
            If Directory.Exists(pdfPath) Then
                Dim scanList As List(Of String) = ScanPdfFiles(pdfPath, fileFilter)
                If scanList.Count = 0 Then
                    Throw New ArgumentException($"指定目录未找到匹配 '{fileFilter}' 的文件: {pdfPath}")
                End If
                Dim anyFailed As Boolean = False
                For Each singlePath In scanList
                    Try
                        RotatePagesCore(singlePath, pageList, degrees, "")
                    Catch
                        anyFailed = True
                    End Try
                Next
                Return Not anyFailed
            End If

            ' 单文件
            Return RotatePagesCore(pdfPath, pageList, degrees, outputPath)
        End Function

        ''' <summary>
        ''' Adds the given angle to the /Rotate entry of each selected page of one file. The page
        ''' dictionaries are changed on the reader while a PdfStamper is open on it, and the stamper
        ''' writes those changes into the temp file when it closes. An empty pageList rotates every
        ''' page.
        ''' </summary>
        Private Function RotatePagesCore(pdfPath As String, pageList As String, degrees As Integer,
                                      outputPath As String) As Boolean
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)

            Dim tempFile As String = System.IO.Path.GetTempFileName()

            Try
                Dim totalPages As Integer
                Dim pages As List(Of Integer)
                Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                    totalPages = reader.NumberOfPages
                    pages = ParsePageListInternal(pageList, totalPages)

                    ' 设置 /Rotate 后经 PdfStamper 写入临时文件
                    Using fs As New FileStream(tempFile, FileMode.Create)
                        Using stamper As New iTextSharp.text.pdf.PdfStamper(reader, fs)
                            For Each p In pages
                                If p >= 1 AndAlso p <= totalPages Then
                                    Dim pageDict As iTextSharp.text.pdf.PdfDictionary = reader.GetPageN(p)
                                    ' 读取当前值（无则默认 0），增量叠加
                                    Dim current As Integer = 0
                                    If pageDict.Contains(iTextSharp.text.pdf.PdfName.ROTATE) Then
                                        current = pageDict.GetAsNumber(iTextSharp.text.pdf.PdfName.ROTATE).IntValue
                                    End If
                                    ' Rotation is cumulative: a page at 270 rotated by 180 becomes
                                    ' (270 + 180) Mod 360 = 90, and four turns of 90 bring a page
                                    ' back to 0.
                                    Dim newVal As Integer = (current + degrees) Mod 360
                                    pageDict.Put(iTextSharp.text.pdf.PdfName.ROTATE, New iTextSharp.text.pdf.PdfNumber(newVal))
                                End If
                            Next
                        End Using
                    End Using
                End Using

                ' 保证临时文件完整后替换
                If String.IsNullOrEmpty(outputPath) Then
                    AtomicReplace(tempFile, pdfPath, True)
                Else
                    AtomicReplace(tempFile, outputPath, False)
                End If
                Return True
            Catch ex As Exception
                If File.Exists(tempFile) Then
                    Try : File.Delete(tempFile) : Catch : End Try
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' 检查 PDF 是否已加密
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径</param>
        ''' <returns>是否加密</returns>
        Public Function IsEncrypted(pdfPath As String) As Boolean Implements IPdfHelper.IsEncrypted
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)
            ' Any exception while opening, not only a password error, makes this return True, so a
            ' damaged file also reads as encrypted.
            Try
                Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                    Return reader.IsEncrypted()
                End Using
            Catch
                ' 无密码加载加密 PDF 可能抛出异常，视为"已加密"
                Return True
            End Try
        End Function

        ''' <summary>
        ''' 解密 PDF（移除密码保护）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径（文件夹时自动批量）</param>
        ''' <param name="password">密码，空表示尝试用空密码打开</param>
        ''' <param name="outputPath">输出路径（仅单文件时有效）</param>
        ''' <param name="fileFilter">文件筛选（仅文件夹批量时有效）</param>
        ''' <returns>单文件：成功返回 True；批量：任一失败返回 False</returns>
        Public Function DecryptPdf(pdfPath As String, Optional password As String = "",
                                   Optional outputPath As String = "",
                                   Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.DecryptPdf
            ' 文件夹 → 批量
            If Directory.Exists(pdfPath) Then
                Dim scanList As List(Of String) = ScanPdfFiles(pdfPath, fileFilter)
                If scanList.Count = 0 Then
                    Throw New ArgumentException($"指定目录未找到匹配 '{fileFilter}' 的文件: {pdfPath}")
                End If
                Dim anyFailed As Boolean = False
                For Each singlePath In scanList
                    Try
                        DecryptPdfCore(singlePath, password, "")
                    Catch
                        anyFailed = True
                    End Try
                Next
                Return Not anyFailed
            End If

            ' 单文件
            Return DecryptPdfCore(pdfPath, password, outputPath)
        End Function

        ''' <summary>
        ''' Produces an unprotected copy of one file through a temp file that then replaces the
        ''' source or goes to outputPath. A wrong password makes the PdfReader constructor throw
        ''' inside the Try, so the temp file is deleted and the error reaches the caller.
        ''' </summary>
        Private Function DecryptPdfCore(pdfPath As String, password As String, outputPath As String) As Boolean
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)

            Dim tempFile As String = System.IO.Path.GetTempFileName()

            Try
                ' 空密码：使用无密码构造函数；否则使用带密码的重载
                Dim reader As iTextSharp.text.pdf.PdfReader
                If String.IsNullOrEmpty(password) Then
                    reader = New iTextSharp.text.pdf.PdfReader(pdfPath)
                Else
                    ' 使用带密码字节的重载
                    Dim passBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(password)
                    ' The password is encoded as UTF-8, so a non-ASCII password only works if the
                    ' file was protected with the same byte sequence.
                    reader = New iTextSharp.text.pdf.PdfReader(pdfPath, passBytes)
                End If

                ' Using on the existing variable disposes the reader before the replace step,
                ' releasing the source so AtomicReplace can delete it.
                Using reader
                    If Not reader.IsEncrypted() Then
                        ' 未加密：直接复制
                        System.IO.File.Copy(pdfPath, tempFile, True)
                    Else
                        ' 已解密读取成功：通过 PdfStamper 写入无加密副本（不含 ENCRYPT 字典）
                        Using fs As New FileStream(tempFile, FileMode.Create)
                            Using stamper As New iTextSharp.text.pdf.PdfStamper(reader, fs)
                                ' 不执行任何修改，PdfStamper 不初始化加密框架 → 输出无加密
                            End Using
                        End Using
                    End If
                End Using

                ' 保证临时文件完整后替换
                If String.IsNullOrEmpty(outputPath) Then
                    AtomicReplace(tempFile, pdfPath, True)
                Else
                    AtomicReplace(tempFile, outputPath, False)
                End If
                Return True
            Catch ex As Exception
                If File.Exists(tempFile) Then
                    Try : File.Delete(tempFile) : Catch : End Try
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' 设置 PDF 密码（加密）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径（文件夹时自动批量）</param>
        ''' <param name="userPassword">用户密码（可为空）</param>
        ''' <param name="ownerPassword">所有者密码（可为空）</param>
        ''' <param name="permissions">权限标志，-1 表示全部允许，0 表示全部禁止（默认 -1）</param>
        ''' <param name="outputPath">输出路径（仅单文件时有效）</param>
        ''' <param name="fileFilter">文件筛选（仅文件夹批量时有效）</param>
        ''' <returns>单文件：成功返回 True；批量：任一失败返回 False</returns>
        Public Function EncryptPdf(pdfPath As String, Optional userPassword As String = "",
                                   Optional ownerPassword As String = "",
                                   Optional permissions As Integer = -1,
                                   Optional outputPath As String = "",
                                   Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.EncryptPdf
            ' 文件夹 → 批量
            If Directory.Exists(pdfPath) Then
                Dim scanList As List(Of String) = ScanPdfFiles(pdfPath, fileFilter)
                If scanList.Count = 0 Then
                    Throw New ArgumentException($"指定目录未找到匹配 '{fileFilter}' 的文件: {pdfPath}")
                End If
                Dim anyFailed As Boolean = False
                For Each singlePath In scanList
                    Try
                        EncryptPdfCore(singlePath, userPassword, ownerPassword, permissions, "")
                    Catch
                        anyFailed = True
                    End Try
                Next
                Return Not anyFailed
            End If

            ' 单文件
            Return EncryptPdfCore(pdfPath, userPassword, ownerPassword, permissions, outputPath)
        End Function

        ''' <summary>
        ''' Re-saves one file with AES-256 encryption through PdfStamper.SetEncryption. At least one
        ''' password is required; an empty user password is passed as Nothing and an empty owner
        ''' password reuses the user password's bytes. The reader is closed in Finally on every
        ''' path.
        ''' </summary>
        Private Function EncryptPdfCore(pdfPath As String, userPassword As String, ownerPassword As String,
                                     permissions As Integer, outputPath As String) As Boolean
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)
            If String.IsNullOrEmpty(userPassword) AndAlso String.IsNullOrEmpty(ownerPassword) Then
                Throw New ArgumentException("userPassword 和 ownerPassword 不能同时为空")
            End If

            Dim tempFile As String = System.IO.Path.GetTempFileName()
            Dim reader As iTextSharp.text.pdf.PdfReader = Nothing

            Try
                ' 加密前：先读取，若已加密则改用空所有者密码重新打开
                Dim rOwner As iTextSharp.text.pdf.PdfReader = New iTextSharp.text.pdf.PdfReader(pdfPath)
                ' An already encrypted file is reopened with an empty byte array as password;
                ' rOwner is closed first so only one reader holds the file.
                If rOwner.IsEncrypted() Then
                    rOwner.Close()
                    reader = New iTextSharp.text.pdf.PdfReader(pdfPath, System.Array.Empty(Of Byte)())
                Else
                    reader = rOwner
                End If

                ' 写入临时文件后才替换，避免加密中途失败损坏原文件
                Using fs As New FileStream(tempFile, FileMode.Create)
                    ' permissions: -1 表示全部允许（3900 = 全部 ALLOW_* 标志之和）
                    Dim perm As Integer = permissions
                    ' -1 is replaced by 3900 before SetEncryption; every other value, 0 included,
                    ' is passed through as given.
                    If perm = -1 Then perm = 3900
                    Using stamper As New iTextSharp.text.pdf.PdfStamper(reader, fs)
                        stamper.SetEncryption(
                            If(String.IsNullOrEmpty(userPassword), Nothing, System.Text.Encoding.UTF8.GetBytes(userPassword)),
                            If(String.IsNullOrEmpty(ownerPassword), System.Text.Encoding.UTF8.GetBytes(userPassword), System.Text.Encoding.UTF8.GetBytes(ownerPassword)),
                            perm,
                            iTextSharp.text.pdf.PdfWriter.ENCRYPTION_AES_256)
                    End Using
                End Using

                ' 保证临时文件完整后替换
                If String.IsNullOrEmpty(outputPath) Then
                    AtomicReplace(tempFile, pdfPath, True)
                Else
                    AtomicReplace(tempFile, outputPath, False)
                End If
                Return True
            Catch ex As Exception
                If File.Exists(tempFile) Then
                    Try : File.Delete(tempFile) : Catch : End Try
                End If
                Throw
            Finally
                ' reader is either rOwner or the reopened reader, so this one Close releases
                ' whichever is in use, after success or failure alike.
                If reader IsNot Nothing Then
                    Try
                        reader.Close()
                    Catch
                        ' 静默处理
                    End Try
                End If
            End Try
        End Function

        ''' <summary>
        ''' 删除指定页码（生成不含这些页的新 PDF）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径（文件夹时自动批量）</param>
        ''' <param name="pageList">要删除的页码字符串</param>
        ''' <param name="outputPath">输出路径（仅单文件时有效）</param>
        ''' <param name="fileFilter">文件筛选（仅文件夹批量时有效）</param>
        ''' <returns>单文件：成功返回 True；批量：任一失败返回 False</returns>
        Public Function DeletePages(pdfPath As String, pageList As String, Optional outputPath As String = "",
                                     Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.DeletePages
            ' 文件夹 → 批量
            If Directory.Exists(pdfPath) Then
                ' Every matching file gets the same pageList; a file whose pages would all be
                ' deleted throws in the core and only sets anyFailed.
                Dim scanList As List(Of String) = ScanPdfFiles(pdfPath, fileFilter)
                If scanList.Count = 0 Then
                    Throw New ArgumentException($"指定目录未找到匹配 '{fileFilter}' 的文件: {pdfPath}")
                End If
                Dim anyFailed As Boolean = False
                For Each singlePath In scanList
                    Try
                        DeletePagesCore(singlePath, pageList, "")
                    Catch
                        anyFailed = True
                    End Try
                Next
                Return Not anyFailed
            End If

            ' 单文件
            Return DeletePagesCore(pdfPath, pageList, outputPath)
        End Function

        ''' <summary>
        ''' Removes pages from one file by turning the deletion list into the complementary keep
        ''' list and extracting those pages with ExtractPages. Example: a 5-page file with pageList
        ''' "2,4" gives keepPageList "1,3,5". An empty pageList selects every page for deletion and
        ''' so always ends in the no-pages-left error.
        ''' </summary>
        Private Function DeletePagesCore(pdfPath As String, pageList As String, outputPath As String) As Boolean
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)

            Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                Dim totalPages As Integer = reader.NumberOfPages
                ' Deletion numbers past the last page are ignored because the parser clamps to
                ' totalPages; a string with no page in range throws.
                Dim deletePages As List(Of Integer) = ParsePageListInternal(pageList, totalPages)

                ' 保留页 = 全部页 - 要删页
                Dim keepPages As New List(Of Integer)
                Dim deleteSet As New HashSet(Of Integer)(deletePages)
                For i As Integer = 1 To totalPages
                    If Not deleteSet.Contains(i) Then keepPages.Add(i)
                Next
                If keepPages.Count = 0 Then Throw New ArgumentException("删除后没有剩余页面", NameOf(pageList))

                ' 复用 ExtractPages 逻辑，但输出到原始路径或指定路径
                Dim keepPageList As String = String.Join(",", keepPages)
                If String.IsNullOrEmpty(outputPath) Then
                    ' 覆盖源文件：输出到临时，然后原子替换
                    Dim tempPath As String = System.IO.Path.GetTempFileName()
                    ' ExtractPages gets the temp file's own folder and name, so it writes the kept
                    ' pages over that empty temp file, which AtomicReplace then moves onto the
                    ' source.
                    ExtractPages(pdfPath, tempPath, keepPageList, System.IO.Path.GetDirectoryName(tempPath))
                    AtomicReplace(tempPath, pdfPath, True)
                Else
                    ' outputPath supplies both folder and name here; a bare name such as "out.pdf"
                    ' has no folder, so ExtractPages writes it next to the source.
                    ExtractPages(pdfPath, outputPath, keepPageList, System.IO.Path.GetDirectoryName(outputPath))
                End If
                Return True
            End Using
        End Function

        ''' <summary>
        ''' 添加页码（页眉/页脚的页码叠加）
        ''' </summary>
        ''' <param name="pdfPath">PDF 文件路径（文件夹时自动批量）</param>
        ''' <param name="options">页码选项 DictionaryCOM，键：Position(String="center"/"left"/"right"/"leftbottom"/"rightbottom"/"centerbottom"),
        ''' FontSize(Single=10), Color(Integer=黑色), FontName(String="HELVETICA"),
        ''' Format(String="{page}/{total}"), MarginX(Single=36), MarginY(Single=36),
        ''' StartPage(Integer=1), PageRange(String 空=全部), SkipFirst(Boolean=false),
        ''' OutputPath(String, 仅单文件时有效，优先于 outputPath 参数）</param>
        ''' <param name="outputPath">输出路径（仅单文件时有效，为空则使用 options.OutputPath 或覆盖原文件）</param>
        ''' <param name="fileFilter">文件筛选（仅文件夹批量时有效）</param>
        ''' <returns>单文件：成功返回 True；批量：任一失败返回 False</returns>
        Public Function AddPageNumbers(pdfPath As String, Optional options As Object = Nothing,
                                         Optional outputPath As String = "",
                                         Optional fileFilter As String = "*.pdf") As Boolean Implements IPdfHelper.AddPageNumbers
            ' 文件夹 → 批量
            If Directory.Exists(pdfPath) Then
                Dim scanList As List(Of String) = ScanPdfFiles(pdfPath, fileFilter)
                If scanList.Count = 0 Then
                    Throw New ArgumentException($"指定目录未找到匹配 '{fileFilter}' 的文件: {pdfPath}")
                End If

                ' 批量模式与单文件模式互斥：清除 OutputPath
                Dim batchOpts As Object = options
                ' Same OutputPath filtering as the watermark methods; each file is also called
                ' with an empty outputPath, so in folder mode the sources are overwritten.
                Dim optTemp As DictionaryCOM.DictionaryCOM = TryCast(options, DictionaryCOM.DictionaryCOM)
                If optTemp IsNot Nothing AndAlso optTemp.Exists("OutputPath") Then
                    Dim filteredOpts As New DictionaryCOM.DictionaryCOM()
                    Dim listOpt As ListCOM.ListCOM = optTemp.KeysAsList()
                    For i As Integer = 0 To listOpt.Count - 1
                        Dim key As String = CStr(listOpt(i))
                        If key <> "OutputPath" Then
                            filteredOpts.Add(key, optTemp(key), False)
                        End If
                    Next
                    batchOpts = filteredOpts
                End If

                Dim anyFailed As Boolean = False
                For Each singlePath In scanList
                    Try
                        AddPageNumbersCore(singlePath, batchOpts, "")
                    Catch
                        anyFailed = True
                    End Try
                Next
                Return Not anyFailed
            End If

            ' 单文件
            Return AddPageNumbersCore(pdfPath, options, outputPath)
        End Function

        ''' <summary>
        ''' Stamps a formatted page number on the selected pages of one file at one of six
        ''' positions, using GetOpt defaults. An OutputPath option, when set, takes precedence over
        ''' the outputPath argument, and with neither the source is overwritten.
        ''' </summary>
        Private Function AddPageNumbersCore(pdfPath As String, options As Object, outputPath As String) As Boolean
            Dim opt As DictionaryCOM.DictionaryCOM = TryCast(options, DictionaryCOM.DictionaryCOM)
            If Not File.Exists(pdfPath) Then Throw New FileNotFoundException("PDF 不存在", pdfPath)

            Dim GetOpt As Func(Of String, Object, Object) =
                Function(key As String, defaultVal As Object) As Object
                    Return If(opt IsNot Nothing AndAlso opt.Exists(key), opt(key), defaultVal)
                End Function

            Dim position As String = CStr(GetOpt("Position", "center")).ToLowerInvariant()
            Dim fontSize As Single = CSng(GetOpt("FontSize", 10.0F))
            ' &HFF000000 is negative, so ConvertColor masks it to 0 and then sets alpha to 255,
            ' giving opaque black.
            Dim color As Integer = CInt(GetOpt("Color", &HFF000000))
            Dim fontName As String = CStr(GetOpt("FontName", "HELVETICA"))
            Dim format As String = CStr(GetOpt("Format", "{page}/{total}"))
            Dim marginX As Single = CSng(GetOpt("MarginX", 36.0F))
            Dim marginY As Single = CSng(GetOpt("MarginY", 36.0F))
            ' StartPage shifts the printed number only: with StartPage 5, page 1 shows 5 and page
            ' 3 shows 7, while {total} stays the real count, so a 10-page file prints 5/10 on page
            ' 1.
            Dim startPage As Integer = CInt(GetOpt("StartPage", 1))
            Dim pageRange As String = CStr(GetOpt("PageRange", ""))
            Dim skipFirst As Boolean = CBool(GetOpt("SkipFirst", False))
            Dim optOutputPath As String = CStr(GetOpt("OutputPath", ""))

            Dim targetPath As String = If(Not String.IsNullOrEmpty(optOutputPath), optOutputPath, outputPath)
            Dim outputTarget As String = If(String.IsNullOrEmpty(targetPath), pdfPath, targetPath)

            ' 加载 BaseFont
            Dim baseFont As iTextSharp.text.pdf.BaseFont
            ' Same rule as the text watermark: only an existing font file is embedded, and any
            ' other FontName, the default included, uses Helvetica with Cp1252.
            If File.Exists(fontName) Then
                baseFont = iTextSharp.text.pdf.BaseFont.CreateFont(fontName, "Identity-H", True)
            Else
                baseFont = iTextSharp.text.pdf.BaseFont.CreateFont("Helvetica", "Cp1252", False)
            End If

            Dim tempFile As String = System.IO.Path.GetTempFileName()
            Try
                Using reader As New iTextSharp.text.pdf.PdfReader(pdfPath)
                    Dim totalPages As Integer = reader.NumberOfPages

                    ' 计算目标页码列表
                    Dim targetPages As List(Of Integer)
                    If String.IsNullOrWhiteSpace(pageRange) Then
                        ' An empty PageRange selects all pages directly, without going through the
                        ' parser, so a file with no pages simply gets no numbers.
                        targetPages = If((totalPages > 0),
                                    New List(Of Integer)(Enumerable.Range(1, totalPages)),
                                     New List(Of Integer)())
                    Else
                        ' A PageRange with no page in range makes the parser throw, failing the
                        ' whole call.
                        targetPages = ParsePageListInternal(pageRange, totalPages)
                    End If
                    ' SkipFirst removes page 1 after the range is built, so "1-3" leaves 2 and 3;
                    ' the remaining pages keep their own numbers rather than being renumbered.
                    If skipFirst Then targetPages.Remove(1)

                    Using fs As New FileStream(tempFile, FileMode.Create)
                        Using stamper As New iTextSharp.text.pdf.PdfStamper(reader, fs)
                            For Each pageNum In targetPages
                                If pageNum < 1 OrElse pageNum > totalPages Then Continue For
                                Dim pageSize As iTextSharp.text.Rectangle = reader.GetPageSize(pageNum)
                                Dim cb As iTextSharp.text.pdf.PdfContentByte = stamper.GetOverContent(pageNum)

                                ' 输出页码 = startPage + 实际页码 - 1
                                Dim actualPageNum As Integer = startPage + pageNum - 1
                                ' 替换 format 中的 {page} 和 {total} 占位符
                                Dim text As String = format.Replace("{page}", actualPageNum.ToString()) _
                                                           .Replace("{total}", totalPages.ToString())

                                ' 计算文本宽度（用于右对齐/水平居中）
                                Dim textWidth As Single = baseFont.GetWidthPoint(text, fontSize)

                                ' 计算坐标
                                Dim x As Single
                                Dim y As Single
                                ' Positions without bottom sit at pageSize.Height minus marginY,
                                ' the others marginY above the bottom. Example on a 595 by 842
                                ' page, margins 36, text 20 wide: right gives x 539 and y 806,
                                ' centerbottom gives x 287.5 and y 36. Unknown values fall back to
                                ' top centre.
                                Select Case position
                                    Case "left"
                                        x = marginX
                                        y = pageSize.Height - marginY
                                    Case "right"
                                        x = pageSize.Width - marginX - textWidth
                                        y = pageSize.Height - marginY
                                    Case "leftbottom"
                                        x = marginX
                                        y = marginY
                                    Case "rightbottom"
                                        x = pageSize.Width - marginX - textWidth
                                        y = marginY
                                    Case "centerbottom"
                                        x = (pageSize.Width - textWidth) / 2
                                        y = marginY
                                    Case Else  ' "center"
                                        x = (pageSize.Width - textWidth) / 2
                                        y = pageSize.Height - marginY
                                End Select

                                ' 绘制页码（ShowTextAligned 每次调用使用绝对坐标，避免坐标累加）
                                cb.SaveState()
                                cb.SetColorFill(ConvertColor(color))
                                cb.SetFontAndSize(baseFont, fontSize)
                                cb.BeginText()
                                ' Alignment 0 draws the text starting at x, which is why the right
                                ' and centre positions subtract the text width themselves.
                                cb.ShowTextAligned(0, text, x, y, 0.0F)
                                cb.EndText()
                                cb.RestoreState()
                            Next
                        End Using
                    End Using
                End Using

                ' The destination is outputTarget, which is the source unless an output path was
                ' supplied by option or argument.
                AtomicReplace(tempFile, outputTarget, True)
                Return True
            Catch ex As Exception
                If File.Exists(tempFile) Then
                    Try : File.Delete(tempFile) : Catch : End Try
                End If
                Throw
            End Try
        End Function

        ' ==================================================================================
        ' 辅助方法
        ' ==================================================================================

        ''' <summary>解析页码列表为整数列表（内部版，含全部页回退）</summary>
        Private Function ParsePageListInternal(pageList As String, totalPages As Integer) As List(Of Integer)
            ' Unlike ParsePageListCore, an empty string with totalPages of 0 or less returns an
            ' empty list instead of throwing; non-empty strings go through ParsePageList and keep
            ' all of its errors.
            Dim result As New List(Of Integer)
            If String.IsNullOrWhiteSpace(pageList) Then
                ' 空 → 全部页
                For i As Integer = 1 To totalPages
                    result.Add(i)
                Next
                Return result
            End If
            Dim lc As ListCOM.ListCOM = ParsePageList(pageList, totalPages)
            For Each item In lc
                ' Items come back as Objects and are converted with CInt, giving the same
                ' ascending, duplicate-free page numbers.
                result.Add(CInt(item))
            Next
            Return result
        End Function

        ''' <summary>将 ARGB 整数颜色转为 iTextSharp BaseColor</summary>
        Private Function ConvertColor(argbValue As Integer) As iTextSharp.text.BaseColor
            ' 处理有符号整数（&HFF000000 之类的值为负数）
            Dim rawVal As Integer = argbValue
            ' 负数时仅保留 RGB 部分
            If rawVal < 0 Then
                ' Negative inputs are every value whose top byte is 80 hex or more, so their alpha
                ' is discarded here. Example: &H80FF0000 becomes &HFF0000, red with alpha 0, which
                ' the check below turns into 255.
                rawVal = rawVal And &HFFFFFF
            End If
            Dim a As Byte = CByte((rawVal >> 24) And &HFF)
            Dim r As Byte = CByte((rawVal >> 16) And &HFF)
            Dim g As Byte = CByte((rawVal >> 8) And &HFF)
            Dim b As Byte = CByte(rawVal And &HFF)

            ' 如果透明度为 0（纯 RGB 值如 &HFF0000），视为不透明
            If a = 0 AndAlso rawVal <= &HFFFFFF Then
                ' A positive value with a top byte from 01 to 7F keeps that alpha, so &H60FF0000
                ' gives red with alpha 96; any value left with alpha 0 becomes fully opaque.
                a = 255
            End If
            Return New iTextSharp.text.BaseColor(CInt(r), CInt(g), CInt(b), CInt(a))
        End Function

        ''' <summary>解析页码选项（支持 "all"/"odd"/"even"/整数/集合），判断页码是否需处理</summary>
        Private Function ShouldProcessPage(pageNum As Integer, totalPages As Integer, pageOption As Object) As Boolean
            ' Nothing and "all" in any letter case select every page; the checks below also
            ' lower-case the string, so "ODD" works as well.
            If pageOption Is Nothing OrElse (TypeOf pageOption Is String AndAlso CStr(pageOption).ToLower() = "all") Then
                Return True
            End If

            If TypeOf pageOption Is String Then
                Dim opt As String = CStr(pageOption).ToLower()
                If opt = "odd" Then Return pageNum Mod 2 = 1
                If opt = "even" Then Return pageNum Mod 2 = 0
                Dim intVal As Integer
                ' A numeric string selects exactly one page; other strings such as "1-3" are not
                ' read as ranges and fall through to ConvertToIntList, which yields no pages for a
                ' string, so nothing is drawn.
                If Integer.TryParse(opt, intVal) Then Return pageNum = intVal
            End If

            ' 集合类型：逐项检查
            Dim pageList As List(Of Integer) = ConvertToIntList(pageOption)
            ' A plain membership test, so a collection holding 1 and 3 selects exactly pages 1 and
            ' 3, and numbers past the last page never match.
            Return pageList.Contains(pageNum)
        End Function

        ''' <summary>将任意集合转为整数列表（支持 ListCOM、List(Of Integer)、数组等）</summary>
        Private Function ConvertToIntList(collection As Object) As List(Of Integer)
            Dim result As New List(Of Integer)
            ' 带 Count / Item 属性的集合
            Try
                ' Count and Item are looked up by reflection, so any collection type exposing them
                ' works, reading indexes 0 to Count - 1 and converting each item with CInt; a
                ' reflection or conversion failure is swallowed and the array check below is
                ' tried.
                Dim countProp As System.Reflection.PropertyInfo = collection.GetType().GetProperty("Count")
                If countProp IsNot Nothing Then
                    Dim c As Integer = CInt(countProp.GetValue(collection))
                    Dim itemProp As System.Reflection.PropertyInfo = collection.GetType().GetProperty("Item")
                    For i As Integer = 0 To c - 1
                        result.Add(CInt(itemProp.GetValue(collection, New Object() {i})))
                    Next
                    Return result
                End If
            Catch
            End Try

            ' 对象数组
            Dim arr = TryCast(collection, Object())
            ' Arrays reach this branch because Array exposes Count only through an explicit
            ' interface, so GetProperty finds no Count for them; only Object() arrays are
            ' recognised here.
            If arr IsNot Nothing Then
                For Each item In arr
                    result.Add(CInt(item))
                Next
                Return result
            End If

            ' Anything else yields an empty list, so the page option then matches no page.
            Return result
        End Function

        ''' <summary>原子替换：先删除目标文件，再移动临时文件到目标路径</summary>
        Private Sub AtomicReplace(tempPath As String, targetPath As String, backupOriginal As Boolean)
            ' File.Move does not overwrite, so an existing target is deleted first; the move works
            ' across volumes, such as from the temp folder to another drive, and throws if the
            ' target's folder does not exist.
            If File.Exists(targetPath) Then
                File.Delete(targetPath)
            End If
            File.Move(tempPath, targetPath)
        End Sub

    End Class
End Namespace
