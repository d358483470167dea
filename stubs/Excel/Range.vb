' Stand-in for Excel's Range, Comment and Interior (Microsoft.Office.Interop.Excel), on the
' in-memory cells of a Worksheet.
Option Compare Text

Public Class Range
    Implements IEnumerable
    Private ReadOnly Sheet As Worksheet, R1, C1, R2, C2 As Long
    Private ReadOnly CountBy As String

    Friend Sub New(sheet As Worksheet, r1 As Long, c1 As Long, r2 As Long, c2 As Long, Optional countBy As String = "")
        Me.Sheet = sheet : Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2 : Me.CountBy = countBy
    End Sub

    Public ReadOnly Property Parent As Worksheet
        Get
            Return Sheet
        End Get
    End Property

    Public ReadOnly Property Row As Long
        Get
            Return R1
        End Get
    End Property

    Public ReadOnly Property Column As Long
        Get
            Return C1
        End Get
    End Property

    ''' <summary>"$A$1", "$A$2:$D$100", or "$A:$C" for whole columns.</summary>
    Public ReadOnly Property Address As String
        Get
            If R1 = 1 AndAlso R2 = Worksheet.MaxRows Then Return "$" & Worksheet.ColumnLetters(C1) & ":$" & Worksheet.ColumnLetters(C2)
            Dim first = "$" & Worksheet.ColumnLetters(C1) & "$" & R1
            If R1 = R2 AndAlso C1 = C2 Then Return first
            Return first & ":$" & Worksheet.ColumnLetters(C2) & "$" & R2
        End Get
    End Property

    ''' <summary>One cell: its value. Several: a 1-based two-dimensional array. Setting fills every cell.</summary>
    Public Property Value As Object
        Get
            If R1 = R2 AndAlso C1 = C2 Then Return TopLeft().Value
            Dim values = Array.CreateInstance(GetType(Object), {CInt(R2 - R1 + 1), CInt(C2 - C1 + 1)}, {1, 1})
            For r = R1 To R2
                For c = C1 To C2
                    values.SetValue(Sheet.Cell(r, c).Value, CInt(r - R1 + 1), CInt(c - C1 + 1))
                Next
            Next
            Return values
        End Get
        Set(value As Object)
            For Each cell As Range In Me
                cell.TopLeft().Value = value
            Next
        End Set
    End Property

    ''' <summary>Without arguments the range's cells; Cells(row, column) counts from the range's top left cell, the column as a number or letters.</summary>
    Public ReadOnly Property Cells(Optional RowIndex As Object = Nothing, Optional ColumnIndex As Object = Nothing) As Range
        Get
            If RowIndex Is Nothing Then Return Me
            Dim r = R1 + CLng(RowIndex) - 1, c = C1 + Worksheet.ColumnNumber(ColumnIndex) - 1
            Return New Range(Sheet, r, c, r, c)
        End Get
    End Property

    Public ReadOnly Property Rows As Range
        Get
            Return New Range(Sheet, R1, C1, R2, C2, "rows")
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            Return New Range(Sheet, R1, C1, R2, C2, "columns")
        End Get
    End Property

    Public ReadOnly Property Count As Long
        Get
            If CountBy = "rows" Then Return R2 - R1 + 1
            If CountBy = "columns" Then Return C2 - C1 + 1
            Return (R2 - R1 + 1) * (C2 - C1 + 1)
        End Get
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(Sheet, 1, C1, Worksheet.MaxRows, C2)
        End Get
    End Property

    ''' <summary>End(xlUp): from this cell up to the edge of its block of filled cells, or to the next filled cell above.</summary>
    Public ReadOnly Property [End](Direction As Integer) As Range
        Get
            If Direction <> 3 Then Throw New NotSupportedException("Only End(xlUp) is stood in for.")
            Dim r = R1
            If r > 1 AndAlso Not Sheet.IsEmptyCell(r, C1) AndAlso Not Sheet.IsEmptyCell(r - 1, C1) Then
                Do While r > 1 AndAlso Not Sheet.IsEmptyCell(r - 1, C1) : r -= 1 : Loop
            ElseIf r > 1 Then
                Do : r -= 1 : Loop While r > 1 AndAlso Sheet.IsEmptyCell(r, C1)
            End If
            Return New Range(Sheet, r, C1, r, C1)
        End Get
    End Property

    ''' <summary>The comment of the top left cell, Nothing when it has none.</summary>
    Public ReadOnly Property Comment As Comment
        Get
            Return TopLeft().Comment
        End Get
    End Property

    ''' <summary>A comment on the top left cell; its author is Application.UserName.</summary>
    Public Function AddComment(Optional Text As Object = Nothing) As Comment
        TopLeft().Comment = New Comment With {.Author = Sheet.Parent.App.UserName, .Content = CStr(Text)}
        Return Comment
    End Function

    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Me)
        End Get
    End Property

    ''' <summary>The height of the first row; setting sets every row of the range. A hidden row has height 0.</summary>
    Public Property RowHeight As Object
        Get
            Return If(Sheet.RowHeights.ContainsKey(R1), Sheet.RowHeights(R1), 14.25)
        End Get
        Set(value As Object)
            For r = R1 To R2 : Sheet.RowHeights(r) = CDbl(value) : Next
        End Set
    End Property

    ''' <summary>The width of the first column; setting sets every column of the range. A hidden column has width 0.</summary>
    Public Property ColumnWidth As Object
        Get
            Return If(Sheet.ColumnWidths.ContainsKey(C1), Sheet.ColumnWidths(C1), 8.38)
        End Get
        Set(value As Object)
            For c = C1 To C2 : Sheet.ColumnWidths(c) = CDbl(value) : Next
        End Set
    End Property

    ''' <summary>The cells, row by row, each as a one-cell Range.</summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return (From r In Enumerable.Range(0, CInt(R2 - R1 + 1)), c In Enumerable.Range(0, CInt(C2 - C1 + 1))
                Select New Range(Sheet, R1 + r, C1 + c, R1 + r, C1 + c)).GetEnumerator()
    End Function

    Friend Function TopLeft() As Cell
        Return Sheet.Cell(R1, C1)
    End Function
End Class

Public Class Comment
    Public Property Author As String
    Friend Content As String

    Public Function Text() As String
        Return Content
    End Function
End Class

Public Class Interior
    Private ReadOnly Cells As Range

    Friend Sub New(cells As Range)
        Me.Cells = cells
    End Sub

    ''' <summary>The fill of the top left cell (16777215, white, when none is set); setting fills every cell.</summary>
    Public Property Color As Object
        Get
            Return Cells.TopLeft().Color
        End Get
        Set(value As Object)
            For Each cell As Range In Cells
                cell.TopLeft().Color = value
            Next
        End Set
    End Property
End Class
