Option Compare Text

Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class ChineseTextConverter

    Public Function LookupRegion(身份证号 As Excel.Range, Optional ByVal _0省市县_1省_2市_3县 As Integer = 0) As String
        On Error Resume Next
        Dim chah As String, kah As Long
        Dim xh As Integer
        Dim mfID As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser
        Dim key As Microsoft.Win32.RegistryKey
        Dim hreg As String

        ' The registration value is read from the registry only while the cached field is
        ' empty, so later calls in the same instance reuse it.
        If _registrationState = "" Then
            key = mfID.OpenSubKey("Software\\SCTDL")
            _registrationState = key.GetValue("yjsf")
        End If

        key = mfID.OpenSubKey("Software\\FcExcel")
        hreg = key.GetValue("hreg")
        key.Close()

        ' "KK" marks an unregistered copy, and every function compares against it.
        If _registrationState = "" Then _registrationState = "KK"

        chah = Left(身份证号.Value, 6)
        xh = _0省市县_1省_2市_3县
        ' For unregistered copies, rows past 50 get the notice text and the database is never
        ' opened.
        If _registrationState = "KK" And 身份证号.Row > 50 Then
            LookupRegion = "【未注册】50行内有效"

        Else

            Dim objExcel As Excel.Application, sReturn As String
            Dim b As Object
            objExcel = GetObject(, "Excel.Application")
            kah = objExcel.Application.Version
            sReturn = ""
            b = CreateObject("adodb.connection", "")
            Dim ka As Object
            ka = CreateObject("ADODB.recordset", "")
            ' Versions above 12 open the database with the ACE 12.0 provider and older ones
            ' with Jet 4.0. Both paths append "sf.mdb" directly to hreg, so hreg must end with
            ' a path separator.
            If kah > 12 Then
                b.Open("provider=Microsoft.ACE.OLEDB.12.0;data source=" & hreg & "sf.mdb;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DATABASE_PASSWORD")
            Else
                b.Open("provider=Microsoft.jet.OLEDB.4.0;data source=" & hreg & "sf.mdb;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DATABASE_PASSWORD")
            End If
            Dim sh As Long
            ' The area code is compared as a number, so the first six characters must be
            ' digits.
            sh = CLng(chah)
            ka.Open("select *  from dz where 区号=" & sh & "", b, 1, 3)

            ' 0 gives the full address, 1 the province, 2 the city and 3 the county. Any other
            ' value returns an empty string.
            If xh = 0 Then
                sReturn = ka.Fields("地址").value
            ElseIf xh = 1 Then
                sReturn = ka.Fields("省份").value
            ElseIf xh = 2 Then
                sReturn = ka.Fields("市区").value
            ElseIf xh = 3 Then
                sReturn = ka.Fields("乡镇").value
            End If

            LookupRegion = sReturn
            ' Each call opens and closes its own connection, so every cell using the function
            ' pays for one connection.
            ka.Close()
            b.Close()
            ka = Nothing
            b = Nothing
        End If
    End Function

    Public Function fxNLOOK(查找的内容 As Excel.Range, 查找的区域范围 As Excel.Range, 返回第几列的值 As String) As Object
        On Error Resume Next    '局部错误跳转语句

        Dim sn As String, snn As String, xm As String
        Dim key As Microsoft.Win32.RegistryKey

        Dim xc As Excel.Range, gg As Excel.Range

        Dim hc As Long
        Dim Col_A As Long, Col_N As Object
        Dim rg As String

        If _registrationState = "" Then
            key = My.Computer.Registry.CurrentUser.OpenSubKey("Software\\SCTDL")
            _registrationState = key.GetValue("yjsf")
        End If
        '如果密码为空，设置另一个密码---该密码不可能通过加密算法获得
        If _registrationState = "" Then _registrationState = "KK"

        '读取工作簿和表名
        Dim objExcel As Excel.Application
        objExcel = GetObject(, "Excel.Application")
        sn = 查找的内容.Parent.Parent.Name
        snn = 查找的内容.Parent.Name

        '处理跨表的情况

        rg = 查找的区域范围.Address
        Dim sdd As String
        sdd = 查找的区域范围.Parent.Name
        xm = 查找的区域范围.Parent.Parent.Name
        Dim chst3 As String
        Dim chst1 As String, chst2 As String, st9 As String
        Dim abc As String, bcd As String, bb1 As String, bc As String
        chst1 = Split(查找的区域范围.Address, ":")(0)  '左上角取得字符串
        chst2 = Split(查找的区域范围.Address, ":")(1) '右下角

        bb1 = Split(chst1, "$")(1)

        chst3 = Split(chst2, "$")(2)
        ' A whole-column address such as $A:$C has no row part, so chst3 stays empty. The last
        ' row then comes from End(3), which is xlUp, run from the sheet's bottom row in the
        ' first column.
        If chst3 = "" Then
            bc = objExcel.Workbooks(xm).Sheets(sdd).UsedRange.EntireColumn.rows.Count
            ' A full column's row count tells whether the sheet has 65536 rows or 1048576
            ' rows.
            If bc <= 65536 Then
                chst3 = objExcel.Workbooks(xm).Sheets(sdd).Range(chst1 & "65536").End(3).Row  '获取最后一个非空白单元格的行号
            Else
                chst3 = objExcel.Workbooks(xm).Sheets(sdd).Range(chst1 & "1048576").End(3).Row
            End If
            chst1 = chst1 & "1"
        End If

        ' With the same sheet or another sheet the prefix is "'Sheet2'!", and with another
        ' workbook "'[Book2.xlsx]Sheet2'!".
        If sn = xm Then
            bc = ""
            If snn = sdd Then
                abc = "'" & sdd & "'!" '处理同一个工作表的情况
            Else
                abc = "'" & sdd & "'!"
            End If
        Else
            bc = "'" & "[" & xm & "]"
            abc = sdd & "'!"
        End If
        rg = bc & abc & chst1

        xc = objExcel.Range(rg & ":" & bb1 & chst3)
        hc = xc.Row
        Col_A = xc.Column
        Dim l As Long
        Col_N = 返回第几列的值
        If IsNumeric(Col_N) Then

            l = Col_N - 1
            ' A numeric column is counted from the range's first column. A range starting at C
            ' with 3 gives column E.
            st9 = Split(objExcel.Cells(hc, Col_A + l).Address, "$")(1)
        Else
            st9 = Split(objExcel.Cells(hc, 返回第几列的值).Address, "$")(1)
        End If


        bcd = bc & abc & st9 & CStr(hc)
        gg = objExcel.Range(bcd & ":" & st9 & chst3)

        Dim YDZ As String
        YDZ = 查找的内容.Value
        Dim FindStr As String, i As Integer
        FindStr = "" '初始化值
        ' Each character is followed by "*", so "abc" becomes "a*b*c*". MATCH type 0 then
        ' finds those characters in order with anything between them.
        For i = 1 To Len(YDZ)
            FindStr = FindStr & Mid(YDZ, i, 1) & "*"
        Next
        YDZ = Left(FindStr, Len(FindStr) - 1)

        If _registrationState = "KK" And 查找的内容.Row > 50 Then
            fxNLOOK = "【未注册】50行内有效"
        Else
            fxNLOOK = objExcel.WorksheetFunction.Index(gg, objExcel.WorksheetFunction.Match(FindStr, xc, 0))

        End If
    End Function

    Function fxDLOOK(查找值的单元格 As Excel.Range, 查找的区域范围 As Excel.Range, 返回第几列的值 As String, Optional _0精确匹配1模糊匹配 As Integer = 0) As Object
        On Error Resume Next

        Dim Dv As Long, R_N As Long, wszh As Long

        Dim YDZ As String, key As Microsoft.Win32.RegistryKey
        Dim XM As String, SN As String, xc As Excel.Range, gg As Excel.Range

        Dim sdd As String, sdc As String

        Dim rg As String
        Dim YDZ_DD As String
        Dim Brr As Object, Col_A As Long

        Dim objExcel As Excel.Application
        objExcel = GetObject(, "Excel.Application")

        If _registrationState = "" Then
            key = My.Computer.Registry.CurrentUser.OpenSubKey("Software\\SCTDL")
            _registrationState = key.GetValue("yjsf")
        End If
        '如果密码为空，设置另一个密码---该密码不可能通过加密算法获得
        If _registrationState = "" Then _registrationState = "KK"

        Dim CounT As Long

        ' Mode 0 uses the cell as a Like pattern as it stands. Mode 1 wraps it in "*" for a
        ' contains match. Option Compare Text makes both case-insensitive.
        If _0精确匹配1模糊匹配 = 0 Then       '精确匹配和模糊匹配
            YDZ = 查找值的单元格.Value
        Else
            YDZ = "*" & 查找值的单元格.Value & "*"
        End If
        '-----------------查找的数据是否唯一时-----------------------

        YDZ_DD = 查找值的单元格.Address
        ' COUNTIF from row 1 down to this cell counts how often the value has appeared so far.
        ' The loop returns that numbered match, so the third "X" in a column gets the third
        ' matching row.
        rg = Split(YDZ_DD, "$")(1)
        rg = rg & "1"
        xc = 查找值的单元格.Parent.Range(rg & ":" & YDZ_DD)
        CounT = objExcel.WorksheetFunction.CountIf(xc, 查找值的单元格.Value)

        '--------------------------------------------------------------
        sdc = 查找值的单元格.Parent.Parent.Name
        sdd = 查找值的单元格.Parent.Name
        '处理跨表处理
        XM = 查找的区域范围.Address
        SN = 查找的区域范围.Parent.Name
        Dim wbk As String
        wbk = 查找的区域范围.Parent.Parent.Name
        Dim chst3 As String
        Dim chst1 As String, chst2 As String
        Dim abc As String, bcd As String, bb1 As String, bc As String
        chst1 = Split(XM, ":")(0)
        chst2 = Split(XM, ":")(1)
        bb1 = Split(chst2, "$")(1)
        chst3 = Split(chst2, "$")(2)
        If chst3 = "" Then
            bc = objExcel.Workbooks(wbk).Sheets(SN).UsedRange.EntireColumn.rows.Count
            If bc <= 65536 Then
                chst3 = objExcel.Workbooks(wbk).Sheets(SN).Range(chst1 & "65536").End(3).Row  '获取最后一个非空白单元格的行号
            Else
                chst3 = objExcel.Workbooks(wbk).Sheets(SN).Range(chst1 & "1048576").End(3).Row
            End If
            chst1 = chst1 & "1"
        End If
        If sdc = wbk Then
            bc = ""
            If sdd = SN Then
                abc = "'" & SN & "'!" '处理同一个工作表的情况
            Else
                abc = "'" & SN & "'!"
            End If
        Else
            bc = "'" & "[" & wbk & "]"
            abc = SN & "'!"
        End If
        bcd = bc & abc & chst1
        Dim wf As Object, wn As Long
        wf = 返回第几列的值
        gg = objExcel.Range(bcd & ":" & bb1 & chst3)
        Brr = gg.Value


        R_N = gg.Row
        Col_A = gg.Column

        If _registrationState = "KK" And 查找值的单元格.Row > 50 Then
            fxDLOOK = "【未注册】50行内有效"
        Else

            ' Only the first column of the range is tested against the pattern.
            For Dv = 1 To UBound(Brr)
                If Brr(Dv, 1) Like YDZ Then
                    wszh = wszh + 1
                    If wszh = CounT Then
                        If IsNumeric(wf) Then
                            wn = wf
                            ' A column number of 0 is treated the same as 1.
                            If wn > 0 Then wn = wn - 1
                            fxDLOOK = gg.Parent.Cells(Dv + R_N - 1, Col_A + wn).Value
                        Else
                            fxDLOOK = gg.Parent.Cells(Dv + R_N - 1, wf).Value
                        End If
                        Exit For
                    End If
                End If
            Next Dv
        End If

        ' The loop ran past the last row without a qualifying match, so the result is empty.
        If Dv > UBound(Brr) Then
            fxDLOOK = ""
        End If

    End Function

End Class
