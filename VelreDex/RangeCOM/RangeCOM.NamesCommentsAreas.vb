' Adds workbook-level naming, cell comments and multi-area access to the range wrapper. Each
' method first makes sure a live range exists through EnsureRange, then works inside a Try.
' Intermediate COM objects are released with ReleaseComObjectInternal as soon as they are no
' longer needed. On failure, query methods return a neutral value (False, "", 0 or an empty
' wrapper), while action methods return Me so calls can still be chained.
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports System.Web
Imports WebSocket4Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.WinForms
Imports MySql.Data.MySqlClient
Imports System.Security.AccessControl
Imports System.Management
Imports System.IO.Compression
Namespace RangeCOM
Partial Public Class RangeCOM
    Implements IRangeCOM

    ''' <summary>
    ''' Climbs two Parent levels from the range to reach a Names collection, then defines the name
    ''' with a formula of "=" plus the address from GetAddressLocal. A null or empty name, or any
    ''' missing parent, leaves everything unchanged and returns Me.
    ''' </summary>
    Public Function SetName(name As String) As RangeCOM Implements IRangeCOM.SetName
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
        If String.IsNullOrEmpty(name) Then Return Me

        Try
            Dim workbook = _range.Parent
            If workbook Is Nothing Then
                Return Me
            End If
            Dim app = workbook.Parent
            ' The parent is released only after its own Parent has been read, because that read
            ' needs the parent object.
            ReleaseComObjectInternal(workbook)
            If app Is Nothing Then
                Return Me
            End If
            Dim names = app.Names
            ReleaseComObjectInternal(app)
            If names Is Nothing Then
                Return Me
            End If

            Dim addr = GetAddressLocal(True, True, 1, True)
            Dim refersTo = "=" & addr
            ' Names.Item raises an error when no such name exists, so the empty Catch treats a
            ' lookup failure as nothing to replace.
            Try
                Dim old = names.Item(name)
                If old IsNot Nothing Then
                    old.Delete()
                    ReleaseComObjectInternal(old)
                End If
            Catch
                ' ignore
            End Try

            names.Add(name, refersTo)
            ReleaseComObjectInternal(names)

        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetName] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' Returns True only when the Comment property yields an object; any COM error is read as no
    ''' comment.
    ''' </summary>
    Public Function HasComment() As Boolean Implements IRangeCOM.HasComment
        If _range Is Nothing AndAlso Not EnsureRange() Then Return False

        Try
            Dim comment = _range.Comment
            If comment Is Nothing Then
                Return False
            End If
            ReleaseComObjectInternal(comment)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function GetCommentText() As String Implements IRangeCOM.GetCommentText
        If _range Is Nothing AndAlso Not EnsureRange() Then Return ""

        Try
            Dim comment = _range.Comment
            If comment Is Nothing Then
                Return ""
            End If
            Dim text = comment.Text()
            ReleaseComObjectInternal(comment)
            ' A null text becomes "", so a missing comment and an empty one look the same to
            ' callers.
            If text Is Nothing Then
                Return ""
            End If
            Return CStr(text)
        Catch
            Return ""
        End Try
    End Function

    Public Function AddComment(text As String) As RangeCOM Implements IRangeCOM.AddComment
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me

        Try
            ' Any existing comment is deleted first, so the range is left with only the new text.
            Dim old = _range.Comment
            If old IsNot Nothing Then
                old.Delete()
                ReleaseComObjectInternal(old)
            End If
            _range.AddComment(text)
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.AddComment] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function ClearComments() As RangeCOM Implements IRangeCOM.ClearComments
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Me

        Try
            _range.ClearComments()
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.ClearComments] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' A single contiguous block gives 1; a missing Areas object or an error gives 0.
    ''' </summary>
    Public Function GetAreaCount() As Integer Implements IRangeCOM.GetAreaCount
        If _range Is Nothing AndAlso Not EnsureRange() Then Return 0

        Try
            Dim areas = _range.Areas
            If areas Is Nothing Then
                Return 0
            End If

            Dim count = Convert.ToInt32(areas.Count)
            ReleaseComObjectInternal(areas)
            Return count
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The index is 1-based, like Areas.Item. An index below 1, an out-of-range index or any
    ''' failure returns a RangeCOM wrapping Nothing instead of throwing, so GetArea(0) yields an
    ''' empty wrapper.
    ''' </summary>
    Public Function GetArea(index As Integer) As RangeCOM Implements IRangeCOM.GetArea
        If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)
        If index < 1 Then Return New RangeCOM(Nothing)

        Try
            Dim areas = _range.Areas
            If areas Is Nothing Then
                Return New RangeCOM(Nothing)
            End If

            Dim areaObj = areas.Item(index)
            ' Only the Areas collection is released here; the area object itself passes to the new
            ' wrapper.
            ReleaseComObjectInternal(areas)
            Return New RangeCOM(areaObj)
        Catch
            Return New RangeCOM(Nothing)
        End Try
    End Function

End Class
End Namespace
