' Worksheet helper functions exposed to COM: they join cell values, read comment text, translate
' text through an online service, compute a bracketed income tax and pick one field from a
' delimited cell. Every function uses On Error Resume Next, so a failure returns whatever was
' assigned so far. The tax and split functions borrow Round and Trim from the running Excel
' instance.
Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

''这个文件放函数
<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
<Guid(ChineseTextConverter.ClassId)>
Partial Public Class ChineseTextConverter
    ''' <summary>
    ''' COM identity constants; ClassId feeds the Guid attribute above.
    ''' </summary>
    Public Const ClassId As String = "d723b17f-7114-41e6-ac56-3e0ac12a41e7"
    Public Const InterfaceId As String = "86283b4d-f8fd-4275-8ad6-f9bc987c65a0"
    Public Const EventsId As String = "f23c76e9-6af2-4036-b165-9d1d1b133c1e"

    Private _registrationState As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''将指定内容链接起来（用于数组时需要加转制）
    Function JoinCellTexts(字符串所在区域 As Excel.Range, 用来连接的字符 As String)
        On Error Resume Next
        Dim 拼接中 As String = "", 拼接的一格 As Excel.Range
        ' Each cell is appended after a separator, so cells "a","b" with "-" build "-a-b", which
        ' becomes "a-b".
        For Each 拼接的一格 In 字符串所在区域.Cells
            拼接中 = 拼接中 & 用来连接的字符 & 拼接的一格.Value
        Next
        ' The separator before the first cell is dropped, whatever its length.
        JoinCellTexts = Mid(拼接中, Len(用来连接的字符) + 1)
    End Function

    ''获取批注中的信息
    Function GetCommentText(批注所在单元格 As Excel.Range, Optional ByVal _0不含作者1含作者 As Integer = 0) As String
        On Error Resume Next
        ' When the flag is 0, the author is stripped from the text.
        GetCommentText = 批注所在单元格.Comment.Text()
        If _0不含作者1含作者 = 0 Then
            Dim 作者 As String = 批注所在单元格.Comment.Author
            ' The "author:" form is removed before the bare name, otherwise a stray colon would
            ' remain.
            Dim 作者带冒号 As String = 作者 & ":"
            GetCommentText = Replace(GetCommentText, 作者带冒号, "")
            GetCommentText = Replace(GetCommentText, 作者, "")
        End If
    End Function

    ''有道在线翻译，中译英时，只需要在字后面加一个空格
    Function TranslateText(ByVal 翻译的内容 As String) As String
        On Error Resume Next
        ' Blank or whitespace input returns an empty string without a network request.
        If Trim(翻译的内容) = "" Then TranslateText = "" : Exit Function
        Dim XMLHTTP As Object, strRecord As String
        XMLHTTP = CreateObject("Msxml2.XMLHTTP")
        ' The request is synchronous, and the input is URL-escaped.
        XMLHTTP.Open("GET", "http://fanyi.youdao.com/translate?&i=" & Uri.EscapeDataString(翻译的内容) & "&doctype=xml&version", False)
        XMLHTTP.send()
        strRecord = XMLHTTP.responseText
        ' Keeps the text after the last CDATA opener; the next line cuts it at the first "]]>".
        strRecord = Right(strRecord, Len(strRecord) - InStrRev(strRecord, "<![CDATA[") - Len("<![CDATA[") + 1)
        strRecord = Left(strRecord, InStr(strRecord, "]]>") - 1)
        XMLHTTP = Nothing
        TranslateText = strRecord
    End Function

    ''根据应纳税所得额和扣除基数计算 个人 所得税，就填入工资，和多发的工资（超过1600的部分），默认起征是5000，当工资超过1600时，也就是填 6600，起征点也得填6600
    Function CalculateIncomeTax(ByVal 应纳税所得额 As Long, ByVal 扣除基数 As Long) As Long
        On Error Resume Next
        ' Non-positive income gives 0, and a zero base defaults to 5000.
        If 应纳税所得额 <= 0 Then CalculateIncomeTax = 0 : Exit Function
        If 扣除基数 = 0 Then 扣除基数 = 5000
        Dim 应纳税所得额减去扣除基数 As Long
        ''应纳税所得额=工资---不需要统计和去计算，直接把多发工资填入就行
        ''扣除基数=起征点，默认为5000，不同工资要计算不同扣除基数，好恶心，算了
        ''然后减去起征点，就是 应纳税所得额了
        应纳税所得额减去扣除基数 = 应纳税所得额 - 扣除基数
        If 应纳税所得额减去扣除基数 > 0 Then
            Dim 最后个税 As Long, Excel应用 As Object
            ' The subtracted amounts keep the brackets continuous. At 3000 both 3% and 10% minus
            ' 210 give 90. Income 20000 with base 5000 gives 15000, and 15000*0.2-1410 = 1590.
            Select Case 应纳税所得额减去扣除基数
            Case Is <= 3000 : 最后个税 = 应纳税所得额减去扣除基数 * 0.03
            Case Is <= 12000 : 最后个税 = 应纳税所得额减去扣除基数 * 0.1 - 210
            Case Is <= 25000 : 最后个税 = 应纳税所得额减去扣除基数 * 0.2 - 1410
            Case Is <= 35000 : 最后个税 = 应纳税所得额减去扣除基数 * 0.25 - 2660
            Case Is <= 55000 : 最后个税 = 应纳税所得额减去扣除基数 * 0.3 - 4410
            Case Is <= 80000 : 最后个税 = 应纳税所得额减去扣除基数 * 0.35 - 7160
            Case Is > 80000 : 最后个税 = 应纳税所得额减去扣除基数 * 0.45 - 15160
            End Select
            ' Income at or below the base never reaches this line and returns the default 0.
            Excel应用 = GetObject(, "Excel.Application")
            CalculateIncomeTax = Excel应用.Round(最后个税, 2)
        End If
    End Function

    ''分隔符前面几个 %当 等于0 时，表示最后一个字符
    Function ExtractDelimitedPart(ByVal 字符单元格 As Excel.Range, ByVal 分隔符 As String, Optional ByVal 返回第几个字符_0为最后一个 As Integer = 0) As String
        On Error Resume Next
        Dim 最大下标 As Integer
        Dim Excel应用 As Object = GetObject(, "Excel.Application")
        最大下标 = UBound(Split(Excel应用.Trim(字符单元格), 分隔符))
        ' An index of 0, or one past the last part, returns the last part; otherwise the index is
        ' 1-based. With "a,b,c" and ",", 2 gives "b" and 5 gives "c".
        If 返回第几个字符_0为最后一个 = 0 Or 返回第几个字符_0为最后一个 > 最大下标 Then
            ExtractDelimitedPart = Split(Excel应用.Trim(字符单元格), 分隔符)(最大下标)
        Else
            ExtractDelimitedPart = Split(Excel应用.Trim(字符单元格), 分隔符)(返回第几个字符_0为最后一个 - 1)
        End If
    End Function

End Class
