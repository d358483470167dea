' Converts between numbers, dates and Chinese text for Excel use, with most work handed to the
' running Excel instance (Round, Text with the [DBNum2] format, Evaluate, Weekday).
' ExtractTextSegment pulls one numeric or non-numeric run out of a string with a VBScript regular
' expression. ToChineseCurrency and FromChineseCurrency turn a cell amount into uppercase Chinese
' currency text and back. The weekday and month helpers hold no state. Every function uses On
' Error Resume Next, so a failed step leaves its result empty instead of raising.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Math
Imports Microsoft.Office.Interop
Partial Public Class ChineseTextConverter

    '从字符串中，提取出数字，支持小数点,或除了数字外的其他字符串
    Public Function ExtractTextSegment(ByVal 字符所在单元格 As String, Optional ByVal 字符类型_数字0非数字1 As Integer = False, Optional ByVal 提取第几段字符_0为最后一个 As Integer = 1) As Object
        On Error Resume Next
        Dim 正则表达对象 As Object : 正则表达对象 = CreateObject("VBSCRIPT.REGEXP")
        Dim Matches As Object, k As Object
        Dim 段字符 As Object
        If 字符类型_数字0非数字1 = "0" Then
            ' A requested position of 0, or one past the match count, falls back to the last
            ' match; with no match the Item call fails, is skipped, and the segment stays empty.
            k = 提取第几段字符_0为最后一个 - 1
            With 正则表达对象
                ' Example: for "A12.5B3", position 1 gives "12.5" and position 0 gives "3".
                .Global = True : .Pattern = "\d+(\.\d+)?" : Matches = .Execute(字符所在单元格)
                If k >= Matches.Count Or k = -1 Then k = Matches.Count - 1
                段字符 = Matches.Item(k).Value
            End With
            ' The first pattern takes lone digits too, so this fallback runs only when there is
            ' no digit at all.
            If 段字符 = "" Then
                With 正则表达对象
                    .Global = True : .Pattern = "[0-9]" : Matches = .Execute(字符所在单元格)
                    If k >= Matches.Count Or k = -1 Then k = Matches.Count - 1
                    段字符 = Matches.Item(k).Value
                End With
            End If
            ExtractTextSegment = 段字符
        Else
            k = 提取第几段字符_0为最后一个 - 1

            With 正则表达对象
                ' \D+\D+ needs at least two non-digits in a row, so in "ab12c34de" the lone "c"
                ' never matches and position 2 returns "de".
                .Global = True : .Pattern = "\D+\D+" : Matches = .Execute(字符所在单元格)
                If k >= Matches.Count Or k = -1 Then k = Matches.Count - 1
                ExtractTextSegment = Matches.Item(k).Value
            End With
        End If
        正则表达对象 = Nothing
    End Function


    Public Function ToChineseCurrency(ByVal 数字内容 As Excel.Range) As Object
        On Error Resume Next
        Dim 整数大写 As String, 分大写 As String, 角字 As String, 元 As String, 角大写 As String
        Dim 整数部分, 小数部分
        Dim 分位小数
        Dim 结尾字 As String
        ' Round and Text come from the Excel instance that is already running.
        Dim xls As Object : xls = GetObject(, "Excel.Application")
        Dim 金额
        Dim 正负号 As String

        金额 = 数字内容.Value
        '***** 整数与小数分开 ******
        整数部分 = Int(xls.Round(Abs(金额), 2))
        小数部分 = xls.Round(Abs(金额) - 整数部分, 2)
        '*********  整数大写  **************
        分位小数 = (小数部分 * 10 - Int(小数部分 * 10)) / 10
        整数大写 = xls.Text(整数部分, "[DBNum2]")
        元 = "元"
        ' Trace for 10.05: 0.05 is under 0.1, so no 角 unit is written, but 角大写 still formats
        ' Int(0.5)=0 as the zero numeral; the 分 part (0.5-0)/10=0.05 gives 伍, producing 壹拾元零伍分.
        If 小数部分 < 0.1 Then
            角字 = ""
        Else
            角字 = "角"
        End If
        If 分位小数 < 0.01 Then
            结尾字 = "整"
        Else
            结尾字 = "分"
        End If


        '*********** 小数大写  **************
        If 分位小数 < 0.01 Then
            分大写 = ""
        Else
            分大写 = xls.Text(xls.Round(分位小数 * 100, 0), "[DBNum2]")
        End If
        If 小数部分 = 0 Then
            角大写 = ""
        Else
            角大写 = xls.Text(Int(小数部分 * 10), "[DBNum2]")
        End If

        If 金额 < 0 Then
            正负号 = "负"
        Else
            正负号 = ""
        End If
        ' With no cents the ending is 整, so 7 gives 柒元整.
        ToChineseCurrency = 正负号 & 整数大写 & 元 & 角大写 & 角字 & 分大写 & 结尾字
    End Function


    Public Function FromChineseCurrency(ByVal 大写内容 As Excel.Range) As Object
        On Error Resume Next
        Dim 位, 数字 As String
        Dim A, k As Long
        Dim n As Integer
        Dim s1 As String, s2
        Dim l, j As Long
        Dim xls As Excel.Application : xls = GetObject(, "Excel.Application")
        ' Marks the calling cell volatile, so it recalculates on every sheet recalculation.
        xls.Application.Volatile(True)

        位 = "分角元拾佰仟万   亿"
        数字 = "零壹贰叁肆伍陆柒捌玖 "
        l = 1
        s1 = 大写内容.Value
        ' Each 万 and 亿 closes a group with ")", and the loop below prepends the matching "(", so
        ' each group's sum is multiplied as a whole.
        s1 = Replace(s1, "整", "")
        s1 = Replace(s1, "亿", ")亿")
        s1 = Replace(s1, "万", ")万")
        If s1 <> "" Then
            j = Len(s1)
            For k = 1 To j
                If Mid(s1, k, 1) = "万" And l = 1 Then
                    s1 = "(" & s1
                    l = 0
                End If
                If Mid(s1, k, 1) = "亿" Then
                    s1 = "(" & s1
                    l = 0
                    For A = k + 3 To j + 2
                        If Mid(s1, A, 1) = "万" Then
                            s1 = Replace(s1, "亿", "亿" & "(")
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
            ' Digits become 0 to 9, and the unit at position n+1 becomes *10^(n-2)+, so 分 is 0.01,
            ' 元 is 1 and 万 is 10^4; the spaces pad the unit string so that 亿 lands on 10^8.
            For n = 0 To 10
                s1 = Replace(s1, Mid(数字, n + 1, 1), n)
                s1 = Replace(s1, Mid(位, n + 1, 1), "*" & 10 ^ (n - 2) & "+")
            Next

            s1 = Replace(s1, "+)", ")")
            s1 = Replace(s1, "+*", "*")
            ' Trace: 壹拾万元 becomes (1*10+)*10000+*1+, the two replacements give (1*10)*10000*1+,
            ' and dropping the trailing "+" leaves 100000.
            j = Len(s1) : s1 = Left(s1, j - 1)
            ' The sign is stripped before Evaluate and applied to the result; empty input returns
            ' an empty result.
            If InStr(s1, "负") > 0 Then
                s1 = Replace(s1, "负", "")
                s2 = xls.Application.Evaluate(s1) * (-1)
            Else
                s2 = xls.Application.Evaluate(s1)
            End If
        End If
        xls = Nothing
        FromChineseCurrency = s2
    End Function

    Public Function GetChineseWeekday(ByVal 日期 As Date) As Object
        On Error Resume Next
        Dim xls As Object : xls = GetObject(, "Excel.Application")
        ' Weekday mode 2 counts Monday as 1 and Sunday as 7.
        GetChineseWeekday = xls.Choose(xls.Weekday(日期, 2), "星期一", "星期二", "星期三", "星期四", "星期五", "星期六", "星期日")
    End Function

    Public Function GetWeekdayName(ByVal 数字1到7 As Integer, Optional ByVal _0为中文1为英文 As Integer = False) As Object
        On Error Resume Next
        Dim xls As Object : xls = GetObject(, "Excel.Application")
        If _0为中文1为英文 = 1 Then
            ' Excel serial 2 formats as Monday, so inputs 1 to 7 map Monday through Sunday; any
            ' value other than 1 selects the localized aaaa format.
            GetWeekdayName = xls.Text(数字1到7 + 1, "DDDD")
        Else
            GetWeekdayName = xls.Text(数字1到7 + 1, "aaaa")
        End If
    End Function

    Public Function GetMonthsBetween(ByVal 起始时间 As Date, ByVal 结束时间 As Date) As Object
        On Error Resume Next
        ' Counts calendar-month boundaries and ignores days, so the 31st of one month to the 1st
        ' of the next gives 1; an earlier end gives a negative count.
        GetMonthsBetween = 12 * (Year(结束时间) - Year(起始时间)) + (Month(结束时间) - Month(起始时间))
    End Function

End Class
