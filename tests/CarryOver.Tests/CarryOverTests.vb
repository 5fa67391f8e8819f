' FrmCarryOver's and FrmCarryReserve's list, carry, undo and save, on the documents CarryFunTests puts in the database.
Imports System.Data
Imports Xunit

''' <summary>
''' Shares the database rows with the other "documents" classes, so it runs after them and never
''' beside them.
''' </summary>
<Collection("documents")>
Public Class CarryOverTests

    ''' <summary>
    ''' Opens the page without a MenuID, after refilling the rows.
    ''' </summary>
    Private Shared Function Listed(page As String) As Browser
        CarryFunTests.PutDocuments()
        Dim b As New Browser
        b.Open(page)
        b.Submit("BtnList", "列出")
        Return b
    End Function

    ''' <summary>
    ''' The documents that exist in year 114, sorted, which are exactly the ones carried so far.
    ''' </summary>
    Private Shared Function NextYearWordNums() As String()
        Return Sql("SELECT acmWordNum FROM actMain WHERE acmYear=114 ORDER BY acmWordNum").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    ' T902 (row 2) carried with a reason.
    Private Shared Function CarriedT902() As Browser
        Dim b = Listed("FrmCarryOver.aspx")
        ' Row 2 is T902; only the tick and the reason are posted, with no amounts.
        b.Submit("DataGrid1$ctl02$CBdgSelect", "on", "DataGrid1$ctl02$TBReason", "尚未驗收", "BtnCarryNext", "結轉至下年度")
        Return b
    End Function

    <Fact>
    Public Sub CarryOverListsOpenDocumentsWithTotalsAndNextYearsPlans()
        Dim b = Listed("FrmCarryOver.aspx")
        ' All four lines: 215,000; left unpaid: 215,000 − 20,000 = 195,000.
        Assert.Equal("215,000", b.Span("LBVisaTotal"))
        Assert.Equal("195,000", b.Span("LBVisaLeftTotal"))
        ' Cell 8 of T902's row holds its 30,000 unpaid balance, shown without separators.
        Assert.Equal("30000", b.Row("DataGrid1", "T902")(8))
        Assert.Contains("value=""3201020000""", b.Html)
    End Sub

    <Fact>
    Public Sub CarryOverMovesTheTickedDocumentWithItsReason()
        Dim b = CarriedT902()
        ' T902's 50,000 leaves the list: 215,000 − 50,000 = 165,000; its 30,000 unpaid part is
        ' what gets carried.
        Assert.Equal("165,000", b.Span("LBVisaTotal"))
        Assert.Equal("30,000", b.Span("LBCarryTotal"))
        ' Cells 3, 4, 8 and 10: new year, word number, carried amount and reason.
        Assert.Equal({"114", "T902", "30000", "尚未驗收"}, b.Row("DataGrid2", "T902").Where(Function(c, i) {3, 4, 8, 10}.Contains(i)).ToArray())
        Assert.Equal({"T902"}, NextYearWordNums())
    End Sub

    <Fact>
    Public Sub UndoRemovesTheCarriedDocumentAndItsReasonUnlessItHasPayments()
        Dim b = CarriedT902()
        ' A payment on the year-114 copy makes the undo leave T902 in place.
        Sql("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpMoney) VALUES (114, 1, 0, 114, 1, '1', 100)")
        b.Submit("DataGrid2$ctl01$CBdgSelect2", "on", "BtnDelete", "刪除")
        Assert.Equal({"T902"}, NextYearWordNums())

        Sql("DELETE FROM actPay WHERE acmYear=114")
        b.Submit("DataGrid2$ctl01$CBdgSelect2", "on", "BtnDelete", "刪除")
        Assert.Empty(NextYearWordNums())
        Assert.Equal("0", b.Span("LBCarryTotal"))
        ' The successful undo also removes T902's year-113 reason row.
        Assert.Equal(0, Sql("SELECT * FROM actExtraDtl WHERE acmYear=113").Rows.Count)
    End Sub

    <Fact>
    Public Sub TickedPlanCodesLimitWhatIsCarried()
        Dim b = Listed("FrmCarryOver.aspx")
        ' Both T901 and T902 are ticked, but only plan 3201010000 is ticked in CBLOutlay, so T902
        ' (plan 3201020000) stays.
        b.Submit("CBLOutlay$0", "3201010000", "DataGrid1$ctl01$CBdgSelect", "on", "DataGrid1$ctl02$CBdgSelect", "on", "BtnCarryNext", "結轉至下年度")
        Assert.Equal({"T901"}, NextYearWordNums())
    End Sub

    <Fact>
    Public Sub CarryReserveListsTheFilteredLinesWithUnpaidBalance()
        CarryFunTests.PutDocuments()
        Dim b As New Browser
        b.Open("FrmCarryReserve.aspx")
        b.Submit("TBacmWordNum", "T902", "BtnList", "列出")
        ' Cells 3, 6, 7 and 9 are word number, line amount, unpaid 30,000, and 20,000, which
        ' matches T902's payment.
        Assert.Equal({"T902", "50000", "30000", "20000"}, b.Row("DataGrid1", "T902").Where(Function(c, i) {3, 6, 7, 9}.Contains(i)).ToArray())
        Assert.Null(b.Row("DataGrid1", "T901"))
    End Sub

    <Fact>
    Public Sub CarryReserveSaveAddsThenAddsToThenDeletesTheReserve()
        ' T902 dated in the year before its own, with a second line (row 3) that keeps its reserve.
        Dim b = Listed("FrmCarryReserve.aspx")
        ' Moves T902's mark date into the year before its own year, 113.
        Sql("UPDATE actMain SET acmMarkDate='2023-12-20 00:00:00' WHERE acmNo=902")
        ' A second T902 line of 8,000, which lists as row 3.
        Sql("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvAccKind, acvPrePayFlag, acvMoney) VALUES (113, 902, 2, '3201020000', 113, '02', '1', '0', 8000)")
        b.Submit("BtnList", "列出")
        b.Submit("DataGrid1$ctl02$CBdgSelect", "on", "DataGrid1$ctl02$TBdgMoney", "10000", "DataGrid1$ctl03$CBdgSelect", "on", "DataGrid1$ctl03$TBdgMoney", "3000", "BtnSave", "存檔")
        ' Cell 7 now shows the saved reserve, 10,000, in place of the 30,000 unpaid.
        Assert.Equal("10000", b.Row("DataGrid1", "T902")(7))
        ' The new pay record takes pay no. 2, after the existing no. 1; its adjust amount is
        ' 30,000 − 10,000 = 20,000.
        Assert.Equal(20000, CDbl(Sql("SELECT acvAdjustMoney FROM actPayVisa WHERE acmYear=113 AND acmNo=902 AND acpPayNo=2").Rows(0)(0)))

        b.Submit("DataGrid1$ctl02$CBdgSelect", "on", "DataGrid1$ctl02$TBdgMoney", "4000", "BtnSave", "存檔")
        Assert.Equal("4000", b.Row("DataGrid1", "T902")(7))
        ' A second save of row 2 changes its amount but leaves two kind-'2' pay records: no. 2 for
        ' row 2 and no. 3 for row 3.
        Assert.Equal(2, Sql("SELECT * FROM actPay WHERE acpPayKind='2'").Rows.Count)

        b.Submit("DataGrid1$ctl02$CBDel", "on", "BtnSave", "存檔")
        ' With row 2's reserve deleted, cell 7 goes back to the 30,000 unpaid.
        Assert.Equal("30000", b.Row("DataGrid1", "T902")(7))
        ' Only row 2's records go; row 3's (pay no. 3) stay.
        For Each t In {"actPay WHERE acpPayKind='2'", "actPayVisa WHERE acmNo=902 AND acpPayNo>1"}
            Assert.Equal({3}, Sql("SELECT acpPayNo FROM " & t).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub CarryReserveRowWithNoAmountWritesNoDetail()
        Dim b = Listed("FrmCarryReserve.aspx")
        ' T901 is ticked with no amount typed.
        b.Submit("DataGrid1$ctl01$CBdgSelect", "on", "BtnSave", "存檔")
        Assert.Equal(1, Sql("SELECT * FROM actPay WHERE acmYear=113 AND acmNo=901 AND acpPayKind='2'").Rows.Count)
        Assert.Equal(0, Sql("SELECT * FROM actPayVisa WHERE acmYear=113 AND acmNo=901").Rows.Count)
    End Sub
End Class
