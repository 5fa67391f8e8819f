' Builds, as one T-SQL string, a query that lists this year's approved expense lines that still
' have money unpaid or prepayments not yet offset, for use when carrying funds over. GetReserveSql
' first assembles a derived table named DS, where each visa line is taken at its deepest level
' (actVisa, then actVisa1, then actVisa2) and given correlated subquery totals of paid, prepaid,
' offset and adjusted money. An outer select turns those totals into balance columns, joins the
' extra-detail table and can drop lines with no balance left. The method only returns the text;
' the caller runs it. Optional filter values are placed into the text as literals, with each
' single quote doubled.
Imports System.Data.SqlClient
Imports MyDBTools
Imports MyWebTools
Imports ToolsFun

Partial Class FrmCarryFun
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the SQL text without running it. parYear is an Integer and is concatenated straight
    ''' into the FROM and WHERE clauses. parCntTmpPayFlag "1" adds the offset subqueries from
    ''' actpayVisa1/actPay1 and the prepay join, and any other value puts 0 in their place.
    ''' parAcvBgtKindMoneyFlag picks which money column the two reserve subqueries sum. With
    ''' parMoneyLeftFlag False, fully settled lines are returned as well. String filters equal to
    ''' Nothing or "" add no condition, because VB treats Nothing and an empty string as equal.
    ''' </summary>
    Private Function GetReserveSql( _
        ByVal parYear As Integer, _
        Optional ByVal parAcmBgtKind As String = Nothing, _
        Optional ByVal parOulYear As Integer = 0, _
        Optional ByVal parPlanCode As String = Nothing, _
        Optional ByVal parWorkDep As String = Nothing, _
        Optional ByVal parBgtDepCode As String = Nothing, _
        Optional ByVal parFieldTxt As String = Nothing, _
        Optional ByVal parOulCode As String = Nothing, _
        Optional ByVal parAcmWordNum As String = Nothing, _
        Optional ByVal parCntTmpPayFlag As String = "1", _
        Optional ByVal parAcmFinalKind As String = "0", _
        Optional ByVal parMoneyLeftFlag As Boolean = True, _
        Optional ByVal parAcvBgtKindMoneyFlag As Boolean = False _
        ) As String

        Dim strSqlCmd As String
        strSqlCmd = ""
        ' Distinct folds the identical rows that the optional prepay join can produce. Top 100
        ' Percent lets the select carry the Order by at the end of the text.
        strSqlCmd += " Select Distinct Top 100 Percent " & vbCrLf
        strSqlCmd += "       DS.acmYear, DS.acmNo, DS.acmNoPrv, DS.acmNo1, DS.acmNo2  " & vbCrLf
        strSqlCmd += "       , DS.acvNo, DS.acvNo1, DS.acvNo2  " & vbCrLf
        ' These pay keys are fixed at 0 here, so every row reports acpPayYear, acpPayNo and
        ' acvSubNo as 0 rather than a real payment.
        strSqlCmd += "       , 0 As acpPayYear, 0 As acpPayNo, 0 As acvSubNo " & vbCrLf
        strSqlCmd += "       , DS.acmWordNum, DS.WorkDepName,  DS.AcmBgtUnitNo  " & vbCrLf
        strSqlCmd += "       , DS.acmMarkDate, DS.acmWorkUserNo, DS.acvBgtSourceCode, DS.acvBizCode " & vbCrLf
        strSqlCmd += "       , DS.acvAccKind, DS.acvOutlayYear, DS.acvOutlayCode, DS.acvPlanCode  " & vbCrLf
        strSqlCmd += "       , DS.acvMoney, DS.acmMemo, DS.acmBgtYear, DS.acmBgtAcmNo  " & vbCrLf
        strSqlCmd += "       , ResPayNo, DoneFlag " & vbCrLf
        strSqlCmd += "       --, IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0) + IsNull(ResAdjMoney, 0) As TotalMoneyUnPaid  " & vbCrLf
        ' Worked example: acvMoney 1000, TotalTruePaid 300, TotalTempPaid 200 and TotalPayAdj 50
        ' give 1000-300-200-50 = 450 unpaid. Each term is IsNull-guarded, so a line with no
        ' payments shows its full acvMoney.
        strSqlCmd += "       , IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0)  As TotalMoneyUnPaid  " & vbCrLf
        ' The reserve amount is shown only when ResPayNo finds a kind-'2' pay record for the line.
        ' Otherwise it is forced to 0, even when the subquery's sum is not null.
        strSqlCmd += "       ,  ( Case When IsNull(ResPayNo,0)>0 Then  IsNull(保留數準備,0) Else 0 End )  As 保留數準備 " & vbCrLf
        strSqlCmd += "       --, ( Case When IsNull(ResPayNo,0)>0 Then IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0)  - IsNull(保留數準備,0) Else 0 End) As 應付歲出款 " & vbCrLf
        ' Uses the same ResPayNo gate as the column above, so both reserve figures are 0 for lines
        ' with no kind-'2' payment.
        strSqlCmd += "      , ( Case When IsNull(ResPayNo,0)>0 Then IsNull(歲出應付款,0) Else 0 End) As 歲出應付款 " & vbCrLf
        strSqlCmd += "       , 結轉釋放預算, acvBgtKindSet " & vbCrLf
        ' TotalTempPayLeft is prepaid money not yet offset. With flag "0" it is 0. Otherwise it is
        ' TotalTempPaid minus TotalOffSetPaid, e.g. 200 prepaid and 150 offset leave 50. For flags
        ' other than "0" and "1", TotalOffSetPaid is the literal 0, so the whole prepaid sum
        ' counts as left.
        If parCntTmpPayFlag = "0" Then
            strSqlCmd += "       , 0 As TotalTempPayLeft  " & vbCrLf
        Else
            strSqlCmd += "       , IsNull(DS.TotalTempPaid,0) - IsNull(DS.TotalOffSetPaid,0) As TotalTempPayLeft  " & vbCrLf
        End If
        ' acmReason comes from the actExtraDtl row joined after DS. It is null when no
        ' extra-detail row matches.
        strSqlCmd += "       , ED.acmReason, PayCnt, 0 As ResPayNo1, acvBgtDepCode  " & vbCrLf
        strSqlCmd += "   From ( " & vbCrLf

        '抓來源
        strSqlCmd += "          SELECT  " & vbCrLf
        ' Each key is taken from the deepest level that matched: actMain2/actVisa2 first, then
        ' level 1, then the base. A base line with a level-1 match but no level-2 match takes its
        ' year from M1.
        strSqlCmd += "                   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS AcmYear " & vbCrLf
        ' acmNo is read from the visa rows rather than the main rows, so the main number of the
        ' deepest visa level is reported.
        strSqlCmd += "                   , ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) AS acmNo  --修改抓明細檔" & vbCrLf
        ' At each level acmNoPrv falls back to that level's acmNo, so the column is never null
        ' while the level exists.
        strSqlCmd += "                   , ISNULL(ISNULL(isnull(V2.acmnoPrv,V2.acmNo), isnull(V1.acmnoPrv,V1.acmNo)), isnull(V.acmnoPrv,V.acmNo)) AS acmNoPrv --修改抓明細檔 " & vbCrLf
        ' Missing sub-level numbers default to 0, and the payment subqueries below match against
        ' those same 0 defaults.
        strSqlCmd += "                   , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf
        strSqlCmd += "                   , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf
        strSqlCmd += "                   , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf
        strSqlCmd += "                   , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf
        strSqlCmd += "                   , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf
        ' The word number comes only from the base main row: acmTopWordNum if set, else
        ' acmSourWordNum, else acmWordNum.
        strSqlCmd += "                   , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum, D.dptName As WorkDepName  " & vbCrLf
        ' The budget unit prefers level 1 over the base. Within each level it takes acmBgtUnitNo
        ' and falls back to acmWorkUnitNo.
        strSqlCmd += "                   , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As AcmBgtUnitNo " & vbCrLf
        strSqlCmd += "                   , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf
        strSqlCmd += "                   , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf
        strSqlCmd += "                   , IsNull(IsNull(V2.acvBgtSourceCode,  V1.acvBgtSourceCode), V.acvBgtSourceCode) As acvBgtSourceCode" & vbCrLf
        strSqlCmd += "                   , IsNull(IsNull(V2.acvBizCode,  V1.acvBizCode), V.acvBizCode) As acvBizCode " & vbCrLf
        strSqlCmd += "                   , IsNull(IsNull(V2.acvAccKind,  V1.acvAccKind), V.acvAccKind) As acvAccKind " & vbCrLf
        ' The outlay year, outlay code and plan code are taken from level 1 or the base only,
        ' never from level 2.
        strSqlCmd += "                   , IsNull(V1.acvOutlayYear, V.acvOutlayYear) As acvOutlayYear " & vbCrLf
        strSqlCmd += "                   , IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode " & vbCrLf
        strSqlCmd += "                   , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode  " & vbCrLf
        strSqlCmd += "                   , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf
        ' At each level the visa memo is preferred to the main memo, and the deepest level that
        ' has either one wins.
        strSqlCmd += "                   , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf
        strSqlCmd += "                   , M.acmBgtYear, M.acmBgtAcmNo  " & vbCrLf
        ' Turns the kind code into a label: '2' and '1' each map to a text label, and any other
        ' value, including null, gives ''.
        strSqlCmd += "                   , (Case When IsNull(IsNull(V2.acvBgtKindSet, V1.acvBgtKindSet), V.acvBgtKindSet) ='2' Then '保留數準備' Else (Case When IsNull(IsNull(V2.acvBgtKindSet, V1.acvBgtKindSet), V.acvBgtKindSet) ='1' Then  '應付歲出款' Else '' End ) End ) as acvBgtKindSet " & vbCrLf
        strSqlCmd += "                     , ISNULL(ISNULL(V2.acvBgtDepCode, V1.acvBgtDepCode), V.acvBgtDepCode) AS acvBgtDepCode  " & vbCrLf
        ' Counts actMain rows in the following year with the same acmWordNum. A value of 0 means
        ' the line has not yet been carried into next year. This uses the base M row only.
        strSqlCmd += "                   ,(Select COUNT(*) FROM actMain MD  " & vbCrLf
        strSqlCmd += "                           WHERE  MD.acmYear = M.acmYear + 1 And MD.acmWordNum=M.acmWordNum  " & vbCrLf
        strSqlCmd += "                       ) AS DoneFlag  " & vbCrLf
        ' Counts pay-visa rows for this line whose pay year equals their own acmYear and whose pay
        ' kind is not '2'. If no actPay row matches, the kind lookup yields NULL, which fails the
        ' <> '2' test, so that visa row is not counted.
        strSqlCmd += ", (Select Count(PVD.acpPayNo) From    " & vbCrLf
        strSqlCmd += " actPayVisa PVD   " & vbCrLf
        strSqlCmd += " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf
        strSqlCmd += " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSqlCmd += " And PVD.acpPayYear=PVD.acmYear " & vbCrLf
        ' The pay header is matched on the visa's acmNoPrv when it is set, else on its acmNo. The
        ' same rule is used in every pay lookup and join below.
        strSqlCmd += "    AND (SELECT IsNull(acpPayKind,'0') FROM actPay PD WHERE PD.acmYear=PVD.acmYear AND PD.acmNo=ISNULL(PVD.acmNoPrv, PVD.acmNo)" & vbCrLf
        strSqlCmd += "    AND PD.acpPayYear=PVD.acpPayYear AND PD.acpPayNo=PVD.acpPayNo) <>'2'  " & vbCrLf
        strSqlCmd += " ) as PayCnt " & vbCrLf

        ' TotalTruePaid sums real payments, meaning visa rows with acvPrePayFlag '0' (a null flag
        ' counts as '0') and pay kind not '2'. IsNull around SUM turns "no rows" into 0.
        strSqlCmd += "                   ,( Select IsNull(SUM(IsNull(PVD.acvMoney,0)) ,0)  " & vbCrLf
        strSqlCmd += "                           FROM actpayVisa PVD  " & vbCrLf
        strSqlCmd += "                           WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf
        strSqlCmd += "                               AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSqlCmd += "                               AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSqlCmd += "                               AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)   " & vbCrLf
        strSqlCmd += "                               AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf
        strSqlCmd += "                               AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSqlCmd += "                               AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf
        strSqlCmd += "    AND (SELECT IsNull(acpPayKind,'0') FROM actPay PD WHERE PD.acmYear=PVD.acmYear AND PD.acmNo=ISNULL(PVD.acmNoPrv, PVD.acmNo)" & vbCrLf
        strSqlCmd += "    AND PD.acpPayYear=PVD.acpPayYear AND PD.acpPayNo=PVD.acpPayNo) <>'2'  " & vbCrLf
        strSqlCmd += "                       ) AS TotalTruePaid  " & vbCrLf
        ' TotalTempPaid uses the same key match as TotalTruePaid but keeps only prepayments
        ' (acvPrePayFlag '1'). The two sums never share a row.
        strSqlCmd += "                   ,(Select IsNull(SUM(IsNull(PVD.acvMoney,0)),0) " & vbCrLf
        strSqlCmd += "                           FROM actpayVisa PVD   " & vbCrLf
        strSqlCmd += "                           WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf
        strSqlCmd += "                               AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)   " & vbCrLf
        strSqlCmd += "                               AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)   " & vbCrLf
        strSqlCmd += "                               AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)    " & vbCrLf
        strSqlCmd += "                               AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)    " & vbCrLf
        strSqlCmd += "                               AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSqlCmd += "                               AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1'   " & vbCrLf
        strSqlCmd += "    AND (SELECT IsNull(acpPayKind,'0') FROM actPay PD WHERE PD.acmYear=PVD.acmYear AND PD.acmNo=ISNULL(PVD.acmNoPrv, PVD.acmNo)" & vbCrLf
        strSqlCmd += "    AND PD.acpPayYear=PVD.acpPayYear AND PD.acpPayNo=PVD.acpPayNo) <>'2'  " & vbCrLf
        strSqlCmd += "                       ) AS TotalTempPaid   " & vbCrLf

        ' TotalOffSetPaid sums offset rows in actpayVisa1 for this line. Their pay kind is looked
        ' up in actPay1, which also needs acpPayNo1 to match. Kind-'2' offsets are left out.
        If parCntTmpPayFlag = "1" Then
            strSqlCmd += "                   ,(Select IsNull(SUM(IsNull(PVD1.acvMoney,0)) ,0)   " & vbCrLf
            strSqlCmd += "                           FROM actpayVisa1 PVD1  " & vbCrLf
            strSqlCmd += "                           WHERE PVD1.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf
            strSqlCmd += "                               AND PVD1.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
            strSqlCmd += "                               AND PVD1.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)     " & vbCrLf
            strSqlCmd += "                               AND PVD1.acmno2 = ISNULL(V2.acmNo2, 0)      " & vbCrLf
            strSqlCmd += "                               AND PVD1.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf
            strSqlCmd += "                               AND PVD1.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)   " & vbCrLf
            strSqlCmd += "                               AND PVD1.acvNo2 =  ISNULL(V2.acvNo2, 0)" & vbCrLf
            strSqlCmd += "                              -- And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf
            strSqlCmd += "                               --And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf
            strSqlCmd += "                              -- And PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf
            strSqlCmd += "                               AND (SELECT IsNull(acpPayKind,'0') FROM actPay1 P1D " & vbCrLf
            strSqlCmd += "                                               WHERE P1D.acmYear=PVD1.acmYear AND P1D.acmNo=ISNULL(PVD1.acmNoPrv, PVD1.acmNo) " & vbCrLf
            strSqlCmd += "                                                       AND P1D.acpPayYear=PVD1.acpPayYear AND P1D.acpPayNo=PVD1.acpPayNo " & vbCrLf
            strSqlCmd += "                                                           AND P1D.acpPayNo1 =PVD1.acpPayNo1) <>'2'   " & vbCrLf
            strSqlCmd += "                       ) AS TotalOffSetPaid " & vbCrLf
        Else
            strSqlCmd += "                   , 0 As TotalOffSetPaid  " & vbCrLf
        End If


        ' TotalPayAdj sums adjustment money on real (non-prepay) payment rows that are not kind
        ' '2'. The outer select subtracts it from the unpaid balance.
        strSqlCmd += " , (SELECT IsNull(SUM(IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf
        strSqlCmd += "               FROM  actPayVisa PVD   " & vbCrLf
        strSqlCmd += "                   WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf
        strSqlCmd += "                       AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSqlCmd += "                       AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSqlCmd += "                       AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)   " & vbCrLf
        strSqlCmd += "                       AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf
        strSqlCmd += "                       AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSqlCmd += "                       AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf
        strSqlCmd += "    AND (SELECT IsNull(acpPayKind,'0') FROM actPay PD WHERE PD.acmYear=PVD.acmYear AND PD.acmNo=ISNULL(PVD.acmNoPrv, PVD.acmNo)" & vbCrLf
        strSqlCmd += "    AND PD.acpPayYear=PVD.acpPayYear AND PD.acpPayNo=PVD.acpPayNo) <>'2'  " & vbCrLf
        strSqlCmd += "                       ) AS TotalPayAdj  " & vbCrLf

        ' TotalOffSetAdj is the adjustment total for the actpayVisa1 offset rows, using the same
        ' filters as TotalOffSetPaid.
        If parCntTmpPayFlag = "1" Then
            strSqlCmd += "                   , (SELECT IsNull(SUM(IsNull(PVD1.acvAdjustmoney,0) ) ,0)   " & vbCrLf
            strSqlCmd += "               FROM actpayVisa1 PVD1  " & vbCrLf
            strSqlCmd += "                           WHERE PVD1.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf
            strSqlCmd += "                               AND PVD1.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
            strSqlCmd += "                               AND PVD1.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)     " & vbCrLf
            strSqlCmd += "                               AND PVD1.acmno2 = ISNULL(V2.acmNo2, 0)      " & vbCrLf
            strSqlCmd += "                               AND PVD1.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf
            strSqlCmd += "                               AND PVD1.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)   " & vbCrLf
            strSqlCmd += "                               AND PVD1.acvNo2 =  ISNULL(V2.acvNo2, 0)" & vbCrLf
            strSqlCmd += "                       --And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf
            strSqlCmd += "                       --And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf
            strSqlCmd += "                       --And PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf
            strSqlCmd += "                       AND (SELECT IsNull(acpPayKind,'0') FROM actPay1 P1D " & vbCrLf
            strSqlCmd += "                                   WHERE P1D.acmYear=PVD1.acmYear AND P1D.acmNo=ISNULL(PVD1.acmNoPrv, PVD1.acmNo) " & vbCrLf
            strSqlCmd += "                                       AND P1D.acpPayYear=PVD1.acpPayYear AND P1D.acpPayNo=PVD1.acpPayNo " & vbCrLf
            strSqlCmd += "                                           AND P1D.acpPayNo1 =PVD1.acpPayNo1) <>'2'   " & vbCrLf
            strSqlCmd += "                       ) AS TotalOffSetAdj  " & vbCrLf
        Else
            strSqlCmd += "                   , 0 As TotalOffSetAdj " & vbCrLf
        End If

        ' The flag decides whether the reserve amount is read from acvBgtKindMoney or
        ' acvAdjustMoney. The next subquery repeats this same choice.
        If parAcvBgtKindMoneyFlag Then
            strSqlCmd += ", (Select Sum(PVD.acvBgtKindMoney)  " & vbCrLf
        Else
            strSqlCmd += ", (Select Sum(PVD.acvAdjustMoney)  " & vbCrLf
        End If
        ' Unlike the subqueries above, this one joins actPay directly and keeps only pay kind '2'.
        ' SUM with no matching rows yields NULL, which the outer select turns into 0.
        strSqlCmd += "          From actPay PD  " & vbCrLf
        strSqlCmd += " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf
        strSqlCmd += " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf
        strSqlCmd += " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf
        strSqlCmd += " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        ' Only rows whose acvBgtKindSet is '2' feed this column. The next two subqueries take '1'
        ' and '0', so a kind-'2' visa row lands in exactly one of the three sums.
        strSqlCmd += " And PD.acpPayKind = '2'  And IsNull(PVD.acvBgtKindSet, '0')='2' --And IsNull(PVD.acvMoney,0) <> 0  " & vbCrLf
        strSqlCmd += " ) as 保留數準備  " & vbCrLf

        If parAcvBgtKindMoneyFlag Then
            strSqlCmd += ", (Select Sum(PVD.acvBgtKindMoney)  " & vbCrLf
        Else
            strSqlCmd += ", (Select Sum(PVD.acvAdjustMoney)  " & vbCrLf
        End If
        strSqlCmd += "          From actPay PD  " & vbCrLf
        strSqlCmd += " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf
        strSqlCmd += " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf
        strSqlCmd += " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf
        strSqlCmd += " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        ' This sum covers acvBgtKindSet '1' rows.
        strSqlCmd += " And PD.acpPayKind = '2'  And IsNull(PVD.acvBgtKindSet, '0')='1' --And IsNull(PVD.acvMoney,0) =0 " & vbCrLf
        strSqlCmd += " ) as 歲出應付款  " & vbCrLf

        ' This sum covers acvBgtKindSet '0' or null rows and always uses acvAdjustMoney. It is
        ' passed to the outer select without IsNull, so it can be null.
        strSqlCmd += ", (Select Sum(PVD.acvAdjustMoney) From actPay PD  " & vbCrLf
        strSqlCmd += " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf
        strSqlCmd += " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf
        strSqlCmd += " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf
        strSqlCmd += " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSqlCmd += " And PD.acpPayKind = '2'  And IsNull(PVD.acvBgtKindSet, '0')='0' --And IsNull(PVD.acvMoney,0) =0 " & vbCrLf
        strSqlCmd += " ) as 結轉釋放預算  " & vbCrLf
        ' This returns one kind-'2' pay number for the line, or NULL when there is none. The outer
        ' select only tests whether it is above 0 to gate the two reserve columns.
        strSqlCmd += ", (Select Top 1 PVD.acpPayNo From actPay PD  " & vbCrLf
        strSqlCmd += " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf
        strSqlCmd += " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf
        strSqlCmd += " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf
        strSqlCmd += " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf
        strSqlCmd += " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf
        strSqlCmd += " And PD.acpPayKind = '2'  " & vbCrLf
        strSqlCmd += " ) as ResPayNo  " & vbCrLf

        ' Restricting M to parYear inside the join limits the base rows before any outer join.
        ' Since parYear is an Integer, it needs no quoting.
        strSqlCmd += " FROM  (actMain M Join actVisa V On M.acmYear=" & parYear & " And  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf
        ' Level 1 is optional. Its main row is found through the visa's acmNoPrv (or acmNo)
        ' together with acmNo1, and it attaches to a base line with the same year, acmNo and
        ' acvNo.
        strSqlCmd += " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=" & parYear & " And  M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 )  " & vbCrLf
        strSqlCmd += "                   ON V1.acmYear=V.acmYear AND V1.acmNo = V.acmNo And V1.acvNo=V.acvNo   " & vbCrLf
        ' Level 2 attaches to level 1 when level 1 exists, else to the base. A missing level-1
        ' acmNo1 or acvNo1 is matched as 0.
        strSqlCmd += " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=" & parYear & " And M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv, V2.acmNo) And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2)   " & vbCrLf
        strSqlCmd += "                             ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear)  " & vbCrLf
        strSqlCmd += " AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo)   " & vbCrLf
        strSqlCmd += " AND V2.acmNo1 = ISNULL(V1.acmNo1, 0) AND V2.acvNo1 = ISNULL(V1.acvNo1, 0)   " & vbCrLf
        ' The department name follows the level-1 work unit when present, else the base work unit.
        ' It is null when no codDepartName row matches.
        strSqlCmd += " LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode   " & vbCrLf
        If parCntTmpPayFlag = "1" Then
            ' With prepay counting on, each line is joined to its prepay records (acvPrePayFlag
            ' '1'). Because no column of PV or P is selected, a line with several prepay records
            ' repeats identical rows, and the outer Distinct collapses them.
            strSqlCmd += " Left Join  ( actPayVisa PV INNER JOIN actPay P ON P.acmYear=" & parYear & " And PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo    " & vbCrLf
            strSqlCmd += " AND PV.acmNo1=P.acmNo1 and PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo And PV.acvPrePayFlag ='1')  On PV.acmYear =IsNull(IsNull(V2.acmYear, V1.acmYear),V.acmYear) And PV.acmNo=IsNull(IsNull(V2.acmNo ,V1.acmNo),V.acmNo )   " & vbCrLf
            strSqlCmd += " And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf
            strSqlCmd += " And PV.acmNo1= IsNull(IsNull(V2.acmNo1,V1.acmNo1),0) And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)    " & vbCrLf
            strSqlCmd += " And PV.acmNo2=IsNull(V2.acmNo2,0)  And PV.acvNo2= IsNull(V2.acvNo2,0) " & vbCrLf
        End If
        ' The always-true 1=1 lets every optional filter below begin with And.
        strSqlCmd += "      Where 1=1 "
        ' strTFlag is a member of this partial class. When it is "1", base rows whose acmKidNum is
        ' 'TCase' or 'TOther' are excluded, and a null acmKidNum is kept.
        If strTFlag = "1" Then
            strSqlCmd += " AND IsNull(M.acmKidNum,'Case') NOT IN ('TCase','TOther') "
        End If
        ' The year is checked again on the deepest matched level's main row.
        strSqlCmd += " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear

        ' The default "0" keeps only lines whose final kind, taken from level 1 else the base, is
        ' '0' or null. Passing Nothing or "" drops this filter.
        If parAcmFinalKind <> Nothing Then
            strSqlCmd += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '" & Replace(parAcmFinalKind, "'", "''") & "' "
        End If
        ' Only approved lines pass: the pass flag, taken from level 1 else the base, must be '1'.
        ' A null flag fails.
        strSqlCmd += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "
        ' This is a prefix match on the deepest plan code, so parPlanCode "A1" becomes Like 'A1%'.
        If parPlanCode <> "" Then
            strSqlCmd += " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%'"
        End If
        ' The work unit from level 1 else the base must equal parWorkDep exactly.
        If parWorkDep <> Nothing Then
            strSqlCmd += " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'"
        End If
        ' The budget unit falls back in this order: M1.acmBgtUnitNo, then M.acmBgtUnitNo, then
        ' M.acmWorkUnitNo.
        If parBgtDepCode <> Nothing Then
            strSqlCmd += " And IsNull(IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) ,0)= '" & Replace(parBgtDepCode, "'", "''") & "'"
        End If
        ' This is a prefix match on the outlay code, taken from the deepest level that has one.
        If parOulCode <> "" Then
            strSqlCmd += " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  '" & Replace(parOulCode, "'", "''") & "%' " & vbCrLf
        End If
        If parAcmWordNum <> Nothing Then
            ' The word number is compared with the same top/source/plain fallback used for the
            ' acmWordNum column.
            strSqlCmd += " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
        End If
        If parAcmBgtKind <> Nothing Then
            strSqlCmd += " And IsNull(M.acmBgtKind,'')='" & Replace(parAcmBgtKind, "'", "''") & "'"
        End If
        ' Closes the derived table. Every column named in the outer select above must come from DS
        ' or from ED.
        strSqlCmd += " ) DS  "
        ' When a budget kind is given, extra details are looked up by the line's budget year and
        ' budget main number (0 when null). Otherwise they are matched on the line's own year,
        ' number and acmNo1, with a null acmNo1 treated as 0.
        If parAcmBgtKind <> Nothing Then
            strSqlCmd += " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            strSqlCmd += " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If
        strSqlCmd += " Where 1=1 " & vbCrLf
        ' Keeps a line when its unpaid balance is above 0 or, with flag "1", when prepaid money is
        ' still not offset. Example: acvMoney 500 fully paid gives 0 unpaid, but 200 prepaid with
        ' 150 offset leaves 50, so the line stays.
        If parMoneyLeftFlag = True Then
            strSqlCmd += "       And ( IsNull(DS.acvMoney, 0)- IsNull(TotalTruePaid, 0) - IsNull(TotalTempPaid,0) - IsNull(TotalPayAdj,0) > 0 " & vbCrLf

            If parCntTmpPayFlag = "1" Then
                strSqlCmd += "               Or IsNull(DS.TotalTempPaid,0) - IsNull(DS.TotalOffSetPaid,0) >0  " & vbCrLf
            End If

            strSqlCmd += "           )  " & vbCrLf
        End If
        ' The rows are sorted by word number, then by main number.
        strSqlCmd += " Order by DS.acmWordNum , DS.acmNo "

        Return strSqlCmd
    End Function

End Class
