' Carries a year's budget-kind payment amounts into the following year's records under a new
' record number, and moves adjusted amounts into the budget-kind column, by building T-SQL batches
' that run through GetDBExec on the caller's connection and transaction. UpdateCarryOverData
' copies current-year actPayVisa and actPayVisa1 rows of pay kind '2' into temp tables. It
' subtracts those amounts from next-year rows still flagged '0', inserts them as new next-year
' rows numbered after the existing ones, zeroes the source acvMoney and then flags the leftover
' '0' rows. UpdateAcvAdjustMoneyToAcvBgtKindMoney writes acvAdjustMoney into acvBgtKindMoney, the
' column the carry-over reads as the amount to move. The carry button's handler only calls
' CarryNextYearMethodV3.
Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports DB.BaseSql.DAT
Imports MyDBTools.DBBaseTool
Imports System.Text
Imports DB.Base.BIZ
Imports ToolsFun.StrFun
Imports System.Data.SqlClient
Imports DB.SystemData.DAT

Partial Public Class FrmCarryFun
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The years are sent as SmallInt parameters, so they must fit that type, while both record
    ''' numbers go as Int. Inside the SQL the target year is always parAcmYear + 1, and parNewAcmNo
    ''' is the record that receives the carried rows. parReserveMoney and parPayableMoney default to
    ''' -1, which selects the full carry-over batch below.
    ''' </summary>
    Private Sub UpdateCarryOverData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parNewAcmNo As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parReserveMoney As Double = -1, Optional ByVal parPayableMoney As Double = -1)
        Dim mySQL As New StringBuilder
        Dim myUpdate2 As New StringBuilder
        Dim myParameter As DBBaseTool.ParameterCollection

        ' A pay year of 0 falls back to the record year, so the pay-year filters then match rows
        ' paid in that same year.
        If parAcpPayYear = 0 Then
            parAcpPayYear = parAcmYear
        End If

        'Update actVisa
        With mySQL
            .Append("")
            ' Holds the highest acvNo already on the target next-year actVisa record, or 0 when it
            ' has none. New rows are numbered on top of it: existing 1..3 plus two carried rows
            ' give 4 and 5. It is declared SMALLINT, so existing numbers must fit that range.
            .Append("DECLARE	@intMaxAcvNo AS SMALLINT " & vbCrLf)
            .Append("SET @intMaxAcvNo =ISNULL((SELECT TOP 1 acvNo FROM actVisa WHERE acmYear=@parAcmYear +1 AND acmNo=@parNewAcmNo ORDER BY acvNo DESC ),0)" & vbCrLf)
            .Append(";SELECT " & vbCrLf)
            ' SELECT INTO with IDENTITY numbers the carried rows 1, 2, ... in the temp table.
            ' acvNoOld keeps each source acvNo so the following UPDATE can match it to the
            ' same-numbered next-year row. The amount carried is acvBgtKindMoney, not acvMoney.
            .Append("PV.acmYear, IsNull(PV.acmNoPrv,PV.acmNo) AS acmNo, IDENTITY(INT, 1,1) AS acvNo" & vbCrLf)
            .Append(", Null As acvBgtYear, Null As acvBgtMonth" & vbCrLf)
            .Append(", acvPlanCode, acvOutlayYear, acvOutlayCode" & vbCrLf)
            .Append(", acvBgtSourceCode, acvAccKind, acvBizCode" & vbCrLf)
            .Append(", acvPrePayFlag, PV.acvBgtKindMoney As acvMoney, acvMemo" & vbCrLf)
            .Append(", acmNoPrv, inspect, acvPassAdjustMoney" & vbCrLf)
            .Append(", Null As acvNextYearFlag, acvPassMoney, Null As acvBgtKind" & vbCrLf)
            .Append(", acvBgtKindSet, acvBgtDepCode, acvPlanCateCode, acvCostKind, PV.acvNo AS acvNoOld" & vbCrLf)
            .Append("INTO #MyActVisaTemp " & vbCrLf)
            .Append("FROM actPayVisa PV" & vbCrLf)
            ' The record key is ISNULL(acmNoPrv, acmNo) in the join and in the filter, so a row
            ' with acmNoPrv set is grouped under that value rather than under its own acmNo.
            .Append("		JOIN actPay P ON PV.acmYear=@parAcmYear And PV.acmYear=P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo) =P.acmNo" & vbCrLf)
            .Append("		AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo" & vbCrLf)
            .Append(" WHERE PV.acmYear=@parAcmYear AND ISNULL(PV.acmNoPrv, PV.acmNo)=@parAcmNo" & vbCrLf)
            .Append(" AND PV.acpPayYear =@parAcpPayYear " & vbCrLf)
            .Append(" --AND PV.acpPayNo=@parAcpPayNo " & vbCrLf)
            ' Only pay kind '2' rows whose acvBgtKindSet is '1' are carried. NULL counts as '0' in
            ' both tests, so a row with either column NULL is left out.
            .Append(" AND ISNULL(P.acpPayKind,'0')='2' AND IsNull(PV.acvBgtKindSet,'0')='1'  " & vbCrLf)
            ' Each next-year actVisa row still flagged '0' loses the carried sum for its acvNo. A
            ' row with acvNo 2 and acvMoney 1000, against temp rows of 300 and 200 with acvNoOld
            ' 2, ends at 500. With no matching temp row the subquery yields no row, ISNULL turns
            ' that into 0 and the amount stays.
            .Append(" ;UPDATE actVisa SET acvMoney= IsNull(acvMoney,0) " & vbCrLf)
            .Append(" -IsNull((SELECT SUM(ISNULL(acvMoney,0))" & vbCrLf)
            .Append("   FROM  #MyActVisaTemp T" & vbCrLf)
            .Append("   GROUP BY acvNoOld" & vbCrLf)
            .Append("            HAVING(acvNoOld = actVisa.acvNo)" & vbCrLf)
            .Append("   ),0)" & vbCrLf)
            .Append("  WHERE acmYear=@parAcmYear+1 AND acmNo=@parNewAcmNo" & vbCrLf)
            .Append("  AND ISNULL(acvBgtKindSet,'0')='0' " & vbCrLf)
            .Append(" ; INSERT INTO actVisa " & vbCrLf)
            .Append(" (acmYear, acmNo, acvNo" & vbCrLf)
            .Append(" , acvBgtYear, acvBgtMonth" & vbCrLf)
            .Append(" , acvPlanCode, acvOutlayYear, acvOutlayCode" & vbCrLf)
            .Append(" , acvBgtSourceCode, acvAccKind, acvBizCode" & vbCrLf)
            .Append(" , acvPrePayFlag, acvMoney, acvMemo" & vbCrLf)
            .Append(" , acmNoPrv, inspect, acvPassAdjustMoney" & vbCrLf)
            .Append(" , acvNextYearFlag, acvPassMoney, acvBgtKind" & vbCrLf)
            .Append(" , acvBgtKindSet, acvBgtDepCode, acvPlanCateCode, acvCostKind" & vbCrLf)
            .Append(" )" & vbCrLf)
            .Append(" SELECT " & vbCrLf)
            ' acvNo is offset by @intMaxAcvNo, which was read before this insert. The inserted
            ' rows keep their temp acvBgtKindSet of '1', so the closing '0'-to-'2' updates leave
            ' them alone.
            .Append(" acmYear+1, @parNewAcmNo, acvNo+ @intMaxAcvNo" & vbCrLf)
            .Append(" , acvBgtYear, acvBgtMonth" & vbCrLf)
            .Append(" , acvPlanCode, acvOutlayYear, acvOutlayCode" & vbCrLf)
            .Append(" , acvBgtSourceCode, acvAccKind, acvBizCode" & vbCrLf)
            .Append(" , acvPrePayFlag, acvMoney, acvMemo" & vbCrLf)
            ' acmNoPrv is set to the new number, so ISNULL(acmNoPrv, acmNo) on the inserted rows
            ' equals parNewAcmNo.
            .Append(" , @parNewAcmNo As acmNoPrv, inspect, acvPassAdjustMoney" & vbCrLf)
            .Append(" , acvNextYearFlag, acvPassMoney, acvBgtKind" & vbCrLf)
            .Append(" , acvBgtKindSet, acvBgtDepCode, acvPlanCateCode, acvCostKind" & vbCrLf)
            .Append(" FROM #MyActVisaTemp" & vbCrLf)
            ' Unlike the select above, this filter has no acvBgtKindSet test, so every pay kind
            ' '2' row of the record and pay year gets acvMoney 0, including rows that were not
            ' copied. The later temp selects read acvBgtKindMoney, so zeroing acvMoney here does
            ' not change what they copy.
            .Append(" ;UPDATE actPayVisa SET acvMoney=0" & vbCrLf)
            .Append(" FROM actPayVisa PV" & vbCrLf)
            .Append("		JOIN actPay P ON PV.acmYear=@parAcmYear And PV.acmYear=P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo) =P.acmNo" & vbCrLf)
            .Append("		AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo" & vbCrLf)
            .Append(" WHERE PV.acmYear=@parAcmYear AND ISNULL(PV.acmNoPrv, PV.acmNo)=@parAcmNo" & vbCrLf)
            .Append(" AND PV.acpPayYear =@parAcpPayYear " & vbCrLf)
            .Append(" --AND PV.acpPayNo=@parAcpPayNo " & vbCrLf)
            .Append(" AND ISNULL(P.acpPayKind,'0')='2'" & vbCrLf)

            .Append(" --=======================================================" & vbCrLf)

            'Update actVisa2
            .Append("DECLARE	@intMaxAcvNo2 AS SMALLINT " & vbCrLf)
            ' The same highest-number lookup, here for acvNo2 on the target actVisa2 record.
            .Append("SET @intMaxAcvNo2 =IsNull((SELECT TOP 1 acvNo2 FROM actVisa2 WHERE acmYear=@parAcmYear +1 AND acmNo=@parNewAcmNo ORDER BY acvNo2 DESC ),0)" & vbCrLf)
            .Append(";SELECT " & vbCrLf)
            .Append("PV.acmYear, IsNull(PV.acmNoPrv,PV.acmNo) AS acmNo, IDENTITY(INT, 1,1) AS acvNo" & vbCrLf)
            .Append(", PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2 " & vbCrLf)
            .Append(", Null As acvBgtYear, Null As acvBgtMonth" & vbCrLf)
            .Append(", acvPlanCode, acvOutlayYear, acvOutlayCode" & vbCrLf)
            .Append(", acvBgtSourceCode, acvAccKind, acvBizCode" & vbCrLf)
            .Append(", acvPrePayFlag, PV.acvBgtKindMoney As acvMoney, acvMemo" & vbCrLf)
            .Append(", acmNoPrv, inspect, acvPassAdjustMoney" & vbCrLf)
            .Append(", Null As acvNextYearFlag, acvPassMoney, Null As acvBgtKind" & vbCrLf)
            .Append(", acvBgtKindSet, acvBgtDepCode, acvPlanCateCode, acvCostKind" & vbCrLf)
            .Append(", PV.acvNo AS acvNoOld, PV.acvNo1 As acvNo1Old, PV.acvNo2 As acvNo2Old , PV.acmNo1 As acmNo1Old, PV.acmNo2 As acmNo2Old " & vbCrLf)
            .Append("INTO #MyActVisa2Temp " & vbCrLf)
            .Append("FROM actPayVisa PV" & vbCrLf)
            .Append("		JOIN actPay P ON PV.acmYear=@parAcmYear And PV.acmYear=P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo) =P.acmNo" & vbCrLf)
            .Append("		AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo" & vbCrLf)
            .Append(" WHERE PV.acmYear=@parAcmYear AND ISNULL(PV.acmNoPrv, PV.acmNo)=@parAcmNo" & vbCrLf)
            .Append(" AND PV.acpPayYear =@parAcpPayYear " & vbCrLf)
            .Append(" --AND PV.acpPayNo=@parAcpPayNo " & vbCrLf)
            ' actVisa2 takes only the subset with acmNo2 > 0; a NULL acmNo2 fails this test and is
            ' skipped.
            .Append(" AND ISNULL(P.acpPayKind,'0')='2' AND IsNull(PV.acvBgtKindSet,'0')='1' And PV.acmNo2>0" & vbCrLf)
            .Append(" ;UPDATE actVisa2 SET acvMoney=IsNull(acvMoney,0) " & vbCrLf)
            .Append(" -IsNull((SELECT SUM(ISNULL(acvMoney,0))" & vbCrLf)
            .Append("   FROM  #MyActVisa2Temp T" & vbCrLf)
            .Append("   GROUP BY acvNoOld, acmNo1Old, acvNo1Old, acmNo2Old, acvNo2Old " & vbCrLf)
            ' A next-year actVisa2 row is reduced only when all five keys equal the group's old
            ' keys. A NULL key on either side makes the comparison unknown, so that row keeps its
            ' amount.
            .Append("            HAVING (acvNoOld = actVisa2.acvNo) " & _
                                        " And (acmNo1Old = actVisa2.acmNo1)" & _
                                        " And (acvNo1Old = actVisa2.acvNo1) " & _
                                        " And (acmNo2Old = actVisa2.acmNo2) " & _
                                        " And (acvNo2Old = actVisa2.acvNo2)" & vbCrLf)
            .Append("   ),0)" & vbCrLf)
            .Append("  WHERE acmYear=@parAcmYear+1 AND acmNo=@parNewAcmNo" & vbCrLf)
            .Append("  AND ISNULL(acvBgtKindSet,'0')='0' " & vbCrLf)
            .Append(" ; INSERT INTO actVisa2 " & vbCrLf)
            .Append(" (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2" & vbCrLf)
            .Append(" , acvBgtYear, acvBgtMonth" & vbCrLf)
            .Append(" , acvPlanCode, acvOutlayYear, acvOutlayCode" & vbCrLf)
            .Append(" , acvBgtSourceCode, acvAccKind, acvBizCode" & vbCrLf)
            .Append(" , acvPrePayFlag, acvMoney, acvMemo" & vbCrLf)
            .Append(" , acmNoPrv, inspect, acvPassAdjustMoney" & vbCrLf)
            .Append(" , acvNextYearFlag, acvPassMoney, acvBgtKind" & vbCrLf)
            .Append(" , acvBgtKindSet, acvBgtDepCode, acvPlanCateCode, acvCostKind" & vbCrLf)
            .Append(" )" & vbCrLf)
            .Append(" SELECT " & vbCrLf)
            ' The temp acvNo identity restarts at 1 for this table. That number is offset by the
            ' actVisa maximum @intMaxAcvNo, while acvNo2 is offset by the actVisa2 maximum
            ' @intMaxAcvNo2.
            .Append(" acmYear+1, @parNewAcmNo, acvNo+ @intMaxAcvNo, acmNo1, acvNo1, acmNo2, acvNo2 + @intMaxAcvNo2 " & vbCrLf)
            .Append(" , acvBgtYear, acvBgtMonth" & vbCrLf)
            .Append(" , acvPlanCode, acvOutlayYear, acvOutlayCode" & vbCrLf)
            .Append(" , acvBgtSourceCode, acvAccKind, acvBizCode" & vbCrLf)
            .Append(" , acvPrePayFlag, acvMoney, acvMemo" & vbCrLf)
            .Append(" , @parNewAcmNo As acmNoPrv, inspect, acvPassAdjustMoney" & vbCrLf)
            .Append(" , acvNextYearFlag, acvPassMoney, acvBgtKind" & vbCrLf)
            .Append(" , acvBgtKindSet, acvBgtDepCode, acvPlanCateCode, acvCostKind" & vbCrLf)
            .Append(" FROM #MyActVisa2Temp" & vbCrLf)
            .Append(" ;DROP TABLE	 #MyActVisa2Temp" & vbCrLf)

            'Update actPayVisa
            .Append(" --=======================================================" & vbCrLf)
            ' Payment-detail rows come from actPayVisa1 joined to actPay1, a join that also
            ' matches acpPayNo1.
            .Append("  ;SELECT " & vbCrLf)
            .Append("  PV1.acmYear, IsNull(PV1.acmNoPrv,PV1.acmNo) AS acmNo" & vbCrLf)
            .Append("  , PV1.acpPayYear, PV1.acpPayNo, PV1.acvNo, PV1.acmNo1, PV1.acvNo1" & vbCrLf)
            .Append("  , PV1.acmNo2,  PV1.acvNo2, IDENTITY(INT, 1,1) AS acvSubNo,  PV1.acmNoPrv" & vbCrLf)
            ' The LEFT JOIN supplies the matching actPayVisa row as a fallback. Each IsNull takes
            ' the actPayVisa1 value when present and the actPayVisa value otherwise. With no
            ' match, every fallback and acvSubNoOld is NULL.
            .Append("  , IsNull(PV1.acvPlanCode, PV.acvPlanCode) AS acvPlanCode" & vbCrLf)
            .Append("  , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) AS  acvOutlayYear" & vbCrLf)
            .Append("  , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) AS  acvOutlayCode" & vbCrLf)
            .Append("  , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) AS  acvBgtSourceCode" & vbCrLf)
            .Append("  , IsNull(PV1.acvAccKind, PV.acvAccKind) AS  acvAccKind" & vbCrLf)
            .Append("  , IsNull(PV1.acvBizCode, PV.acvBizCode) AS  acvBizCode" & vbCrLf)
            .Append("  , IsNull(PV1.acvPrePayFlag, PV.acvPrePayFlag) AS  acvPrePayFlag" & vbCrLf)
            .Append("  , NULL AS acvVisaMoney, PV1.acvBgtKindMoney As acvMoney, Null As acvDateMemo, PV1.acvMemo" & vbCrLf)
            .Append("  , Null AS  acvFinalKind" & vbCrLf)
            .Append("  , Null As acvFinalDate, Null As acvAdjustMoney" & vbCrLf)
            .Append("  , PV1.acvTranID" & vbCrLf)
            .Append("  , PV1.acvTranBNo, PV1.acvTranDTime, PV1.acvTranUser, PV1.acvExchNo" & vbCrLf)
            .Append("  , NULL AS acvPassMoney, NULL AS acvPassAdjustMoney, PV1.inspect" & vbCrLf)
            .Append("  , Null As FK_VisaNo, Null As FK_DetailNo" & vbCrLf)
            .Append("  , IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode) As acvBgtDepCode" & vbCrLf)
            .Append("  , Null As acvAccPayFlag, Null As acvAccPayDate, NULL AS acvPlanCateCode, NULL AS acvCostKind" & vbCrLf)
            .Append("  , PV1.acvWTranID, PV1.acvWTranBNo, PV1.acvWTranDTime, PV1.acvWTranUser, PV1.acvWExchNo" & vbCrLf)
            .Append("  , PV1.acvBgtKindSet" & vbCrLf)
            ' acvSubNoOld ties a temp row back to an actPayVisa sub-number. A NULL here never
            ' satisfies the HAVING in the reduction below, so such a row is still inserted but
            ' reduces nothing.
            .Append("  , PV.acvSubNo AS acvSubNoOld" & vbCrLf)
            .Append("  INTO #MyActPayVisaTemp " & vbCrLf)
            .Append("  FROM actPayVisa1 PV1" & vbCrLf)
            .Append("  		JOIN actPay1 P1 ON PV1.acmYear=@parAcmYear And PV1.acmYear=P1.acmYear AND ISNULL(PV1.acmNoPrv, PV1.acmNo) =P1.acmNo" & vbCrLf)
            .Append("  		AND PV1.acpPayYear=P1.acpPayYear AND PV1.acpPayNo=P1.acpPayNo" & vbCrLf)
            .Append("  		AND PV1.acpPayNo1=P1.acpPayNo1" & vbCrLf)
            .Append("  		LEFT JOIN actPayVisa PV ON PV1.acmYear=PV.acmYear AND PV1.acmNo=PV.acmNo AND PV1.acvNo=PV.acvNo" & vbCrLf)
            .Append("  			AND PV1.acmNo1=PV.acmNo1 AND PV1.acvNo1=PV.acvNo1" & vbCrLf)
            .Append("  			AND PV1.acmNo2=PV.acmNo2 AND PV1.acvNo2=PV.acvNo2" & vbCrLf)
            .Append("  			AND PV1.acpPayYear=PV.acpPayYear AND PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo" & vbCrLf)
            .Append("   WHERE PV1.acmYear=@parAcmYear AND ISNULL(PV1.acmNoPrv, PV1.acmNo)=@parAcmNo" & vbCrLf)
            .Append("   AND PV1.acpPayYear =@parAcpPayYear   " & vbCrLf)
            .Append("   --AND PV1.acpPayNo=@parAcpPayNo " & vbCrLf)
            .Append("   AND ISNULL(P1.acpPayKind,'0')='2' AND IsNull(PV1.acvBgtKindSet,'0')='1' " & vbCrLf)
            ' As for actVisa, only new-year rows still flagged '0' are reduced, so rows carried
            ' in by an earlier run are not reduced again.
            .Append("   ;UPDATE actPayVisa SET acvMoney=IsNull(acvMoney,0) " & vbCrLf)
            .Append("   -IsNull((SELECT SUM(ISNULL(acvMoney,0))" & vbCrLf)
            .Append("     FROM  #MyActPayVisaTemp T" & vbCrLf)
            ' The reduction matches on sub-number, acvNo, both acmNo/acvNo pairs and acpPayNo, but
            ' not on acpPayYear.
            .Append("     GROUP BY acvNo, acmno1, acvno1, acmno2, acvno2 , acppayno, acvSubNoOld" & vbCrLf)
            .Append("              HAVING (acvSubNoOld = actPayVisa.acvSubNo)" & vbCrLf)
            .Append("              AND acvNo= actPayVisa.acvNo" & vbCrLf)
            .Append("               AND acmNo1= actPayVisa.acmNo1" & vbCrLf)
            .Append("               AND acvNo1= actPayVisa.acvNo1" & vbCrLf)
            .Append("               AND acmNo2= actPayVisa.acmNo2" & vbCrLf)
            .Append("               AND acvNo2= actPayVisa.acvNo2" & vbCrLf)
            .Append("               AND acpPayNo= actPayVisa.acpPayNo" & vbCrLf)
            .Append("     ),0)" & vbCrLf)
            .Append("    WHERE acmYear=@parAcmYear+1 AND acmNo=@parNewAcmNo" & vbCrLf)
            .Append("    --AND acpPayNo=@parAcpPayNo" & vbCrLf)
            .Append("    AND ISNULL(acvBgtKindSet,'0')='0' " & vbCrLf)
            .Append("   DECLARE	@intMaxAcvSubNo AS SMALLINT " & vbCrLf)
            ' The sub-number maximum is read after the reduction and is limited to the pay year.
            ' New rows continue that numbering: existing sub-numbers up to 7 make the first
            ' carried row 8.
            .Append("  SET @intMaxAcvSubNo =IsNull((SELECT TOP 1 acvSubNo FROM actPayVisa WHERE acmYear=@parAcmYear +1 AND acmNo=@parNewAcmNo" & vbCrLf)
            .Append("  	AND acpPayYear=@parAcpPayYear  --AND acpPayNo=@parAcpPayNo	" & vbCrLf)
            .Append("   ORDER BY acvSubNo DESC ),0)" & vbCrLf)
            .Append("   --  SELECT @intMaxAcvSubNo " & vbCrLf)
            .Append("   --SELECT * FROM #MyActPayVisaTemp" & vbCrLf)
            .Append("   ; INSERT INTO actPayVisa " & vbCrLf)
            .Append("   (" & vbCrLf)
            .Append("              acmYear, acmNo" & vbCrLf)
            .Append("  , acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1" & vbCrLf)
            .Append("  , acmNo2,  acvNo2, acvSubNo, acmNoPrv" & vbCrLf)
            .Append("  , acvPlanCode" & vbCrLf)
            .Append("  , acvOutlayYear" & vbCrLf)
            .Append("  , acvOutlayCode" & vbCrLf)
            .Append("  , acvBgtSourceCode" & vbCrLf)
            .Append("  , acvAccKind" & vbCrLf)
            .Append("  , acvBizCode" & vbCrLf)
            .Append("  , acvPrePayFlag" & vbCrLf)
            .Append("  , acvVisaMoney, acvMoney, acvDateMemo, acvMemo" & vbCrLf)
            .Append("  , acvFinalKind" & vbCrLf)
            .Append("  , acvFinalDate, acvAdjustMoney" & vbCrLf)
            .Append("  , acvTranID" & vbCrLf)
            .Append("  , acvTranBNo, acvTranDTime,  acvTranUser, acvExchNo" & vbCrLf)
            .Append("  , acvPassMoney, acvPassAdjustMoney, inspect" & vbCrLf)
            .Append("  , FK_VisaNo, FK_DetailNo" & vbCrLf)
            .Append("  , acvBgtDepCode" & vbCrLf)
            .Append("  , acvAccPayFlag, acvAccPayDate,  acvPlanCateCode,  acvCostKind" & vbCrLf)
            .Append("  , acvWTranID, acvWTranBNo, acvWTranDTime, acvWTranUser, acvWExchNo" & vbCrLf)
            .Append("  , acvBgtKindSet" & vbCrLf)
            .Append("   )" & vbCrLf)
            .Append("   SELECT " & vbCrLf)
            .Append("   acmYear+1, @parNewAcmNo" & vbCrLf)
            .Append("  , acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1" & vbCrLf)
            ' Pay year and pay number are copied unchanged. Only the year, record number, acmNoPrv
            ' and sub-number are rewritten.
            .Append("  , acmNo2,  acvNo2, acvSubNo +@intMaxAcvSubNo ,  @parNewAcmNo As acmNoPrv" & vbCrLf)
            .Append("  , acvPlanCode" & vbCrLf)
            .Append("  , acvOutlayYear" & vbCrLf)
            .Append("  , acvOutlayCode" & vbCrLf)
            .Append("  , acvBgtSourceCode" & vbCrLf)
            .Append("  , acvAccKind" & vbCrLf)
            .Append("  , acvBizCode" & vbCrLf)
            ' Every carried payment row is stored with acvPrePayFlag '1', whatever its source
            ' value.
            .Append("  , '1' As acvPrePayFlag" & vbCrLf)
            .Append("  , acvVisaMoney, acvMoney, acvDateMemo, acvMemo" & vbCrLf)
            .Append("  , acvFinalKind" & vbCrLf)
            .Append("  , acvFinalDate, acvAdjustMoney" & vbCrLf)
            .Append("  , acvTranID" & vbCrLf)
            .Append("  , acvTranBNo, acvTranDTime,  acvTranUser, acvExchNo" & vbCrLf)
            .Append("  , acvPassMoney, acvPassAdjustMoney, inspect" & vbCrLf)
            .Append("  , FK_VisaNo, FK_DetailNo" & vbCrLf)
            .Append("  , acvBgtDepCode" & vbCrLf)
            .Append("  , acvAccPayFlag, acvAccPayDate,  acvPlanCateCode,  acvCostKind" & vbCrLf)
            .Append("  , acvWTranID, acvWTranBNo, acvWTranDTime, acvWTranUser, acvWExchNo" & vbCrLf)
            .Append("  , acvBgtKindSet" & vbCrLf)
            .Append("   FROM #MyActPayVisaTemp" & vbCrLf)
            ' Source actPayVisa1 amounts are zeroed the same way as actPayVisa above, again across
            ' all pay kind '2' rows of the record and pay year.
            .Append("   ;UPDATE actPayVisa1 SET acvMoney=0" & vbCrLf)
            .Append("   FROM actPayVisa1 PV1" & vbCrLf)
            .Append("  		JOIN actPay1 P1 ON PV1.acmYear=@parAcmYear And PV1.acmYear=P1.acmYear AND ISNULL(PV1.acmNoPrv, PV1.acmNo) =P1.acmNo" & vbCrLf)
            .Append("  		AND PV1.acpPayYear=P1.acpPayYear AND PV1.acpPayNo=P1.acpPayNo" & vbCrLf)
            .Append("       AND PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf)
            .Append("   WHERE PV1.acmYear=@parAcmYear AND ISNULL(PV1.acmNoPrv, PV1.acmNo)=@parAcmNo" & vbCrLf)
            .Append("   AND PV1.acpPayYear =@parAcpPayYear " & vbCrLf)
            .Append("   --AND PV1.acpPayNo=@parAcpPayNo " & vbCrLf)
            .Append("   AND ISNULL(P1.acpPayKind,'0')='2'" & vbCrLf)
            .Append("   ;DROP TABLE #MyActPayVisaTemp" & vbCrLf)
            ' Next-year actPayVisa rows left with no money and no adjustment are deleted. This
            ' includes rows reduced to exactly 0, and inserted rows whose acvBgtKindMoney was 0 or
            ' NULL, since their acvAdjustMoney comes from the temp table as NULL. Rows reduced
            ' below 0 stay.
            .Append("   ; Delete From actPayVisa Where acmYear=@parAcmYear+1 And acmNo=@parNewAcmNo And IsNull(acvMoney,0) = 0 And IsNull(acvAdjustMoney,0)=0" & vbCrLf)
            ' Whatever is still '0' on the target record becomes '2' in all four tables. That
            ' includes actVisa1, which nothing above reads or writes.
            .Append(";Update actVisa Set acvBgtKindSet='2' Where acmYear=@parAcmYear+1 And acmNo=@parNewAcmNo And IsNull(acvBgtKindSet,'0')='0'" & vbCrLf)
            .Append(";Update actVisa1 Set acvBgtKindSet='2' Where acmYear=@parAcmYear+1 And acmNo=@parNewAcmNo And IsNull(acvBgtKindSet,'0')='0'" & vbCrLf)
            .Append(";Update actVisa2 Set acvBgtKindSet='2' Where acmYear=@parAcmYear+1 And acmNo=@parNewAcmNo And IsNull(acvBgtKindSet,'0')='0'" & vbCrLf)
            .Append(";Update actPayVisa Set acvBgtKindSet='2' Where acmYear=@parAcmYear+1 And acmNo=@parNewAcmNo And IsNull(acvBgtKindSet,'0')='0'" & vbCrLf)
        End With

        ' This alternative batch moves no money; it only sets the target record's '0' rows to '1'
        ' in the same four tables.
        With myUpdate2
            .Append("")
            .Append(";Update actVisa Set acvBgtKindSet='1' Where acmYear=@parAcmYear+1 And acmNo=@parNewAcmNo And IsNull(acvBgtKindSet,'0')='0'" & vbCrLf)
            .Append(";Update actVisa1 Set acvBgtKindSet='1' Where acmYear=@parAcmYear+1 And acmNo=@parNewAcmNo And IsNull(acvBgtKindSet,'0')='0'" & vbCrLf)
            .Append(";Update actVisa2 Set acvBgtKindSet='1' Where acmYear=@parAcmYear+1 And acmNo=@parNewAcmNo And IsNull(acvBgtKindSet,'0')='0'" & vbCrLf)
            .Append(";Update actPayVisa Set acvBgtKindSet='1' Where acmYear=@parAcmYear+1 And acmNo=@parNewAcmNo And IsNull(acvBgtKindSet,'0')='0'" & vbCrLf)
        End With

        myParameter = New DBBaseTool.ParameterCollection
        ' These names match the @par placeholders used by both batches, and the same collection is
        ' passed to whichever batch runs.
        myParameter.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        myParameter.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        myParameter.Add(GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
        myParameter.Add(GetSqlParameter("@parNewAcmNo", parNewAcmNo, SqlDbType.Int))
        ' The flags-only batch runs only when both amounts were passed as non-negative, payable is
        ' above 0 and reserve is exactly 0. Reserve 0 with payable 500 gives the flags only.
        ' Reserve 0 with payable 0, or reserve 100 with payable 500, gives the full carry.
        If ((parReserveMoney >= 0) And (parPayableMoney >= 0)) Then
            If ((parPayableMoney > 0) And (parReserveMoney = 0)) Then
                GetDBExec(myUpdate2.ToString, myParameter, parSqlCn, parSqlTrans)
            Else
                GetDBExec(mySQL.ToString, myParameter, parSqlCn, parSqlTrans)
            End If

        Else
            ' Either amount below 0, including the -1 defaults, also takes the full carry-over.
            GetDBExec(mySQL.ToString, myParameter, parSqlCn, parSqlTrans)
        End If

    End Sub

    ''' <summary>
    ''' For pay kind '2' rows of one record and year, this writes each positive acvAdjustMoney into
    ''' acvBgtKindMoney and clears the adjustment to NULL: adjust 800 with budget-kind 500 becomes
    ''' budget-kind 800 and adjust NULL. Because the adjustment is cleared, a repeat run finds
    ''' nothing above 0 and changes nothing. UpdateCarryOverData carries acvBgtKindMoney, so once
    ''' this has run, the adjusted figure is the one it would carry.
    ''' </summary>
    Private Sub UpdateAcvAdjustMoneyToAcvBgtKindMoney(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByRef parSqlCn As SqlConnection, ByRef parSqlTrans As SqlTransaction)
        Dim mySQL As New StringBuilder
        Dim myParameter As DBBaseTool.ParameterCollection
        With mySQL
            .AppendLine("")
            .AppendLine("   UPDATE actPayVisa SET actPayVisa.acvBgtKindMoney=PV.acvAdjustMoney, actPayVisa.acvAdjustMoney = NULL  ")
            ' Unlike the carry-over, the record is matched by P.acmNo = @parAcmNo and there is no
            ' pay-year filter, so rows of every pay year of the record are affected.
            .AppendLine("   FROM actPay P JOIN actPayVisa PV ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv, PV.acmNo)")
            .AppendLine("       AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo")
            .AppendLine("   WHERE 1 = 1 ")
            .AppendLine("       AND P.acpPayKind='2'")
            .AppendLine("       AND P.acmYear=@parAcmYear AND P.acmNo=@parAcmNo")
            ' The non-'0' test admits rows flagged '1' or '2', or any other non-'0' value.
            ' Adjustments of zero or below are left as they are.
            .AppendLine("       AND ISNULL(PV.acvBgtKindSet,'0') <> '0' AND IsNull(PV.acvAdjustMoney,0)>0  ")
            .AppendLine("   ;")
            ' The same move for the detail table, whose join also matches acpPayNo1.
            .AppendLine("   UPDATE actPayVisa1 SET actPayVisa1.acvBgtKindMoney=PV1.acvAdjustMoney, actPayVisa1.acvAdjustMoney = NULL")
            .AppendLine("   FROM actPay1 P1 JOIN actPayVisa1 PV1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=ISNULL(PV1.acmNoPrv, PV1.acmNo)")
            .AppendLine("       AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1")
            .AppendLine("   WHERE 1 = 1 ")
            .AppendLine("       AND P1.acpPayKind='2'")
            .AppendLine("       AND P1.acmYear=@parAcmYear AND P1.acmNo=@parAcmNo")
            .AppendLine("       AND ISNULL(PV1.acvBgtKindSet,'0') <> '0' AND IsNull(PV1.acvAdjustMoney,0)>0")
        End With

        myParameter = New DBBaseTool.ParameterCollection
        myParameter.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        myParameter.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        ' Both UPDATE statements go in one call, on the connection and transaction the caller
        ' passed in.
        GetDBExec(mySQL.ToString, myParameter, parSqlCn, parSqlTrans)
    End Sub

#Region "            "
    ''' <summary>
    ''' The click handler only calls CarryNextYearMethodV3; it does not call the two methods above
    ''' directly.
    ''' </summary>
    Private Sub BtnCarryNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCarryNext.Click
        CarryNextYearMethodV3()
    End Sub
#End Region

End Class
