' Does Excel's part, and no more: a Chinese Excel with one workbook, the add-in created as Excel
' creates an automation add-in (by its ProgId), and a few formulas computed through it.
Module Program
    Sub Main()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("zh-CN")
        ' As the installer would: hreg names the folder of the area database sf.mdb. Flushed, so that
        ' the add-in's own opening of the key reads it.
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\FcExcel")
            key.SetValue("hreg", AppDomain.CurrentDomain.BaseDirectory)
            key.Flush()
        End Using
        Dim excel As New Application()
        Dim sheet = excel.Workbooks.Add().Sheets(1)
        sheet.Range("A1").Value = "中国银行"
        sheet.Range("A2").Value = 12.35
        sheet.Range("A3").Value = "a-b-c"
        sheet.Range("B1").Value = "张三" : sheet.Range("C1").Value = 5000
        sheet.Range("B2").Value = "李四" : sheet.Range("C2").Value = 8000
        sheet.Range("E1").Value = "李"
        sheet.Range("F1").Value = "440305199001011234"

        Dim addIn = CreateObject("ExcelLookup.ChineseTextConverter")
        Show("=GetPinyinInitials(A1)", addIn.GetPinyinInitials(sheet.Range("A1").Value))
        Show("=ToChineseCurrency(A2)", addIn.ToChineseCurrency(sheet.Range("A2")))
        Show("=ExtractDelimitedPart(A3,""-"",2)", addIn.ExtractDelimitedPart(sheet.Range("A3"), "-", 2))
        Show("=CalculateIncomeTax(10000,5000)", addIn.CalculateIncomeTax(10000, 5000))
        Show("=GetWeekdayName(1)", addIn.GetWeekdayName(1))
        Show("=fxNLOOK(E1,$B$1:$C$2,2)", addIn.fxNLOOK(sheet.Range("E1"), sheet.Range("$B$1:$C$2"), "2"))
        Show("=ExtractTextSegment(""第3名得分98.5"",0,0)", addIn.ExtractTextSegment("第3名得分98.5", 0, 0))
        Show("=LookupRegion(F1)", addIn.LookupRegion(sheet.Range("F1")))
        Show("=TranslateText(""你好 世界"")", addIn.TranslateText("你好 世界"))
        Show("=JoinCellTexts(B1:B2,""、"")", addIn.JoinCellTexts(sheet.Range("B1:B2"), "、"))
    End Sub

    Private Sub Show(formula As String, result As Object)
        Console.WriteLine(formula & "  →  " & CStr(result))
    End Sub
End Module
