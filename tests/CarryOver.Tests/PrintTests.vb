' FrmPrint's and FrmPrint09's 列印: the 歲出保留申請表 downloaded and read as a workbook.
Imports System.Data
Imports NPOI.HSSF.UserModel
Imports Xunit

''' <summary>
''' Carries and saves through the same shared rows as the other "documents" classes, so it runs
''' apart from them.
''' </summary>
<Collection("documents")>
Public Class PrintTests

    ' The rows of the downloaded workbook below its header, each as [word number, title, number,
    ' memo, 應付 (ShouldPay + UnPaid), 保留 (TotalKeep), reason], printed up to the page's end date or the given one.
    Private Shared Function Printed(page As String, Optional endDate As String = Nothing) As List(Of String())
        Dim b As New Browser
        b.Open(page)
        Dim f = b.FormFields()
        ' Pressing 列印 by name, with every other field kept as the page rendered it.
        f("BtnPrint") = "列印"
        ' TBEDate is the end date; only documents marked up to it are printed.
        If endDate IsNot Nothing Then f("TBEDate") = endDate
        Dim r = b.Post(f)
        ' The reply must be a file attachment, not a page.
        Assert.Equal("attachment; filename=Report09.xls", String.Join("", r.Content.Headers.GetValues("Content-Disposition")))
        ' The .xls bytes are read as an HSSF workbook, and only its first sheet is used.
        Dim sheet = New HSSFWorkbook(r.Content.ReadAsStream()).GetSheetAt(0)
        Dim rows As New List(Of String())
        ' Row 0 is the column header, so data starts at row 1.
        For i = 1 To sheet.LastRowNum
            Dim x = sheet.GetRow(i)
            ' Each row must have text cells up to column 14, because every cell is read as a
            ' string.
            Dim cell = Function(c As Integer) x.GetCell(c).StringCellValue
            ' Val turns each text cell into a number, with an empty cell giving 0; for example
            ' "30000" + "0" gives "30000".
            rows.Add({cell(0), cell(1), cell(2), cell(4), CStr(Val(cell(9)) + Val(cell(11))), cell(14), cell(7)})
        Next
        Return rows
    End Function

    ''' <summary>
    ''' T901 has 30,000 payable and 60,000 reserve, and T902 has 0 and 25,000; the totals are 30,000
    ''' and 60,000 + 25,000 = 85,000.
    ''' </summary>
    Private Shared ReadOnly Expected As String()() = {
        New String() {"T902", "1", "委託研究", "0", "25000"},
        New String() {"", "", "經常門合計", "0", "25000"},
        New String() {"T901", "2", "歲出應付款結轉", "30000", "60000"},
        New String() {"", "", "資本門合計", "30000", "60000"},
        New String() {"", "", "113年度總計", "30000", "85000"},
        New String() {"", "", "合計", "30000", "85000"}}

    <Fact>
    Public Sub PrintListsTheCarriedLinesWithSubtotalsAndTotal()
        Dim b = CarryFunTests.Listed(102)
        ' T901 is carried as 60,000 / 30,000 / 10,000, and T902 as 25,000 / 0 / 5,000 = 30,000,
        ' its unpaid balance.
        b.Submit(CarryFunTests.Row(1, "60000", "30000", "10000", "跨年履約").Concat(CarryFunTests.Row(2, "25000", "0", "5000", "尚未驗收")).Concat({"BtnCarryNext", "結轉至下年度"}).ToArray())
        Dim rows = Printed("FrmPrint.aspx?MenuID=103")
        ' The sheet's title is held in column 1 of the first data row.
        Assert.Equal("示範機關一百一十三年度暨以前年度歲出保留申請表", rows(0)(1))
        Assert.Equal(Expected.Select(Function(r) String.Join("|", r)), rows.Select(Function(r) String.Join("|", r(0), r(2), r(3), r(4), r(5))))
        ' T902 was marked on 2024/04/01, after the end date the user enters.
        Assert.Equal({"T901"}, Printed("FrmPrint.aspx?MenuID=103", "113/03/31").Select(Function(r) r(0)).Where(Function(w) w <> "").ToArray())
    End Sub

    <Fact>
    Public Sub Print09ListsTheReservePayRecordsWithSubtotalsAndTotal()
        CarryFunTests.PutDocuments()
        ' Kind-'2' pay records, no. 2, for T901 and T902.
        Sql("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpMemo) VALUES (113, 901, 0, 113, 2, '2', N'結轉保留'), (113, 902, 0, 113, 2, '2', N'結轉保留')")
        ' T901's 30,000 is entered under acvBgtKindSet '1' and its 60,000 under '2', which come
        ' out as its 30,000 應付 and 60,000 保留; T902's 25,000 is entered under '2'.
        Sql("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvAccKind, acvBgtKindSet, acvAdjustMoney, acvMemo) VALUES " &
            " (113, 901, 113, 2, 1, 0, 0, 0, 0, 1, '3201010000', 113, '03', '2', '1', 30000, N'歲出應付款結轉'), (113, 901, 113, 2, 1, 0, 0, 0, 0, 2, '3201010000', 113, '03', '2', '2', 60000, N'歲出應付款結轉')," &
            " (113, 902, 113, 2, 1, 0, 0, 0, 0, 2, '3201020000', 113, '02', '1', '2', 25000, N'委託研究')")
        ' The reason is tied to T902's pay no. 2, sub no. 2.
        Sql("INSERT INTO actExtraDtl (acmYear, acmNo, acmNo1, acvNo, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmWordNum, acmReason) VALUES (113, 902, 0, 1, 0, 0, 0, 113, 2, 2, 0, 0, 'T902', N'尚未驗收')")
        Dim rows = Printed("FrmPrint09.aspx?MenuID=104")
        Assert.Equal("尚未驗收", rows(0)(6))
        ' Here all detail rows come before the subtotals, and the memo is the pay record's.
        Assert.Equal({"T902|1|結轉保留|0|25000", "T901|2|結轉保留|30000|60000", "||經常門合計|0|25000", "||資本門合計|30000|60000", "||113年度總計|30000|85000", "||合計|30000|85000"},
                     rows.Select(Function(r) String.Join("|", r(0), r(2), r(3), r(4), r(5))))
    End Sub

    <Fact>
    Public Sub PrintWithNoDataStillHoldsTheTitleRow()
        CarryFunTests.PutDocuments()
        Dim rows = Printed("FrmPrint.aspx?MenuID=103")
        ' With nothing carried, the sheet holds only the title row, and that title names year 114.
        Assert.Equal({"", "示範機關一百一十四年度暨以前年度歲出保留申請表", ""}, rows.Single().Take(3).ToArray())
    End Sub
End Class
