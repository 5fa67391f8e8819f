' The SQL Server stand-in, through System.Data.SqlClient, on the T-SQL that the pages send.
Imports System.Data
Imports System.Data.SqlClient
Imports Xunit

Public Class StandInTests

    Private Shared Function Open() As SqlConnection
        Dim cn As New SqlConnection(ConnectionString)
        cn.Open()
        Return cn
    End Function

    Private Shared Function Exec(cn As SqlConnection, text As String, Optional trans As SqlTransaction = Nothing) As Integer
        Using cm As New SqlCommand(text, cn, trans)
            Return cm.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Function Table(cn As SqlConnection, text As String, ParamArray parameters() As SqlParameter) As DataTable
        Using cm As New SqlCommand(text, cn)
            cm.Parameters.AddRange(parameters)
            Return Fill(cm)
        End Using
    End Function

    <Fact>
    Public Sub TempTablesOfOneConnectionAreUnionedAndOrdered()
        Using cn = Open()
            Exec(cn, " Select * Into #TempActTable From ( Select Distinct Top 100 Percent dptCode AS Code, dptName From codDepartName Where dptCode<>'B01' Order by dptCode ) DS ")
            Exec(cn, " Select * Into #TempPayTable From ( Select 'B01' AS Code, N'總務處' AS dptName ) DS ")
            Dim dt = Table(cn, " Select * From ( Select * From #TempActTable Union All Select * From #TempPayTable ) DS Order By DS.Code ")
            Assert.Equal({"A01", "B01", "C01"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub BatchWithVariablesIdentityAndUpdateFromRunsAsOne()
        Using cn = Open()
            Exec(cn, "DELETE FROM actVisa WHERE acmYear=131; DELETE FROM actPayVisa WHERE acmYear IN (130,131)")
            Exec(cn, "INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvBgtKindSet) VALUES (131, 7, 1, 1000, '0'), (131, 7, 2, 500, '0')")
            Exec(cn, "INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acvSubNo, acvMoney, acvBgtKindMoney) VALUES (130, 3, 130, 1, 1, 1, 9, 300), (130, 3, 130, 1, 2, 2, 9, 200)")
            Exec(cn, "DECLARE @intMaxAcvNo AS SMALLINT " & vbCrLf &
                     "SET @intMaxAcvNo =ISNULL((SELECT TOP 1 acvNo FROM actVisa WHERE acmYear=131 AND acmNo=7 ORDER BY acvNo DESC ),0)" & vbCrLf &
                     ";SELECT PV.acmYear, IDENTITY(INT, 1,1) AS acvNo, PV.acvBgtKindMoney As acvMoney, PV.acvNo AS acvNoOld INTO #T FROM actPayVisa PV WHERE PV.acmYear=130" & vbCrLf &
                     " ;UPDATE actVisa SET acvMoney= IsNull(acvMoney,0) -IsNull((SELECT SUM(ISNULL(acvMoney,0)) FROM #T T GROUP BY acvNoOld HAVING(acvNoOld = actVisa.acvNo)),0)" & vbCrLf &
                     "  WHERE acmYear=131 AND acmNo=7" & vbCrLf &
                     " ; INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvBgtKindSet) SELECT acmYear+1, 7, acvNo+ @intMaxAcvNo, acvMoney, '1' FROM #T" & vbCrLf &
                     " ;UPDATE actPayVisa SET acvMoney=0 FROM actPayVisa PV JOIN actVisa V ON V.acmYear=PV.acmYear+1 AND V.acvNo=PV.acvNo WHERE PV.acmYear=130 AND PV.acvNo=1" & vbCrLf &
                     " ;DROP TABLE #T")
            Dim visa = Table(cn, "SELECT acvNo, acvMoney FROM actVisa WHERE acmYear=131 ORDER BY acvNo")
            Assert.Equal({"1:700", "2:300", "3:300", "4:200"}, visa.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1)).ToArray())
            Dim paid = Table(cn, "SELECT acvNo, acvMoney FROM actPayVisa WHERE acmYear=130 ORDER BY acvNo")
            Assert.Equal({"1:0", "2:9"}, paid.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub RolledBackTransactionLeavesNothing()
        Using cn = Open()
            Dim tr = cn.BeginTransaction()
            Exec(cn, "INSERT INTO codDepartName (dptCode, dptName) VALUES ('Z99', N'暫時')", tr)
            Assert.Equal(1, Fill(New SqlCommand("SELECT COUNT(*) FROM codDepartName WHERE dptCode='Z99'", cn, tr)).Rows(0)(0))
            tr.Rollback()
            Assert.Equal(0, CInt(Table(cn, "SELECT COUNT(*) FROM codDepartName WHERE dptCode='Z99'").Rows(0)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub PooledConnectionComesBackWithoutTheTempTables()
        Dim cs = ConnectionString & ";Pooling=true;Application Name=reset-test"
        Using cn As New SqlConnection(cs)
            cn.Open()
            Exec(cn, "SELECT 1 AS x INTO #Left")
        End Using
        Using cn As New SqlConnection(cs)
            cn.Open()
            Dim ex = Assert.ThrowsAny(Of SqlException)(Sub() Exec(cn, "SELECT * FROM #Left"))
            Assert.Contains("#Left", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub RollupGivesSubtotalsMarkedByGrouping()
        Using cn = Open()
            Dim dt = Table(cn, " SELECT (Case When Grouping(DS.k)=1 Then N'合計' Else DS.k End) AS k, SUM(DS.v) AS v, GROUPING(DS.k) AS g " &
                               " FROM (SELECT 'a' AS k, 1 AS v UNION ALL SELECT 'a', 2 UNION ALL SELECT 'b', 4) DS " &
                               " GROUP BY DS.k WITH ROLLUP ORDER BY GROUPING(DS.k), DS.k ")
            Assert.Equal({"a:3:0", "b:4:0", "合計:7:1"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub TSqlErrorReachesTheCallerAsSqlException()
        Using cn = Open()
            Dim ex = Assert.ThrowsAny(Of SqlException)(Sub() Exec(cn, "SELECT nosuchcolumn FROM codDepartName"))
            Assert.Contains("nosuchcolumn", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ChineseVarCharParameterKeepsItsText()
        Using cn = Open()
            Dim p As New SqlParameter("@ParName", SqlDbType.VarChar) With {.Value = "總務處"}
            Dim dt = Table(cn, "SELECT dptCode FROM codDepartName WHERE dptName=@parname", p)
            Assert.Equal("B01", CStr(dt.Rows(0)(0)))
        End Using
    End Sub
End Class
