' FrmCarryFun's jobs, as a user runs them on documents put in the database.
Imports Xunit

Public Class CarryFunTests

    Private Shared Sub PutDocuments()
        Sql("DELETE FROM actMain WHERE acmYear IN (113,114) AND acmWordNum LIKE 'T%'; DELETE FROM actVisa WHERE acmYear=113 AND acmNo IN (901,902); DELETE FROM actPayVisa WHERE acmYear=113 AND acmNo IN (901,902); DELETE FROM actPay WHERE acmYear=113 AND acmNo IN (901,902)")
        Sql("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmBgtUnitNo, acmWorkUnitNo, acmMarkDate, acmMemo, acmFinalKind, acmPassFlag) VALUES " &
            " (113, 901, 'T901', 'A01', 'A01', '2024-03-01 00:00:00', N'電腦採購', '0', '1'), (113, 902, 'T902', 'A01', 'B01', '2024-04-01 00:00:00', N'委託研究', '0', '1')")
        Sql("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvAccKind, acvPrePayFlag, acvMoney, acvBgtDepCode) VALUES " &
            " (113, 901, 1, '3201010000', 113, '03', '2', '0', 100000, 'A01'), (113, 902, 1, '3201020000', 113, '02', '1', '0', 50000, 'A01')")
        Sql("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpMoney) VALUES (113, 902, 0, 113, 1, '1', 20000)")
        Sql("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvMoney) VALUES (113, 902, 113, 1, 1, 0, 0, 0, 0, 1, '0', 20000)")
    End Sub

    <Fact>
    Public Sub ListShowsOpenLinesWithUnpaidBalanceFilteredByWordNumber()
        PutDocuments()
        Dim b As New Browser
        b.Open("FrmCarryFun.aspx?MenuID=102")
        b.Submit("TBacmWordNum", "T902", "BtnList", "列出")
        Assert.Contains(">T902<", b.Html)
        Assert.DoesNotContain(">T901<", b.Html)
        Assert.Equal("50,000", b.Span("LBVisaTotal"))
        Assert.Equal("30,000", b.Span("LBVisaLeftTotal"))
        Assert.Contains("113/04/01", b.Html)
    End Sub
End Class
