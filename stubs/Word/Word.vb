' Stand-in for Word, a host program, and its interop library Microsoft.Office.Interop.Word, which
' can't be had here (README: stubs). A document keeps its text and tables in order; SaveAs writes them
' to a plain text file (table cells separated by tabs), so the report can be read.
Namespace Microsoft.Office.Interop.Word
    Public Enum WdParagraphAlignment
        wdAlignParagraphLeft = 0
        wdAlignParagraphCenter = 1
        wdAlignParagraphRight = 2
    End Enum
    Public Enum WdAutoFitBehavior
        wdAutoFitFixed = 0
        wdAutoFitContent = 1
        wdAutoFitWindow = 2
    End Enum

    Public Class ParagraphFormat
        Public Property Alignment As WdParagraphAlignment
    End Class

    Public Class Selection
        Public ReadOnly Property ParagraphFormat As New ParagraphFormat
        ''' <summary>
        ''' Does nothing here, unlike Word, where MoveDown moves the selection down by a line.
        ''' </summary>
        Public Sub MoveDown()
        End Sub
    End Class

    Public Class Application
        Public ReadOnly Property Selection As New Selection
        Public ReadOnly Property Documents As New Documents
        Public Property Visible As Boolean
        ''' <summary>
        ''' Does nothing here, unlike Word, where Quit closes the application.
        ''' </summary>
        Public Sub Quit(Optional ByRef SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Documents
        Inherits List(Of Document)
        Public Overloads Function Add() As Document
            Dim d As New Document
            MyBase.Add(d)
            Return d
        End Function
    End Class

    ''' <summary>A document: blocks of text (Range) and tables (Table), in order.</summary>
    Public Class Document
        Friend ReadOnly Blocks As New List(Of Object)
        Public ReadOnly Property Tables As New List(Of Table)
        ''' <summary>A new empty range at the end of the document.</summary>
        Public Function Range() As Range
            ' Each call appends a new empty range, unlike Word, where Document.Range() with no
            ' arguments spans the whole document.
            Dim r As New Range(Me)
            Blocks.Add(r)
            Return r
        End Function
        Public Function Text() As String
            Dim sb As New System.Text.StringBuilder
            For Each b In Blocks
                If TypeOf b Is Range Then sb.Append(CType(b, Range).Text) Else sb.Append(CType(b, Table).Text())
            Next
            Return sb.ToString().Replace(vbCr, vbCrLf).Replace(vbCrLf & vbLf, vbCrLf)
        End Function
        Public Sub SaveAs(ByVal FileName As String)
            ' Writes only the text of the blocks, unlike Word, whose SaveAs saves a Word document.
            System.IO.File.WriteAllText(FileName, Text())
        End Sub
        Public Sub Close(Optional ByRef SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Range
        Private ReadOnly mDoc As Document
        Friend Sub New(ByVal doc As Document)
            mDoc = doc
        End Sub
        Public Property Text As String = ""
        Public ReadOnly Property ParagraphFormat As New ParagraphFormat
        Public Sub InsertAfter(ByVal s As String)
            Text &= s
        End Sub
        Public ReadOnly Property InlineShapes As New InlineShapes(Me)
        Public Sub InsertParagraphAfter()
            Text &= vbCr
        End Sub
        ''' <summary>The range's text as a table: one row per paragraph, cells split at the separator.</summary>
        Public Function ConvertToTable(ByVal Separator As Object) As Table
            Dim t As New Table
            For Each line In Text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                t.RowList.Add(New Row(t, line.Split(CStr(Separator))))
            Next
            Text = ""
            If mDoc IsNot Nothing Then
                mDoc.Blocks.Insert(mDoc.Blocks.IndexOf(Me) + 1, t)
                mDoc.Tables.Add(t)
            End If
            Return t
        End Function
    End Class

    ''' <summary>The pictures of a range: each is kept as a line naming its file.</summary>
    Public Class InlineShapes
        Private ReadOnly mRange As Range
        Friend Sub New(ByVal r As Range)
            mRange = r
        End Sub
        Public Sub AddPicture(ByVal FileName As String, Optional ByVal LinkToFile As Object = Nothing, Optional ByVal SaveWithDocument As Object = Nothing)
            If Not System.IO.File.Exists(FileName) Then Throw New System.IO.FileNotFoundException("The picture was not found.", FileName)
            mRange.InsertAfter("[Picture: " & FileName & "]" & vbCr)
        End Sub
    End Class

    Public Class Cell
        Public ReadOnly Property Range As New Range(Nothing)
    End Class

    Public Class Row
        Public Property HeadingFormat As Boolean
        Friend ReadOnly Cells As New List(Of Cell)
        Friend Sub New(ByVal t As Table, ByVal values As IEnumerable(Of String))
            For Each v In values
                Dim c As New Cell
                c.Range.Text = v
                Cells.Add(c)
            Next
        End Sub
    End Class

    Public Class Rows
        Private ReadOnly mTable As Table
        Friend Sub New(ByVal t As Table)
            mTable = t
        End Sub
        ''' <summary>Row i, counted from 1.</summary>
        Public Function Item(ByVal i As Integer) As Row
            Return mTable.RowList(i - 1)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return mTable.RowList.Count
            End Get
        End Property
        ''' <summary>A new empty row above BeforeRow (at the end without it).</summary>
        Public Function Add(Optional ByVal BeforeRow As Object = Nothing) As Row
            Dim n As Integer = If(mTable.RowList.Count > 0, mTable.RowList(0).Cells.Count, 1)
            Dim r As New Row(mTable, Enumerable.Repeat("", n))
            Dim i As Integer = If(BeforeRow Is Nothing, mTable.RowList.Count, mTable.RowList.IndexOf(BeforeRow))
            mTable.RowList.Insert(i, r)
            Return r
        End Function
    End Class

    Public Class Column
        Public Sub [Select]()
        End Sub
    End Class

    Public Class Columns
        Public Function Item(ByVal i As Integer) As Column
            Return New Column
        End Function
    End Class

    Public Class Table
        Friend ReadOnly RowList As New List(Of Row)
        ''' <summary>
        ''' A new empty range tied to no rows, unlike Word, where Table.Range covers the whole
        ''' table.
        ''' </summary>
        Public ReadOnly Property Range As New Range(Nothing)
        Public ReadOnly Property Columns As New Columns
        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Me)
            End Get
        End Property
        ''' <summary>Cell (row, column), counted from 1.</summary>
        Public Function Cell(ByVal Row As Integer, ByVal Column As Integer) As Cell
            Return RowList(Row - 1).Cells(Column - 1)
        End Function
        ''' <summary>
        ''' The behavior is ignored here, while Word resizes the columns by it.
        ''' </summary>
        Public Sub AutoFitBehavior(ByVal Behavior As WdAutoFitBehavior)
        End Sub
        Friend Function Text() As String
            Return String.Join("", RowList.Select(Function(r) String.Join(vbTab, r.Cells.Select(Function(c) c.Range.Text)) & vbCr))
        End Function
    End Class
End Namespace
