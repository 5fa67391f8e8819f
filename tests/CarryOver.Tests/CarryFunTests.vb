' FrmCarryFun's list, save, carry and undo, as a user works them on documents put in the database.
Imports System.Data
Imports Xunit

''' <summary>
''' Every class in the "documents" collection is run one at a time by xUnit, because each one
''' deletes and re-inserts the same database rows through PutDocuments.
''' </summary>
<Collection("documents")>
Public Class CarryFunTests

    ' T901 open, T902 with a 20,000 payment, T903 split in two documents (T903 and T903-1 under top T903).
    Friend Shared Sub PutDocuments()
        ' Clears years 113 and 114 from each table, so each test starts from the same rows; year
        ' 114 is where carried documents are written, and carry reasons are kept under year 113.
        Sql("DELETE FROM actMain WHERE acmYear IN (113,114); DELETE FROM actVisa WHERE acmYear IN (113,114); DELETE FROM actPayVisa WHERE acmYear IN (113,114); DELETE FROM actPay WHERE acmYear IN (113,114); DELETE FROM actExtraDtl WHERE acmYear=113")
        ' T903 and T903-1 share the top word number 'T903', so they form one group, and T903 is
        ' listed first; T901 and T902 have no top word number.
        Sql("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmTopWordNum, acmBgtUnitNo, acmWorkUnitNo, acmMarkDate, acmMemo, acmFinalKind, acmPassFlag) VALUES " &
            " (113, 901, 'T901', NULL, 'A01', 'A01', '2024-03-01 00:00:00', N'電腦採購', '0', '1'), (113, 902, 'T902', NULL, 'A01', 'B01', '2024-04-01 00:00:00', N'委託研究', '0', '1')," &
            " (113, 903, 'T903', 'T903', 'A01', 'A01', '2024-05-01 00:00:00', N'工程', '0', '1'), (113, 904, 'T903-1', 'T903', 'A01', 'A01', '2024-05-02 00:00:00', N'工程二', '0', '1')")
        ' One line per document, totalling 100,000 + 50,000 + 40,000 + 25,000 = 215,000; only
        ' T902's line has outlay code '02' and account kind '1'.
        Sql("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvAccKind, acvPrePayFlag, acvMoney, acvBgtDepCode) VALUES " &
            " (113, 901, 1, '3201010000', 113, '03', '2', '0', 100000, 'A01'), (113, 902, 1, '3201020000', 113, '02', '1', '0', 50000, 'A01')," &
            " (113, 903, 1, '3201010000', 113, '03', '2', '0', 40000, 'A01'), (113, 904, 1, '3201010000', 113, '03', '2', '0', 25000, 'A01')")
        ' A kind-'1' payment of 20,000 against T902 leaves it 50,000 − 20,000 = 30,000 unpaid.
        Sql("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpMoney) VALUES (113, 902, 0, 113, 1, '1', 20000)")
        Sql("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvMoney) VALUES (113, 902, 113, 1, 1, 0, 0, 0, 0, 1, '0', 20000)")
    End Sub

    ''' <summary>
    ''' Fresh rows, a fresh cookie session, the page opened with the given MenuID, then 列出 pressed
    ''' so that DataGrid1 holds the four lines.
    ''' </summary>
    Friend Shared Function Listed(menuId As Integer) As Browser
        PutDocuments()
        Dim b As New Browser
        b.Open("FrmCarryFun.aspx?MenuID=" & menuId)
        b.Submit("BtnList", "列出")
        Return b
    End Function

    ' The fields of DataGrid1's row n (1 = first) as a user fills them; a row that follows its
    ' group's first row (tick False) shows no tick and no reason box.
    Friend Shared Function Row(n As Integer, reserve As String, payable As String, release As String, Optional reason As String = "", Optional tick As Boolean = True) As String()
        ' n is padded with a single 0, so only rows 1 to 9 get a correct prefix; Row(2, ...) gives
        ' "DataGrid1$ctl02$".
        Dim p = "DataGrid1$ctl0" & n & "$"
        Dim fields = {p & "TBdgReserveMoney", reserve, p & "TBdgPayableMoney", payable, p & "TBdgAdjustMoney", release}
        ' Leaving out the checkbox means it is not posted at all, because FormFields collects no
        ' checkboxes.
        Return If(tick, fields.Concat({p & "CBdgSelect", "on", p & "TBReason", reason}).ToArray(), fields)
    End Function

    ' Mode 0 (結轉至下年度): T901 carried with 60,000 reserve, 30,000 payable, 10,000 released.
    Private Shared Function CarriedT901() As Browser
        ' Menu 102's page is the one whose 結轉至下年度 carries the ticked rows.
        Dim b = Listed(102)
        ' Row 1 is T901: 60,000 + 30,000 + 10,000 = 100,000, which is its whole unpaid balance, so
        ' the sum check passes.
        b.Submit(Row(1, "60000", "30000", "10000", "跨年履約").Concat({"BtnCarryNext", "結轉至下年度"}).ToArray())
        Return b
    End Function

    <Fact>
    Public Sub ListShowsOpenLinesWithUnpaidBalanceFilteredByWordNumberAndOutlay()
        Dim b = Listed(102)
        ' Filtering by word number alone keeps only T902's line.
        b.Submit("TBacmWordNum", "T902", "BtnList", "列出")
        Assert.Contains(">T902<", b.Html)
        Assert.DoesNotContain(">T901<", b.Html)
        Assert.Equal("50,000", b.Span("LBVisaTotal"))
        ' 50,000 on the visa line minus the 20,000 already paid.
        Assert.Equal("30,000", b.Span("LBVisaLeftTotal"))
        ' The mark date 2024-04-01 is shown in the year-minus-1911 form.
        Assert.Contains("113/04/01", b.Html)
        ' Outlay "113:03" keeps T901, T903 and T903-1: 100,000 + 40,000 + 25,000 = 165,000.
        b.Submit("TBacmWordNum", "", "DDLOul", "113:03", "BtnList", "列出")
        Assert.Contains(">T901<", b.Html)
        Assert.DoesNotContain(">T902<", b.Html)
        Assert.Equal("165,000", b.Span("LBVisaTotal"))
    End Sub

    <Fact>
    Public Sub SaveKeepsTheRowsAmountsAndReason()
        Dim b = Listed(101)
        ' Row 2 is T902: 20,000 + 10,000 + 0 = 30,000, its unpaid balance.
        b.Submit(Row(2, "20000", "10000", "0", "尚未驗收").Concat({"BtnCarryNext", "保留資料存檔"}).ToArray())
        Assert.Contains("更新成功。", b.Html)
        ' A new session proves the amounts come back from the database and not from the old page
        ' state.
        b = New Browser
        b.Open("FrmCarryFun.aspx?MenuID=101")
        b.Submit("BtnList", "列出")
        Dim f = b.FormFields()
        ' The 0 typed as the release amount comes back as an empty field.
        Assert.Equal({"20000", "10000", "", "尚未驗收"}, {"TBdgReserveMoney", "TBdgPayableMoney", "TBdgAdjustMoney", "TBReason"}.Select(Function(n) f("DataGrid1$ctl02$" & n)).ToArray())
        ' Saving does not carry anything, so DataGrid2 has no rows.
        Assert.DoesNotContain("DataGrid2_ctl01", b.Html)
        ' T902 has no level-1 row: the pay record takes the document's own budget unit.
        Assert.Equal("A01", CStr(Sql("SELECT acpBgtUnitNo FROM actPay WHERE acpPayKind='2'").Rows(0)(0) & ""))
    End Sub

    <Fact>
    Public Sub CarryMovesTickedDocumentsToNextYearAndLocksThem()
        Dim b = CarriedT901()
        ' T903 gives 40,000 + 0 + 0; T903-1 gives 20,000 + 0 + 5,000 = 25,000 and is carried
        ' without a tick, together with its group's first row.
        b.Submit(Row(3, "40000", "0", "0", "工程未完").Concat(Row(4, "20000", "0", "5000", tick:=False)).Concat({"BtnCarryNext", "結轉至下年度"}).ToArray())
        Assert.Contains("更新成功。", b.Html)
        ' 90,000 for T901 (reserve + payable, without the 10,000 released) + 40,000 + 20,000 =
        ' 150,000.
        Assert.Equal("150,000", b.Span("LBCarryTotal"))
        Assert.Contains("跨年履約", b.Html.Substring(b.Html.IndexOf("id=""DataGrid2""")))
        ' After the carry, T901's row can no longer be ticked.
        Assert.Contains("name=""DataGrid1$ctl01$CBdgSelect"" disabled=""disabled""", b.Html)
        Dim docs = Sql("SELECT acmWordNum, acmBgtAcmNo, (SELECT SUM(acvMoney) FROM actVisa V WHERE V.acmYear=114 AND V.acmNo=M.acmNo) AS Money FROM actMain M WHERE acmYear=114 ORDER BY acmWordNum")
        ' Each year-114 document keeps its word number, its acmBgtAcmNo holds the year-113 acmNo,
        ' and its lines sum to reserve + payable.
        Assert.Equal({"T901:901:90000", "T903:903:40000", "T903-1:904:20000"}, docs.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2)).ToArray())
    End Sub

    <Fact>
    Public Sub UndoRemovesTheCarriedDocumentAndItsReasonUnlessItHasPayments()
        Dim b = CarriedT901()
        ' T901 is the only year-114 document here, so it is expected to be no. 1; a payment on it
        ' must block the undo.
        Sql("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpMoney) VALUES (114, 1, 0, 114, 1, '1', 100)")
        b.Submit("DataGrid2$ctl01$CBdgSelect2", "on", "BtnDelete", "刪除")
        ' The failed undo leaves the carry reason in place.
        Assert.Contains("動支編號：T901刪除失敗。", b.Html)
        Assert.Equal(1, Sql("SELECT * FROM actExtraDtl WHERE acmYear=113 AND acmNo=901").Rows.Count)

        Sql("DELETE FROM actPay WHERE acmYear=114")
        ' With the payment gone, the same undo succeeds; the carry total drops to 0, the tick
        ' comes back and the reason is removed.
        b.Submit("DataGrid2$ctl01$CBdgSelect2", "on", "BtnDelete", "刪除")
        Assert.Equal("0", b.Span("LBCarryTotal"))
        Assert.DoesNotContain("name=""DataGrid1$ctl01$CBdgSelect"" disabled", b.Html)
        Assert.Equal(0, Sql("SELECT * FROM actMain WHERE acmYear=114").Rows.Count)
        Assert.Equal(0, Sql("SELECT * FROM actExtraDtl WHERE acmYear=113 AND acmNo=901").Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteReserveRemovesTheSavedPayRecordsOfTheTickedDocument()
        Dim b = CarriedT901()
        ' 刪除保留 on the carried row puts T901's reserve back to 0 and deletes the pay records that
        ' the carry wrote for it.
        b.Submit("DataGrid2$ctl01$CBdgSelect2", "on", "BtnDelReserve", "刪除保留")
        Assert.Equal("0", b.FormFields()("DataGrid1$ctl01$TBdgReserveMoney"))
        Assert.Equal(0, Sql("SELECT * FROM actPay WHERE acmYear=113 AND acmNo=901").Rows.Count)
        Assert.Equal(0, Sql("SELECT * FROM actPayVisa WHERE acmYear=113 AND acmNo=901").Rows.Count)
    End Sub

    <Fact>
    Public Sub AmountsNotAddingUpStopTheSaveAndANegativeOneSkipsOnlyItsRow()
        Dim b = Listed(101)
        ' 60,000 + 30,000 + 5,000 = 95,000, not 100,000, so the whole save is refused and no
        ' kind-'2' pay record is written.
        b.Submit(Row(1, "60000", "30000", "5000").Concat({"BtnCarryNext", "保留資料存檔"}).ToArray())
        Assert.Contains("第 1 項的保留數、歲出數及釋放金額的加總需等於剩餘金額。", b.Html)
        Assert.Equal(0, Sql("SELECT * FROM actPay WHERE acpPayKind='2'").Rows.Count)

        b = Listed(101)
        ' Row 1 adds up (−100 + 100,100 + 0 = 100,000) but is negative, so only it is skipped; row
        ' 2 (T902, 30,000) is still saved.
        b.Submit(Row(1, "-100", "100100", "0").Concat(Row(2, "30000", "0", "0")).Concat({"BtnCarryNext", "保留資料存檔"}).ToArray())
        Assert.Contains("第 1 保留金額大於剩餘金額，或是輸入負數，故未存檔成功。", b.Html)
        Assert.Equal({902}, Sql("SELECT acmNo FROM actPay WHERE acpPayKind='2'").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
    End Sub
End Class
