' Provides three worksheet functions that look data up through the running Excel instance, which
' each of them gets with GetObject. LookupRegion takes the first six characters of a cell and
' reads one field for that code from table dz in an Access file named sf.mdb, whose folder comes
' from the registry. fxNLOOK turns the lookup text into a wildcard pattern and uses MATCH and
' INDEX over a range. fxDLOOK returns the nth match, where n is how often the value has appeared
' in its own column so far. All three share _registrationState, read from the registry only while
' it is empty and set to "KK" when nothing is found; while it is "KK", calling cells below row 50
' get a notice instead of a result.
Option Compare Text

Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class ChineseTextConverter

    ''' <summary>
    ''' The mode argument picks the field: 0 address, 1 province, 2 city, 3 town; any other number
    ''' returns "". Because errors resume at the next statement, a missing key, file or record
    ''' leaves sReturn at "".
    ''' </summary>
    Public Function LookupRegion(身份证号 As Excel.Range, Optional ByVal _0省市县_1省_2市_3县 As Integer = 0) As String
        On Error Resume Next
        Dim areaCode As String, excelVersion As Long
        Dim mfID As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser
        Dim key As Microsoft.Win32.RegistryKey
        Dim hreg As String

        ' The state is cached on the class, so the registry is read again only while the cached
        ' value is still empty.
        If _registrationState = "" Then
            key = mfID.OpenSubKey("Software\\SCTDL")
            _registrationState = key.GetValue("yjsf")
        End If

        ' hreg is joined straight onto "sf.mdb", so the stored folder path must end with a
        ' separator.
        key = mfID.OpenSubKey("Software\\FcExcel")
        hreg = key.GetValue("hreg")
        key.Close()

        If _registrationState = "" Then _registrationState = "KK"

        ' For a value such as "123456789012345678" the area code is "123456".
        areaCode = Left(身份证号.Value, 6)
        ' The limit applies to the row of the calling cell, so rows 1 to 50 still get results in
        ' this state.
        If _registrationState = "KK" And 身份证号.Row > 50 Then
            LookupRegion = "【未注册】50行内有效"

        Else

            Dim objExcel As Excel.Application, sReturn As String
            Dim connection As Object
            ' The reported version is compared as a number: versions above 12 open the file with
            ' the ACE provider, and 12 or lower fall back to Jet.
            objExcel = GetObject(, "Excel.Application")
            excelVersion = objExcel.Application.Version
            sReturn = ""
            connection = CreateObject("adodb.connection", "")
            Dim recordset As Object
            recordset = CreateObject("ADODB.recordset", "")
            If excelVersion > 12 Then
                connection.Open("provider=Microsoft.ACE.OLEDB.12.0;data source=" & hreg & "sf.mdb;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DATABASE_PASSWORD")
            Else
                connection.Open("provider=Microsoft.jet.OLEDB.4.0;data source=" & hreg & "sf.mdb;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DATABASE_PASSWORD")
            End If
            Dim areaNumber As Long
            ' CLng drops leading zeros, so "012345" is queried as 12345 against the 区号 column.
            areaNumber = CLng(areaCode)
            ' Cursor type 1 and lock type 3 are the ADO keyset and optimistic constants; only the
            ' first returned record is read below.
            recordset.Open("select *  from dz where 区号=" & areaNumber & "", connection, 1, 3)

            If _0省市县_1省_2市_3县 = 0 Then
                sReturn = recordset.Fields("地址").value
            ElseIf _0省市县_1省_2市_3县 = 1 Then
                sReturn = recordset.Fields("省份").value
            ElseIf _0省市县_1省_2市_3县 = 2 Then
                sReturn = recordset.Fields("市区").value
            ElseIf _0省市县_1省_2市_3县 = 3 Then
                sReturn = recordset.Fields("乡镇").value
            End If

            LookupRegion = sReturn
            ' Both ADO objects are closed on this branch only; the unregistered branch never opens
            ' them.
            recordset.Close()
            connection.Close()
            recordset = Nothing
            connection = Nothing
        End If
    End Function

    ''' <summary>
    ''' 返回第几列的值 is either a 1-based column number counted from the range's first column or a column
    ''' letter.
    ''' </summary>
    Public Function fxNLOOK(查找的内容 As Excel.Range, 查找的区域范围 As Excel.Range, 返回第几列的值 As String) As Object
        On Error Resume Next    '局部错误跳转语句

        Dim lookupBook As String, lookupSheet As String, tableBook As String
        Dim key As Microsoft.Win32.RegistryKey

        Dim keyColumn As Excel.Range, resultCells As Excel.Range

        Dim tableRow As Long
        Dim tableColumn As Long
        Dim tableStart As String

        If _registrationState = "" Then
            key = My.Computer.Registry.CurrentUser.OpenSubKey("Software\\SCTDL")
            _registrationState = key.GetValue("yjsf")
        End If
        '如果密码为空，设置另一个密码---该密码不可能通过加密算法获得
        If _registrationState = "" Then _registrationState = "KK"

        '读取工作簿和表名
        Dim objExcel As Excel.Application
        objExcel = GetObject(, "Excel.Application")
        ' Parent of a range is its sheet and Parent.Parent is its workbook; the names are compared
        ' later to build the range prefix.
        lookupBook = 查找的内容.Parent.Parent.Name
        lookupSheet = 查找的内容.Parent.Name

        '处理跨表的情况

        Dim tableSheet As String
        tableSheet = 查找的区域范围.Parent.Name
        tableBook = 查找的区域范围.Parent.Parent.Name
        Dim lastRow As String
        Dim firstCell As String, lastCell As String, resultColumn As String
        Dim sheetPrefix As String, resultStart As String, firstColumn As String, bookPrefix As String, sheetRows As String
        ' For "$A$2:$C$100", firstCell is "$A$2" and lastCell is "$C$100", and splitting on "$"
        ' gives firstColumn "A" and lastRow "100".
        firstCell = Split(查找的区域范围.Address, ":")(0)  '左上角取得字符串
        lastCell = Split(查找的区域范围.Address, ":")(1) '右下角

        firstColumn = Split(firstCell, "$")(1)

        lastRow = Split(lastCell, "$")(2)
        ' A whole-column address such as $A:$C has no row part, so lastRow stays empty. The last
        ' row then comes from End(3), which is xlUp, run from the sheet's bottom row in the
        ' first column.
        If lastRow = "" Then
            ' The row count of a whole column tells the sheet size, so the upward search starts
            ' from the bottom row that actually exists.
            sheetRows = objExcel.Workbooks(tableBook).Sheets(tableSheet).UsedRange.EntireColumn.rows.Count
            If sheetRows <= 65536 Then
                lastRow = objExcel.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "65536").End(3).Row  '获取最后一个非空白单元格的行号
            Else
                lastRow = objExcel.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "1048576").End(3).Row
            End If
            ' For a column-only address, firstCell is "$A" and becomes "$A1", so the search range
            ' starts at row 1.
            firstCell = firstCell & "1"
        End If

        ' With the same sheet or another sheet the prefix is "'Sheet2'!", and with another
        ' workbook "'[Book2.xlsx]Sheet2'!".
        If lookupBook = tableBook Then
            bookPrefix = ""
            If lookupSheet = tableSheet Then
                sheetPrefix = "'" & tableSheet & "'!" '处理同一个工作表的情况
            Else
                sheetPrefix = "'" & tableSheet & "'!"
            End If
        Else
            bookPrefix = "'" & "[" & tableBook & "]"
            sheetPrefix = tableSheet & "'!"
        End If
        ' An example result is "'Sheet2'!$A$2", which both ranges below are built from.
        tableStart = bookPrefix & sheetPrefix & firstCell

        ' Only the first column is used for matching, for example "'Sheet2'!$A$2:A100".
        keyColumn = objExcel.Range(tableStart & ":" & firstColumn & lastRow)
        tableRow = keyColumn.Row
        tableColumn = keyColumn.Column
        Dim columnOffset As Long
        If IsNumeric(返回第几列的值) Then

            columnOffset = 返回第几列的值 - 1
            ' With 3 and a range starting in column A, the offset is 2, Cells gives "$C$2", and
            ' the split keeps "C".
            resultColumn = Split(objExcel.Cells(tableRow, tableColumn + columnOffset).Address, "$")(1)
        Else
            ' Cells accepts a column letter as its second argument, so "C" resolves the same way.
            resultColumn = Split(objExcel.Cells(tableRow, 返回第几列的值).Address, "$")(1)
        End If


        resultStart = bookPrefix & sheetPrefix & resultColumn & tableRow
        ' The result column spans the same rows as keyColumn, so a MATCH position indexes the same
        ' row in both.
        resultCells = objExcel.Range(resultStart & ":" & resultColumn & lastRow)

        Dim lookupValue As String
        lookupValue = 查找的内容.Value
        Dim pattern As String, i As Integer
        pattern = "" '初始化值
        ' Each character is followed by "*", so "abc" becomes "a*b*c*".
        For i = 1 To Len(lookupValue)
            pattern = pattern & Mid(lookupValue, i, 1) & "*"
        Next
        lookupValue = Left(pattern, Len(pattern) - 1)

        If _registrationState = "KK" And 查找的内容.Row > 50 Then
            fxNLOOK = "【未注册】50行内有效"
        Else
            ' With match type 0, MATCH treats "*" as a wildcard, so "a*b*c*" finds the first key
            ' that starts with a and has b and then c later on.
            fxNLOOK = objExcel.WorksheetFunction.Index(resultCells, objExcel.WorksheetFunction.Match(pattern, keyColumn, 0))

        End If
    End Function

    ''' <summary>
    ''' Repeated values are told apart by position: the third "x" in a column returns the row of the
    ''' third "x" found in the table.
    ''' </summary>
    Function fxDLOOK(查找值的单元格 As Excel.Range, 查找的区域范围 As Excel.Range, 返回第几列的值 As String, Optional _0精确匹配1模糊匹配 As Integer = 0) As Object
        On Error Resume Next

        Dim i As Long, tableRow As Long, matchCount As Long

        Dim pattern As String, key As Microsoft.Win32.RegistryKey
        Dim tableAddress As String, tableSheet As String, cellsAbove As Excel.Range, table As Excel.Range

        Dim lookupSheet As String, lookupBook As String

        Dim columnTop As String
        Dim lookupAddress As String
        Dim tableValues As Object, tableColumn As Long

        Dim objExcel As Excel.Application
        objExcel = GetObject(, "Excel.Application")

        If _registrationState = "" Then
            key = My.Computer.Registry.CurrentUser.OpenSubKey("Software\\SCTDL")
            _registrationState = key.GetValue("yjsf")
        End If
        '如果密码为空，设置另一个密码---该密码不可能通过加密算法获得
        If _registrationState = "" Then _registrationState = "KK"

        Dim occurrence As Long

        ' Mode 0 uses the cell as a Like pattern as it stands. Mode 1 wraps it in "*" for a
        ' contains match. Option Compare Text makes both case-insensitive.
        If _0精确匹配1模糊匹配 = 0 Then       '精确匹配和模糊匹配
            pattern = 查找值的单元格.Value
        Else
            pattern = "*" & 查找值的单元格.Value & "*"
        End If
        '-----------------查找的数据是否唯一时-----------------------

        lookupAddress = 查找值的单元格.Address
        ' For "$B$7" the column is "B", so cellsAbove is B1:$B$7.
        columnTop = Split(lookupAddress, "$")(1)
        columnTop = columnTop & "1"
        cellsAbove = 查找值的单元格.Parent.Range(columnTop & ":" & lookupAddress)
        ' COUNTIF treats the cell's value as its criterion and counts every earlier copy plus this
        ' one, giving the occurrence to return.
        occurrence = objExcel.WorksheetFunction.CountIf(cellsAbove, 查找值的单元格.Value)

        '--------------------------------------------------------------
        lookupBook = 查找值的单元格.Parent.Parent.Name
        lookupSheet = 查找值的单元格.Parent.Name
        '处理跨表处理
        tableAddress = 查找的区域范围.Address
        tableSheet = 查找的区域范围.Parent.Name
        Dim tableBook As String
        tableBook = 查找的区域范围.Parent.Parent.Name
        Dim lastRow As String
        Dim firstCell As String, lastCell As String
        Dim sheetPrefix As String, tableStart As String, lastColumn As String, bookPrefix As String, sheetRows As String
        firstCell = Split(tableAddress, ":")(0)
        lastCell = Split(tableAddress, ":")(1)
        ' Unlike fxNLOOK, the table spans up to the last column of the given range, so its values
        ' array holds every column.
        lastColumn = Split(lastCell, "$")(1)
        lastRow = Split(lastCell, "$")(2)
        If lastRow = "" Then
            sheetRows = objExcel.Workbooks(tableBook).Sheets(tableSheet).UsedRange.EntireColumn.rows.Count
            If sheetRows <= 65536 Then
                lastRow = objExcel.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "65536").End(3).Row  '获取最后一个非空白单元格的行号
            Else
                lastRow = objExcel.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "1048576").End(3).Row
            End If
            firstCell = firstCell & "1"
        End If
        If lookupBook = tableBook Then
            bookPrefix = ""
            If lookupSheet = tableSheet Then
                sheetPrefix = "'" & tableSheet & "'!" '处理同一个工作表的情况
            Else
                sheetPrefix = "'" & tableSheet & "'!"
            End If
        Else
            bookPrefix = "'" & "[" & tableBook & "]"
            sheetPrefix = tableSheet & "'!"
        End If
        tableStart = bookPrefix & sheetPrefix & firstCell
        Dim columnOffset As Long
        table = objExcel.Range(tableStart & ":" & lastColumn & lastRow)
        ' A multi-cell range yields a 1-based two-dimensional array; only column 1 is tested
        ' below.
        tableValues = table.Value


        tableRow = table.Row
        tableColumn = table.Column

        If _registrationState = "KK" And 查找值的单元格.Row > 50 Then
            fxDLOOK = "【未注册】50行内有效"
        Else

            For i = 1 To UBound(tableValues)
                ' The test uses Like with the pattern from mode 0 or 1, not COUNTIF's rules.
                If tableValues(i, 1) Like pattern Then
                    matchCount = matchCount + 1
                    If matchCount = occurrence Then
                        If IsNumeric(返回第几列的值) Then
                            columnOffset = 返回第几列的值
                            ' A number of 0 is kept at offset 0, so both 0 and 1 return the first
                            ' column.
                            If columnOffset > 0 Then columnOffset = columnOffset - 1
                            ' i is 1 at the table's top row, so i + tableRow - 1 is the sheet row
                            ' of the match.
                            fxDLOOK = table.Parent.Cells(i + tableRow - 1, tableColumn + columnOffset).Value
                        Else
                            fxDLOOK = table.Parent.Cells(i + tableRow - 1, 返回第几列的值).Value
                        End If
                        Exit For
                    End If
                End If
            Next i
        End If

        ' When the loop ends without Exit For, i is one past UBound and the result is "". In the
        ' unregistered branch i stays 0, so the notice is kept.
        If i > UBound(tableValues) Then
            fxDLOOK = ""
        End If

    End Function

End Class
