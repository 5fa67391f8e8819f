' Builds, as plain text, the SQL that lists one year's reserved accounting records that still have
' money left to pay, for the FrmCarryFun page. Both builders nest a derived table DS. DS joins
' each main record and its visa lines with optional level-one and level-two child records,
' resolves every key and amount to the deepest level present, and filters by year, open status and
' approval. DS is then left-joined to actExtraDtl for the reason text, filtered on the remaining
' amounts, and ordered by word number. GetReserveSqlV2 adds prepayment, offset and payment-number
' columns, while GetReserveSqlV1 keeps one paid total. Neither runs the query: each only returns
' the string, and the only state is a local variable.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Data.OleDb

Imports Business
Imports DataAccess
Imports Common
Imports Common.Parameter
Imports Common.Function.Number

Imports Business.MemberFun
Imports Business.WebCtlFun

Partial Class FrmCarryFun
    Inherits System.Web.UI.Page

#Region "保留预约执行"

    ''' <summary>
    ''' Returns the V2 query text for the caller to run. Any non-empty parAcmBgtKind limits rows to
    ''' acmBgtKind '1' and also moves the reason join to the budget source record; its content is
    ''' not read otherwise. The string filters test &lt;&gt; "" or &lt;&gt; Nothing, which VB treats
    ''' as the same test, so Nothing and an empty string both leave a filter out.
    ''' </summary>
    Private Function GetReserveSqlV2(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
    Optional ByVal parCntTmpPayFlag As String = "1") As String

        ' Starts as Nothing. VB string concatenation treats Nothing as an empty string, so the
        ' first += yields just the appended text.
        Dim strSqlCmd As String
        ' Distinct is needed because the later left join to payment rows can repeat a record; only
        ' rows equal in every column, per-payment totals included, merge. In the inner select each
        ' ISNULL(ISNULL(level2, level1), main) chain picks the deepest level present. For example,
        ' a main record with a level-one child acmNo1 2 and no level-two child gives acmNo1 2 and
        ' acmNo2 0.
        strSqlCmd += " Select Distinct DS.*, ED.acmReason From ( " & vbCrLf
        'value:单号            word:文号              名称           money:金额             
        'People:更改人  markdate:更改日期   memo:备注     Reason:原因           
        strSqlCmd += " SELECT  " & vbCrLf & _
                   "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmyear " & vbCrLf & _
                   " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf & _
                   " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf & _
                   " , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf & _
                     " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf & _
                   " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf & _
                   " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf & _
                   " , M.acmWordNum, D.dptName  " & vbCrLf & _
                   " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf & _
                   " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
                   " , IsNull(IsNull(V2.acvBgtSourceCode,  V1.acvBgtSourceCode), V.acvBgtSourceCode) As acvBgtSourceCode" & vbCrLf & _
                   "   , IsNull(IsNull(V2.acvBizCode,  V1.acvBizCode), V.acvBizCode) As acvBizCode " & vbCrLf & _
                   "   , IsNull(IsNull(V2.acvAccKind,  V1.acvAccKind), V.acvAccKind) As acvAccKind " & vbCrLf & _
                   "   , IsNull(V1.acvOutlayYear, V.acvOutlayYear) As acvOutlayYear " & vbCrLf & _
                   "   , IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode " & vbCrLf & _
                   "   , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode  " & vbCrLf & _
                   " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf
        '--------------------------------------------------------------------------------		
        strSqlCmd += " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
                         " FROM actpayVisa PVD  " & vbCrLf & _
                         " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
                         "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
                         "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                         "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)   " & vbCrLf & _
                         "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf & _
                         "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                         "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf & _
                         " ) AS TotalTruePaid  " & vbCrLf & _
                         " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)   " & vbCrLf & _
                         " FROM actpayVisa PVD   " & vbCrLf & _
                         " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                         "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)   " & vbCrLf & _
                         "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)   " & vbCrLf & _
                         "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)    " & vbCrLf & _
                         "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)    " & vbCrLf & _
                         "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                         "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1'   " & vbCrLf & _
                         "  ) AS TotalTempPaid   " & vbCrLf & _
                         " , (   SELECT IsNull(SUM(IsNull(PVD1.acvMoney,0)+ IsNull(PVD1.acvAdjustmoney,0) ) ,0)   " & vbCrLf & _
                         " FROM actpayVisa1 PVD1  " & vbCrLf & _
                         "  WHERE PVD1.acmyear = IsNull(PV.acmYear, 0)  " & vbCrLf & _
                         "    AND PVD1.acmno = IsNull(PV.acmNo,0)  " & vbCrLf & _
                         "    AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0)    " & vbCrLf & _
                         "    AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0)   " & vbCrLf & _
                         "    AND PVD1.acvNo =  ISNULL(PV.acvNo,0)    " & vbCrLf & _
                         "    AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)   " & vbCrLf & _
                         "    AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)   " & vbCrLf & _
                         "    And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf & _
                         "    And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf & _
                         "    And PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf & _
                         "    ) AS TotalOffSetPaid  "

        '--------------------------------------------------------------------------------
        strSqlCmd += " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf
        '可用金额
        strSqlCmd += " , ( " & vbCrLf & _
                   "            ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) -  " & vbCrLf & _
                     "               ( SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0)  " & vbCrLf & _
                   "                       FROM actpayVisa PVD  WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)  " & vbCrLf & _
                   "                                   AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & vbCrLf & _
                   "                                   AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & vbCrLf & _
                   "                                   AND PVD.acmno2 = ISNULL(M2.acmNo2, 0)   " & vbCrLf & _
                   "                                   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                   "                                   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)   " & vbCrLf & _
                   "                                   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)   " & vbCrLf & _
                      "                )  " & vbCrLf & _
            "     ) as TotalMoneyUnPaid     " & vbCrLf

        ' Remaining prepayment for the one payment row PV: its temporary (flag '1') paid amount
        ' minus what actpayVisa1 has offset against that same payment. For example, 400 prepaid
        ' with 150 offset leaves 250. It is 0 when PV is not a prepayment or no payment row
        ' joined. Above this, TotalMoneyUnPaid subtracts all payments, of either flag, from the
        ' resolved amount, so 1000 with 300 paid and -50 adjusted leaves 750.
        strSqlCmd += " , Case When IsNull(PV.acvPrePayFlag,0)='1' Then " & vbCrLf & _
                    "           (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
                   "                       FROM actpayVisa PVD " & vbCrLf & _
                   "                       WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
                   "                         AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
                   "                         AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                   "                         AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
                   "                         AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf & _
                   "                         AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf & _
                   "                         AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1' " & vbCrLf & _
                   "                           And PVD.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf & _
                   "                           And PVD.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf & _
                   "                           and PVD.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf & _
                   "            )   " & vbCrLf & _
                   "        -         " & vbCrLf & _
                   "            (   SELECT IsNull(SUM(IsNull(PVD1.acvMoney,0)+ IsNull(PVD1.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
                   "                         FROM actpayVisa1 PVD1  " & vbCrLf & _
                   "                         WHERE PVD1.acmyear = IsNull(PV.acmYear, 0) " & vbCrLf & _
                   "                           AND PVD1.acmno = IsNull(PV.acmNo,0) " & vbCrLf & _
                   "                           AND PVD1.acmno1 = ISNULL( PV.acmNo1, 0) " & vbCrLf & _
                   "                           AND PVD1.acmno2 = ISNULL(PV.acmNo2, 0) " & vbCrLf & _
                   "                           AND PVD1.acvNo =  ISNULL(PV.acvNo,0)  " & vbCrLf & _
                   "                           AND PVD1.acvNo1 =  ISNULL( PV.acvNo1 , 0)  " & vbCrLf & _
                   "                           AND PVD1.acvNo2 =  ISNULL(PV.acvNo2, 0)  " & vbCrLf & _
                   "                           And PVD1.acpPayYear=IsNull(PV.acpPayYear,0)  " & vbCrLf & _
                   "                           And PVD1.acpPayNo=IsNull(PV.acpPayNo,0)  " & vbCrLf & _
                   "                           and PVD1.acvSubNo=IsNull(PV.acvSubNo,0)  " & vbCrLf & _
                   "             )    " & vbCrLf & _
                   " Else                          " & vbCrLf & _
                   "           0 " & vbCrLf & _
                   " End As TotalTempPayLeft  " & vbCrLf

        '该预名是否已全部终止执行：预约数多余会计年度差1年的收付单张数 
        strSqlCmd += ", (    SELECT COUNT(*) FROM actMain MD  " & vbCrLf & _
                   " WHERE  MD.acmYear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1  " & vbCrLf & _
                   " And MD.acmWordNum=M.acmWordNum  " & vbCrLf & _
                   ") AS DoneFlag  " & vbCrLf

        '是否已转支付：已写入 预约支付年度当年支付的张数
        strSqlCmd += ", (Select Count(PVD.acpPayNo) From    " & vbCrLf & _
                   " actPayVisa PVD   " & vbCrLf & _
                   " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                   " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
                   " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                   " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
                   " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                   " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                   " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
                   " And PVD.acpPayYear=PVD.acmYear " & vbCrLf & _
                   " ) as PayCount "

        ' Payment number of a payment of kind '2' on this visa line, read through actPay. TOP 1
        ' has no ORDER BY, so which number comes back is not fixed when several payments match.
        ' The DoneFlag above counts next-year main records with the same word number, and PayCount
        ' counts only payments whose pay year equals the record year.
        strSqlCmd += ", (Select top 1 PVD.acpPayNo From actPay PD  " & vbCrLf & _
                   " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo  " & vbCrLf & _
                   " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf & _
                   " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf & _
                   " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
                   " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                   " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
                   " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                   " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                   " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
                   " And PD.acpPayKind = '2'  " & vbCrLf & _
                   " ) as ResPayNo  " & vbCrLf
        '--------------------------------------------------------------------------------
        strSqlCmd += " , M.acmBgtYear, M.acmBgtAcmNo, IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As acmBgtUnitNo " & vbCrLf
        ' The main record joins its visa lines inner. Level-one children join on year and number
        ' only. Level-two children join on the level-one keys, and when there is no level-one row
        ' their acmNo1 test compares M2.acmNo1 with itself. acmBgtUnitNo above prefers the
        ' level-one budget unit, then the level-one work unit, then the main record's.
        strSqlCmd += " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf & _
                  " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo   " & vbCrLf & _
                  " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear)  " & vbCrLf & _
                  " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo)  AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode "

        ' Adds one row per matching payment visa line, found with the same resolved keys. Records
        ' with no payment are kept with PV null, so TotalOffSetPaid then matches keys of 0 and
        ' TotalTempPayLeft falls to its 0 branch.
        strSqlCmd += " Left Join  ( actPayVisa PV INNER JOIN actPay P ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo  AND PV.acmNo1=P.acmNo1 and PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo )  On PV.acmYear =IsNull(IsNull(V2.acmYear, V1.acmYear),V.acmYear) And PV.acmNo=IsNull(IsNull(V2.acmNo ,V1.acmNo),V.acmNo )  And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   And PV.acmNo1= IsNull(IsNull(V2.acmNo1,V1.acmNo1),0) And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   And PV.acmNo2=IsNull(V2.acmNo2,0)  And PV.acvNo2= IsNull(V2.acvNo2,0) "

        ' 1=1 lets every following condition start with " And " whichever optional filters are
        ' added. The year test uses the resolved year, so a level-two child's year decides over
        ' the main record's. A null acmFinalKind counts as '0' (open). A null pass flag becomes ''
        ' and so fails the '1' test. The plan and outlay codes match by prefix, so "51" also takes
        ' "5101". Replace doubles single quotes so each value stays inside its SQL literal.
        ' parAcmWordNum is matched against the top word number, then the source word number, then
        ' acmWordNum.
        strSqlCmd += "      Where 1=1 "
        '查询条件 ：年度等于本年度
        strSqlCmd += " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "
        '主单，子单未定案
        strSqlCmd += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        '主单，子单：审核通过
        strSqlCmd += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "
        '主单，子单：科目
        If parPlanCode <> "" Then strSqlCmd += " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%'"
        '主单，子单：部门编号
        If parWorkDep <> Nothing Then strSqlCmd += " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'"

        '用途代码
        If parOulCode <> "" Then strSqlCmd += " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  '" & Replace(parOulCode, "'", "''") & "%' " & vbCrLf
        '子单条件：主单关键：正式文号
        If parAcmWordNum <> Nothing Then strSqlCmd += " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf

        '子单条件：是否是概算后控单
        If parAcmBgtKind <> Nothing Then strSqlCmd += " And IsNull(M.acmBgtKind,'')='1' "

        ' Closing the derived table as DS turns computed aliases such as TotalTempPayLeft and
        ' TotalMoneyUnPaid into columns the outer Where can test.
        strSqlCmd += " ) DS  "
        '是概算后控单：联入原概算单信息
        If parAcmBgtKind <> Nothing Then
            ' For budget-controlled records the reason comes from the budget record named by
            ' acmBgtYear and acmBgtAcmNo. Null keys become 0, so such rows keep null reason
            ' columns unless actExtraDtl has a row keyed by zeros.
            strSqlCmd += " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            ' Otherwise the reason comes from the record itself. A null acmNo1 counts as 0 on both
            ' sides, so a main-level row matches extra detail rows that carry no acmNo1.
            strSqlCmd += " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If
        '-----------------------------------------------------------------
        strSqlCmd += " Where (TotalTempPayLeft >0 Or TotalMoneyUnPaid >0) "

        ' Rows are kept when either the plain unpaid amount or the prepaid remainder of a payment
        ' is positive. They are then grouped by word number, and by record number within a word
        ' number.
        strSqlCmd += " Order by DS.acmWordNum , DS.acmNo "

        ' The text still carries the vbCrLf breaks used during the build. The pieces without one
        ' begin with a space, so tokens never run together.
        Return strSqlCmd
    End Function


    ''' <summary>
    ''' Older variant of the same query. It has no Distinct and no payment join, so it gives one row
    ''' per joined visa combination. TotalPaid sums every payment whatever its prepayment flag, and
    ''' PayCount does not restrict the pay year. Filters cover year, plan code, outlay year,
    ''' department and budget kind.
    ''' </summary>
    Private Function GetReserveSqlV1(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing) As String
        Dim strSqlCmd As String
        ' Same outer shape as V2, but without Distinct: here no payment rows are joined to repeat
        ' a record.
        strSqlCmd += " Select DS.*, ED.acmReason From ( " & vbCrLf
        'value:单号            word:文号              名称           money:金额             
        'People:更改人  markdate:更改日期   memo:备注     Reason:原因           
        strSqlCmd += " SELECT  " & vbCrLf & _
                   "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmyear " & vbCrLf & _
                   " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf & _
                   " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf & _
                   " , ISNULL(M2.acmNo2, 0) AS acmNo2  " & vbCrLf & _
                     " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf & _
                   " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf & _
                   " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf & _
                   " , M.acmWordNum, D.dptName  " & vbCrLf & _
                   " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf & _
                   " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
                   " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf & _
                   " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
                   " FROM actpayVisa PVD " & vbCrLf & _
                   " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
                   " AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
                   " AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                   " AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
                   " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                   " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf & _
                   " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
                   "  ) AS TotalPaid " & vbCrLf & _
                   " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf

        '可用金额
        strSqlCmd += " , ( ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) -  " & vbCrLf & _
                 "   ( SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0)  " & vbCrLf & _
                 " FROM actpayVisa PVD  WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)  " & vbCrLf & _
                 " AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & vbCrLf & _
                 " AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & vbCrLf & _
                 " AND PVD.acmno2 = ISNULL(M2.acmNo2, 0)  " & vbCrLf & _
                 " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                 " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                 " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
                 " ) ) as TotalMoneyUnPaid  " & vbCrLf & _
                 ", (    SELECT COUNT(*) FROM actMain MD  " & vbCrLf & _
                 " WHERE  MD.acmYear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1  " & vbCrLf & _
                 " And MD.acmWordNum=M.acmWordNum  " & vbCrLf & _
                 ") AS DoneFlag  " & vbCrLf & _
                 ", (Select Count(PVD.acpPayNo) From    " & vbCrLf & _
                 " actPayVisa PVD   " & vbCrLf & _
                 " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
                 " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
                 " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
                 " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0)  " & vbCrLf & _
                 " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf & _
                 " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
                 " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0)  " & vbCrLf & _
                 " ) as PayCount "

        ' Only the budget source keys are carried out, for the reason join below. V1 has no
        ' acmBgtUnitNo and none of the budget-source, business, account-kind or outlay columns
        ' that V2 returns.
        strSqlCmd += " , M.acmBgtYear, M.acmBgtAcmNo " & vbCrLf
        ' Same three-level join as V2, with 1=1 appended in this same statement so each later
        ' filter can begin with " And ". A parOulYear above 0 keeps only visa lines whose resolved
        ' outlay year equals it; the default 0 skips that test.
        strSqlCmd += " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf & _
                  " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo   " & vbCrLf & _
                  " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear)  " & vbCrLf & _
                  " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo)  AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode " & _
                  " Where 1=1 "
        '查询条件 ：年度等于本年度
        strSqlCmd += " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "
        '主单，子单未定案
        strSqlCmd += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        '主单，子单：审核通过
        strSqlCmd += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "
        '主单，子单：科目
        If parPlanCode <> "" Then strSqlCmd += " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%'"
        '主单，子单：年度
        If parOulYear > 0 Then strSqlCmd += " And IsNull(IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) ,0)= " & parOulYear
        '主单，子单：部门编号
        If parWorkDep <> Nothing Then strSqlCmd += " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'"

        '子单条件：是否是概算后控单
        If parAcmBgtKind <> Nothing Then strSqlCmd += " And IsNull(M.acmBgtKind,'')='1' "

        strSqlCmd += " ) DS  "
        '是概算后控单：联入原概算单信息
        If parAcmBgtKind <> Nothing Then
            ' As in V2, any non-empty parAcmBgtKind switches the reason lookup to the budget
            ' record, with null keys compared as 0.
            strSqlCmd += " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            strSqlCmd += " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If
        '-----------------------------------------------------------------
        strSqlCmd += " Where TotalMoneyUnPaid >0 "

        ' Only rows whose resolved amount exceeds everything paid against the line survive. A line
        ' fully covered by prepayments is dropped here even if those prepayments are not yet
        ' offset.
        strSqlCmd += " Order by DS.acmWordNum , DS.acmNo "

        Return strSqlCmd
    End Function

    ''' <summary>
    ''' Wired to the TBYear TextChanged event by the Handles clause, so ASP.NET calls it on postback
    ''' when the box's posted text differs from its previous value.
    ''' </summary>
    Private Sub TBYear_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TBYear.TextChanged

    End Sub
#End Region
    Private Sub NewReserveAndCarryOver()
        Dim mySqlRecorder As New System.Text.StringBuilder
        With mySqlRecorder

        End With
    End Sub
End Class
