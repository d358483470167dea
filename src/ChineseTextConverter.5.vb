Option Compare Text

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Win32

Partial Public Class ChineseTextConverter

    ''' <summary>
    ''' The lookup cells are joined in range order and compared with the same number of leading
    ''' columns joined per table row. Example: "Li" and "Wei" match a row whose first two columns
    ''' are "Li" and "Wei". Option Compare Text makes the comparison case-insensitive.
    ''' </summary>
    Public Function fxTLOOK(ByVal 查找值的单元格_多个 As Excel.Range, ByVal 查找的区域范围 As Excel.Range, _
    ByVal 返回第几列的值 As String) As Object
        On Error Resume Next

        Dim App As Excel.Application = GetObject(, "Excel.Application")

        Dim libk As Long, lijs As Long
        If _registrationState = "" Then
            Dim newkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser
            Dim knls As Microsoft.Win32.RegistryKey = newkey.OpenSubKey("Software\\SCTDL")
            _registrationState = knls.GetValue("yjsf")
        End If
        If _registrationState = "" Then
            _registrationState = "KK"
        End If

        Dim vSpaceB, vV_Return As Object

        Dim LFX As Long, S_multiple As String, strLikeContent As String

        Dim vSPB, vSPB_dz As String, rngVR As Excel.Range
        Dim iRow, iFound As Long

        S_multiple = "" : strLikeContent = ""
        vSPB = 查找值的单元格_多个.Columns.Count


        Dim i_z_c As Excel.Range

        For Each i_z_c In 查找值的单元格_多个.Cells
            S_multiple = S_multiple & i_z_c.Value
        Next


        Dim vGZL As String, vGZL_Name2 As String
        vGZL_Name2 = 查找值的单元格_多个.Parent.Parent.Name
        vGZL = 查找值的单元格_多个.Parent.Name

        Dim vSPBD As String : vSPBD = 查找的区域范围.Address()
        Dim vGZL2 As String


        vGZL2 = 查找的区域范围.Parent.Name

        Dim vGZL3 As String
        vGZL3 = 查找的区域范围.Parent.Parent.Name


        Dim vSPBD_c1 As String, vSPBD_c2 As String
        Dim vSPBD_r1 As String, vSPBD_r2 As String, _
            vSPBD_last As String


        Dim vTempStr1 As String, vTempStr2 As String

        ' For "$A$2:$D$100", c1 = "$A$2" and c2 = "$D$100". Splitting c2 on "$" gives "", "D",
        ' "100", so r1 holds the column letter "D" and r2 holds the row "100".
        vSPBD_c1 = Split(vSPBD, ":")(0)
        vSPBD_c2 = Split(vSPBD, ":")(1)
        vSPBD_r1 = Split(vSPBD_c2, "$")(1)

        ' A whole-column reference such as "$A:$D" has no row part, so this index fails, the
        ' assignment is skipped under On Error Resume Next, and vSPBD_r2 stays empty. That sends
        ' whole-column tables into the branch below.
        vSPBD_r2 = Split(vSPBD_c2, "$")(2)
        If vSPBD_r2 = "" Then
            ' An entire column's row count is the sheet's row limit, so this picks 65536 or
            ' 1048576 as the bottom cell. End(3) from there gives the last filled row of the first
            ' column.
            vSPBD_last = App.Workbooks(vGZL3).Sheets(vGZL2).UsedRange.EntireColumn.rows.Count
            If vSPBD_last <= 65536 Then
                vSPBD_r2 = App.Workbooks(vGZL3).Sheets(vGZL2).Range(vSPBD_c1 & "65536").End(3).Row
            Else
                vSPBD_r2 = App.Workbooks(vGZL3).Sheets(vGZL2).Range(vSPBD_c1 & "1048576").End(3).Row
            End If
            ' "$A" becomes "$A1", so a whole-column table starts at row 1.
            vSPBD_c1 = vSPBD_c1 & "1"
        End If
        If vGZL_Name2 = vGZL3 Then
            vTempStr1 = ""
            If vGZL = vGZL2 Then
                vTempStr2 = "'" & vGZL2 & "'!"
            Else
                vTempStr2 = "'" & vGZL2 & "'!"
            End If
        Else
            vTempStr1 = "'[" & vGZL3 & "]"
            vTempStr2 = vGZL2 & "'!"
        End If

        vSPB_dz = vTempStr1 & vTempStr2 & vSPBD_c1

        vSpaceB = 返回第几列的值
        ' For "$A$2:$D$100" on Sheet1 this builds "'Sheet1'!$A$2:D100".
        rngVR = App(vSPB_dz & ":" & vSPBD_r1 & vSPBD_r2)

        vV_Return = rngVR.Value
        iRow = rngVR.Row
        LFX = rngVR.Column

        ' "KK" means unregistered. Lookup cells below row 50 then get the notice instead of a
        ' result.
        If _registrationState = "KK" And 查找值的单元格_多个.Row > 50 Then
            fxTLOOK = "【未注册】50行内有效"
        Else

            For libk = 1 To UBound(vV_Return)
                For lijs = 1 To CLng(vSPB)
                    strLikeContent = strLikeContent & vV_Return(libk, lijs)
                Next lijs


                If strLikeContent = S_multiple Then



                    ' A numeric column counts from the table's first column. 1 and 0 both give
                    ' that column, 3 gives two columns to the right, and negative values are used
                    ' unchanged.
                    If IsNumeric(vSpaceB) Then
                        iFound = CLng(vSpaceB)
                        If iFound > 0 Then
                            iFound = iFound - 1
                        End If

                        fxTLOOK = rngVR.Parent.Cells(libk + iRow - 1, LFX + iFound).Value
                    Else
                        ' A non-numeric column is passed to Cells as a column letter such as "C".
                        fxTLOOK = rngVR.Parent.Cells(libk + iRow - 1, vSpaceB).Value
                    End If


                    ' Only the first matching row is returned.
                    Exit For
                Else
                    strLikeContent = ""
                End If


            Next libk
        End If
        ' After a full loop with no match, libk is UBound + 1, so the result becomes "". After
        ' Exit For, or on the unregistered path where libk stays 0, the result is kept.
        If libk > UBound(vV_Return) Then
            fxTLOOK = ""
        End If


    End Function

    Public Function LookupFuzzyAllMatches(ByVal 查找值的单元格 As Excel.Range, ByVal 查找的区域范围 As Excel.Range, ByVal 返回第几列的值 As String, Optional ByVal _0精确匹配1模糊匹配 As Integer = 0) As Object
        On Error Resume Next

        Dim App As Excel.Application = GetObject(, "Excel.Application")
        Dim libk As Long
        If _registrationState = "" Then
            Dim newkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser
            Dim knls As Microsoft.Win32.RegistryKey = newkey.OpenSubKey("Software\\SCTDL")
            _registrationState = knls.GetValue("yjsf")
        End If
        If _registrationState = "" Then
            _registrationState = "KK"
        End If

        Dim vSpaceB, vV_Return As Object

        Dim LFX As Long, S_multiple As String, strLikeContent As String

        Dim vGZB, vSPB_dz As String, rngVR As Excel.Range

        Dim iRow, iFound As Long

        strLikeContent = ""
        Dim rngJG As Excel.Range
        Dim vQd_r_str As String
        Dim S_multiple_like As String, tempC As Integer
        Dim CountLarge As Long

        ' Mode 0 still uses Like, so *, ?, # and [ in the lookup value act as wildcards.
        If _0精确匹配1模糊匹配 = 0 Then
            S_multiple = 查找值的单元格.Value
        Else
            S_multiple = 查找值的单元格.Value
            S_multiple_like = ""
            ' "abc" becomes "a*b*c*" and is trimmed to "a*b*c". It matches text starting with a,
            ' ending with c, with b somewhere between.
            For tempC = 1 To Len(S_multiple)
                S_multiple_like = S_multiple_like & Mid(S_multiple, tempC, 1) & "*"
            Next
            S_multiple = Left(S_multiple_like, Len(S_multiple_like) - 1)
        End If
        Dim vSPJG As String
        vSPJG = 查找值的单元格.Address()
        vQd_r_str = Split(vSPJG, "$")(1) & "1"
        rngJG = App(vQd_r_str & ":" & vSPJG)

        CountLarge = App.Application.WorksheetFunction.CountIf(rngJG, 查找值的单元格)
        Dim vGZL As String, vGZL_Name2 As String
        vGZL_Name2 = 查找值的单元格.Parent.Parent.Name
        vGZL = 查找值的单元格.Parent.Name

        Dim vSPBD As String : vSPBD = 查找的区域范围.Address()
        Dim vGZL2 As String


        vGZL2 = 查找的区域范围.Parent.Name

        Dim vGZL3 As String
        vGZL3 = 查找的区域范围.Parent.Parent.Name


        Dim vSPBD_c1 As String, vSPBD_c2 As String
        Dim vSPBD_r1 As String, vSPBD_r2 As String, _
            vSPBD_last As String


        Dim vTempStr1 As String, vTempStr2 As String

        vSPBD_c1 = Split(vSPBD, ":")(0)
        vSPBD_c2 = Split(vSPBD, ":")(1)
        vSPBD_r1 = Split(vSPBD_c2, "$")(1)

        vSPBD_r2 = Split(vSPBD_c2, "$")(2)
        If vSPBD_r2 = "" Then
            vSPBD_last = App.Workbooks(vGZL3).Sheets(vGZL2).UsedRange.EntireColumn.rows.Count
            If vSPBD_last <= 65536 Then
                vSPBD_r2 = App.Workbooks(vGZL3).Sheets(vGZL2).Range(vSPBD_c1 & "65536").end(3).Row
            Else
                vSPBD_r2 = App.Workbooks(vGZL3).Sheets(vGZL2).Range(vSPBD_c1 & "1048576").end(3).Row
            End If
            vSPBD_c1 = vSPBD_c1 & "1"
        End If
        If vGZL_Name2 = vGZL3 Then
            vTempStr1 = ""
            If vGZL = vGZL2 Then
                vTempStr2 = "'" & vGZL2 & "'!"
            Else
                vTempStr2 = "'" & vGZL2 & "'!"
            End If
        Else
            vTempStr1 = "'[" & vGZL3 & "]"
            vTempStr2 = vGZL2 & "'!"
        End If

        vSPB_dz = vTempStr1 & vTempStr2 & vSPBD_c1

        vSpaceB = 返回第几列的值
        rngVR = App(vSPB_dz & ":" & vSPBD_r1 & vSPBD_r2)

        vV_Return = rngVR.Value

        iRow = rngVR.Row
        LFX = rngVR.Column

        ' Unlike the other two functions, this returns at once when unregistered.
        If _registrationState = "KK" And 查找值的单元格.Row > 50 Then
            LookupFuzzyAllMatches = "【未注册】50行内有效"
            Exit Function
        End If


        For libk = 1 To UBound(vV_Return)


            ' Only the table's first column is tested.
            If vV_Return(libk, 1) Like S_multiple Then
                If IsNumeric(vSpaceB) Then
                    iFound = CLng(vSpaceB)
                    If iFound > 0 Then
                        iFound = iFound - 1
                    End If

                    vGZB = rngVR.Parent.Cells(libk + iRow - 1, LFX + iFound).Value
                Else
                    vGZB = rngVR.Parent.Cells(libk + iRow - 1, vSpaceB).Value
                End If

                ' Every match is appended after a full-width comma. Right drops the leading one,
                ' so matches "x" and "y" give "x，y".
                strLikeContent = strLikeContent & "，" & vGZB

            End If
        Next libk

        If strLikeContent <> "" Then
            LookupFuzzyAllMatches = Right(strLikeContent, Len(strLikeContent) - 1)
            strLikeContent = ""
        Else
            LookupFuzzyAllMatches = ""
        End If


    End Function

    Public Function fxDGLOOK(ByVal 查找值的单元格 As Excel.Range, ByVal 查找的区域范围 As Excel.Range, ByVal 返回第几列的值 As String, ByVal 返回第几个值 As Integer) As Object
        On Error Resume Next

        Dim App As Excel.Application = GetObject(, "Excel.Application")

        Dim libk As Long
        If _registrationState = "" Then
            Dim newkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser
            Dim knls As Microsoft.Win32.RegistryKey = newkey.OpenSubKey("Software\\SCTDL")
            _registrationState = knls.GetValue("yjsf")
        End If
        If _registrationState = "" Then
            _registrationState = "KK"
        End If

        Dim vSpaceB, vV_Return As Object

        Dim LFX As Long, S_multiple As String

        Dim vSPB_dz As String, rngVR As Excel.Range
        Dim iRow, iFound As Long
        Dim nthTarget As Long

        S_multiple = 查找值的单元格.Value

        Dim vSPJG As String, vSPJG_Name As String
        vSPJG = 查找值的单元格.Address()
        vSPJG_Name = Split(vSPJG, "$")(1) & "1"
        Dim rngCZG As Excel.Range
        rngCZG = App(vSPJG_Name & ":" & vSPJG)
        nthTarget = 返回第几个值

        Dim vGZL As String, vGZL_Name2 As String
        Dim multipleC As Long
        vGZL_Name2 = 查找值的单元格.Parent.Parent.Name
        vGZL = 查找值的单元格.Parent.Name

        Dim vSPBD As String : vSPBD = 查找的区域范围.Address()
        Dim vGZL2 As String


        vGZL2 = 查找的区域范围.Parent.Name

        Dim vGZL3 As String
        vGZL3 = 查找的区域范围.Parent.Parent.Name


        Dim vSPBD_c1 As String, vSPBD_c2 As String
        Dim vSPBD_r1 As String, vSPBD_r2 As String, _
            vSPBD_last As String


        Dim vTempStr1 As String, vTempStr2 As String

        vSPBD_c1 = Split(vSPBD, ":")(0)
        vSPBD_c2 = Split(vSPBD, ":")(1)
        vSPBD_r1 = Split(vSPBD_c2, "$")(1)

        vSPBD_r2 = Split(vSPBD_c2, "$")(2)
        If vSPBD_r2 = "" Then
            vSPBD_last = App.Workbooks(vGZL3).Sheets(vGZL2).UsedRange.EntireColumn.rows.Count
            If vSPBD_last <= 65536 Then
                vSPBD_r2 = App.Workbooks(vGZL3).Sheets(vGZL2).Range(vSPBD_c1 & "65536").End(3).Row
            Else
                vSPBD_r2 = App.Workbooks(vGZL3).Sheets(vGZL2).Range(vSPBD_c1 & "1048576").End(3).Row
            End If
            vSPBD_c1 = vSPBD_c1 & "1"
        End If
        If vGZL_Name2 = vGZL3 Then
            vTempStr1 = ""
            If vGZL = vGZL2 Then
                vTempStr2 = "'" & vGZL2 & "'!"
            Else
                vTempStr2 = "'" & vGZL2 & "'!"
            End If
        Else
            vTempStr1 = "'[" & vGZL3 & "]"
            vTempStr2 = vGZL2 & "'!"
        End If

        vSPB_dz = vTempStr1 & vTempStr2 & vSPBD_c1

        vSpaceB = 返回第几列的值
        rngVR = App(vSPB_dz & ":" & vSPBD_r1 & vSPBD_r2)

        vV_Return = rngVR.Value
        iRow = rngVR.Row
        LFX = rngVR.Column

        If _registrationState = "KK" And 查找值的单元格.Row > 50 Then
            fxDGLOOK = "【未注册】50行内有效"
        Else

            For libk = 1 To UBound(vV_Return)
                ' Like with Option Compare Text acts as case-insensitive equality unless the
                ' lookup value holds wildcards.
                If vV_Return(libk, 1) Like S_multiple Then

                    ' The count starts at 0, so an n of 1 returns the first match. An n of zero, a
                    ' negative n or an n above the match count leaves the result "".
                    multipleC = multipleC + 1
                    If multipleC = nthTarget Then

                        If IsNumeric(vSpaceB) Then
                            iFound = CLng(vSpaceB)
                            If iFound > 0 Then
                                iFound = iFound - 1
                            End If

                            fxDGLOOK = rngVR.Parent.Cells(libk + iRow - 1, LFX + iFound).Value
                        Else
                            fxDGLOOK = rngVR.Parent.Cells(libk + iRow - 1, vSpaceB).Value
                        End If

                        Exit For

                    End If
                End If
            Next libk
        End If
        If libk > UBound(vV_Return) Then
            fxDGLOOK = ""
        End If

    End Function


End Class
