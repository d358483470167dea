' The jobs, through ChineseTextConverter on stand-in workbooks and COM servers, then the rules they rest on.
Public Class JobTests
    ''' <summary>
    ''' Constructing Application makes it Application.Running; xUnit builds a new JobTests for each
    ''' Fact, so each test gets a fresh Excel and sheet.
    ''' </summary>
    Private ReadOnly Excel As New Application()
    Private ReadOnly Sheet As Worksheet = Excel.Workbooks.Add().Sheets(1)
    Private ReadOnly AddIn As New ExcelLookup.ChineseTextConverter()
    ''' <summary>
    ''' What a lookup gives instead of a result when its key cell is below row 50 and the copy is
    ''' unregistered.
    ''' </summary>
    Private Const Notice = "【未注册】50行内有效"

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("zh-CN")
        ' A:C hold name, department and amount; D stays empty; E:F hold keys. 张三 is in A1 and A3,
        ' and twice in column E.
        Fill(Sheet, "A1", "张三", "销售", 5000, "", "张三", "技术")
        Fill(Sheet, "A2", "李四", "财务", 6000, "", "张三")
        Fill(Sheet, "A3", "张三", "技术", 7000, "", "王五")
        Fill(Sheet, "A4", "王小五", "销售", 8000)
    End Sub

    Private Shared Sub Fill(sheet As Worksheet, first As String, ParamArray values() As Object)
        Dim cell = sheet.Range(first)
        For i = 0 To values.Length - 1
            ' An empty string leaves its cell unwritten, so D1:D3 stay empty.
            If Not Equals(values(i), "") Then cell.Cells(1, i + 1).Value = values(i)
        Next
    End Sub

    ''' <summary>
    ''' The separator is kept whole, trailing space included; an empty one just concatenates.
    ''' </summary>
    <Fact> Sub JoinCellTexts_drops_only_the_leading_separator()
        Assert.Equal("张三,李四,张三", AddIn.JoinCellTexts(Sheet.Range("A1:A3"), ","))
        Assert.Equal("张三, 李四, 张三", AddIn.JoinCellTexts(Sheet.Range("A1:A3"), ", "))
        Assert.Equal("张三李四张三", AddIn.JoinCellTexts(Sheet.Range("A1:A3"), ""))
    End Sub

    <Fact> Sub GetCommentText_with_and_without_author()
        ' AddComment takes its author from UserName; by default the leading 张三: is dropped but the
        ' line break after it stays, while argument 1 keeps the whole text.
        Excel.UserName = "张三"
        Sheet.Range("H1").AddComment("张三:" & vbLf & "请核对")
        Assert.Equal(vbLf & "请核对", AddIn.GetCommentText(Sheet.Range("H1")))
        Assert.Equal("张三:" & vbLf & "请核对", AddIn.GetCommentText(Sheet.Range("H1"), 1))
    End Sub

    <Fact> Sub CalculateIncomeTax_brackets_and_default_threshold()
        ' Taxable 10000 − 5000 = 5000 is in the 10% band: 5000 × 10% − 210 = 290. A threshold of 0
        ' acts as 5000, and an income below the threshold gives 0.
        Assert.Equal(290, AddIn.CalculateIncomeTax(10000, 5000))
        Assert.Equal(290, AddIn.CalculateIncomeTax(10000, 0))
        Assert.Equal(0, AddIn.CalculateIncomeTax(4000, 5000))
        Assert.Equal(0, AddIn.CalculateIncomeTax(0, 5000))
        ' Each taxable amount is a band's upper edge, and each tax is rate times amount less that
        ' band's deduction, e.g. 12000 × 10% − 210 = 990 and 100000 × 45% − 15160 = 29840.
        Dim taxes = {90, 990, 3590, 6090, 12090, 20840, 29840}
        Dim taxable = {3000, 12000, 25000, 35000, 55000, 80000, 100000}
        For i = 0 To taxes.Length - 1
            Assert.Equal(taxes(i), AddIn.CalculateIncomeTax(taxable(i) + 5000, 5000))
        Next
    End Sub

    <Fact> Sub ExtractDelimitedPart_nth_last_and_past_the_end()
        ' The surrounding spaces never reach the result; 0 and a position past the end (5 of 3
        ' parts) both give the last part.
        Sheet.Range("H1").Value = "  a-b-c "
        Assert.Equal("b", AddIn.ExtractDelimitedPart(Sheet.Range("H1"), "-", 2))
        Assert.Equal("c", AddIn.ExtractDelimitedPart(Sheet.Range("H1"), "-", 0))
        Assert.Equal("c", AddIn.ExtractDelimitedPart(Sheet.Range("H1"), "-", 5))
    End Sub

    <Fact> Sub GetPinyinInitials_case_and_spaces()
        ' Initials are upper case by default; 1, 1 gives lower case with a space after each
        ' initial; letters and digits pass through.
        Assert.Equal("ZG", AddIn.GetPinyinInitials("中国"))
        Assert.Equal("z g ", AddIn.GetPinyinInitials("中国", 1, 1))
        Assert.Equal("ZGA1", AddIn.GetPinyinInitials("中国A1"))
    End Sub

    <Fact> Sub ChineseCurrency_both_ways()
        ' Each amount goes to capitals and back, compared to six decimals; 12.05 needs 零 for the
        ' missing jiao, 负 marks negatives, and 整 ends amounts without fen.
        Dim amounts = {12.35, 12.05, 12, 12.3, -12.35, 120000, 100000000, -120000}
        Dim capitals = {"壹拾贰元叁角伍分", "壹拾贰元零伍分", "壹拾贰元整", "壹拾贰元叁角整", "负壹拾贰元叁角伍分", "壹拾贰万元整", "壹亿元整", "负壹拾贰万元整"}
        For i = 0 To amounts.Length - 1
            Sheet.Range("H1").Value = amounts(i)
            Assert.Equal(capitals(i), AddIn.ToChineseCurrency(Sheet.Range("H1")))
            Sheet.Range("H2").Value = capitals(i)
            Assert.Equal(amounts(i), CDbl(AddIn.FromChineseCurrency(Sheet.Range("H2"))), 6)
        Next
        ' 12.996 rounds to 13.00 first.
        Sheet.Range("H1").Value = 12.996
        Assert.Equal("壹拾叁元整", AddIn.ToChineseCurrency(Sheet.Range("H1")))
    End Sub

    <Fact> Sub Weekdays_and_months()
        ' 2026-12-14 is a Monday. 1 is Monday and 7 Sunday, with mode 1 in English; Jan 31 to Mar
        ' 1 gives 2, the difference of the month numbers, not of whole months.
        Assert.Equal("星期一", AddIn.GetChineseWeekday(#2026-12-14#))
        Assert.Equal("Monday", AddIn.GetWeekdayName(1, 1))
        Assert.Equal("星期日", AddIn.GetWeekdayName(7))
        Assert.Equal(2, AddIn.GetMonthsBetween(#2026-01-31#, #2026-03-01#))
    End Sub

    <Fact> Sub fxNLOOK_finds_the_key_characters_in_order()
        ' 王五 is in no name, but its characters occur in order in 王小五 (A4), whose column 3 holds
        ' 8000.
        Assert.Equal(8000, AddIn.fxNLOOK(Sheet.Range("E3"), Sheet.Range("$A$1:$C$4"), "3"))
    End Sub

    <Fact> Sub fxNLOOK_on_a_table_in_another_workbook()
        Dim other = Excel.Workbooks.Add()
        other.Name = "Book2.xlsx"
        Fill(other.Sheets(1), "A1", "王小五", "研发")
        ' Workbooks.Add made the new book's sheet active, so Sheet is made active again before the
        ' lookup.
        Sheet.Activate()
        Assert.Equal("研发", AddIn.fxNLOOK(Sheet.Range("E3"), other.Sheets(1).Range("$A$1:$B$1"), "2"))
    End Sub

    <Fact> Sub fxDLOOK_returns_the_nth_repeat()
        ' E2 is the second 张三 in column E, so the table's second 张三, row 3, answers 7000; the
        ' column may be a number or a letter; 销售 matches no name.
        Assert.Equal(7000, AddIn.fxDLOOK(Sheet.Range("E2"), Sheet.Range("$A$1:$C$4"), "3"))
        Assert.Equal(7000, AddIn.fxDLOOK(Sheet.Range("E2"), Sheet.Range("$A$1:$C$4"), "C"))
        Assert.Equal("", AddIn.fxDLOOK(Sheet.Range("B1"), Sheet.Range("$A$1:$C$4"), "3"))
    End Sub

    <Fact> Sub fxTLOOK_matches_several_key_columns()
        ' 张三 and 技术 meet only in row 3; in E2:F2, F2 is empty and nothing matches.
        Assert.Equal(7000, AddIn.fxTLOOK(Sheet.Range("E1:F1"), Sheet.Range("$A$1:$C$4"), "3"))
        Assert.Equal(7000, AddIn.fxTLOOK(Sheet.Range("E1:F1"), Sheet.Range("$A$1:$C$4"), "C"))
        Assert.Equal("", AddIn.fxTLOOK(Sheet.Range("E2:F2"), Sheet.Range("$A$1:$C$4"), "3"))
    End Sub

    <Fact> Sub LookupFuzzyAllMatches_modes_and_no_match()
        ' All matches in column 2 are joined by a full-width comma; the default mode finds no 王五,
        ' while mode 1 finds 王小五.
        Assert.Equal("销售，技术", AddIn.LookupFuzzyAllMatches(Sheet.Range("E1"), Sheet.Range("$A$1:$C$4"), "2"))
        Assert.Equal("", AddIn.LookupFuzzyAllMatches(Sheet.Range("E3"), Sheet.Range("$A$1:$C$4"), "2"))
        Assert.Equal("销售", AddIn.LookupFuzzyAllMatches(Sheet.Range("E3"), Sheet.Range("$A$1:$C$4"), "B", 1))
    End Sub

    <Fact> Sub fxDGLOOK_returns_the_nth_match()
        Assert.Equal("技术", AddIn.fxDGLOOK(Sheet.Range("E1"), Sheet.Range("$A$1:$C$4"), "2", 2))
        Assert.Equal("技术", AddIn.fxDGLOOK(Sheet.Range("E1"), Sheet.Range("$A$1:$C$4"), "B", 2))
        Assert.Equal("", AddIn.fxDGLOOK(Sheet.Range("E1"), Sheet.Range("$A$1:$C$4"), "2", 3))
    End Sub

    <Fact> Sub fxDLOOK_mode_0_is_exact_and_mode_1_fuzzy()
        Sheet.Range("A5").Value = "Lily" : Sheet.Range("C5").Value = 9000
        Sheet.Range("E4").Value = "Li"
        ' Li is only the start of Lily: mode 0 finds nothing, mode 1 gives 9000.
        Assert.Equal("", AddIn.fxDLOOK(Sheet.Range("E4"), Sheet.Range("$A$1:$C$5"), "3", 0))
        Assert.Equal(9000, AddIn.fxDLOOK(Sheet.Range("E4"), Sheet.Range("$A$1:$C$5"), "3", 1))
    End Sub

    <Fact> Sub Lookups_read_a_table_on_another_sheet_or_workbook()
        Dim other = Excel.Workbooks.Add()
        other.Name = "Book2.xlsx"
        Dim spaced = Sheet.Parent.Sheets.Add()
        ' Both books have a Sheet1, so this table is told apart only by its workbook; Sheet 2 has
        ' a space and needs quoting in an address.
        spaced.Name = "Sheet 2"
        For Each table In {spaced, other.Sheets(1)}
            Fill(table, "A1", "张三", "研发", 9000)
            Fill(table, "A2", "李四", "行政", 9100)
            Sheet.Activate()
            Sheet.Range("H1").Value = "李四" : Sheet.Range("I1").Value = "行政"
            Assert.Equal(9000, AddIn.fxDLOOK(Sheet.Range("E1"), table.Range("$A$1:$C$2"), "3"))
            Assert.Equal(9100, AddIn.fxTLOOK(Sheet.Range("H1:I1"), table.Range("$A$1:$C$2"), "C"))
            Assert.Equal("研发", AddIn.LookupFuzzyAllMatches(Sheet.Range("E1"), table.Range("$A$1:$C$2"), "2"))
            Assert.Equal("研发", AddIn.fxDGLOOK(Sheet.Range("E1"), table.Range("$A:$C"), "2", 1))
            ' Activating the table's own sheet must leave the result unchanged.
            table.Activate()
            Assert.Equal(9000, AddIn.fxDLOOK(Sheet.Range("E1"), table.Range("$A$1:$C$2"), "3"))
        Next
    End Sub

    <Fact> Sub Lookups_on_whole_column_tables()
        Dim table = Sheet.Range("$A:$C")
        Assert.Equal(5000, AddIn.fxNLOOK(Sheet.Range("E1"), table, "3"))
        Assert.Equal(7000, AddIn.fxDLOOK(Sheet.Range("E2"), table, "3"))
        Assert.Equal(7000, AddIn.fxTLOOK(Sheet.Range("E1:F1"), table, "3"))
        Assert.Equal("销售，技术", AddIn.LookupFuzzyAllMatches(Sheet.Range("E1"), table, "2"))
        Assert.Equal(7000, AddIn.fxDGLOOK(Sheet.Range("E1"), table, "3", 2))
    End Sub

    <Fact> Sub Lookups_past_row_50_give_the_notice_to_an_unregistered_copy()
        ' The test requires that no Software\SCTDL key exist; keys in row 51 give the notice
        ' though the table is A1:C4, so the row of the key cell decides.
        Assert.Null(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SCTDL"))
        Fill(Sheet, "E51", "张三", "技术")
        Dim table = Sheet.Range("$A$1:$C$4")
        Assert.Equal(Notice, AddIn.fxNLOOK(Sheet.Range("E51"), table, "3"))
        Assert.Equal(Notice, AddIn.fxDLOOK(Sheet.Range("E51"), table, "3"))
        Assert.Equal(Notice, AddIn.fxTLOOK(Sheet.Range("E51:F51"), table, "3"))
        Assert.Equal(Notice, AddIn.LookupFuzzyAllMatches(Sheet.Range("E51"), table, "3"))
        Assert.Equal(Notice, AddIn.fxDGLOOK(Sheet.Range("E51"), table, "3", 1))
    End Sub

    <Fact> Sub ConcatenateCellValues_joins_several_ranges()
        ' Ranges join in argument order, a range of several cells row by row: A1, B1, A2, then C1.
        Assert.Equal("张三销售李四5000", AddIn.ConcatenateCellValues(Sheet.Range("A1:B1"), Sheet.Range("A2"), Sheet.Range("C1")))
    End Sub

    <Fact> Sub SumVisibleCellValues_skips_hidden_rows_and_columns()
        ' Height 0 hides row 2 and width 0 hides column D: 5000 + 7000 + 8000 + 1, leaving out
        ' C2's 6000 and D5's 100.
        Sheet.Range("B2").RowHeight = 0
        Sheet.Range("D1").ColumnWidth = 0
        Fill(Sheet, "C5", 1, 100)
        Assert.Equal(5000 + 7000 + 8000 + 1, AddIn.SumVisibleCellValues(Sheet.Range("C1:D5")))
    End Sub

    <Fact> Sub Sum_and_count_cells_matching_a_colour()
        Sheet.Range("C2").Interior.Color = 255
        Sheet.Range("C4").Interior.Color = 255
        ' H1's colour 255 is shared by C2 and C4: 6000 + 8000 = 14000 and a count of 2; the other
        ' cells keep the default white.
        Sheet.Range("H1").Interior.Color = 255
        Assert.Equal(14000, AddIn.SumCellsMatchingColor(Sheet.Range("H1"), Sheet.Range("C1:C4")))
        Assert.Equal(2, AddIn.CountCellsMatchingColor(Sheet.Range("H1"), Sheet.Range("C1:C4")))
    End Sub

    <Fact> Sub ExtractTextSegment_numbers_and_other_runs()
        ' Mode 0 picks numbers, decimals kept: an omitted position gives the first, while 0 or a
        ' position past the end (5) gives the last; mode 1 picks the other runs.
        Assert.Equal("12.5", AddIn.ExtractTextSegment("ab12.5cd34ef"))
        Assert.Equal("34", AddIn.ExtractTextSegment("ab12.5cd34ef", 0, 0))
        Assert.Equal("34", AddIn.ExtractTextSegment("ab12.5cd34ef", 0, 5))
        Assert.Equal("3", AddIn.ExtractTextSegment("第3名"))
        Assert.Equal("3", AddIn.ExtractTextSegment("第3名得分98.5", 0, 1))
        Assert.Equal("cd", AddIn.ExtractTextSegment("ab12.5cd34ef", 1, 2))
        Assert.Equal("ef", AddIn.ExtractTextSegment("ab12.5cd34ef", 1, 0))
    End Sub

    <Fact> Sub SumExtractedNumbers_adds_the_first_number_of_each_cell()
        Fill(Sheet, "H1", "ab12.5cd3", "第3名", "无", "3号楼12层")
        ' 12.5 (H1) + 3 (I1) + nothing (J1) + 3 (K1) = 18.5: only the first number of each cell
        ' counts.
        Assert.Equal(18.5, AddIn.SumExtractedNumbers(Sheet.Range("H1:K1")))
    End Sub

    <Fact> Sub RankPersonalScore_counts_distinct_higher_scores()
        Fill(Sheet, "H1", 90, 90, 85)
        ' The two 90s count once, so 85 ranks 2; 95, not among the scores, gives 越界.
        Assert.Equal(2, AddIn.RankPersonalScore(Sheet.Range("H1:J1"), 85))
        Assert.Equal("越界", AddIn.RankPersonalScore(Sheet.Range("H1:J1"), 95))
    End Sub

    <Fact> Sub LookupRegion_parts_unknown_areas_and_the_notice()
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\FcExcel")
            ' TrimEnd followed by one slash leaves exactly one slash at the end either way.
            key.SetValue("hreg", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/")
            key.Flush()
        End Using
        Fill(Sheet, "H1", "440305199001011234", "999999199001011234", "ab0305199001011234")
        ' Part 0 is the whole area and parts 1 to 3 are province, city and district; an unknown
        ' code (I1) or letters (J1) give an empty string.
        Dim parts = {"广东省深圳市南山区", "广东省", "深圳市", "南山区"}
        For part = 0 To 3
            Assert.Equal(parts(part), AddIn.LookupRegion(Sheet.Range("H1"), part))
        Next
        Assert.Equal("", AddIn.LookupRegion(Sheet.Range("I1")))
        Assert.Equal("", AddIn.LookupRegion(Sheet.Range("J1")))
        Sheet.Range("H51").Value = "440305199001011234"
        Assert.Equal(Notice, AddIn.LookupRegion(Sheet.Range("H51")))
    End Sub

    <Fact> Sub TranslateText_through_the_service_stand_in()
        ' Port 0 makes the system pick a free port, which is released at once for the service to
        ' take.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim service = Translator.TranslationService.Start(port)
        Dim proxy = Net.WebRequest.DefaultWebProxy
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & port)
        Try
            Assert.Equal("hello world", AddIn.TranslateText("你好 世界"))
            ' The & comes back only if the text is escaped in the query, since the service reads
            ' parameter i; a blank text gives an empty string.
            Assert.Equal("sales & finance", AddIn.TranslateText("销售 & 财务"))
            Assert.Equal("", AddIn.TranslateText(" "))
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
            service.Stop()
        End Try
    End Sub

    <Fact> Sub Registration_is_written_and_removed()
        ' Excel lists automation add-ins by the Programmable subkey under their CLSID; registering
        ' creates it and unregistering removes it.
        Dim key = "CLSID\{D723B17F-7114-41E6-AC56-3E0AC12A41E7}\Programmable"
        ExcelLookup.ChineseTextConverter.RegisterFunction(GetType(ExcelLookup.ChineseTextConverter))
        Assert.NotNull(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(key))
        ExcelLookup.ChineseTextConverter.UnregisterFunction(GetType(ExcelLookup.ChineseTextConverter))
        Assert.Null(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(key))
    End Sub
End Class
