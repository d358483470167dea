' Stand-in for Excel's Application object and its worksheet functions (Microsoft.Office.Interop.Excel),
' working on in-memory workbooks. No Excel runs here.
Option Compare Text

Public Class Application
    Friend Shared Running As Application
    Friend ActiveSheetValue As Worksheet

    Public ReadOnly Property Workbooks As Workbooks
    Public ReadOnly Property WorksheetFunction As New WorksheetFunction
    Public Property UserName As String = Environment.UserName
    Public ReadOnly Property Version As String = "16.0"

    ''' <summary>Excel starts: it is then the running instance that GetObject(, "Excel.Application") finds.</summary>
    Public Sub New()
        Workbooks = New Workbooks(Me)
        Running = Me
    End Sub

    Public ReadOnly Property Application As Application
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return ActiveSheetValue
        End Get
    End Property

    ''' <summary>An address such as "$A$2:D100", "Sheet2!$A:$C" or "'[Book2.xlsx]Sheet2'!$A1"; no prefix means the active sheet.</summary>
    Public ReadOnly Property Range(Cell1 As String) As Range
        Get
            Dim sheet = ActiveSheetValue, bang = Cell1.LastIndexOf("!")
            If bang >= 0 Then
                If Not Cell1.StartsWith("'") AndAlso Cell1.Substring(0, bang).Contains(" ") Then Throw New ArgumentException("A sheet name with spaces must be quoted: " & Cell1)
                Dim prefix = Cell1.Substring(0, bang).Trim("'"c), book = sheet.Parent
                If prefix.StartsWith("[") Then
                    book = Workbooks(prefix.Substring(1, prefix.IndexOf("]") - 1))
                    prefix = prefix.Substring(prefix.IndexOf("]") + 1)
                End If
                sheet = book.Sheets(prefix)
            End If
            Return sheet.Range(Cell1.Substring(bang + 1))
        End Get
    End Property

    Default Public ReadOnly Property Item(Cell1 As String) As Range
        Get
            Return Range(Cell1)
        End Get
    End Property

    Public ReadOnly Property Cells(Optional RowIndex As Object = Nothing, Optional ColumnIndex As Object = Nothing) As Range
        Get
            Return ActiveSheetValue.Cells(RowIndex, ColumnIndex)
        End Get
    End Property

    ''' <summary>Marks the calling function for recalculation; the stand-in has no recalculation to schedule.</summary>
    Public Sub Volatile(Optional Volatile As Object = True)
    End Sub

    Public Function Evaluate(Name As Object) As Object
        Return CDbl(New System.Data.DataTable().Compute(CStr(Name), ""))
    End Function

    ''' <summary>Excel's ROUND: halves away from zero.</summary>
    Public Function Round(Arg1 As Object, Arg2 As Object) As Double
        Return Math.Round(CDec(Arg1), CInt(Arg2), MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Excel's TRIM: both ends trimmed and every inner run of spaces made one.</summary>
    Public Function Trim(Arg1 As Object) As String
        If TypeOf Arg1 Is Range Then Arg1 = Arg1.Value
        Return System.Text.RegularExpressions.Regex.Replace(CStr(Arg1).Trim(" "c), " {2,}", " ")
    End Function

    ''' <summary>Excel's TEXT for "[DBNum2]" (whole numbers in capital numerals), "aaaa" and "DDDD" (weekday names of a date serial).</summary>
    Public Function Text(Arg1 As Object, Arg2 As String) As String
        If TypeOf Arg1 Is Date Then Arg1 = CDate(Arg1).ToOADate()
        Select Case Arg2
            Case "[DBNum2]" : Return Capital(CLng(Arg1))
            Case "aaaa" : Return "星期" & "日一二三四五六".Chars(Weekday(Arg1) - 1)
            Case "DDDD" : Return Date.FromOADate(CDbl(Arg1)).DayOfWeek.ToString()
        End Select
        Throw New NotSupportedException("Only the formats [DBNum2], aaaa and DDDD are stood in for.")
    End Function

    Private Shared Function Capital(n As Long) As String
        If n = 0 Then Return "零"
        Dim digits = CStr(n), s = "", zero = False, groupHasDigit = False
        For i = 0 To digits.Length - 1
            Dim place = digits.Length - 1 - i, d = AscW(digits(i)) - AscW("0"c)
            If d = 0 Then
                zero = True
            Else
                If zero Then s &= "零"
                s &= "零壹贰叁肆伍陆柒捌玖".Chars(d) & {"", "拾", "佰", "仟"}(place Mod 4)
                zero = False : groupHasDigit = True
            End If
            If place Mod 4 = 0 AndAlso place > 0 AndAlso groupHasDigit Then
                s &= If(place Mod 8 = 0, "亿", "万")
                groupHasDigit = False
            End If
        Next
        Return s
    End Function

    Public Function Choose(Arg1 As Object, ParamArray Args() As Object) As Object
        Return Args(CInt(Arg1) - 1)
    End Function

    ''' <summary>Excel's WEEKDAY: type 1 counts Sunday = 1, type 2 Monday = 1.</summary>
    Public Function Weekday(Arg1 As Object, Optional Arg2 As Object = 1) As Integer
        Dim day = CInt(If(TypeOf Arg1 Is Date, CDate(Arg1), Date.FromOADate(CDbl(Arg1))).DayOfWeek)
        Return If(CInt(Arg2) = 2, (day + 6) Mod 7 + 1, day + 1)
    End Function
End Class

Public Class WorksheetFunction
    ''' <summary>MATCH with match type 0: the first case-insensitive match, * and ? as wildcards.</summary>
    Public Function Match(Arg1 As Object, Arg2 As Range, Optional Arg3 As Object = 1) As Double
        If CInt(Arg3) <> 0 Then Throw New NotSupportedException("Only match type 0 is stood in for.")
        Dim position = 0
        For Each cell As Range In Arg2
            position += 1
            If Fits(cell.Value, Arg1) Then Return position
        Next
        Throw New System.Runtime.InteropServices.COMException("Unable to get the Match property of the WorksheetFunction class")
    End Function

    Public Function Index(Arg1 As Range, Arg2 As Object, Optional Arg3 As Object = 1) As Object
        Return Arg1.Cells(Arg2, Arg3).Value
    End Function

    Public Function CountIf(Arg1 As Range, Arg2 As Object) As Double
        If TypeOf Arg2 Is Range Then Arg2 = Arg2.Value
        Dim count = 0
        For Each cell As Range In Arg1
            If Fits(cell.Value, Arg2) Then count += 1
        Next
        Return count
    End Function

    ''' <summary>Excel's criteria match: case-insensitive, * and ? as wildcards, other characters as themselves.</summary>
    Private Shared Function Fits(value As Object, criteria As Object) As Boolean
        If value Is Nothing Then Return False
        Dim pattern = ""
        For Each c In CStr(criteria)
            pattern &= If(c = "["c OrElse c = "#"c, "[" & c & "]", c)
        Next
        Return CStr(value) Like pattern
    End Function
End Class

Namespace Global
    ''' <summary>
    ''' Found before Microsoft.VisualBasic.Interaction.GetObject: the running-instance form
    ''' GetObject(, "Excel.Application") gives the running stand-in Excel, which the VB runtime
    ''' here can't reach; every other call is handed on.
    ''' </summary>
    Public Module RunningExcel
        Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
            If PathName Is Nothing AndAlso [Class] = "Excel.Application" AndAlso Microsoft.Office.Interop.Excel.Application.Running IsNot Nothing Then
                Return Microsoft.Office.Interop.Excel.Application.Running
            End If
            Return Interaction.GetObject(PathName, [Class])
        End Function
    End Module
End Namespace
