' Builds the rows of a report of money amounts for one accounting year, broken down by outlay
' year, account kind and document, with total rows mixed in. It comes in two variants: ShowRpt09
' reads from GetPayDetailRpt09DT and ShowRpt09V1 reads from GetPayDetailRpt09DTV1. Each Get…
' function builds one SQL Server query using GROUP BY … WITH ROLLUP, so detail rows and total rows
' come back already in display order, with the Grouping flag of acmNo returned as AutoCnt. Each
' Show… function opens a connection, calls its Get… function, and copies every row into a fixed
' fifteen-column table. Along the way it numbers detail rows, looks up plan and outlay names on
' the same open connection, and derives a keep total. GetSysOrgName supplies the organisation name
' used in every row's heading.
Imports DB.Base.BIZ.BaseBiz
Imports DB.LSBAct.DAT.ReportFun
Imports MyDBTools
Imports System.Data.SqlClient
Imports System.Text


Public Class ReportsClass

    ''' <summary>
    ''' Reads sysOrgName from the first basBaseData row the server returns; with no ORDER BY, any
    ''' row may be picked when the table holds several.
    ''' </summary>
    Public Shared Function GetSysOrgName() As String
        Dim Sql As String = " SELECT  Top 1  sysOrgName From basBaseData "
        Return ToolsFun.MsDbFun.GetDbVal(Sql, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Only parAcmYear, parBDate and parEDate reach GetPayDetailRpt09DT; the department, outlay and
    ''' connection arguments are accepted but the call passes their defaults. A new connection Cn is
    ''' always opened here and closed in Finally.
    ''' </summary>
    Public Shared Function ShowRpt09(Optional ByVal parAcmYear As Integer = 0, Optional parBgtDepCode As String = Nothing, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing, Optional parWorkDepCode As String = Nothing _
                                     , Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        Dim Cn As SqlConnection = ToolsFun.MsDbFun.NewConn
        Cn.Open()
        Try
            Dim Sql = ""

            ' Cn is handed in, so GetPayDetailRpt09DT leaves it open and the name lookups below
            ' can reuse it.
            Dim MyDT As DataTable = GetPayDetailRpt09DT(parAcmYear, , parBDate, parEDate, , 0, , Cn)
            ' Columns added by name only are String columns, so every value stored below, amounts
            ' included, is kept as text.
            Dim OurDT As New DataTable
            OurDT.Columns.Add("acmWordNum")
            OurDT.Columns.Add("DataDate")
            OurDT.Columns.Add("DataNo")
            OurDT.Columns.Add("DataYear")
            OurDT.Columns.Add("Memo")
            OurDT.Columns.Add("PayName")
            OurDT.Columns.Add("ContractDate")
            OurDT.Columns.Add("Reason")
            OurDT.Columns.Add("AccSubject")
            OurDT.Columns.Add("ShouldPay")
            OurDT.Columns.Add("ShouldKeep")
            OurDT.Columns.Add("UnPaid")
            OurDT.Columns.Add("UnKeep")
            OurDT.Columns.Add("TotalPay")
            OurDT.Columns.Add("TotalKeep")

            Dim SysOrgName As String = GetSysOrgName()
            For i = 0 To MyDT.Rows.Count - 1
                Dim MyRow As DataRow = OurDT.NewRow()
                ' Each row repeats the heading: the organisation name, the row's acmYear passed
                ' through WNumToCNum, and a fixed title. On the whole-year total row acmYear is 0.
                MyRow("DataDate") = SysOrgName & WNumToCNum(MyDT.Rows(i).Item("acmYear")) & "年度暨以前年度歲出保留申請表"
                ' Idx has no initializer, and VB keeps a local declared inside a loop body for the
                ' whole method, so it is not reset per row. Detail rows are therefore numbered 1,
                ' 2, 3… across the whole report, while total rows get a blank number.
                Dim Idx As Integer
                ' AutoCnt is the SQL Grouping flag of acmNo: 0 on document detail rows, 1 on
                ' account-kind, outlay-year and whole-year total rows.
                If MyDT.Rows(i).Item("AutoCnt") = "0" Then
                    Idx += 1
                    MyRow("DataNo") = Idx
                Else
                    MyRow("DataNo") = ""
                End If
                MyRow("DataYear") = MyDT.Rows(i).Item("acmYear")
                MyRow("acmWordNum") = MyDT.Rows(i).Item("acmWordNum")
                MyRow("Memo") = MyDT.Rows(i).Item("acvMemo")
                MyRow("PayName") = MyDT.Rows(i).Item("acmPayName")
                ' The query yields NULL for a missing date, and & "" turns DBNull into empty text.
                ' When either date is present, the cell holds the start, a line break, '|', a line
                ' break and the end, e.g. 112/5/7, | and 112/12/31 stacked on three lines.
                MyRow("ContractDate") = IIf(MyDT.Rows(i).Item("acmProdCaseSDate") & "" = "" And MyDT.Rows(i).Item("acmProdCaseEDate") & "" = "", "", MyDT.Rows(i).Item("acmProdCaseSDate") & vbCrLf & "|" & vbCrLf & MyDT.Rows(i).Item("acmProdCaseEDate"))
                MyRow("Reason") = MyDT.Rows(i).Item("acmReason")


                ' Plan and outlay names are looked up only for detail rows; total rows keep
                ' AccSubject empty.
                If MyDT.Rows(i).Item("AutoCnt") = 0 Then
                    Dim DT As DataTable
                    Dim Index As Integer
                    Dim LookupCmd As SqlCommand
                    If MyDT.Rows(i).Item("acvPlanCode") & "" <> "" Then
                        ' Matches every codPlanCode entry of the row's outlay-year code version
                        ' whose code is a prefix of the row's plan code, limited to levels 3 to 4.
                        ' For a plan code 'A1234' with entries 'A12' (level 3) and 'A1234' (level
                        ' 4), both names are returned.
                        Sql = " Select plnPlanName From codPlanCode Where codCodeVer=@OutlayYear And @PlanCode  Like plnPlanCode + '%' " _
                                                & " And (plnLevel >= 3 AND plnLevel <= 4 )  "
                        LookupCmd = New SqlCommand(Sql, Cn)
                        LookupCmd.Parameters.AddWithValue("@OutlayYear", MyDT.Rows(i).Item("acvOutlayYear"))
                        LookupCmd.Parameters.AddWithValue("@PlanCode", MyDT.Rows(i).Item("acvPlanCode") & "")
                        DT = ToolsFun.MsDbFun.GetDbTable(LookupCmd)

                        ' Names are joined with '—' in the order the query returns them; the dash
                        ' is added only once AccSubject already holds text.
                        For Index = 0 To DT.Rows.Count - 1
                            If MyRow("AccSubject") & "" <> "" Then
                                MyRow("AccSubject") &= "—"
                            End If
                            MyRow("AccSubject") &= DT.Rows(Index).Item(0)
                        Next
                    End If
                    If MyDT.Rows(i).Item("acvOutlayCode") & "" <> "" Then
                        ' Same prefix match against codOutlayCode, so each outlay-code level at or
                        ' above the row's code contributes a name. The level range uses
                        ' oulLevelEnd when set, else oulLevel.
                        Sql = " Select oulOutlayName From codOutlayCode Where codCodeVer=@OutlayYear And @OutlayCode  Like oulOutlayCode + '%' " _
                            & " And (oulLevel >= 1) AND (ISNULL(oulLevelEnd, oulLevel) <= 99) "
                        LookupCmd = New SqlCommand(Sql, Cn)
                        LookupCmd.Parameters.AddWithValue("@OutlayYear", MyDT.Rows(i).Item("acvOutlayYear"))
                        LookupCmd.Parameters.AddWithValue("@OutlayCode", MyDT.Rows(i).Item("acvOutlayCode") & "")
                        DT = ToolsFun.MsDbFun.GetDbTable(LookupCmd)
                        For Index = 0 To DT.Rows.Count - 1
                            ' The first outlay name starts a new line after the plan names, and
                            ' the rest are dash-joined. The line break is written even when no
                            ' plan name was found, so AccSubject then begins with it.
                            If Index = 0 Then
                                MyRow("AccSubject") &= vbCrLf
                            Else
                                If MyRow("AccSubject") & "" <> "" Then
                                    MyRow("AccSubject") &= "—"
                                End If
                            End If
                            MyRow("AccSubject") &= DT.Rows(Index).Item(0)
                        Next
                    End If
                End If

                ' ShouldPay and ShouldKeep take the two 已撥 sums, and UnPaid and UnKeep take the
                ' two 未撥 sums, by the query's column names.
                MyRow("ShouldPay") = MyDT.Rows(i).Item("國庫已撥應付數")
                MyRow("ShouldKeep") = MyDT.Rows(i).Item("國庫已撥保留數")
                MyRow("UnPaid") = MyDT.Rows(i).Item("國庫未撥應付數")
                MyRow("UnKeep") = MyDT.Rows(i).Item("國庫未撥保留數")

                ' TotalPay is always 0. TotalKeep re-parses the two keep texts with Val, which
                ' gives 0 for empty text; e.g. '1500' and '250' give 1750.
                MyRow("TotalPay") = 0
                MyRow("TotalKeep") = Val(MyRow("ShouldKeep") & "") + Val(MyRow("UnKeep") & "")
                OurDT.Rows.Add(MyRow)
            Next

            ' With no data, a single row carrying only the heading is returned so the report still
            ' shows its title. It uses parAcmYear as received, because the working-year default is
            ' applied only to GetPayDetailRpt09DT's own ByVal copy; a caller passing 0 gets 0
            ' here.
            If OurDT.Rows.Count = 0 Then
                Dim MyRow As DataRow = OurDT.NewRow()
                MyRow("DataDate") = SysOrgName & WNumToCNum(parAcmYear) & "年度暨以前年度歲出保留申請表"
                OurDT.Rows.Add(MyRow)
            End If
            Return OurDT
        Finally
            ' Closed in Finally so the connection is released whether the query, a lookup or the
            ' row copy throws.
            ToolsFun.MsDbFun.CloseConn(Cn)
        End Try
    End Function


    ''' <summary>
    ''' Returns one row per document (acmNo with acmNo1) plus rollup rows for each account kind,
    ''' each outlay year and the whole year, each carrying four money sums. Its row source is the
    ''' text returned by CreatePayDetailTmpDT, joined to the actMain tables for document fields.
    ''' </summary>
    Public Shared Function GetPayDetailRpt09DT(Optional ByVal parAcmYear As Integer = 0, Optional parBgtDepCode As String = Nothing, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing, Optional parWorkDepCode As String = Nothing _
                               , Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        ' A String compared with Nothing by <> treats an empty string as Nothing, so '' counts as
        ' no outlay filter. A value in 'year:code' form is split, e.g. '112:0501' sets parOulYear
        ' 112 and parOulCode '0501'; a colon at position 0 is not split.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = parOulCode.Split(":")(0)
                parOulCode = parOulCode.Split(":")(1)
            End If
        End If

        ' Zero or negative means the current working year from WebDateFun.GetWorkCYear.
        If parAcmYear <= 0 Then
            parAcmYear = ToolsFun.WebDateFun.GetWorkCYear
        End If
        ' A connection passed in is used as given; otherwise a new one is opened here and closed
        ' once the query has run.
        Dim blnOwnCn As Boolean = parCn Is Nothing
        If parCn Is Nothing Then
            parCn = ToolsFun.MsDbFun.NewConn
            parCn.Open()
        End If

        Dim DT As DataTable
        Dim MyCmd = New SqlCommand
        With MyCmd
            .CommandType = CommandType.Text
            .Connection = parCn

            ' Runs before the main query on the same connection, with parEDate and the year among
            ' its arguments; its returned text is spliced into the FROM clause under the alias
            ' MyDS.
            Dim DSpTab As String = CreatePayDetailTmpDT(parEDate, Nothing, 5, parAcmYear, True, True, True, True, True, "##_TA", parCn, False, Nothing)

            ' Gives 0 on the rollup row where the outlay year itself is rolled up (the whole-year
            ' total); otherwise the outlay year, falling back to MyDS.AcmYear.
            .CommandText = " Select (Case When Grouping(MyDs.acvOutlayYear)=1 Then 0 else IsNull(MyDS.acvOutlayYear, MyDS.AcmYear) End)  As acmYear " & vbCrLf


            ' Document fields are blanked to '' on every row where the account kind or the
            ' document number is rolled up.
            .CommandText += " , ( Case When grouping( myds. acvAccKind)=1 or grouping( myds.acmNo)=1 Then '' Else Max(M.acmwordnum) End ) as acmWordNum  " & vbCrLf
            .CommandText += " , ( Case When grouping( myds. acvAccKind)=1 or grouping( myds.acmNo)=1 Then '' Else IsNull(IsNull(Max(M2.acmPayName),Max(M1.acmPayName)), Max(M.acmPayName) ) End ) as acmPayName  " & vbCrLf

            ' Memo doubles as the total label. Where the account kind is rolled up but the outlay
            ' year is not, it reads '<outlay year>年度總計'. On any other row with acmNo rolled up, it
            ' is the account-kind name plus '合計'; on the whole-year row this is just '合計', because
            ' acvAccKind is NULL there and the lookup falls back to ''. Detail rows take the first
            ' non-null memo from MyDS, M2, M1, then M.
            .CommandText += ", ( Case  When grouping( myds.acvAccKind)=1  and Grouping( myds.acvoutlayyear)=0 Then  ltrim(myds.acvOutlayYear) + '年度總計' " &
                                    "  When  grouping( myds.acmNo)=1 Then   " &
                                        " IsNull( ( select  top 1 AK.acckindname from  codAcckindName AK where  AK.accKind=MyDS.acvacckind ) ,'')  +  '合計' " &
                                        " Else  IsNull(IsNull(IsNull( Max(MyDS.acvMemo),Max(M2.acmMemo)), Max(M1.acmMemo)),Max( M.acmMemo)) End ) as acvMemo "

            ' Plan and outlay codes are Max over the group, so each detail row carries one code
            ' even if its document has several lines.
            .CommandText += "   , (Case When Grouping(MyDs.acvOutlayYear)=1 Then 0 else Max(MyDS.acvOutlayYear) end)   As acvOutlayYear ,  Max(MyDS.acvPlanCode) As acvPlanCode, Max( MyDS.acvOutlayCode) As acvOutlayCode  " & vbCrLf

            .CommandText += " , ( Case When   grouping( myds. acvAccKind)=1 or grouping( myds.acmNo)=1 Then '' Else  "
            ' Dates come from M2 when present, else from actMainProd. They are formatted as year
            ' minus 1911, month and day without padding, e.g. 2023-05-07 gives '112/5/7'. A
            ' missing date makes the whole expression NULL, since SQL Server string concatenation
            ' with NULL yields NULL.
            .CommandText += "  CONVERT(varchar, (CASE WHEN IsNull(Max(M2.acmProdCaseSDate), Max(MP.acmProdCaseSDate)) IS NOT NULL THEN YEAR(IsNull(Max(M2.acmProdCaseSDate), Max(MP.acmProdCaseSDate))) - 1911 END)) + '/' + CONVERT(varchar, MONTH(IsNull(Max(M2.acmProdCaseSDate), Max(MP.acmProdCaseSDate)))) + '/' + CONVERT(varchar, DAY(IsNull(Max(M2.acmProdCaseSDate),Max( MP.acmProdCaseSDate)))) "
            .CommandText += " End ) As acmProdCaseSDate "
            .CommandText += " , ( Case When   grouping( myds. acvAccKind)=1 or grouping( myds.acmNo)=1 Then '' Else  "
            .CommandText += "  CONVERT(varchar, (CASE WHEN IsNull(Max(M2.acmProdCaseEDate), Max(MP.acmProdCaseEDate)) IS NOT NULL THEN YEAR(IsNull(Max(M2.acmProdCaseEDate), Max(MP.acmProdCaseEDate))) - 1911 END)) + '/' + CONVERT(varchar, MONTH(IsNull(Max(M2.acmProdCaseEDate),Max( MP.acmProdCaseEDate)))) + '/' " _
                                       & " + CONVERT(varchar, DAY(IsNull(Max(M2.acmProdCaseEDate), Max(MP.acmProdCaseEDate))))"
            .CommandText += " End )  As acmProdCaseEDate "
            ' Already-paid sums need acvPrePayFlag '1' and acvMoney_Kind of 11 or more; unpaid
            ' sums need acvMoney_Kind below 10. acvBgtKindSet '1' routes the amount to the 應付
            ' column, and '2' (also the NULL default) routes it to the 保留 column. A kind of
            ' exactly 10 falls in neither.
            .CommandText += "    ,Sum((CASE WHEN ISNULL(acvPrePayFlag,'0') ='1' And acvMoney_Kind >=11 And IsNull(MyDS.acvBgtKindSet,'2') ='2' THEN MyDS.acvMoney Else 0 END) ) AS 國庫已撥保留數" & vbCrLf
            .CommandText += "    ,Sum((CASE WHEN ISNULL(acvPrePayFlag,'0') ='1' And acvMoney_Kind >=11 And IsNull(MyDS.acvBgtKindSet,'2') ='1' THEN MyDS.acvMoney Else 0 END) ) AS 國庫已撥應付數" & vbCrLf
            .CommandText += "    ,Sum((CASE WHEN acvMoney_Kind < 10  And IsNull(MyDS.acvBgtKindSet,'2') ='2' THEN MyDS.acvMoney Else 0  END)) AS 國庫未撥保留數" & vbCrLf
            .CommandText += "    ,Sum((CASE WHEN acvMoney_Kind < 10  And IsNull(MyDS.acvBgtKindSet,'2') ='1' THEN MyDS.acvMoney Else 0  END)) AS 國庫未撥應付數" & vbCrLf
            .CommandText += " , MyDS.acvAcckind " & vbCrLf
            ' Reason is filled only on rows where acmNo is not rolled up.
            .CommandText += " , (Case When  Grouping(myds.acmNo)=0 Then   Max(ED.acmReason) End)  As acmReason  " & vbCrLf
            .CommandText += " , Grouping(myds.acmNo)  As AutoCnt    " & vbCrLf
            .CommandText += " ,  ( Select  top 1 AK.accKindName from  codAcckindName AK where  AK.accKind=MyDS.acvAccKind ) as accKindName  " & vbCrLf
            .CommandText += " , Max( acvOutlayYear) as acvOutlayYear " & vbCrLf


            .CommandText += " From  " & vbCrLf
            .CommandText += DSpTab
            .CommandText += "  MyDS " & vbCrLf
            ' Inner join, so MyDS rows drop out when their acmNoPrv has no actMain document of the
            ' year or its acmBgtKind is not '1'. M2 is matched through M1's acmNo1, or 0 when
            ' there is no M1 row, and MyDS.acmNo1 must match M1's acmNo1 on the same 0 default.
            .CommandText += "            Join" & vbCrLf _
                & "   ( actMain M left join actMain1 M1 On M.acmYear=M1.acmYear And M.acmNo=M1.acmNo " & vbCrLf _
                & "       Left Join actMain2 M2 On M2.acmYear=M.acmYear And M2.acmNo=M.acmNo And M2.acmNo1=ISNULL(M1.acmNo1,0) " & vbCrLf _
                & "   )" & vbCrLf _
                & "   On MyDS.acmYear= M.acmYear  " & vbCrLf _
                & "   And MyDS.acmNoPrv=M.acmNo " & vbCrLf _
                & "   And isnull(acmBgtKind,'')='1'" & vbCrLf _
                & "   And ISNULL(MyDS.acmNo1,0)= IsNull(M1.acmNo1,0)" & vbCrLf

            .CommandText += " Left Join actMainProd MP On MP.acmYear = IsNull(M1.acmYear,  M.acmYear) And MP.acmNo=IsNull(M1.acmNo, M.acmNo) And MP.acmNo1=IsNulL(M1.acmNo1,0) " & vbCrLf

            ' Extra details are found through the actMain document's acmBgtYear and acmBgtAcmNo,
            ' not through MyDS.
            .CommandText += " Left Join actExtraDtl ED On ED.acmYear= M.acmBgtYear And ED.acmNo=M.acmBgtAcmNo --And IsNull(ED.acmNo1,0)=IsNull(MyDS.acmNo1,0)  " & vbCrLf

            .CommandText += " Where MyDS.acmYear=@parAcmYear " & vbCrLf
            .CommandText += " And acvMoney_resFlag<>2 " & vbCrLf '--排除 抵收抵付帳
            ' Keeps only rows contributing a non-zero amount: pre-paid or kind above 11, or kind
            ' below 10.
            .CommandText += " And ( (CASE WHEN ISNULL(acvPrePayFlag,'0') ='1' Or acvMoney_Kind >11  THEN MyDS.acvMoney Else 0 END) <> 0 " & vbCrLf
            .CommandText += " Or (CASE WHEN acvMoney_Kind < 10   THEN MyDS.acvMoney Else 0 END) <>0 ) " & vbCrLf

            ' These filters read columns that are not grouped, so they go before the grouping.
            If parBgtDepCode <> Nothing Then
                ' The budget unit is taken from M2 before M, each preferring acmBgtUnitNo and
                ' falling back to acmWorkUnitNo.
                .CommandText += " And IsNull(IsNull(M2.acmBgtUnitNo, M2.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
            End If

            If parWorkDepCode <> Nothing Then
                .CommandText += " And IsNull(M2.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
            End If

            If parOulCode <> Nothing Then
                ' Prefix match: '0501' matches both '0501' and '050102'.
                .CommandText += " And MyDS.acvOutlayCode like @parOulCode +'%' "
            End If

            ' ROLLUP over this five-column list adds a total at each trailing level: per document,
            ' per account kind, per outlay year, per acmYear and a grand total.
            .CommandText += " Group by Myds.acmYear , Myds.acvOutlayYear, Myds.acvAccKind, Myds.acmNo, IsNull(myds.AcmNo1,0) --, Myds.acvNo , Myds.acvNo1 " & vbCrLf

            ' HAVING keeps detail rows (acmNo1 not rolled up) and rows where acmNo is rolled up.
            ' It drops the per-document total and the grand total, and since WHERE fixes acmYear,
            ' the acmYear-level row serves as the whole-year total.
            .CommandText += " With ROLLUP Having (Grouping( myds. acmno)=1 or grouping(IsNull(myds.AcmNo1,0))=0) and grouping(Myds.acmyear)=0  " & vbCrLf


            ' Everything appended from here follows the HAVING clause, so the condition becomes
            ' part of HAVING and is tested on grouped rows. For outlay year, rollup levels above
            ' it hold NULL there and drop out.
            If parOulYear > 0 Then
                .CommandText += " And MyDS.acvOutlayYear =@parOulYear "
            End If

            ' Outlay years run newest first, with the whole-year row (0) last. Within an outlay
            ' year, account kinds sort in order and a NULL kind sorts as 'zzzz', so the
            ' outlay-year total follows all kinds. AutoCnt then puts each kind's details before
            ' its 合計 row, and details sort by plan code, outlay code, payee and memo.
            .CommandText += " Order By  (Case When Grouping(MyDs.acvOutlayYear)=1 Then 0 else Max(MyDS.acvOutlayYear) end)  DEsc, MyDS.acmYear , ( Case When Grouping(myds.acmNo)=1 Then  IsNull( myds.acvacckind,'zzzz') Else MyDS.acvAccKind   End ), AutoCnt ,  acvPlanCode, acvOutlayCode, acmPayName, acvMemo  "


            Dim P = .Parameters
            Dim parSDate As String = If(parBDate IsNot Nothing, ToolsFun.WebDateFun.StrToDate(parBDate, 1), Nothing)
            Dim parToDate As String = If(parEDate IsNot Nothing, ToolsFun.WebDateFun.StrToDate(parEDate, 31), Nothing)

            If parBDate <> Nothing Then P.Add(New SqlParameter("@SDate", parSDate))
            If parEDate <> Nothing Then P.Add(New SqlParameter("@EDate", parToDate))
            ' The filter parameters here are added under the same conditions that appended their
            ' clauses, so each named parameter exists exactly when its clause does.
            P.Add(New SqlParameter("@parAcmYear", parAcmYear))
            If parOulYear > 0 Then P.Add(New SqlParameter("@parOulYear", parOulYear))
            If parOulCode <> Nothing Then P.Add(New SqlParameter("@parOulCode", parOulCode))
            If parBgtDepCode <> Nothing Then P.Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
            If parWorkDepCode <> Nothing Then P.Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
        End With

        DT = ToolsFun.MsDbFun.GetDbTable(MyCmd)
        ' Only a connection opened here is closed; a caller's connection stays open for its
        ' further use.
        If blnOwnCn Then ToolsFun.MsDbFun.CloseConn(parCn)

        Return DT
    End Function


    ''' <summary>
    ''' Shapes the rows of GetPayDetailRpt09DTV1 as ShowRpt09 does. Because that query groups down
    ''' to plan and outlay code, a document with several codes yields several numbered rows. Its
    ''' total rows also carry Max(acmReason) in Reason, which ShowRpt09 leaves empty.
    ''' </summary>
    Public Shared Function ShowRpt09V1(Optional ByVal parAcmYear As Integer = 0, Optional parBgtDepCode As String = Nothing, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing, Optional parWorkDepCode As String = Nothing _
                                      , Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable

        Dim Cn As SqlConnection = ToolsFun.MsDbFun.NewConn
        Cn.Open()
        Try
            Dim Sql = ""

            ' Only the year and dates are forwarded, as in ShowRpt09. Cn is passed but the V1
            ' query does not run on it, while the name lookups below do.
            Dim MyDT As DataTable = GetPayDetailRpt09DTV1(parAcmYear, , parBDate, parEDate, , 0, , Cn)
            Dim OurDT As New DataTable
            OurDT.Columns.Add("acmWordNum")
            OurDT.Columns.Add("DataDate")
            OurDT.Columns.Add("DataNo")
            OurDT.Columns.Add("DataYear")
            OurDT.Columns.Add("Memo")
            OurDT.Columns.Add("PayName")
            OurDT.Columns.Add("ContractDate")
            OurDT.Columns.Add("Reason")
            OurDT.Columns.Add("AccSubject")
            OurDT.Columns.Add("ShouldPay")
            OurDT.Columns.Add("ShouldKeep")
            OurDT.Columns.Add("UnPaid")
            OurDT.Columns.Add("UnKeep")
            OurDT.Columns.Add("TotalPay")
            OurDT.Columns.Add("TotalKeep")

            Dim SysOrgName As String = GetSysOrgName()
            For i = 0 To MyDT.Rows.Count - 1
                Dim MyRow As DataRow = OurDT.NewRow()
                MyRow("DataDate") = SysOrgName & WNumToCNum(MyDT.Rows(i).Item("acmYear")) & "年度暨以前年度歲出保留申請表"
                Dim Idx As Integer
                If MyDT.Rows(i).Item("AutoCnt") = "0" Then
                    Idx += 1
                    MyRow("DataNo") = Idx
                Else
                    MyRow("DataNo") = ""
                End If
                MyRow("DataYear") = MyDT.Rows(i).Item("acmYear")
                MyRow("acmWordNum") = MyDT.Rows(i).Item("acmWordNum")
                MyRow("Memo") = MyDT.Rows(i).Item("acvMemo")
                MyRow("PayName") = MyDT.Rows(i).Item("acmPayName")
                MyRow("ContractDate") = IIf(MyDT.Rows(i).Item("acmProdCaseSDate") & "" = "" And MyDT.Rows(i).Item("acmProdCaseEDate") & "" = "", "", MyDT.Rows(i).Item("acmProdCaseSDate") & vbCrLf & "|" & vbCrLf & MyDT.Rows(i).Item("acmProdCaseEDate"))
                MyRow("Reason") = MyDT.Rows(i).Item("acmReason")


                If MyDT.Rows(i).Item("AutoCnt") = 0 Then
                    Dim DT As DataTable
                    Dim Index As Integer
                    Dim LookupCmd As SqlCommand
                    ' On V1 detail rows the plan and outlay codes are the grouped values
                    ' themselves, so each lookup names exactly that row's codes.
                    If MyDT.Rows(i).Item("acvPlanCode") & "" <> "" Then
                        Sql = " Select plnPlanName From codPlanCode Where codCodeVer=@OutlayYear And @PlanCode  Like plnPlanCode + '%' " _
                                                & " And (plnLevel >= 3 AND plnLevel <= 4 )  "
                        LookupCmd = New SqlCommand(Sql, Cn)
                        LookupCmd.Parameters.AddWithValue("@OutlayYear", MyDT.Rows(i).Item("acvOutlayYear"))
                        LookupCmd.Parameters.AddWithValue("@PlanCode", MyDT.Rows(i).Item("acvPlanCode") & "")
                        DT = ToolsFun.MsDbFun.GetDbTable(LookupCmd)

                        For Index = 0 To DT.Rows.Count - 1
                            If MyRow("AccSubject") & "" <> "" Then
                                MyRow("AccSubject") &= "—"
                            End If
                            MyRow("AccSubject") &= DT.Rows(Index).Item(0)
                        Next
                    End If
                    If MyDT.Rows(i).Item("acvOutlayCode") & "" <> "" Then
                        Sql = " Select oulOutlayName From codOutlayCode Where codCodeVer=@OutlayYear And @OutlayCode  Like oulOutlayCode + '%' " _
                            & " And (oulLevel >= 1) AND (ISNULL(oulLevelEnd, oulLevel) <= 99) "
                        LookupCmd = New SqlCommand(Sql, Cn)
                        LookupCmd.Parameters.AddWithValue("@OutlayYear", MyDT.Rows(i).Item("acvOutlayYear"))
                        LookupCmd.Parameters.AddWithValue("@OutlayCode", MyDT.Rows(i).Item("acvOutlayCode") & "")
                        DT = ToolsFun.MsDbFun.GetDbTable(LookupCmd)
                        For Index = 0 To DT.Rows.Count - 1
                            If Index = 0 Then
                                MyRow("AccSubject") &= vbCrLf
                            Else
                                If MyRow("AccSubject") & "" <> "" Then
                                    MyRow("AccSubject") &= "—"
                                End If
                            End If
                            MyRow("AccSubject") &= DT.Rows(Index).Item(0)
                        Next
                    End If
                End If

                MyRow("ShouldPay") = MyDT.Rows(i).Item("國庫已撥應付數")
                MyRow("ShouldKeep") = MyDT.Rows(i).Item("國庫已撥保留數")
                MyRow("UnPaid") = MyDT.Rows(i).Item("國庫未撥應付數")
                MyRow("UnKeep") = MyDT.Rows(i).Item("國庫未撥保留數")

                MyRow("TotalPay") = 0
                MyRow("TotalKeep") = Val(MyRow("ShouldKeep") & "") + Val(MyRow("UnKeep") & "")
                OurDT.Rows.Add(MyRow)
            Next

            If OurDT.Rows.Count = 0 Then
                Dim MyRow As DataRow = OurDT.NewRow()
                MyRow("DataDate") = SysOrgName & WNumToCNum(parAcmYear) & "年度暨以前年度歲出保留申請表"
                OurDT.Rows.Add(MyRow)
            End If
            Return OurDT
        Finally
            ToolsFun.MsDbFun.CloseConn(Cn)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same report shape from payment-visa tables instead of CreatePayDetailTmpDT. A
    ''' derived table DS pairs each actPayVisa line with its matching actPayVisa1 line, and the
    ''' rollup groups down to plan and outlay code. Parameters are typed through
    ''' DBSQLTool.GetSqlParameter, and the query runs in DBSQLTool.GetDBTable, which receives only
    ''' the text and this collection, so parCn is not used.
    ''' </summary>
    Public Shared Function GetPayDetailRpt09DTV1(Optional ByVal parAcmYear As Integer = 0, Optional parBgtDepCode As String = Nothing, Optional parBDate As String = Nothing, Optional parEDate As String = Nothing, Optional parWorkDepCode As String = Nothing _
                              , Optional parOulYear As Integer = 0, Optional parOulCode As String = Nothing, Optional ByVal parCn As SqlConnection = Nothing) As DataTable


        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = parOulCode.Split(":")(0)
                parOulCode = parOulCode.Split(":")(1)
            End If
        End If

        If parAcmYear <= 0 Then
            parAcmYear = ToolsFun.WebDateFun.GetWorkCYear
        End If

        Dim MyPara = New DBBaseTool.ParameterCollection
        ' The year is bound as SmallInt and used inside both halves of DS, limiting PV and PV1
        ' rows to that acmYear before they are joined.
        MyPara.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))

        Dim C = New StringBuilder
        With C
            .Append(" SELECT " & vbCrLf)
            .Append(" 	 (Case When Grouping(Ds.acvOutlayYear)=1 Then 0 else IsNull(DS.acvOutlayYear, DS.acmYear) End) AS acmYear " & vbCrLf)
            ' The word number prefers acmTopWordNum, then acmSourWordNum, then acmWordNum.
            .Append(" 	 , (Case When Grouping(DS.acvAccKind)=1 Or Grouping(DS.acmNo)=1 Then '' Else Max(IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)) End ) AS acmWordNum " & vbCrLf)
            ' The payee prefers the payment's acpPayName, then M2, M1 and M.
            .Append(" 	 , (Case When Grouping(DS.acvAccKind)=1 Or Grouping(DS.acmNo)=1 Then '' Else Max(IsNull(IsNull(IsNull(DS.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName)) End ) AS acmPayName " & vbCrLf)
            .Append(" 	 , (Case When Grouping(DS.acvAccKind)=1 And Grouping(DS.acvOutlayYear)=0  " & vbCrLf)
            .Append(" 			THEN LTRIM(DS.acvOutlayYear) + '年度總計'    " & vbCrLf)
            .Append(" 			WHEN Grouping(DS.acmNo)=1  " & vbCrLf)
            .Append(" 			Then IsNull((SELECT Top 1 AK.accKindName FROM codAccKindName AK WHERE AK.accKind=DS.acvAccKind) ,'') + '合計'   " & vbCrLf)
            .Append(" 			Else IsNull(IsNull(IsNull(Max(DS.acvMemo),Max(M2.acmMemo)), Max(M1.acmMemo)),Max( M.acmMemo)) " & vbCrLf)
            .Append(" 		End ) As acvMemo   " & vbCrLf)
            ' These are grouping columns, so they are NULL on rollup rows and hold the row's own
            ' codes on detail rows.
            .Append(" 	, DS.acvAccKind " & vbCrLf)
            .Append(" 	, DS.acvOutlayYear, DS.acvPlanCode, DS.acvOutlayCode " & vbCrLf)

            ' Unlike GetPayDetailRpt09DT, the reason is aggregated on every row, so total rows
            ' carry the largest reason string in their group.
            .Append(" 	, Max(ED.acmReason) AS acmReason " & vbCrLf)

            .Append(" 	, (Case When Grouping(DS.acvAccKind)=1 Or Grouping(DS.acmNo)=1 Then ''  " & vbCrLf)
            .Append(" 			ELSE CONVERT(varchar,  " & vbCrLf)
            .Append(" 							(CASE WHEN IsNull(Max(M2.acmProdCaseSDate), Max(MP.acmProdCaseSDate)) IS NOT NULL  " & vbCrLf)
            .Append(" 									THEN YEAR(IsNull(Max(M2.acmProdCaseSDate), Max(MP.acmProdCaseSDate))) - 1911 " & vbCrLf)
            .Append(" 							 END) " & vbCrLf)
            .Append(" 						)  " & vbCrLf)
            .Append(" 						+ '/' + CONVERT(varchar, MONTH(IsNull(Max(M2.acmProdCaseSDate), Max(MP.acmProdCaseSDate))))  " & vbCrLf)
            .Append(" 						+ '/' + CONVERT(varchar, DAY(IsNull(Max(M2.acmProdCaseSDate),Max( MP.acmProdCaseSDate))))  " & vbCrLf)
            .Append("             End " & vbCrLf)
            .Append(" 		) As acmProdCaseSDate " & vbCrLf)
            .Append(" 	, (Case When Grouping(DS.acvAccKind)=1 Or Grouping(DS.acmNo)=1 Then ''  " & vbCrLf)
            .Append(" 			ELSE CONVERT(varchar,  " & vbCrLf)
            .Append(" 							(CASE WHEN IsNull(Max(M2.acmProdCaseEDate), Max(MP.acmProdCaseEDate)) IS NOT NULL  " & vbCrLf)
            .Append(" 									THEN YEAR(IsNull(Max(M2.acmProdCaseEDate), Max(MP.acmProdCaseEDate))) - 1911  " & vbCrLf)
            .Append(" 							 END) " & vbCrLf)
            .Append(" 						) " & vbCrLf)
            .Append(" 						+ '/' + CONVERT(varchar, MONTH(IsNull(Max(M2.acmProdCaseEDate),Max( MP.acmProdCaseEDate)))) " & vbCrLf)
            .Append(" 						+ '/'  + CONVERT(varchar, DAY(IsNull(Max(M2.acmProdCaseEDate), Max(MP.acmProdCaseEDate))))  " & vbCrLf)
            .Append("             End " & vbCrLf)
            .Append(" 		) As acmProdCaseEDate " & vbCrLf)

            .Append(" 	, GROUPING(DS.acmNo) As AutoCnt " & vbCrLf)
            ' The four sums rename DS's classified amounts to the column names ShowRpt09V1 reads.
            .Append(" 	,SUM([國庫已撥歲出應付款]) As [國庫已撥應付數] " & vbCrLf)
            .Append(" 	,SUM([國庫已撥保留數準備]) As [國庫已撥保留數] " & vbCrLf)
            .Append(" 	,SUM([國庫未撥歲出應付款]) As [國庫未撥應付數]   " & vbCrLf)
            .Append(" 	,SUM([國庫未撥保留數準備]) As [國庫未撥保留數]  " & vbCrLf)
            .Append("             FROM " & vbCrLf)
            .Append("  ( " & vbCrLf)
            .Append("  SELECT  " & vbCrLf)
            ' Each identifying column prefers the PV1 value and falls back to PV; acmNo further
            ' prefers acmNoPrv over acmNo on each side.
            .Append(" IsNull(PV1.acmYear, PV.acmYear) AS acmYear " & vbCrLf)
            .Append(" , IsNull(IsNull(PV1.acmNoPrv, PV1.acmNo), ISNULL(PV.acmNoPrv, PV.acmNo)) AS acmNo " & vbCrLf)
            .Append(" , IsNull(PV1.acvNo, PV.acvNo) AS acvNo " & vbCrLf)
            .Append(" , IsNull(PV1.acmNo1, PV.acmNo1) AS acmNo1, IsNull(PV1.acvNo1, PV.acvNo1) AS acvNo1 " & vbCrLf)
            .Append(" , IsNull(PV1.acmNo2, PV.acmNo2) AS acmNo2, IsNull(PV1.acvNo2, PV.acvNo2) AS acvNo2 " & vbCrLf)
            .Append(" , IsNull(PV1.acpPayYear, PV.acpPayYear) AS acpPayYear " & vbCrLf)
            .Append(" , IsNull(PV1.acpPayNo, PV.acpPayNo) AS acpPayNo " & vbCrLf)
            .Append(" , IsNull(PV1.acvSubNo, PV.acvSubNo) AS acvSubNo " & vbCrLf)
            ' With no PV1 row these two are 0 rather than NULL, so the actExtraDtl join below can
            ' match on them.
            .Append(" , IsNull(PV1.acpPayNo1, 0) AS acpPayNo1 " & vbCrLf)
            .Append(" , IsNull(PV1.acvSubNo1, 0) AS acvSubNo1 " & vbCrLf)
            .Append(" , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) AS acvBgtSourceCode " & vbCrLf)
            .Append(" , IsNull(PV1.acvAcckind, PV.acvAccKind) AS acvAccKind " & vbCrLf)
            .Append(" , ISNULL(PV1.acvOutlayYear, PV.acvOutlayYear) AS acvOutlayYear " & vbCrLf)
            .Append(" , ISNULL(PV1.acvBizCode, PV.acvBizCode) AS acvBizCode " & vbCrLf)
            .Append(" , ISNULL(PV1.acvPlanCode, PV.acvPlanCode) AS acvPlanCode " & vbCrLf)
            .Append(" , ISNULL(PV1.acvOutlayCode, PV.acvOutlayCode) AS acvOutlayCode " & vbCrLf)
            ' Amounts on PV1 rows go to the 已撥 columns and those on PV rows to the 未撥 columns,
            ' each only when acpPayNo is positive. acvBgtKindSet '1' selects 應付款 and '2' selects
            ' 保留數準備. When a PV row has a PV1 partner, both amounts appear on the same DS row.
            .Append(" , (CASE WHEN PV1.acpPayNo >0 And ISNULL(PV1.acvBgtKindSet,'0')='1' THEN PV1.acvAdjustMoney " & vbCrLf)
            .Append(" 		ELSE 0  " & vbCrLf)
            .Append("    End) AS [國庫已撥歲出應付款] " & vbCrLf)
            .Append(" , (CASE WHEN PV.acpPayNo >0 And ISNULL(PV.acvBgtKindSet,'0')='1' THEN PV.acvAdjustMoney " & vbCrLf)
            .Append(" 		ELSE 0  " & vbCrLf)
            .Append("    End) AS [國庫未撥歲出應付款]  " & vbCrLf)
            .Append(" , (CASE WHEN PV1.acpPayNo >0 And ISNULL(PV1.acvBgtKindSet,'0')='2' THEN PV1.acvAdjustMoney  " & vbCrLf)
            .Append(" 		ELSE 0  " & vbCrLf)
            .Append("    End) AS [國庫已撥保留數準備]  " & vbCrLf)
            .Append("   , (CASE WHEN PV.acpPayNo >0 And ISNULL(PV.acvBgtKindSet,'0')='2' THEN PV.acvAdjustMoney  " & vbCrLf)
            .Append(" 		ELSE 0  " & vbCrLf)
            .Append("    End) AS [國庫未撥保留數準備]   " & vbCrLf)
            ' acvBgtKindSet comes from PV1 when PV1 has a positive acpPayNo, else from PV.
            .Append(" , (CASE WHEN PV1.acpPayNo >0  THEN PV1.acvBgtKindSet	  " & vbCrLf)
            .Append(" 		ELSE PV.acvBgtKindSet " & vbCrLf)
            .Append("    End) AS acvBgtKindSet " & vbCrLf)
            ' Memo order is PV1.acvMemo, then the payment's acpMemo, then PV.acvMemo, so acpMemo
            ' wins over PV.acvMemo whenever PV1's memo is NULL.
            .Append(" , IsNull(IsNull(PV1.acvMemo, P.acpMemo), ISNULL(PV.acvMemo, P.acpMemo)) AS acvMemo  " & vbCrLf)
            .Append(" , P.acpPayName  " & vbCrLf)
            .Append(" FROM  " & vbCrLf)
            .Append(" (  " & vbCrLf)
            ' Base rows are the year's visa lines whose acvBgtKindSet is set and not '0', on
            ' payments whose acpPayKind is '2'.
            .Append(" 	actPayVisa PV  " & vbCrLf)
            .Append(" 		JOIN actPay P ON PV.acmYear=@parAcmYear And PV.acmYear=P.acmYear AND PV.acmNo=P.acmNo " & vbCrLf)
            .Append(" 			AND PV.acpPayYear = P.acpPayYear AND PV.acpPayNo=P.acpPayNo " & vbCrLf)
            .Append(" 			AND ISNULL(PV.acvBgtKindSet ,'0')<>'0' " & vbCrLf)
            .Append(" 			AND ISNULL(P.acpPayKind,'0')='2' " & vbCrLf)
            .Append(" ) " & vbCrLf)
            ' The PV1 half applies the same year, kind-set and pay-kind rules to actPayVisa1 and
            ' actPay1. It is left-joined on the full line key, so PV rows without a PV1 match
            ' still appear, with PV1 columns NULL.
            .Append(" LEFT JOIN  " & vbCrLf)
            .Append(" ( " & vbCrLf)
            .Append(" actPayVisa1 PV1  " & vbCrLf)
            .Append(" JOIN actPay1 P1 ON PV1.acmYear=@parAcmYear And PV1.acmYear=P1.acmYear AND PV1.acmNo=P1.acmNo " & vbCrLf)
            .Append("  AND PV1.acpPayYear = P1.acpPayYear AND PV1.acpPayNo=P1.acpPayNo AND PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf)
            .Append("  AND ISNULL(PV1.acvBgtKindSet ,'0')<>'0' " & vbCrLf)
            .Append("  AND ISNULL(P1.acpPayKind,'0')='2' " & vbCrLf)
            .Append("  ) " & vbCrLf)
            .Append("    On " & vbCrLf)
            .Append(" PV1.acmYear=PV.acmYear AND PV1.acmNo=PV.acmNo AND PV1.acvNo=PV.acvNo " & vbCrLf)
            .Append("  AND PV1.acmNo1=PV.acmNo1 AND PV1.acvNo1=PV.acvNo1 " & vbCrLf)
            .Append("  AND PV1.acmNo2=PV.acmNo2 AND PV1.acvNo2=PV.acvNo2 " & vbCrLf)
            .Append("  AND PV1.acpPayYear=PV.acpPayYear AND PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf)
            .Append("  --LEFT JOIN actPayVisa PV ON PV1.acmYear=PV.acmYear AND PV1.acmNo=PV.acmNo AND PV1.acvNo=PV.acvNo " & vbCrLf)
            .Append("  --AND PV1.acmNo1=PV.acmNo1 AND PV1.acvNo1=PV.acvNo1 " & vbCrLf)
            .Append("  --AND PV1.acmNo2=PV.acmNo2 AND PV1.acvNo2=PV.acvNo2 " & vbCrLf)
            .Append("  --AND PV1.acpPayYear=PV.acpPayYear AND PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf)
            .Append("  --LEFT JOIN actPay P ON P1.acmYear=P.acmYear AND  " & vbCrLf)
            .Append(" ) DS  " & vbCrLf)
            ' All document joins are left joins, so DS rows are kept even without a matching
            ' actMain record.
            .Append(" LEFT JOIN actMain M ON M.acmYear=DS.acmYear AND M.acmNo=DS.acmNo " & vbCrLf)
            .Append(" LEFT JOIN actMain1 M1 ON M1.acmYear=DS.acmYear AND M1.acmNo=DS.acmNo AND M1.acmNo1=DS.acmNo1 " & vbCrLf)
            .Append(" LEFT JOIN actMain2 M2 ON M2.acmYear=DS.acmYear AND M2.acmNo=DS.acmNo AND M2.acmNo1=DS.acmNo1 AND M2.acmNo2=DS.acmNo2 " & vbCrLf)
            .Append(" Left Join actMainProd MP On MP.acmYear =DS.acmYear And MP.acmNo=DS.acmNo And MP.acmNo1=DS.acmNo1 " & vbCrLf)
            ' actExtraDtl is matched on the full line key, including the PV1 pay and sub numbers.
            .Append(" LEFT JOIN actExtraDtl ED ON ED.acmYear=DS.acmYear AND ED.acmNo=DS.acmNo AND ED.acvNo=DS.acvNo " & vbCrLf)
            .Append("  AND ED.acmNo1=DS.acmNo1 AND ED.acvNo1=DS.acvNo1 " & vbCrLf)
            .Append("  AND ED.acmNo2=DS.acmNo2 AND ED.acvNo2=DS.acvNo2 " & vbCrLf)
            .Append("  AND ED.acpPayYear=DS.acpPayYear AND ED.acpPayNo=DS.acpPayNo AND ED.acvSubNo=DS.acvSubNo " & vbCrLf)
            .Append("  AND ED.acpPayNo1=DS.acpPayNo1 AND ED.acvSubNo1=DS.acvSubNo1 " & vbCrLf)
            ' '1=1' lets every optional filter below start with And.
            .Append("  Where 1=1 ")

            ' Each optional filter appends its clause and adds its typed parameter in the same
            ' branch, keeping text and parameters in step.
            If parBgtDepCode <> Nothing Then
                .Append(" And DS.acvBgtDepCode =@parBgtDepCode " & vbCrLf)
                MyPara.Add(DBSQLTool.GetSqlParameter("@parBgtDepCode", parBgtDepCode, SqlDbType.VarChar))
            End If
            If parWorkDepCode <> Nothing Then
                .Append(" And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode " & vbCrLf)
                MyPara.Add(DBSQLTool.GetSqlParameter("@parWorkDepCode", parWorkDepCode, SqlDbType.VarChar))
            End If

            If parOulCode <> Nothing Then
                .Append("  And DS.acvOutlayCode Like @parOulCode  " & vbCrLf)
                ' The wildcard is appended to the value, so '0501' is bound as '0501%' and matches
                ' codes starting with it.
                MyPara.Add(DBSQLTool.GetSqlParameter("@parOulCode", parOulCode & "%", SqlDbType.VarChar))
            End If
            ' Here the outlay-year filter sits in WHERE, before grouping, so only that year's rows
            ' are summed; GetPayDetailRpt09DT applies it in HAVING instead.
            If parOulYear > 0 Then
                .Append("   And DS.acvOutlayYear =@parOulYear  " & vbCrLf)
                MyPara.Add(DBSQLTool.GetSqlParameter("@parOulYear", parOulYear, SqlDbType.SmallInt))
            End If

            ' ROLLUP over seven columns with plan and outlay code innermost, so detail rows are
            ' per document, sub-document, plan code and outlay code.
            .Append("  Group By DS.acmYear, DS.acvOutlayYear, DS.acvAccKind, DS.acmNo, DS.acmNo1, DS.acvPlanCode , DS.acvOutlayCode --, Myds.acvNo , Myds.acvNo1  " & vbCrLf)
            .Append("  With ROLLUP  " & vbCrLf)
            ' Keeps leaf rows (outlay code not rolled up) and rows with acmNo rolled up, which are
            ' the account-kind, outlay-year and whole-year totals. The intermediate levels and the
            ' grand total are dropped.
            .Append("  Having (Grouping(DS.acmNo)=1 OR Grouping(acvOutlayCode)=0) And Grouping(DS.acmyear)=0   " & vbCrLf)
            ' GROUPING(acmNo) sorts before account kind here. Within an outlay year, all detail
            ' rows come first, sorted by kind, plan and outlay code; then each kind's 合計 row; then
            ' the year total, whose NULL kind sorts as 'zzzz'. With kinds A and B in year 112: A
            ' and B details, A合計, B合計, then 112年度總計.
            .Append("  Order By  (Case When Grouping(DS.acvOutlayYear)=1 Then 0 Else DS.acvOutlayYear End)  DESC " & vbCrLf)

            .Append(" 			, DS.acmYear " & vbCrLf)
            .Append(" 			, GROUPING(DS.acmNo) " & vbCrLf)
            .Append(" 			, (Case When Grouping(DS.acmNo)=1 Then IsNull(DS.acvAccKind,'zzzz') Else DS.acvAccKind End ) " & vbCrLf)
            .Append(" 			--, AutoCnt  " & vbCrLf)
            .Append(" 			, acvPlanCode, acvOutlayCode " & vbCrLf)

        End With

        Return (DBSQLTool.GetDBTable(C.ToString, MyPara))

    End Function

End Class
