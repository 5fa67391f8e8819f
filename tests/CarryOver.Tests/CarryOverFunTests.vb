' CarryOverFun, the public filter-and-fetch class, as a caller uses it (the connection string is App.config's).
Imports System.Data
Imports Xunit

<Collection("documents")>
Public Class CarryOverFunTests

    Shared Sub New()
        ' the test host reads its own config file unless told to read this assembly's
        AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", GetType(CarryOverFunTests).Assembly.Location & ".config")
    End Sub

    <Fact>
    Public Sub SetFiltersGiveOnlyTheMatchingLinesOfThatYear()
        CarryFunTests.PutDocuments()
        Dim fun As New UI.CarryOver.Web.CarryOverFun
        fun.CodeVer = 113
        fun.PlanCode = "32010"
        fun.WorkDepCode = "A01"
        Dim dt = fun.GetReserveDT()
        Assert.Equal({"T901:會計室", "T903:會計室", "T903:會計室"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("acmWordNum") & ":" & r("WorkDepName")).OrderBy(Function(x) x).ToArray())
        ' no level-1 rows: each line's budget unit is its document's own
        Assert.All(dt.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("A01", CStr(r("AcmBgtUnitNo") & "")))

        fun.AcmWordNum = "T902"
        Assert.Equal(0, fun.GetReserveDT().Rows.Count)
    End Sub
End Class
