' Builds SQL Server query text for one accounting year's payment-voucher lines, with their paid,
' adjusted and reserve amounts and the unpaid balance left on each, and runs it to fetch those
' lines as a table. GetReserveTempPaySql builds the query for lines flagged as prepayment, using
' correlated subqueries over the actpayVisa1 and actPay1 detail rows. GetReserveAllSql wraps that
' text and GetReserveSql's text and joins them with Union All. GetReserveAllDT runs both into
' session temp tables on one open connection and returns their ordered union as a DataTable. Any
' string filter left Nothing or empty adds no condition.
Option Strict Off
Imports MyDBTools
Imports MyWebTools

Partial Public Class FrmCarryFun
    Inherits System.Web.UI.Page
    '計畫基金轉正式年度-特帳
#Region "CreactSqlView v20091229 --- 專案整理 "

    ''' <summary>
    ''' Returns SQL text only and runs nothing. Each optional filter that is set adds an AND
    ''' condition inside the derived table DS. String values are spliced in as literals with single
    ''' quotes doubled. The money-left flag adds an outer filter on DS, and the bgt-kind-money flag
    ''' picks which detail column the two reserve sums add up.
    ''' </summary>
    Public Function GetReserveTempPaySql(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing _
                                                    , Optional ByVal parWorkDep As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing _
                                                    , Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parCntTmpPayFlag As String = "1", Optional ByVal parAcmFinalKind As String = "0", Optional ByVal parMoneyLeftFlag As Boolean = True _
                                                    , Optional ByVal parAcvBgtKindMoneyFlag As Boolean = False) As String

        Dim sbSql As New Text.StringBuilder
        With sbSql
            ' Top 100 Percent lets the trailing Order By stay legal when this text is wrapped as a
            ' derived table, as GetReserveAllSql and GetReserveAllDT do. Distinct collapses rows
            ' that the joins below duplicate.
            .Append(" Select Distinct Top 100 Percent" & vbCrLf)
            .Append("       DS.acmYear, DS.acmNo, DS.acmNoPrv, DS.acmNo1, DS.acmNo2  " & vbCrLf)
            .Append("       , DS.acvNo, DS.acvNo1, DS.acvNo2 " & vbCrLf)
            .Append("       , DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf)
            .Append("       , DS.acmWordNum, DS.WorkDepName,  DS.AcmBgtUnitNo  " & vbCrLf)
            .Append("       , DS.acmMarkDate, DS.acmWorkUserNo, DS.acvBgtSourceCode, DS.acvBizCode " & vbCrLf)
            .Append("       , DS.acvAccKind, DS.acvOutlayYear, DS.acvOutlayCode, DS.acvPlanCode  " & vbCrLf)
            .Append("       , DS.acvMoney, DS.acmMemo, DS.acmBgtYear, DS.acmBgtAcmNo  " & vbCrLf)
            .Append("       , ResPayNo, DoneFlag " & vbCrLf)
            .Append("       --, IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0) + IsNull(ResAdjMoney, 0) As TotalMoneyUnPaid  " & vbCrLf)
            ' Temp paid is the literal 0 in the inner query, so the balance is money less true
            ' paid less pay adjustments. Example: acvMoney 1000, TotalTruePaid 600 and TotalPayAdj
            ' 100 give 300.
            .Append("       , IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0)   As TotalMoneyUnPaid  " & vbCrLf)
            ' A null or zero ResPayNo1 means no kind-'2' detail row was found, and then both
            ' reserve columns show 0 whatever their subqueries summed.
            .Append("       ,  ( Case When IsNull(ResPayNo1,0)>0 Then  IsNull(保留數準備,0) Else 0 End )  As 保留數準備 " & vbCrLf)
            .Append("       , ( Case When IsNull(ResPayNo1,0)>0 Then IsNull(歲出應付款,0) Else 0 End) As 歲出應付款 " & vbCrLf)
            .Append("       , 結轉釋放預算, acvBgtKindSet " & vbCrLf)
            ' Both inputs are the literal 0 in the inner query, so this column is 0 on every row.
            .Append("           , IsNull(DS.TotalTempPaid,0) - IsNull(DS.TotalOffSetPaid,0) As TotalTempPayLeft  " & vbCrLf)
            ' A bare NULL carries no type. The CONVERT gives the column a fixed nvarchar(255)
            ' type, including in the temp table that Select Into creates in GetReserveAllDT.
            .Append("           , CONVERT (NVARCHAR(255), NULL) As acmReason, Pay1Cnt, ResPayNo1, acvBgtDepCode  " & vbCrLf)
            .Append("    From ( " & vbCrLf)
            .Append("    SELECT " & vbCrLf)
            .Append("       PV.acmYear, PV.acmNo, PV.acmNoPrv" & vbCrLf)
            .Append("       , PV.acmNo1 , PV.acmNo2, PV.acvNo1" & vbCrLf)
            .Append("       , PV.acvNo2, PV.acvNo " & vbCrLf)
            .Append("       , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo  " & vbCrLf)
            ' The word number is taken from the top word number, then the source word number, and
            ' lastly the plain acmWordNum. The acmWordNum filter further down repeats this same
            ' expression.
            .Append("       ,  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum) AS acmWordNum" & vbCrLf)
            .Append("       , WD.dptName AS WorkDepName" & vbCrLf)
            .Append("       , PV.acvBgtDepCode AS AcmBgtUnitNo  " & vbCrLf)
            ' The actMain1 value wins when present, and actMain is the fallback. Work user, work
            ' unit, final kind and pass flag follow the same order.
            .Append("       , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf)
            .Append("       , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf)
            .Append("       , PV.acvBgtSourceCode " & vbCrLf)
            .Append("       , PV.acvBizCode " & vbCrLf)
            .Append("       , PV.acvAccKind " & vbCrLf)
            .Append("       , PV.acvOutlayYear " & vbCrLf)
            .Append("       , PV.acvOutlayCode " & vbCrLf)
            .Append("       , PV.acvPlanCode " & vbCrLf)
            .Append("       , PV.acvMoney " & vbCrLf)
            .Append("       , IsNull(PV.acvMemo, P.acpMemo) AS acmMemo  " & vbCrLf)
            .Append("       , M.acmBgtYear, M.acmBgtAcmNo  " & vbCrLf)
            ' Turns the code into a label: '2' gives the reserve label, '1' gives the payable
            ' label, and anything else, null included, gives an empty string.
            .Append("       , (Case When IsNull(PV.acvBgtKindSet,'') ='2' Then '保留數準備' Else (Case When IsNull(PV.acvBgtKindSet,'') ='1' Then  '應付歲出款' Else '' End ) End ) as acvBgtKindSet " & vbCrLf)
            .Append("       , PV.acvBgtDepCode " & vbCrLf)
            ' Counts actMain rows of the next year (acmYear + 1) with the same word number.
            ' Example: a year-100 record with word "X" and one year-101 "X" row gives 1, and a
            ' record with no next-year row gives 0.
            .Append("       ,(Select COUNT(*) FROM actMain MD  " & vbCrLf)
            .Append("               WHERE(MD.acmYear = M.acmYear + 1 And MD.acmWordNum = M.acmWordNum)" & vbCrLf)
            .Append("         ) AS DoneFlag  " & vbCrLf)
            ' Counts actPay1 rows that share this payment's year, voucher number, pay year and pay
            ' number.
            .Append("       , (Select Count(*) From actPay1 P1 " & vbCrLf)
            .Append("               Where(P1.acmYear = P.acmYear And P1.acmNo = P.acmNo)" & vbCrLf)
            .Append("       			AND P1.acpPayYear=P.acpPayYear AND P1.acpPayNo=P.acpPayNo" & vbCrLf)
            .Append("         ) As Pay1Cnt " & vbCrLf)
            ' Sums money on detail rows matching the full line key whose prepay flag is '0' or
            ' null, so prepayment rows never count as paid. The outer IsNull turns "no rows" into
            ' 0.
            .Append("       ,( Select IsNull(SUM(IsNull(PV1D.acvMoney,0)) ,0)  " & vbCrLf)
            .Append("       		FROM actpayVisa1 PV1D  " & vbCrLf)
            .Append("               WHERE(PV1D.acmyear = PV.acmYear) " & vbCrLf)
            .Append("       			AND PV1D.acmno = PV.acmNo  " & vbCrLf)
            .Append("       			AND PV1D.acmno1 = PV.acmNo1 " & vbCrLf)
            .Append("       			AND PV1D.acmno2 = PV.acmNo2 " & vbCrLf)
            .Append("       			AND PV1D.acvNo =  PV.acvNo    " & vbCrLf)
            .Append("       			AND PV1D.acvNo1 =  PV.acvNo1 " & vbCrLf)
            ' A null acvNo2 on the line is compared as 0, so it matches detail rows stored with 0.
            .Append("       			AND PV1D.acvNo2 =  ISNULL(PV.acvNo2, 0)  " & vbCrLf)
            .Append("       			AND PV1D.acpPayYear=PV.acpPayYear" & vbCrLf)
            .Append("       			AND PV1D.acpPayNo=PV.acpPayNo" & vbCrLf)
            .Append("       			AND PV1D.acvSubNo=PV.acvSubNo" & vbCrLf)
            .Append("       			And IsNull(PV1D.acvPrePayFlag,'0')='0'  " & vbCrLf)
            .Append("       ) AS TotalTruePaid  " & vbCrLf)
            '暫付 Start
            .Append("       ,0 AS TotalTempPaid   " & vbCrLf)
            .Append("       ,0 AS TotalOffSetPaid " & vbCrLf)
            '暫付 End
            '付款調整 Start
            .Append("       ,  (SELECT IsNull(SUM(IsNull(PV1D.acvAdjustmoney,0) ) ,0)  " & vbCrLf)
            .Append("               FROM  actPayVisa1 PV1D   " & vbCrLf)
            .Append("               WHERE(PV1D.acmyear = PV.acmYear)" & vbCrLf)
            .Append("                  AND PV1D.acmNo =PV.acmNo" & vbCrLf)
            .Append("                  AND PV1D.acmNo1 = PV.acmNo1" & vbCrLf)
            .Append("                  AND PV1D.acmNo2 =PV.acmNo2" & vbCrLf)
            .Append("                  AND PV1D.acvNo =  PV.acvNo" & vbCrLf)
            .Append("                  AND PV1D.acvNo1 =  PV.acvNo1" & vbCrLf)
            .Append("                  AND PV1D.acvNo2 = ISNULL(PV.acvNo2, 0)" & vbCrLf)
            .Append("                  AND PV1D.acpPayYear=PV.acpPayYear" & vbCrLf)
            .Append("                  AND PV1D.acpPayNo=PV.acpPayNo" & vbCrLf)
            .Append("                  AND PV1D.acvSubNo=PV.acvSubNo" & vbCrLf)
            ' Keeps only adjustments whose actPay1 kind is not '2'. If no actPay1 row matches, the
            ' subquery yields NULL and the comparison is not true, so that adjustment is left out.
            .Append("                  AND (SELECT IsNull(acpPayKind,'0') " & vbCrLf)
            .Append("                           FROM actPay1 P1D WHERE P1D.acmYear=PV1D.acmYear AND P1D.acmNo=ISNULL(PV1D.acmNoPrv, PV1D.acmNo) " & vbCrLf)
            .Append("                           AND P1D.acpPayYear=PV1D.acpPayYear AND P1D.acpPayNo=PV1D.acpPayNo" & vbCrLf)
            .Append("                           AND P1D.acpPayNo1=PV1D.acpPayNo1" & vbCrLf)
            .Append("                           ) <>'2'  " & vbCrLf)
            .Append("                  ) AS  TotalPayAdj " & vbCrLf)
            '付款調整 End
            '結轉調整 Start
            .Append("       , 0 AS TotalOffSetAdj   " & vbCrLf)
            '結轉調整 END
            .Append("       , ( Select  " & vbCrLf)
            ' True sums acvBgtKindMoney, and False sums acvAdjustMoney. The second reserve column
            ' below switches on the same flag.
            If parAcvBgtKindMoneyFlag Then
                .Append("                   IsNull(SUM(IsNull(PV1D.acvBgtKindMoney, 0)), 0) " & vbCrLf)
            Else
                .Append("                   IsNull(SUM(IsNull(PV1D.acvAdjustMoney, 0)), 0) " & vbCrLf)
            End If
            .Append("               FROM actpayVisa1 PV1D   " & vbCrLf)
            .Append("       	        JOIN actPay1 P1D ON P1D.acmYear=PV1D.acmYear " & vbCrLf)
            .Append("       		        AND P1D.acmNo=ISNULL(PV1D.acmNoPrv, PV1D.acmNo) " & vbCrLf)
            .Append("       		        AND P1D.acpPayYear =PV1D.acpPayYear " & vbCrLf)
            .Append("       		        AND P1D.acpPayNo=PV1D.acpPayNo " & vbCrLf)
            .Append("       		        AND P1D.acpPayNo1=PV1D.acpPayNo1 " & vbCrLf)
            .Append("               WHERE(PV1D.acmyear = PV.acmYear) " & vbCrLf)
            .Append("       	        AND PV1D.acmno = PV.acmNo   " & vbCrLf)
            .Append("       	        AND PV1D.acmno1 = PV.acmNo1  " & vbCrLf)
            .Append("       	        AND PV1D.acmno2 = PV.acmNo2  " & vbCrLf)
            .Append("       	        AND PV1D.acvNo =  PV.acvNo     " & vbCrLf)
            .Append("       	        AND PV1D.acvNo1 =  PV.acvNo1  " & vbCrLf)
            .Append("       	        AND PV1D.acvNo2 =  ISNULL(PV.acvNo2, 0)   " & vbCrLf)
            .Append("       			AND PV1D.acpPayYear=PV.acpPayYear " & vbCrLf)
            .Append("       	        AND PV1D.acpPayNo=PV.acpPayNo " & vbCrLf)
            .Append("       	        AND PV1D.acvSubNo=PV.acvSubNo " & vbCrLf)
            .Append("       	        And IsNull(PV1D.acvPrePayFlag,'0')='0'   " & vbCrLf)
            ' Counts only kind-'2' payments whose detail set code is '2'. The next column is the
            ' same sum for set code '1'.
            .Append("       	        And P1D.acpPayKind = '2' And IsNull(PV1D.acvBgtKindSet,'0')='2' --And IsNull(PV1D.acvMoney,0) <> 0  " & vbCrLf)
            .Append("       	) As 保留數準備 " & vbCrLf)
            .Append("       , ( Select  " & vbCrLf)
            If parAcvBgtKindMoneyFlag Then
                .Append("        IsNull(SUM(IsNull(PV1D.acvBgtKindMoney,0)) ,0)   " & vbCrLf)
            Else
                .Append("        IsNull(SUM(IsNull(PV1D.acvAdjustMoney,0)) ,0)   " & vbCrLf)
            End If
            .Append("               FROM actpayVisa1 PV1D    " & vbCrLf)
            .Append("               	JOIN actPay1 P1D ON P1D.acmYear=PV1D.acmYear  " & vbCrLf)
            .Append("               	AND P1D.acmNo=ISNULL(PV1D.acmNoPrv, PV1D.acmNo)  " & vbCrLf)
            .Append("               	AND P1D.acpPayYear =PV1D.acpPayYear  " & vbCrLf)
            .Append("               	AND P1D.acpPayNo=PV1D.acpPayNo  " & vbCrLf)
            .Append("               	AND P1D.acpPayNo1=PV1D.acpPayNo1  " & vbCrLf)
            .Append("               WHERE(PV1D.acmyear = PV.acmYear)  " & vbCrLf)
            .Append("               	AND PV1D.acmno = PV.acmNo   " & vbCrLf)
            .Append("               	AND PV1D.acmno1 = PV.acmNo1   " & vbCrLf)
            .Append("               	AND PV1D.acmno2 = PV.acmNo2   " & vbCrLf)
            .Append("               	AND PV1D.acvNo =  PV.acvNo     " & vbCrLf)
            .Append("               	AND PV1D.acvNo1 =  PV.acvNo1   " & vbCrLf)
            .Append("               	AND PV1D.acvNo2 =  ISNULL(PV.acvNo2, 0)    " & vbCrLf)
            .Append("               	AND PV1D.acpPayYear=PV.acpPayYear  " & vbCrLf)
            .Append("               	AND PV1D.acpPayNo=PV.acpPayNo  " & vbCrLf)
            .Append("               	AND PV1D.acvSubNo=PV.acvSubNo  " & vbCrLf)
            .Append("               	And IsNull(PV1D.acvPrePayFlag,'0')='0'   " & vbCrLf)
            .Append("               	And P1D.acpPayKind = '2' And IsNull(PV1D.acvBgtKindSet,'0')='1' --And IsNull(PV1D.acvMoney,0) =0  " & vbCrLf)
            .Append("       ) As 歲出應付款  " & vbCrLf)
            .Append("       , ( Select IsNull(SUM(IsNull(PV1D.acvAdjustMoney,0)) ,0)   " & vbCrLf)
            .Append("               FROM actpayVisa1 PV1D    " & vbCrLf)
            .Append("               	JOIN actPay1 P1D ON P1D.acmYear=PV1D.acmYear  " & vbCrLf)
            .Append("               	AND P1D.acmNo=ISNULL(PV1D.acmNoPrv, PV1D.acmNo)  " & vbCrLf)
            .Append("               	AND P1D.acpPayYear =PV1D.acpPayYear  " & vbCrLf)
            .Append("               	AND P1D.acpPayNo=PV1D.acpPayNo  " & vbCrLf)
            .Append("               	AND P1D.acpPayNo1=PV1D.acpPayNo1  " & vbCrLf)
            .Append("               WHERE(PV1D.acmyear = PV.acmYear)  " & vbCrLf)
            .Append("               	AND PV1D.acmno = PV.acmNo   " & vbCrLf)
            .Append("               	AND PV1D.acmno1 = PV.acmNo1   " & vbCrLf)
            .Append("               	AND PV1D.acmno2 = PV.acmNo2   " & vbCrLf)
            .Append("               	AND PV1D.acvNo =  PV.acvNo     " & vbCrLf)
            .Append("               	AND PV1D.acvNo1 =  PV.acvNo1   " & vbCrLf)
            .Append("               	AND PV1D.acvNo2 =  ISNULL(PV.acvNo2, 0)    " & vbCrLf)
            .Append("               	AND PV1D.acpPayYear=PV.acpPayYear  " & vbCrLf)
            .Append("               	AND PV1D.acpPayNo=PV.acpPayNo  " & vbCrLf)
            .Append("               	AND PV1D.acvSubNo=PV.acvSubNo  " & vbCrLf)
            .Append("               	And IsNull(PV1D.acvPrePayFlag,'0')='0'   " & vbCrLf)
            ' Released budget takes adjust money from kind-'2' details with set code '0' or null
            ' and zero money. It is always acvAdjustMoney, whatever the flag says.
            .Append("               	And P1D.acpPayKind = '2'  And IsNull(PV1D.acvBgtKindSet,'0')='0' And IsNull(PV1D.acvMoney,0) =0  " & vbCrLf)
            .Append("       ) As 結轉釋放預算  " & vbCrLf)
            ' Takes the pay sub-number of one matching non-prepay kind-'2' detail. It is NULL when
            ' none exists, which drives the zeroing in the outer select.
            .Append("       , (Select Top 1 PV1D.acpPayNo1" & vbCrLf)
            .Append("               FROM actpayVisa1 PV1D  " & vbCrLf)
            .Append("                   JOIN actPay1 P1D ON P1D.acmYear=PV1D.acmYear" & vbCrLf)
            .Append("                       AND P1D.acmNo=ISNULL(PV1D.acmNoPrv, PV1D.acmNo)" & vbCrLf)
            .Append("                       AND P1D.acpPayYear =PV1D.acpPayYear" & vbCrLf)
            .Append("                       AND P1D.acpPayNo=PV1D.acpPayNo" & vbCrLf)
            .Append("                       AND P1D.acpPayNo1=PV1D.acpPayNo1" & vbCrLf)
            .Append("               WHERE(PV1D.acmyear = PV.acmYear)" & vbCrLf)
            .Append("                       AND PV1D.acmno = PV.acmNo  " & vbCrLf)
            .Append("                       AND PV1D.acmno1 = PV.acmNo1 " & vbCrLf)
            .Append("                       AND PV1D.acmno2 = PV.acmNo2 " & vbCrLf)
            .Append("                       AND PV1D.acvNo =  PV.acvNo    " & vbCrLf)
            .Append("                       AND PV1D.acvNo1 =  PV.acvNo1 " & vbCrLf)
            .Append("                       AND PV1D.acvNo2 =  ISNULL(PV.acvNo2, 0)  " & vbCrLf)
            .Append("                       And PV1D.acpPayYear=PV.acpPayYear" & vbCrLf)
            .Append("                       AND PV1D.acpPayNo=PV.acpPayNo" & vbCrLf)
            .Append("                       AND PV1D.acvSubNo=PV.acvSubNo" & vbCrLf)
            .Append("                       And IsNull(PV1D.acvPrePayFlag,'0')='0'" & vbCrLf)
            .Append("                       And P1D.acpPayKind = '2' " & vbCrLf)
            .Append("           ) As ResPayNo1  " & vbCrLf)
            .Append("           , 0 As ResPayNo  " & vbCrLf)
            .Append("    FROM actPay P " & vbCrLf)
            ' parYear is an Integer, so it goes into the text unquoted. A payment links to its
            ' line through acmNoPrv when set, else acmNo.
            .Append("       JOIN actPayVisa PV ON P.acmYear=" & parYear & " AND  P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv, PV.acmNo)" & vbCrLf)
            .Append("           AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " & vbCrLf)
            .Append("       LEFT JOIN actMain M ON P.acmYear=M.acmYear AND M.acmNo=P.acmNo" & vbCrLf)
            .Append("       LEFT JOIN actMain1 M1 ON P.acmYear=M1.acmYear AND M1.acmNo=P.acmNo And M1.acmNo1=IsNull(P.acmNo1,0)" & vbCrLf)
            .Append("           AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf)
            .Append("       LEFT OUTER JOIN codDepartName WD ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = WD.dptCode" & vbCrLf)
            ' The outer rows are the prepayment lines (flag '1'), while the subqueries above sum
            ' only non-prepay detail rows. Further below, when strTFlag is "1", records with kid
            ' number TCase or TOther are left out.
            .Append("   Where 1=1 AND ISNULL(PV.acvPrePayFlag, '0')='1' " & vbCrLf)
            '計畫補助分割改掛21110智基-特帳
            '  建物'工程'轉正式年度--- 剔除購建案件
            If strTFlag = "1" Then .Append("             AND IsNull(M.acmKidNum,'Case') NOT IN ('TCase','TOther') " & vbCrLf)
            '變賣轉正式
            If parAcmFinalKind <> Nothing Then
                ' In VB a string compared with Nothing is treated as empty, so both Nothing and ""
                ' skip this filter. A null final kind counts as '0', so the default "0" also keeps
                ' records with no final kind.
                .Append("    And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '" & Replace(parAcmFinalKind, "'", "''") & "'" & vbCrLf)
            End If
            ' Only records whose pass flag, from actMain1 or else actMain, is '1' are kept.
            .Append("    And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' " & vbCrLf)
            '計畫
            If parPlanCode <> "" Then .Append("    And IsNull(PV.acvPlanCode, '') Like  '" & Replace(parPlanCode, "'", "''") & "%'" & vbCrLf)
            '機關代碼 & 業務單位
            If parWorkDep <> Nothing Then .Append("    And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'" & vbCrLf)
            ' The budget unit falls back from actMain1 to actMain's budget unit and then to
            ' actMain's work unit. Plan and outlay codes above match by prefix, so "51" matches
            ' "5101".
            If parBgtDepCode <> Nothing Then .Append("    And IsNull(IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) ,0)= '" & Replace(parBgtDepCode, "'", "''") & "'" & vbCrLf)
            '科目 '文字欄
            If parOulCode <> "" Then .Append("    And IsNull(PV.acvOutlayCode,'') Like  '" & Replace(parOulCode, "'", "''") & "%' " & vbCrLf)
            If parAcmWordNum <> Nothing Then .Append("    And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf)
            '預算別
            If parAcmBgtKind <> Nothing Then .Append("    And IsNull(M.acmBgtKind,'')='" & Replace(parAcmBgtKind, "'", "''") & "'" & vbCrLf)
            ' Closes DS, so the balance filter below can use the computed subquery columns by
            ' name.
            .Append("    ) DS  " & vbCrLf)
            .Append("     Where 1=1 " & vbCrLf)
            ' With True, only rows whose balance is above zero remain. A fully paid line (balance
            ' 0) or an overpaid one is dropped.
            If parMoneyLeftFlag = True Then
                .Append("          And ( IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0) > 0 " & vbCrLf)
                .Append("      )  " & vbCrLf)
            End If
            ' The sort applies within this query. Callers that union it sort again.
            .Append("     Order by DS.acmWordNum , DS.acmNo " & vbCrLf)
        End With
        Return sbSql.ToString
    End Function

    ''' <summary>
    ''' Like the method above, this returns text and runs nothing. The temp-pay half gets False as
    ''' its last argument, so its reserve columns sum acvAdjustMoney.
    ''' </summary>
    Public Function GetReserveAllSql(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing _
                                                    , Optional ByVal parWorkDep As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing _
                                                    , Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parCntTmpPayFlag As String = "1") As String
        Dim sbSql As New Text.StringBuilder

        With sbSql
            ' Both halves get the caller's filters, but final kind "0" and money-left True are
            ' fixed here whatever the caller wants. Union All requires both queries to yield
            ' the same columns in the same order. Each half keeps its own Order By, so each is
            ' wrapped as a derived table; a Union All member may not end with one.
            .Append(" Select * From (" & vbCrLf)
            .Append(" Select * From (" & GetReserveSql(parYear, parAcmBgtKind, parOulYear, parPlanCode, parWorkDep, parBgtDepCode, parFieldTxt, parOulCode, parAcmWordNum, parCntTmpPayFlag, "0", True, False) & ") DA " & vbCrLf)
            .Append(" Union All ")
            .Append(" Select * From (" & GetReserveTempPaySql(parYear, parAcmBgtKind, parOulYear, parPlanCode, parWorkDep, parBgtDepCode, parFieldTxt, parOulCode, parAcmWordNum, parCntTmpPayFlag, "0", True, False) & ") DP " & vbCrLf)
            .Append(" ) DS " & vbCrLf)
        End With
        Return sbSql.ToString
    End Function


    ''' <summary>
    ''' Opens its own connection and returns a filled DataTable. Unlike GetReserveAllSql, it passes
    ''' the caller's final kind and money-left values through, and it passes True so the temp-pay
    ''' reserve columns sum acvBgtKindMoney.
    ''' </summary>
    Public Function GetReserveAllDT(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing _
                                                    , Optional ByVal parWorkDep As String = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing _
                                                    , Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parCntTmpPayFlag As String = "1", Optional ByVal parAcmFinalKind As String = "0", Optional ByVal parMoneyLeftFlag As Boolean = True) As DataTable

        '2012/4/20
        If parOulCode <> "" AndAlso parOulCode.IndexOf(":") > 0 Then parOulCode = parOulCode.Split(":")(1)
        ' The # temp tables exist only in this connection's session. All three statements must
        ' therefore run on dbCn while it stays open.
        Dim dbCn As SqlClient.SqlConnection = DBSQLTool.NewCn(Nothing)
        dbCn.Open()
        Try
            Dim sbSql As New Text.StringBuilder

            With sbSql
                .Append(" Select * " & vbCrLf)
                .Append("   Into #TempActTable " & vbCrLf)
                .Append("   From (" & vbCrLf)
                .Append(GetReserveSql(parYear, parAcmBgtKind, parOulYear, parPlanCode, parWorkDep, parBgtDepCode, parFieldTxt, parOulCode, _
                                      parAcmWordNum, parCntTmpPayFlag, parAcmFinalKind, parMoneyLeftFlag, True))
                .Append("   ) DS ")
            End With

            ' Select Into creates #TempActTable from the GetReserveSql rows. The Union All below
            ' assumes both temp tables have matching column counts and order.
            DBSQLTool.GetDBExec(sbSql.ToString, Nothing, dbCn)

            sbSql = New Text.StringBuilder
            With sbSql
                .Append(" Select * " & vbCrLf)
                .Append("   Into #TempPayTable " & vbCrLf)
                .Append("   From (" & vbCrLf)
                .Append(GetReserveTempPaySql(parYear, parAcmBgtKind, parOulYear, parPlanCode, parWorkDep, parBgtDepCode, parFieldTxt, parOulCode, _
                                      parAcmWordNum, parCntTmpPayFlag, parAcmFinalKind, parMoneyLeftFlag, True))
                .Append("   ) DS ")
            End With
            DBSQLTool.GetDBExec(sbSql.ToString, Nothing, dbCn)

            '2012/4/20 end
            sbSql = New Text.StringBuilder
            With sbSql
                .Append(" Select * From (" & vbCrLf)
                .Append(" Select * From #TempActTable " & vbCrLf)
                .Append(" Union All " & vbCrLf)
                .Append(" Select * From #TempPayTable " & vbCrLf)
                ' The final order is word number, voucher, pay number, line and sub-line. This is
                ' the one sort the returned DataTable relies on.
                .Append(" ) DS Order By DS.acmWordNum, DS.acmNo, DS.acpPayNo, DS.acvNo, DS.acvSubNo " & vbCrLf)
            End With

            ' A failing query throws to the caller; the connection is closed either way.
            Return DBSQLTool.GetDBTable(sbSql.ToString, Nothing, dbCn)
        Finally
            ' Closing ends the session and with it both temp tables. This happens on success and
            ' on error alike.
            dbCn.Close()
            dbCn.Dispose()
        End Try
    End Function
#End Region


End Class
