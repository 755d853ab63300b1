Imports System.Runtime.InteropServices

Namespace PdfHelper
''' <summary>
''' Most methods end with an optional fileFilter defaulting to "*.pdf". Because it comes last,
''' positional VBA calls must supply every earlier optional argument to reach it.
''' </summary>
<ComVisible(True)>
<Guid("52C03106-C5DD-405F-B26E-454C33709BB9")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IPdfHelper

    ''' <summary>
    ''' MergePdfs takes the output path first, unlike the other methods, which start with the
    ''' source.
    ''' </summary>
    Function MergePdfs(outputPdfPath As String, inputPdfPaths As Object, Optional deleteSourceFiles As Boolean = False, Optional fileFilter As String = "*.pdf") As Boolean
    ''' <summary>
    ''' The caller supplies the page total here. ParsePageListFromPdf takes a PDF path instead,
    ''' keeping pageList as its first argument.
    ''' </summary>
    Function ParsePageList(pageList As String, totalPages As Integer) As Global.VelreDex.ListCOM.ListCOM
    Function ParsePageListFromPdf(pageList As String, pdfPath As String) As Global.VelreDex.ListCOM.ListCOM
    ''' <summary>
    ''' pageList defaults to an empty string in SplitPdf, ExtractPages, the batch variants and
    ''' RotatePages, whereas DeletePages requires it.
    ''' </summary>
    Function SplitPdf(sourcePdfPath As String, Optional outputFolder As String = "", Optional pageList As String = "", Optional baseFileName As String = "") As Global.VelreDex.ListCOM.ListCOM
    ''' <summary>
    ''' Returns a single String, whereas SplitPdf returns a ListCOM. outputPath is required here,
    ''' and outputFolder is an optional extra after pageList.
    ''' </summary>
    Function ExtractPages(sourcePdfPath As String, outputPath As String, Optional pageList As String = "", Optional outputFolder As String = "") As String
    ''' <summary>
    ''' SplitPdfBatch takes outputFolder before pageList, and ExtractPagesBatch takes pageList
    ''' first. Use named arguments when switching between them.
    ''' </summary>
    Function SplitPdfBatch(sourcePdfPaths As Object, Optional outputFolder As String = "", Optional pageList As String = "", Optional baseFileNamePrefix As String = "", Optional fileFilter As String = "*.pdf") As Global.VelreDex.DictionaryCOM.DictionaryCOM
    ''' <summary>
    ''' The batch variants differ in how they name output files: SplitPdfBatch takes a
    ''' baseFileNamePrefix, and this one takes a fileNameSuffix.
    ''' </summary>
    Function ExtractPagesBatch(sourcePdfPaths As Object, Optional pageList As String = "", Optional outputFolder As String = "", Optional fileNameSuffix As String = "", Optional fileFilter As String = "*.pdf") As Global.VelreDex.DictionaryCOM.DictionaryCOM
    ''' <summary>
    ''' ExtractText returns a ListCOM, and ExtractTextMap returns a DictionaryCOM for the same
    ''' single path. Neither has a fileFilter because each takes one file.
    ''' </summary>
    Function ExtractText(pdfPath As String) As Global.VelreDex.ListCOM.ListCOM
    Function ExtractTextMap(pdfPath As String) As Global.VelreDex.DictionaryCOM.DictionaryCOM
    ''' <summary>
    ''' Paths are declared As Object, so VBA can pass any Variant. The same holds for every other
    ''' Object-typed source list in this interface.
    ''' </summary>
    Function ExtractTextBatch(pdfPaths As Object, Optional fileFilter As String = "*.pdf") As Global.VelreDex.ListCOM.ListCOM
    Function ExtractTextMapBatch(pdfPaths As Object, Optional fileFilter As String = "*.pdf") As Global.VelreDex.DictionaryCOM.DictionaryCOM
    ''' <summary>
    ''' options is required here, while AddPdfWatermark and the batch form default it to Nothing.
    ''' </summary>
    Function AddTextWatermark(targetPdfPath As String, text As String, options As Object, Optional fileFilter As String = "*.pdf") As Boolean
    ''' <summary>
    ''' Read as ARGB, the default colour is &amp;H80FF0000: alpha 128, red 255, green 0, blue 0. x
    ''' and y both default to -1.0.
    ''' </summary>
    Function AddTextWatermarkSimple(targetPdfPath As String, text As String, Optional x As Single = -1.0F, Optional y As Single = -1.0F, Optional fontSize As Single = 48.0F, Optional colorArgb As Integer = -2130771968, Optional fileFilter As String = "*.pdf") As Boolean
    Function AddPdfWatermark(targetPdfPath As String, watermarkPdfPath As String, Optional options As Object = Nothing, Optional fileFilter As String = "*.pdf") As Boolean
    ''' <summary>
    ''' The single-file watermark returns a Boolean, while this batch form returns a ListCOM and
    ''' adds an optional outputFolder before fileFilter.
    ''' </summary>
    Function AddPdfWatermarkBatch(targetPdfPaths As Object, watermarkPdfPath As String, Optional options As Object = Nothing, Optional outputFolder As String = "", Optional fileFilter As String = "*.pdf") As Global.VelreDex.ListCOM.ListCOM
    Function PrintPdf(pdfPath As String, Optional printerName As String = "", Optional waitForExit As Boolean = False) As Boolean
    ''' <summary>
    ''' Has no printerName or fileFilter, only an optional acrobatPath, so its argument positions
    ''' differ from PrintPdf.
    ''' </summary>
    Function PrintPdfSilent(pdfPath As String, Optional acrobatPath As String = "") As Boolean
    Function GetMetadata(pdfPath As String) As Global.VelreDex.DictionaryCOM.DictionaryCOM
    Function SetMetadata(pdfPath As String, metadata As Object, Optional outputPath As String = "", Optional fileFilter As String = "*.pdf") As Boolean
    ''' <summary>
    ''' Returns an Integer count and takes no filter, so it works on exactly one path.
    ''' </summary>
    Function GetPageCount(pdfPath As String) As Integer
    ''' <summary>
    ''' degrees defaults to 0, so callers must pass a rotation explicitly.
    ''' </summary>
    Function RotatePages(pdfPath As String, Optional pageList As String = "", Optional degrees As Integer = 0, Optional outputPath As String = "", Optional fileFilter As String = "*.pdf") As Boolean
    Function IsEncrypted(pdfPath As String) As Boolean
    ''' <summary>
    ''' password, outputPath and fileFilter all default, so a positional call with only pdfPath is
    ''' valid.
    ''' </summary>
    Function DecryptPdf(pdfPath As String, Optional password As String = "", Optional outputPath As String = "", Optional fileFilter As String = "*.pdf") As Boolean
    ''' <summary>
    ''' As an Integer, the permissions default of -1 has every bit set, &amp;HFFFFFFFF. Both
    ''' passwords default to empty.
    ''' </summary>
    Function EncryptPdf(pdfPath As String, Optional userPassword As String = "", Optional ownerPassword As String = "", Optional permissions As Integer = -1, Optional outputPath As String = "", Optional fileFilter As String = "*.pdf") As Boolean
    Function DeletePages(pdfPath As String, pageList As String, Optional outputPath As String = "", Optional fileFilter As String = "*.pdf") As Boolean
    ''' <summary>
    ''' options is an optional Object, so VBA can pass any Variant or omit it entirely.
    ''' </summary>
    Function AddPageNumbers(pdfPath As String, Optional options As Object = Nothing, Optional outputPath As String = "", Optional fileFilter As String = "*.pdf") As Boolean

End Interface
End Namespace
