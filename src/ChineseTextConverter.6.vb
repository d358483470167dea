' Provides Excel worksheet functions that work over cell ranges: joining cell text, summing
' numbers found in text, summing only visible cells, summing or counting cells that share a
' reference cell's fill colour, and ranking a score. The shared COM register and unregister hooks
' add or remove a Programmable key under the class's CLSID, which is how Excel finds automation
' add-in functions. Option Compare Text makes string comparisons here case-insensitive.
Option Compare Text
Imports Microsoft.Office.Interop.Excel
Imports System.Text
Imports System.Runtime.InteropServices
Partial Public Class ChineseTextConverter


    ''' <summary>
    ''' Walks each passed range row by row, then column by column, so a two-by-two block joins as
    ''' A1, B1, A2, B2. Ranges are joined in argument order. Empty cells add nothing, and On Error
    ''' Resume Next skips any cell whose value cannot be appended.
    ''' </summary>
    Function ConcatenateCellValues(ByVal ParamArray 字符串所在区域()) As String
        On Error Resume Next
        Dim i, j, k As Integer
        Dim STR As String = ""


        For i = 0 To UBound(字符串所在区域)
            For j = 1 To 字符串所在区域(i).Rows.Count
                For k = 1 To 字符串所在区域(i).Columns.Count
                    STR &= 字符串所在区域(i).Cells(j, k).value
                Next
            Next
        Next

        Return STR

    End Function


    Function SumExtractedNumbers(ByVal 求和区域 As Microsoft.Office.Interop.Excel.Range)
        On Error Resume Next
        Dim 求和数
        Dim 数串

        Dim 求和单格 As Microsoft.Office.Interop.Excel.Range
        Dim 格值, 正则表达对象
        Dim Matches

        正则表达对象 = CreateObject("VBSCRIPT.REGEXP")

        求和数 = 0
        ' 格值 is reset before each lookup, so a cell with no match keeps the empty string. The
        ' failing Item(0) call is skipped by On Error Resume Next.
        For Each 求和单格 In 求和区域.Cells
            数串 = 求和单格.Value
            With 正则表达对象
                .Global = True
                ' The pattern takes lone digits too; the single-digit pattern below runs only when
                ' there is no digit. Only the first match in each cell is summed: "ab12.5cd3" adds
                ' 12.5.
                .Pattern = "\d+(\.\d+)?"
                Matches = .Execute(数串)
            End With
            格值 = ""
            格值 = Matches.Item(0).Value
            If 格值 = "" Then
                With 正则表达对象
                    .Global = True
                    .Pattern = "[0-9]"
                    Matches = .Execute(数串)
                End With
                格值 = Matches.Item(0).Value
            End If
            求和数 += Val(格值)
        Next
        正则表达对象 = Nothing

        Return 求和数
    End Function

    Function SumVisibleCellValues(ByVal 求和区域 As Microsoft.Office.Interop.Excel.Range)
        On Error Resume Next

        Dim 求和数
        Dim 求和单格 As Microsoft.Office.Interop.Excel.Range
        求和数 = 0
        For Each 求和单格 In 求和区域.Cells

            ' Hidden rows and columns have zero size, so these thresholds treat near-zero rows and
            ' columns as hidden. Val turns "12abc" into 12.
            If 求和单格.RowHeight > 2 Then
                If 求和单格.ColumnWidth > 0.3 Then
                    Dim 格值 = 求和单格.Value
                    求和数 += Val(格值)
                End If
            End If

        Next

        Return 求和数

    End Function


    ''' <summary>
    ''' The total is late-bound Object addition with no error handling, so a text cell of matching
    ''' colour raises an error.
    ''' </summary>
    Function SumCellsMatchingColor(ByVal 颜色单元格 As Microsoft.Office.Interop.Excel.Range, ByVal 求和区域 As Microsoft.Office.Interop.Excel.Range)
        Dim 求和数 As Object = 0
        Dim 求和单格 As Microsoft.Office.Interop.Excel.Range
        For Each 求和单格 In 求和区域.Cells
            If 求和单格.Interior.Color = 颜色单元格.Interior.Color Then
                求和数 += 求和单格.Value
            End If
        Next
        Return 求和数
    End Function

    Function CountCellsMatchingColor(ByVal 颜色单元格 As Microsoft.Office.Interop.Excel.Range, ByVal 计数区域 As Microsoft.Office.Interop.Excel.Range)
        Dim 求和数 As Long
        Dim 求和单格 As Microsoft.Office.Interop.Excel.Range
        For Each 求和单格 In 计数区域.Cells
            If 求和单格.Interior.Color = 颜色单元格.Interior.Color Then
                求和数 += 1
            End If
        Next
        Return 求和数
    End Function

    Function RankPersonalScore(ByVal 成绩库_单列 As Microsoft.Office.Interop.Excel.Range, ByVal 个人成绩 As Double)
        ' Higher scores are dictionary keys, so repeated higher values count once and ties get the
        ' same dense rank. For scores 90, 90, 85, 80 and a personal score of 85, the only key is
        ' 90, giving rank 2.
        Dim 更高分 = CreateObject("scripting.dictionary")
        Dim 相等数 As Long
        Dim 成绩格 As Microsoft.Office.Interop.Excel.Range
        For Each 成绩格 In 成绩库_单列
            If 成绩格.Value = 个人成绩 Then
                相等数 += 1
            ElseIf 成绩格.Value > 个人成绩 Then
                更高分(成绩格.Value * 1) = 1
            End If
        Next
        ' A score that is not in the range returns the text 越界 rather than a number.
        If 相等数 > 0 Then
            Return 更高分.Count + 1
        Else
            Return "越界"
        End If
    End Function

    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal type As Type)
        Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(GetSubKeyName(type))
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal type As Type)
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey(GetSubKeyName(type))
    End Sub

    ''' <summary>
    ''' Builds CLSID\{GUID}\Programmable with the GUID in upper case, so registering and
    ''' unregistering use the same key.
    ''' </summary>
    Private Shared Function GetSubKeyName(ByVal type As Type) As String
        Dim s As New StringBuilder()
        s.Append("CLSID\{")
        s.Append(type.GUID.ToString().ToUpper())
        s.Append("}\Programmable")
        Return s.ToString()
    End Function

End Class
