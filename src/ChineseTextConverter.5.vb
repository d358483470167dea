' Provides three worksheet lookups that find rows in an Excel table range and return a value from
' a chosen column of the matching row. Each lookup reads a registration value from the current
' user's registry once into the shared `_registrationState` field. Each then turns the table range
' into address text, resolves it against the running Excel instance, and scans the table's value
' array row by row. `fxTLOOK` matches several key cells joined together and returns the first hit.
' `LookupFuzzyAllMatches` joins every `Like` hit. `fxDGLOOK` returns the nth `Like` hit. Option
' Compare Text makes every `=` and `Like` comparison here case-insensitive.
Option Compare Text

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Win32

Partial Public Class ChineseTextConverter

    ''' <summary>
    ''' Returns the value from the first table row whose leading columns, joined as text, equal the
    ''' joined text of the key cells, or "" when no row matches.
    ''' </summary>
    Public Function fxTLOOK(ByVal 查找值的单元格_多个 As Excel.Range, ByVal 查找的区域范围 As Excel.Range, _
    ByVal 返回第几列的值 As String) As Object
        ' Any failing statement is skipped rather than raised, so a missing registry key, an
        ' unresolved address or a bad cell read leaves variables at their current values.
        On Error Resume Next

        ' Attaches to the Excel instance that is already running, which is used later to resolve
        ' workbooks, sheets and address text.
        Dim App As Excel.Application = GetObject(, "Excel.Application")

        Dim i As Long, j As Long
        ' The registry is read only while the field is empty, so later calls on the same instance
        ' reuse the stored value.
        If _registrationState = "" Then
            Dim newkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser
            Dim knls As Microsoft.Win32.RegistryKey = newkey.OpenSubKey("Software\\SCTDL")
            _registrationState = knls.GetValue("yjsf")
        End If
        ' If the key or value is absent, the read above fails silently and the field stays empty,
        ' so it falls back to "KK".
        If _registrationState = "" Then
            _registrationState = "KK"
        End If

        Dim tableValues As Object

        Dim tableColumn As Long, lookupKey As String, rowKey As String

        Dim keyColumns, tableStart As String, table As Excel.Range
        Dim tableRow, columnOffset As Long

        lookupKey = "" : rowKey = ""
        ' The width of the key range sets how many leading table columns are joined per row; two
        ' key cells mean columns 1 and 2 of each row.
        keyColumns = 查找值的单元格_多个.Columns.Count


        Dim cell As Excel.Range

        ' For Each walks the cells row by row, left to right, so key cells holding "A" and "01"
        ' give "A01".
        For Each cell In 查找值的单元格_多个.Cells
            lookupKey = lookupKey & cell.Value
        Next


        Dim lookupSheet As String, lookupBook As String
        ' The book and sheet names of the key cells are compared with the table's below to decide
        ' how much prefix the address needs.
        lookupBook = 查找值的单元格_多个.Parent.Parent.Name
        lookupSheet = 查找值的单元格_多个.Parent.Name

        Dim tableAddress As String : tableAddress = 查找的区域范围.Address()
        Dim tableSheet As String


        tableSheet = 查找的区域范围.Parent.Name

        Dim tableBook As String
        tableBook = 查找的区域范围.Parent.Parent.Name


        Dim firstCell As String, lastCell As String
        Dim lastColumn As String, lastRow As String, _
            sheetRows As String


        Dim bookPrefix As String, sheetPrefix As String

        ' For "$A$2:$D$100", firstCell is "$A$2" and lastCell "$D$100". Splitting lastCell on "$"
        ' gives "", "D", "100", so lastColumn holds "D" and lastRow holds "100".
        firstCell = Split(tableAddress, ":")(0)
        lastCell = Split(tableAddress, ":")(1)
        lastColumn = Split(lastCell, "$")(1)

        ' A whole-column reference such as "$A:$D" has no row part, so this index fails, the
        ' assignment is skipped under On Error Resume Next, and lastRow stays empty. That sends
        ' whole-column tables into the branch below.
        lastRow = Split(lastCell, "$")(2)
        If lastRow = "" Then
            ' The whole-column row count tells the older 65536-row sheet size from the larger one.
            ' End(3) then moves up from the bottom of the first column to its last filled cell,
            ' e.g. "$A65536" up to row 120.
            sheetRows = App.Workbooks(tableBook).Sheets(tableSheet).UsedRange.EntireColumn.rows.Count
            If sheetRows <= 65536 Then
                lastRow = App.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "65536").End(3).Row
            Else
                lastRow = App.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "1048576").End(3).Row
            End If
            ' For "$A:$D", firstCell becomes "$A1", so the table runs from row 1 to the last
            ' filled row found above.
            firstCell = firstCell & "1"
        End If
        ' When the table is in the same workbook, only the quoted sheet name is prefixed, e.g.
        ' "'Sheet1'!".
        If lookupBook = tableBook Then
            bookPrefix = ""
            If lookupSheet = tableSheet Then
                sheetPrefix = "'" & tableSheet & "'!"
            Else
                sheetPrefix = "'" & tableSheet & "'!"
            End If
        Else
            ' A table in another workbook gets a bracketed book prefix, which together with the
            ' sheet part gives text like "'[Book2.xlsx]Sheet1'!".
            bookPrefix = "'[" & tableBook & "]"
            sheetPrefix = tableSheet & "'!"
        End If

        tableStart = bookPrefix & sheetPrefix & firstCell

        ' For "$A$2:$D$100" on Sheet1 this builds "'Sheet1'!$A$2:D100".
        table = App(tableStart & ":" & lastColumn & lastRow)

        ' Value on a multi-cell range is a two-dimensional array starting at 1, so array row i is
        ' sheet row i + tableRow - 1, e.g. i = 1 with a table starting on row 2 is sheet row 2.
        tableValues = table.Value
        tableRow = table.Row
        tableColumn = table.Column

        ' With the fallback state, a key range starting below row 50 gets a fixed notice instead
        ' of a scan. i stays 0, so the check after the loop keeps the notice.
        If _registrationState = "KK" And 查找值的单元格_多个.Row > 50 Then
            fxTLOOK = "【未注册】50行内有效"
        Else

            ' Rows are scanned top to bottom, so the first match wins.
            For i = 1 To UBound(tableValues)
                For j = 1 To CLng(keyColumns)
                    rowKey = rowKey & tableValues(i, j)
                Next j


                If rowKey = lookupKey Then



                    ' A numeric column number n counts from the table's first column, so "3" on a
                    ' table starting at column B reads column D. Values of 0 or below are used
                    ' unchanged as offsets, so "0" reads the first column.
                    If IsNumeric(返回第几列的值) Then
                        columnOffset = CLng(返回第几列的值)
                        If columnOffset > 0 Then
                            columnOffset = columnOffset - 1
                        End If

                        fxTLOOK = table.Parent.Cells(i + tableRow - 1, tableColumn + columnOffset).Value
                    Else
                        ' Non-numeric text is passed straight to Cells as a column letter, e.g.
                        ' "F", regardless of where the table starts.
                        fxTLOOK = table.Parent.Cells(i + tableRow - 1, 返回第几列的值).Value
                    End If


                    Exit For
                Else
                    ' The row key is rebuilt from empty for each row. After a match it is not
                    ' cleared, because the loop exits.
                    rowKey = ""
                End If


            Next i
        End If
        ' After a full loop with no match, i is UBound + 1, so the result becomes "". After
        ' Exit For, or on the unregistered path where i stays 0, the result is kept.
        If i > UBound(tableValues) Then
            fxTLOOK = ""
        End If


    End Function

    ''' <summary>
    ''' Returns a "，"-joined list of the chosen column's values from every table row whose first
    ''' column matches the lookup cell. The cell's value is used as a `Like` pattern, either as
    ''' given or with "*" between its characters in fuzzy mode.
    ''' </summary>
    Public Function LookupFuzzyAllMatches(ByVal 查找值的单元格 As Excel.Range, ByVal 查找的区域范围 As Excel.Range, ByVal 返回第几列的值 As String, Optional ByVal _0精确匹配1模糊匹配 As Integer = 0) As Object
        On Error Resume Next

        Dim App As Excel.Application = GetObject(, "Excel.Application")
        Dim i As Long
        If _registrationState = "" Then
            Dim newkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser
            Dim knls As Microsoft.Win32.RegistryKey = newkey.OpenSubKey("Software\\SCTDL")
            _registrationState = knls.GetValue("yjsf")
        End If
        If _registrationState = "" Then
            _registrationState = "KK"
        End If

        Dim tableValues As Object

        Dim tableColumn As Long, pattern As String, results As String

        Dim matchValue, tableStart As String, table As Excel.Range

        Dim tableRow, columnOffset As Long

        results = ""
        Dim cellsAbove As Excel.Range
        Dim columnTop As String
        Dim starredPattern As String, c As Integer
        Dim occurrence As Long

        ' In exact mode the cell text is the pattern as is, so any `Like` wildcard characters in
        ' it still act as wildcards.
        If _0精确匹配1模糊匹配 = 0 Then
            pattern = 查找值的单元格.Value
        Else
            pattern = 查找值的单元格.Value
            starredPattern = ""
            ' Fuzzy mode puts "*" after each character and trims the last one, turning "abc" into
            ' "a*b*c", which matches "aXXbYc".
            For c = 1 To Len(pattern)
                starredPattern = starredPattern & Mid(pattern, c, 1) & "*"
            Next
            pattern = Left(starredPattern, Len(starredPattern) - 1)
        End If
        Dim lookupAddress As String
        lookupAddress = 查找值的单元格.Address()
        columnTop = Split(lookupAddress, "$")(1) & "1"
        cellsAbove = App(columnTop & ":" & lookupAddress)

        occurrence = App.Application.WorksheetFunction.CountIf(cellsAbove, 查找值的单元格)
        Dim lookupSheet As String, lookupBook As String
        lookupBook = 查找值的单元格.Parent.Parent.Name
        lookupSheet = 查找值的单元格.Parent.Name

        Dim tableAddress As String : tableAddress = 查找的区域范围.Address()
        Dim tableSheet As String


        tableSheet = 查找的区域范围.Parent.Name

        Dim tableBook As String
        tableBook = 查找的区域范围.Parent.Parent.Name


        Dim firstCell As String, lastCell As String
        Dim lastColumn As String, lastRow As String, _
            sheetRows As String


        Dim bookPrefix As String, sheetPrefix As String

        ' The table address is parsed and resolved exactly as in fxTLOOK, including the
        ' whole-column case.
        firstCell = Split(tableAddress, ":")(0)
        lastCell = Split(tableAddress, ":")(1)
        lastColumn = Split(lastCell, "$")(1)

        lastRow = Split(lastCell, "$")(2)
        If lastRow = "" Then
            sheetRows = App.Workbooks(tableBook).Sheets(tableSheet).UsedRange.EntireColumn.rows.Count
            If sheetRows <= 65536 Then
                lastRow = App.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "65536").end(3).Row
            Else
                lastRow = App.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "1048576").end(3).Row
            End If
            firstCell = firstCell & "1"
        End If
        If lookupBook = tableBook Then
            bookPrefix = ""
            If lookupSheet = tableSheet Then
                sheetPrefix = "'" & tableSheet & "'!"
            Else
                sheetPrefix = "'" & tableSheet & "'!"
            End If
        Else
            bookPrefix = "'[" & tableBook & "]"
            sheetPrefix = tableSheet & "'!"
        End If

        tableStart = bookPrefix & sheetPrefix & firstCell

        table = App(tableStart & ":" & lastColumn & lastRow)

        tableValues = table.Value

        tableRow = table.Row
        tableColumn = table.Column

        ' Unlike the other two lookups, this one returns the notice and leaves immediately.
        If _registrationState = "KK" And 查找值的单元格.Row > 50 Then
            LookupFuzzyAllMatches = "【未注册】50行内有效"
            Exit Function
        End If


        For i = 1 To UBound(tableValues)


            ' Only the table's first column is tested against the pattern. The return column is
            ' chosen by the same numeric or letter rule as in fxTLOOK.
            If tableValues(i, 1) Like pattern Then
                If IsNumeric(返回第几列的值) Then
                    columnOffset = CLng(返回第几列的值)
                    If columnOffset > 0 Then
                        columnOffset = columnOffset - 1
                    End If

                    matchValue = table.Parent.Cells(i + tableRow - 1, tableColumn + columnOffset).Value
                Else
                    matchValue = table.Parent.Cells(i + tableRow - 1, 返回第几列的值).Value
                End If

                ' Each hit is prefixed with a full-width comma, so two hits "x" and "y" build
                ' "，x，y".
                results = results & "，" & matchValue

            End If
        Next i

        If results <> "" Then
            ' Dropping the first character removes the leading comma, giving "x，y".
            LookupFuzzyAllMatches = Right(results, Len(results) - 1)
            results = ""
        Else
            LookupFuzzyAllMatches = ""
        End If


    End Function

    ''' <summary>
    ''' Returns the chosen column's value from the nth table row whose first column matches the
    ''' lookup cell's value as a `Like` pattern, with n taken from 返回第几个值, or "" when fewer rows
    ''' match.
    ''' </summary>
    Public Function fxDGLOOK(ByVal 查找值的单元格 As Excel.Range, ByVal 查找的区域范围 As Excel.Range, ByVal 返回第几列的值 As String, ByVal 返回第几个值 As Integer) As Object
        On Error Resume Next

        Dim App As Excel.Application = GetObject(, "Excel.Application")

        Dim i As Long
        If _registrationState = "" Then
            Dim newkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser
            Dim knls As Microsoft.Win32.RegistryKey = newkey.OpenSubKey("Software\\SCTDL")
            _registrationState = knls.GetValue("yjsf")
        End If
        If _registrationState = "" Then
            _registrationState = "KK"
        End If

        Dim tableValues As Object

        Dim tableColumn As Long, pattern As String

        Dim tableStart As String, table As Excel.Range
        Dim tableRow, columnOffset As Long

        ' The cell value is the pattern as is, with no added wildcards.
        pattern = 查找值的单元格.Value

        Dim lookupAddress As String, columnTop As String
        lookupAddress = 查找值的单元格.Address()
        columnTop = Split(lookupAddress, "$")(1) & "1"
        Dim cellsAbove As Excel.Range
        cellsAbove = App(columnTop & ":" & lookupAddress)

        Dim lookupSheet As String, lookupBook As String
        Dim matchCount As Long
        lookupBook = 查找值的单元格.Parent.Parent.Name
        lookupSheet = 查找值的单元格.Parent.Name

        Dim tableAddress As String : tableAddress = 查找的区域范围.Address()
        Dim tableSheet As String


        tableSheet = 查找的区域范围.Parent.Name

        Dim tableBook As String
        tableBook = 查找的区域范围.Parent.Parent.Name


        Dim firstCell As String, lastCell As String
        Dim lastColumn As String, lastRow As String, _
            sheetRows As String


        Dim bookPrefix As String, sheetPrefix As String

        firstCell = Split(tableAddress, ":")(0)
        lastCell = Split(tableAddress, ":")(1)
        lastColumn = Split(lastCell, "$")(1)

        lastRow = Split(lastCell, "$")(2)
        If lastRow = "" Then
            sheetRows = App.Workbooks(tableBook).Sheets(tableSheet).UsedRange.EntireColumn.rows.Count
            If sheetRows <= 65536 Then
                lastRow = App.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "65536").End(3).Row
            Else
                lastRow = App.Workbooks(tableBook).Sheets(tableSheet).Range(firstCell & "1048576").End(3).Row
            End If
            firstCell = firstCell & "1"
        End If
        If lookupBook = tableBook Then
            bookPrefix = ""
            If lookupSheet = tableSheet Then
                sheetPrefix = "'" & tableSheet & "'!"
            Else
                sheetPrefix = "'" & tableSheet & "'!"
            End If
        Else
            bookPrefix = "'[" & tableBook & "]"
            sheetPrefix = tableSheet & "'!"
        End If

        tableStart = bookPrefix & sheetPrefix & firstCell

        table = App(tableStart & ":" & lastColumn & lastRow)

        tableValues = table.Value
        tableRow = table.Row
        tableColumn = table.Column

        ' As in fxTLOOK, the notice is set and the scan is skipped, and i stays 0, so the final
        ' check leaves the notice in place.
        If _registrationState = "KK" And 查找值的单元格.Row > 50 Then
            fxDGLOOK = "【未注册】50行内有效"
        Else

            For i = 1 To UBound(tableValues)
                If tableValues(i, 1) Like pattern Then

                    ' Hits are counted in row order, so n = 2 selects the second matching row from
                    ' the top.
                    matchCount = matchCount + 1
                    ' The count starts at 1 on the first hit, so an n of 0 or below never matches
                    ' and the result ends as "".
                    If matchCount = 返回第几个值 Then

                        If IsNumeric(返回第几列的值) Then
                            columnOffset = CLng(返回第几列的值)
                            If columnOffset > 0 Then
                                columnOffset = columnOffset - 1
                            End If

                            fxDGLOOK = table.Parent.Cells(i + tableRow - 1, tableColumn + columnOffset).Value
                        Else
                            fxDGLOOK = table.Parent.Cells(i + tableRow - 1, 返回第几列的值).Value
                        End If

                        Exit For

                    End If
                End If
            Next i
        End If
        ' When the loop runs to the end without reaching the nth hit, i is one past the last row
        ' and the result becomes "".
        If i > UBound(tableValues) Then
            fxDGLOOK = ""
        End If

    End Function


End Class
