' Stand-in for Excel's Workbooks, Workbook, Sheets and Worksheet (Microsoft.Office.Interop.Excel):
' the cells are kept in memory.
Option Compare Text

Public Class Workbooks
    Private ReadOnly App As Application, List As New List(Of Workbook)

    Friend Sub New(app As Application)
        Me.App = app
    End Sub

    ''' <summary>A new workbook, "Book1", "Book2", ..., with one sheet, which becomes the active sheet.</summary>
    Public Function Add() As Workbook
        Dim book As New Workbook(App, "Book" & (List.Count + 1))
        List.Add(book)
        book.Sheets.Add()
        Return book
    End Function

    Default Public ReadOnly Property Item(Index As String) As Workbook
        Get
            ' An unknown name gives Nothing here, unlike Excel, which raises a subscript out of
            ' range error.
            Return List.Find(Function(book) book.Name = Index)
        End Get
    End Property
End Class

Public Class Workbook
    Friend ReadOnly App As Application
    Public Property Name As String
    Public ReadOnly Property Sheets As Sheets

    Friend Sub New(app As Application, name As String)
        Me.App = app : Me.Name = name
        Sheets = New Sheets(Me)
    End Sub
End Class

Public Class Sheets
    Private ReadOnly Book As Workbook, List As New List(Of Worksheet)

    Friend Sub New(book As Workbook)
        Me.Book = book
    End Sub

    ''' <summary>A new sheet "Sheet1", "Sheet2", ..., which becomes the active sheet.</summary>
    Public Function Add() As Worksheet
        Dim sheet As New Worksheet(Book, "Sheet" & (List.Count + 1))
        ' Appended last here; Excel's Sheets.Add without Before or After inserts before the active
        ' sheet.
        List.Add(sheet)
        sheet.Activate()
        Return sheet
    End Function

    Default Public ReadOnly Property Item(Index As Object) As Worksheet
        Get
            ' Even the string "1" is taken as a position here, while Excel looks a string up by
            ' name; an unknown name gives Nothing, not Excel's error.
            If IsNumeric(Index) Then Return List(CInt(Index) - 1)
            Return List.Find(Function(sheet) sheet.Name = CStr(Index))
        End Get
    End Property
End Class

Public Class Worksheet
    Friend Const MaxRows As Long = 1048576, MaxColumns As Long = 16384
    Friend ReadOnly Store As New Dictionary(Of Long, Cell)
    Friend ReadOnly RowHeights As New Dictionary(Of Long, Double), ColumnWidths As New Dictionary(Of Long, Double)
    Public ReadOnly Property Parent As Workbook
    Public Property Name As String

    Friend Sub New(book As Workbook, name As String)
        Parent = book : Me.Name = name
    End Sub

    Public Sub Activate()
        Parent.App.ActiveSheetValue = Me
    End Sub

    ''' <summary>An address on this sheet: "A1", "$A$2:$D$100", "$A$2:D100", or whole columns "$A:$C".</summary>
    Public ReadOnly Property Range(Cell1 As String) As Range
        Get
            Dim parts = Cell1.Replace("$", "").Split(":"c)
            Dim first = Text.RegularExpressions.Regex.Match(parts(0), "^([A-Z]+)(\d*)$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim last = Text.RegularExpressions.Regex.Match(parts(parts.Length - 1), "^([A-Z]+)(\d*)$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not first.Success OrElse Not last.Success Then Throw New ArgumentException("Not an address: " & Cell1)
            Return New Range(Me, If(first.Groups(2).Value = "", 1, CLng(first.Groups(2).Value)), ColumnNumber(first.Groups(1).Value),
                             If(last.Groups(2).Value = "", MaxRows, CLng(last.Groups(2).Value)), ColumnNumber(last.Groups(1).Value))
        End Get
    End Property

    Public ReadOnly Property Cells(Optional RowIndex As Object = Nothing, Optional ColumnIndex As Object = Nothing) As Range
        Get
            Return New Range(Me, 1, 1, MaxRows, MaxColumns).Cells(RowIndex, ColumnIndex)
        End Get
    End Property

    ''' <summary>The smallest range that holds every filled cell (A1 on an empty sheet).</summary>
    Public ReadOnly Property UsedRange As Range
        Get
            ' Only cells with a value count here; Excel's UsedRange also spans cells that are
            ' merely formatted.
            Dim filled = Store.Where(Function(pair) Not IsEmptyValue(pair.Value.Value)).Select(Function(pair) pair.Key).ToList()
            If filled.Count = 0 Then Return New Range(Me, 1, 1, 1, 1)
            Return New Range(Me, filled.Min(Function(k) k \ Key(1, 0)), filled.Min(Function(k) k Mod Key(1, 0)),
                             filled.Max(Function(k) k \ Key(1, 0)), filled.Max(Function(k) k Mod Key(1, 0)))
        End Get
    End Property

    Friend Shared Function Key(row As Long, column As Long) As Long
        Return row * (MaxColumns + 1) + column
    End Function

    Friend Function Cell(row As Long, column As Long) As Cell
        Dim found As Cell = Nothing
        If Not Store.TryGetValue(Key(row, column), found) Then
            found = New Cell
            Store(Key(row, column)) = found
        End If
        Return found
    End Function

    Friend Function IsEmptyCell(row As Long, column As Long) As Boolean
        Dim found As Cell = Nothing
        Return Not Store.TryGetValue(Key(row, column), found) OrElse IsEmptyValue(found.Value)
    End Function

    Private Shared Function IsEmptyValue(value As Object) As Boolean
        Return value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = ""
    End Function

    ''' <summary>A column given as a number or as letters such as "C" or "AA".</summary>
    Friend Shared Function ColumnNumber(column As Object) As Long
        If IsNumeric(column) Then Return CLng(column)
        Dim number As Long = 0
        For Each letter In CStr(column).ToUpper()
            number = number * 26 + AscW(letter) - AscW("A"c) + 1
        Next
        Return number
    End Function

    Friend Shared Function ColumnLetters(column As Long) As String
        Dim letters = ""
        Do While column > 0
            letters = ChrW(AscW("A"c) + CInt((column - 1) Mod 26)) & letters
            column = (column - 1) \ 26
        Loop
        Return letters
    End Function
End Class

Friend Class Cell
    Public Value As Object, Comment As Comment, Color As Object = 16777215.0
End Class
