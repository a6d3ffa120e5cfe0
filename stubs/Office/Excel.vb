' Stand-in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel), which can't be had
' here. It is not Excel: an in-memory workbook with the members that MarketValues calls, and no others.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlVAlign
        xlVAlignCenter = -4108
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum XlBorderWeight
        xlThin = 2
    End Enum

    ''' <summary>
    ''' Excel as it starts: one workbook with one empty sheet and its first cell active. ActiveCell and
    ''' Selection are set by whoever stands for the user: the host or a test.
    ''' </summary>
    Public Class Application
        Public ReadOnly Property ActiveWorkbook As New Workbook()
        Public Property ActiveCell As Range
        Public Property Selection As Object

        Public Sub New()
            ActiveCell = ActiveSheet.Cells(1, 1)
            Selection = ActiveCell
        End Sub

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWorkbook.ActiveSheet
            End Get
        End Property
    End Class

    Public Class Workbook
        Public ReadOnly Property Worksheets As Sheets
        Public Property ActiveSheet As Worksheet

        Public Sub New()
            Worksheets = New Sheets(Me)
            Worksheets.Add()
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly book As Workbook
        Private ReadOnly items As New List(Of Worksheet)

        Friend Sub New(book As Workbook)
            Me.book = book
        End Sub

        ''' <summary>
        ''' As in Excel, the new sheet goes before the active one and becomes the active sheet.
        ''' </summary>
        Public Function Add() As Worksheet
            Dim sheet As New Worksheet()
            items.Insert(Math.Max(0, items.IndexOf(book.ActiveSheet)), sheet)
            book.ActiveSheet = sheet
            Return sheet
        End Function

        ''' <summary>
        ''' The sheet at a 1-based position, as Worksheets(1) in Excel.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As Worksheet
            Get
                Return items(index - 1)
            End Get
        End Property
    End Class

    Public Class Worksheet
        Friend Const LastRow As Integer = 1048576
        Friend Const LastColumn As Integer = 16384
        Friend ReadOnly Values As New Dictionary(Of (Integer, Integer), Object)
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Object)
        Friend ReadOnly HiddenColumns As New HashSet(Of Integer)

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, LastRow, LastColumn, "Cells")
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, LastRow, LastColumn, "Columns")
            End Get
        End Property

        Public ReadOnly Property Range(Cell1 As Object, Cell2 As Object) As Range
            Get
                Dim first As Range = Cell1, last As Range = Cell2
                Return New Range(Me, first.Top, first.Left, last.Bottom, last.Right, "Cells")
            End Get
        End Property

        ''' <summary>
        ''' The rectangle from the first to the last non-empty row and column; A1 on an empty sheet.
        ''' </summary>
        Public ReadOnly Property UsedRange As Range
            Get
                If Values.Count = 0 Then Return Cells(1, 1)
                Return New Range(Me, Values.Keys.Min(Function(k) k.Item1), Values.Keys.Min(Function(k) k.Item2),
                                 Values.Keys.Max(Function(k) k.Item1), Values.Keys.Max(Function(k) k.Item2), "Cells")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A rectangle of one sheet. Indexing counts cells, rows or columns from its top-left corner, as the
    ''' Cells, Rows and Columns of Excel's Range do.
    ''' </summary>
    Public Class Range
        Private ReadOnly sheet As Worksheet
        Friend ReadOnly Top, Left, Bottom, Right As Integer
        Private ReadOnly indexing As String

        Friend Sub New(sheet As Worksheet, top As Integer, left As Integer, bottom As Integer, right As Integer, indexing As String)
            Me.sheet = sheet
            Me.Top = top
            Me.Left = left
            Me.Bottom = bottom
            Me.Right = right
            Me.indexing = indexing
        End Sub

        ''' <summary>
        ''' Reading gives a Range; writing sets that cell's value, as Excel's default member does.
        ''' </summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Dim r As Integer = Top + CInt(RowIndex) - 1
                Select Case indexing
                    Case "Rows"
                        Return New Range(sheet, r, Left, r, Right, "Cells")
                    Case "Columns"
                        Dim c As Integer = Left + CInt(RowIndex) - 1
                        Return New Range(sheet, Top, c, Bottom, c, "Cells")
                    Case Else
                        Dim c As Integer = Left + CInt(ColumnIndex) - 1
                        Return New Range(sheet, r, c, r, c, "Cells")
                End Select
            End Get
            Set(value As Object)
                CType(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        ''' <summary>
        ''' The top-left cell's value; an empty cell reads as Nothing, and writing "" empties it.
        ''' </summary>
        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                sheet.Values.TryGetValue((Top, Left), v)
                Return v
            End Get
            Set(v As Object)
                If v Is Nothing OrElse TypeOf v Is String AndAlso CStr(v) = "" Then
                    sheet.Values.Remove((Top, Left))
                Else
                    sheet.Values((Top, Left)) = v
                End If
            End Set
        End Property

        Public Sub ClearContents()
            For Each key In sheet.Values.Keys.Where(Function(k) k.Item1 >= Top And k.Item1 <= Bottom And k.Item2 >= Left And k.Item2 <= Right).ToList()
                sheet.Values.Remove(key)
            Next
        End Sub

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(sheet, Top, Left, Bottom, Right, "Rows")
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(sheet, Top, Left, Bottom, Right, "Columns")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                If indexing = "Rows" Then Return Bottom - Top + 1
                If indexing = "Columns" Then Return Right - Left + 1
                Return (Bottom - Top + 1) * (Right - Left + 1)
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return Top
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return Left
            End Get
        End Property

        Public Property ColumnWidth As Object
            Get
                Dim w As Object = 8.43
                sheet.ColumnWidths.TryGetValue(Left, w)
                Return w
            End Get
            Set(value As Object)
                For c As Integer = Left To Right
                    sheet.ColumnWidths(c) = value
                Next
            End Set
        End Property

        ''' <summary>
        ''' Hides or shows the range's whole columns.
        ''' </summary>
        Public Property Hidden As Object
            Get
                Return sheet.HiddenColumns.Contains(Left)
            End Get
            Set(value As Object)
                For c As Integer = Left To Right
                    If CBool(value) Then sheet.HiddenColumns.Add(c) Else sheet.HiddenColumns.Remove(c)
                Next
            End Set
        End Property

        Public Property WrapText As Object
        Public Property VerticalAlignment As Object
        Public Property HorizontalAlignment As Object
        Public ReadOnly Property Interior As New Interior()
        Public ReadOnly Property Borders As New Borders()
    End Class

    Public Class Interior
        Public Property Color As Object
    End Class

    Public Class Borders
        Public Property LineStyle As Object
        Public Property Color As Object
        Public Property Weight As Object
    End Class

End Namespace
