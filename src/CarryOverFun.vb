' Builds and runs SQL Server queries that list one year's approved budget lines, each extended by
' its level-1 and level-2 detail rows, together with payment totals and a count of
' same-word-number records in the following year. Write-only properties store the filter values in
' private fields. GetBaseSql and GetUnOffSetDataSql read those fields to choose which optional
' WHERE conditions to append. GetReserveDT reads the same fields to choose which @par parameters
' to bind before running GetReserveSql. The SQL text and the parameter list are both fixed from
' the field values at call time, so set every property before the builders run, and keep each
' filter's append test and bind test in step.
Imports Microsoft.VisualBasic
Imports MyDBTools.DBBaseTool.ParameterCollection
Imports MyDBTools.DBBaseTool.DataTableCollection

Public Class CarryOverFun

  Dim intCodeVer As Integer
  ''' <summary>
  ''' Plan and outlay codes are matched with Like; GetReserveDT appends % so they act as prefixes.
  ''' </summary>
  Dim strPlanCode As String
  Dim strOulCode As String
  Dim strPlanCodePN As String
  Dim strOulCodePN As String

  Dim strWorkDepCode As String
  Dim strBgtDepCode As String
  Dim strAcmWordNum As String
  Dim strAcmBgtKind As String
  Dim bolHasOffSetStage As eumHasOffSetStage

#Region " 設定參數 "
  ''' <summary>
  ''' Each setter only stores its value; nothing is checked or run until a builder or GetReserveDT
  ''' reads the field, so a later setter call changes the next query built.
  ''' </summary>
  Public WriteOnly Property WorkDepCode() As String
    Set(ByVal Value As String)
      strWorkDepCode = Value
    End Set
  End Property

  Public WriteOnly Property BgtDepCode() As String
    Set(ByVal Value As String)
      strBgtDepCode = Value
    End Set
  End Property

  Public WriteOnly Property PlanCode() As String
    Set(ByVal Value As String)
      strPlanCode = Value
    End Set
  End Property

  Public WriteOnly Property OulCode() As String
    Set(ByVal Value As String)
      strOulCode = Value
    End Set
  End Property

  Public WriteOnly Property CodeVer() As Integer
    Set(ByVal Value As Integer)
      intCodeVer = Value
    End Set
  End Property

  Public WriteOnly Property AcmBgtKind() As String
    Set(ByVal Value As String)
      strAcmBgtKind = Value
    End Set
  End Property

  Public WriteOnly Property AcmWordNum() As String
    Set(ByVal Value As String)
      strAcmWordNum = Value
    End Set
  End Property

  Public WriteOnly Property HasOffSetStage() As eumHasOffSetStage
    Set(ByVal Value As eumHasOffSetStage)
      bolHasOffSetStage = Value
    End Set
  End Property

#End Region

#Region " 產生SQL語法 "

  Public Function GetReserveSql() As String
    Dim SBSql As New System.Text.StringBuilder
    With SBSql
      .Append(" Select DS.* " & vbCrLf)
      .Append(" From ( " & vbCrLf)
      .Append(GetBaseSql())
      .Append("      ) DS " & vbCrLf)
    End With
    Return SBSql.ToString
  End Function
  ''' <summary>
  ''' Yields one row per base visa line of the year, repeated for each level-1 and level-2 detail
  ''' row that hangs under it, since the left joins repeat the base line for each match. Each key
  ''' and amount column takes the deepest level present.
  ''' </summary>
  Public Function GetBaseSql() As String
    ' 組 SQL 碼
    Dim SBSql As New System.Text.StringBuilder
    With SBSql
      .Append(" Select " & vbCrLf)
      ' Nested IsNull picks the level-2 value, then level 1, then the base row; the key and amount
      ' columns below follow the same order.
      .Append("       IsNull(IsNull(M2.acmYear, M1.acmYear), M.acmYear) AS AcmYear " & vbCrLf)
      .Append("       , IsNull(IsNull(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf)
      ' acmNoPrv here repeats the resolved acmNo, while GetUnOffSetDataSql fills it from
      ' PV.acmNoPrv.
      .Append("       , IsNull(IsNull(M2.acmNo, M1.acmNo), M.acmNo) AS acmNoPrv " & vbCrLf)
      ' Detail-level numbers fall back to 0 rather than NULL when the level is missing, and the
      ' payment subqueries below compare against the same 0 values.
      .Append("       , IsNull(IsNull(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf)
      .Append("       , IsNull(M2.acmNo2, 0) AS acmNo2  " & vbCrLf)
      .Append("       , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf)
      .Append("       , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1  " & vbCrLf)
      .Append("       , IsNull(V2.acvNo2,0) As acvNo2 " & vbCrLf)
      ' Top word number, else source word number, else the row's own word number; the acmWordNum
      ' filter mirrors this chain.
      .Append("       , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf)
      ' M1's budget unit, else M1's work unit; with no level-1 row, the base row's budget unit,
      ' else its work unit.
      .Append("       , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As AcmBgtUnitNo " & vbCrLf)
      ' Mark date, work user and, further down, outlay year, outlay code and plan code come from
      ' level 1 or the base only; level 2 is never consulted for them.
      .Append("       , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf)
      .Append("       , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf)
      .Append("       , IsNull(IsNull(V2.acvBgtSourceCode,  V1.acvBgtSourceCode), V.acvBgtSourceCode) As acvBgtSourceCode" & vbCrLf)
      .Append("       , IsNull(IsNull(V2.acvBizCode,  V1.acvBizCode), V.acvBizCode) As acvBizCode " & vbCrLf)
      .Append("       , IsNull(IsNull(V2.acvAccKind,  V1.acvAccKind), V.acvAccKind) As acvAccKind " & vbCrLf)
      .Append("       , IsNull(V1.acvOutlayYear, V.acvOutlayYear) As acvOutlayYear " & vbCrLf)
      .Append("       , IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode " & vbCrLf)
      .Append("       , IsNull(V1.acvPlanCode, V.acvPlanCode) As acvPlanCode  " & vbCrLf)
      ' Example: no level-2 row, V1.acvMoney 500 and V.acvMoney 800 give 500; with neither detail
      ' row the result is 800.
      .Append("       , IsNull(IsNull(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf)
      ' First non-null of the V2, M2, V1, M1, V, M memos: at each level the visa memo wins over
      ' its master memo, and any deeper level wins over a shallower one.
      .Append("       , IsNull(IsNull(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf)
      ' Budget year and budget acmNo always come from the base master row.
      .Append("       , M.acmBgtYear, M.acmBgtAcmNo  " & vbCrLf)
      ' A resolved acvBgtKindSet of '2' becomes the reserve label and '1' the payable label;
      ' anything else, including NULL, becomes an empty string.
      .Append("       , (Case When IsNull(IsNull(V2.acvBgtKindSet, V1.acvBgtKindSet), V.acvBgtKindSet) ='2'" & vbCrLf)
      .Append("                   Then '歲出保留數'  " & vbCrLf)
      .Append("               When IsNull(IsNull(V2.acvBgtKindSet, V1.acvBgtKindSet), V.acvBgtKindSet) ='1'" & vbCrLf)
      .Append("                   Then '歲出應付款' " & vbCrLf)
      .Append("               Else ''  " & vbCrLf)
      .Append("           End ) As acvBgtKindSet " & vbCrLf)
      .Append("       , D.dptName As WorkDepName  " & vbCrLf)
      ' Counts actMain rows in the next year that carry the base row's own acmWordNum, not the
      ' resolved chain; e.g. acmYear 112 looks in 113. A nonzero count means such a record exists.
      .Append("       , (Select Count(*) FROM actMain MD Where MD.acmYear = M.acmYear + 1 And MD.acmWordNum=M.acmWordNum) AS DoneFlag " & vbCrLf)
      ' Number of actPay headers filed under the base master row's year and acmNo, across all
      ' detail levels.
      .Append("       , (Select Count(*) From actPay P Where P.acmYear=M.acmYear And P.acmNo=M.acmNo) As PayCnt " & vbCrLf)
      ' Sums acvMoney of actPayVisa rows that match all seven resolved key parts and whose
      ' acvPrePayFlag is '0' or NULL. The outer IsNull makes the total 0 instead of NULL when
      ' nothing matches. A base-only line therefore picks up payments stored with 0 in acmNo1,
      ' acmNo2, acvNo1 and acvNo2.
      .Append("       , (Select IsNull(Sum(IsNull(PVD.acvMoney,0)) ,0)  " & vbCrLf)
      .Append("               FROM actPayVisa PVD  " & vbCrLf)
      .Append("               WHERE PVD.acmyear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf)
      .Append("                   AND PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf)
      .Append("                   AND PVD.acmNo1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf)
      .Append("                   AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)   " & vbCrLf)
      .Append("                   AND PVD.acvNo =  IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf)
      .Append("                   AND PVD.acvNo1 =  IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf)
      .Append("                   AND PVD.acvNo2 =  IsNull(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf)
      .Append("           ) AS TotalTruePaid  " & vbCrLf)
      ' Same key, but only rows flagged '1'; NULL flags count as '0' and so land in TotalTruePaid,
      ' never here.
      .Append("       ,(Select IsNull(SUM(IsNull(PVD.acvMoney,0)),0) " & vbCrLf)
      .Append("               FROM actpayVisa PVD   " & vbCrLf)
      .Append("               WHERE PVD.acmyear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf)
      .Append("                   AND PVD.acmno = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)   " & vbCrLf)
      .Append("                   AND PVD.acmno1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)   " & vbCrLf)
      .Append("                   AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)    " & vbCrLf)
      .Append("                   AND PVD.acvNo =  IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)    " & vbCrLf)
      .Append("                   AND PVD.acvNo1 =  IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf)
      .Append("                   AND PVD.acvNo2 =  IsNull(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1'   " & vbCrLf)
      .Append("        ) AS TotalTempPaid   " & vbCrLf)
      ' Adjustment money over the same rows as TotalTruePaid, also 0 when nothing matches.
      .Append("       , (SELECT IsNull(SUM(IsNull(PVD.acvAdjustMoney,0) ) ,0)  " & vbCrLf)
      .Append("               FROM  actPayVisa PVD   " & vbCrLf)
      .Append("               WHERE PVD.acmyear = IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf)
      .Append("                   AND PVD.acmno = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf)
      .Append("                   AND PVD.acmno1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf)
      .Append("                   AND PVD.acmno2 = IsNull(V2.acmNo2, 0)   " & vbCrLf)
      .Append("                   AND PVD.acvNo =  IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf)
      .Append("                   AND PVD.acvNo1 =  IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf)
      .Append("                   AND PVD.acvNo2 =  IsNull(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf)
      .Append("           ) AS TotalPayAdj  " & vbCrLf)
      ' Sums the adjustment money of pay-visa rows whose actPay header has acpPayKind '2' and
      ' whose acvMoney is nonzero. The header is matched through acmNoPrv when set, else acmNo.
      ' With no outer IsNull, the column is NULL rather than 0 when no row matches.
      .Append("       , (Select Sum(PVD.acvAdjustMoney) From actPay PD  " & vbCrLf)
      .Append("               Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf)
      .Append("                   And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf)
      .Append("               Where PVD.acmYear =  IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf)
      .Append("                   AND PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf)
      .Append("                   AND PVD.acmNo1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf)
      .Append("                   AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf)
      .Append("                   AND PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf)
      .Append("                   AND PVD.acvNo1 = IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf)
      .Append("                   AND PVD.acvNo2 = IsNull(V2.acvNo2, 0)  " & vbCrLf)
      .Append("                   And PD.acpPayKind = '2'  And IsNull(PVD.acvMoney,0) <> 0  " & vbCrLf)
      .Append("        ) As 歲出保留數  " & vbCrLf)
      ' Companion to the previous column: the same kind-2 rows whose acvMoney is 0 or NULL, so
      ' each such row counts in exactly one of the two. It is also NULL when nothing matches.
      .Append("       , (Select Sum(PVD.acvAdjustMoney) From actPay PD  " & vbCrLf)
      .Append("        Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf)
      .Append("       And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf)
      .Append("        Where PVD.acmYear =  IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf)
      .Append("        AND PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf)
      .Append("        AND PVD.acmNo1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf)
      .Append("        AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf)
      .Append("        AND PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf)
      .Append("        AND PVD.acvNo1 = IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf)
      .Append("        AND PVD.acvNo2 = IsNull(V2.acvNo2, 0)  " & vbCrLf)
      .Append("        And PD.acpPayKind = '2' And IsNull(PVD.acvMoney,0) =0 " & vbCrLf)
      .Append("        ) as 保留作業調整數  " & vbCrLf)
      ' acpPayNo of one kind-2 payment on this key, with no ordering applied; NULL when the line
      ' has none.
      .Append("        , (Select Top 1 PVD.acpPayNo From actPay PD  " & vbCrLf)
      .Append("         Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf)
      .Append("         And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo  " & vbCrLf)
      .Append("         Where PVD.acmYear =  IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf)
      .Append("         AND PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf)
      .Append("         AND PVD.acmNo1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf)
      .Append("         AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf)
      .Append("         AND PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf)
      .Append("         AND PVD.acvNo1 = IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf)
      .Append("         AND PVD.acvNo2 = IsNull(V2.acvNo2, 0)  " & vbCrLf)
      .Append("         And PD.acpPayKind = '2'  " & vbCrLf)
      .Append("         ) as ResPayNo  " & vbCrLf)

      ' The base master and its visa lines are inner-joined and fixed to the year in the ON
      ' clause, so only lines with a master row of that year start the result.
      .Append(" From (actMain M Join actVisa V On M.acmYear=@parAcmYear And M.acmYear=V.acmYear And M.acmNo=V.acmNo ) " & vbCrLf)
      ' Level-1 visas reach their master through acmNoPrv when set, else acmNo, but attach to the
      ' base line by plain acmNo and acvNo. A base line with no level-1 row keeps one row with
      ' NULL M1 and V1 columns.
      .Append("   Left Join (actMain1 M1 Join actVisa1 V1 On M1.acmYear=@parAcmYear And M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv, V1.acmNo) And M1.acmNo1=V1.acmNo1 ) " & vbCrLf)
      .Append("       On V1.acmYear=V.acmYear AND V1.acmNo = V.acmNo And V1.acvNo=V.acvNo " & vbCrLf)
      ' Level-2 rows attach to level 1 when present, else to the base line. Their acmNo1 and
      ' acvNo1 are then compared with 0, so a level-2 row stored with zero level-1 parts hangs
      ' straight off the base line.
      .Append("   Left Join (actMain2 M2 Join actVisa2 V2 On M2.acmYear=@parAcmYear And M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv, V2.acmNo) And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) " & vbCrLf)
      .Append("       On V2.acmYear = IsNull(V1.acmYear, V.acmYear)   " & vbCrLf)
      .Append("           And V2.acmNo = IsNull(V1.acmNo, V.acmNo) And V2.acvNo=IsNull(V1.acvNo, V.acvNo) " & vbCrLf)
      .Append("           And V2.acmNo1 = IsNull(V1.acmNo1, 0) AND V2.acvNo1 = IsNull(V1.acvNo1, 0) " & vbCrLf)
      ' The department name follows the level-1 work unit, else the base one; a code with no
      ' codDepartName row leaves WorkDepName NULL.
      .Append("   LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode " & vbCrLf)
      .Append("   Where 1=1 " & vbCrLf)
      .Append("       And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)=@parAcmYear " & vbCrLf)
      ' The level-1 final kind wins over the base one; NULL counts as '0' and passes.
      .Append("       And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0'  " & vbCrLf)
      ' Only approved rows pass: NULL becomes '' and is dropped, along with every value except
      ' '1'.
      .Append("       And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1'  " & vbCrLf)
      ' For a String, VB treats Nothing as "", so this test and the <> Nothing tests below and in
      ' GetReserveDT agree: an unset or empty filter adds neither its condition nor its parameter.
      If strPlanCode <> "" Then
        ' Plan code is resolved V2, V1, V, with NULL read as ''. Like with the %-suffixed
        ' parameter makes it a prefix match, e.g. "05" matches "0512" but not "1050".
        .Append("       And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like @parPlanCode " & vbCrLf)
      End If
      If strWorkDepCode <> Nothing Then
        ' Work unit comes from level 1, else the base; a row with no unit at either level is
        ' compared as 0.
        .Append("       And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= @parWorkDepCode  " & vbCrLf)
      End If
      If strBgtDepCode <> Nothing Then
        ' Budget unit order for this filter: level-1 budget unit, then base budget unit, then base
        ' work unit, then 0.
        .Append("        And IsNull(IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) ,0)= @parBgtDepCode  " & vbCrLf)
      End If
      If strOulCode <> "" Then
        ' Outlay code is resolved V2, V1, V and prefix-matched like the plan code.
        .Append("        And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like @parOulCode" & vbCrLf)
      End If
      If strAcmWordNum <> Nothing Then
        ' Mirrors the word-number chain of the acmWordNum column and must equal the parameter
        ' exactly.
        .Append("        And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= @parAcmWordNum " & vbCrLf)
      End If
      If strAcmBgtKind <> Nothing Then
        ' Budget kind of the base master only; NULL is read as ''.
        .Append("        And IsNull(M.acmBgtKind,'')=@parAcmBgtKind " & vbCrLf)
      End If

    End With

    GetBaseSql = SBSql.ToString
  End Function
  Public Function GetUnOffSetDataSql() As String
    ' 組 SQL 碼
    Dim SBSql As New System.Text.StringBuilder
    With SBSql
      .Append(" Select " & vbCrLf)
      .Append("       PV.acmYear AS AcmYear " & vbCrLf)
      .Append("       , PV.acmNo AS acmNo " & vbCrLf)
      ' Unlike GetBaseSql, the key and code columns come straight from the prepaid row PV, with
      ' acmNoPrv kept as stored.
      .Append("       , PV.acmNoPrv AS acmNoPrv " & vbCrLf)
      .Append("       , PV.acmNo1 AS acmNo1 " & vbCrLf)
      .Append("       , PV.acmNo2 AS acmNo2  " & vbCrLf)
      .Append("       , PV.acvNo as acvNo " & vbCrLf)
      .Append("       , PV.acvNo1 as acvNo1  " & vbCrLf)
      .Append("       , PV.acvNo2 As acvNo2 " & vbCrLf)
      .Append("       , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf)
      .Append("       , IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) As AcmBgtUnitNo " & vbCrLf)
      .Append("       , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate  " & vbCrLf)
      .Append("       , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf)
      .Append("       , PV.acvBgtSourceCode As acvBgtSourceCode" & vbCrLf)
      .Append("       , PV.acvBizCode As acvBizCode " & vbCrLf)
      .Append("       , PV.acvAccKind As acvAccKind " & vbCrLf)
      .Append("       , PV.acvOutlayYear As acvOutlayYear " & vbCrLf)
      .Append("       , PV.acvOutlayCode As acvOutlayCode " & vbCrLf)
      .Append("       , PV.acvPlanCode As acvPlanCode  " & vbCrLf)
      .Append("       , PV.acvMoney AS acvMoney " & vbCrLf)
      .Append("       , IsNull(IsNull(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf)
      .Append("       , M.acmBgtYear, M.acmBgtAcmNo  " & vbCrLf)
      ' Same labels as the base query, read from PV.acvBgtKindSet alone.
      .Append("       , (Case When IsNull(PV.acvBgtKindSet,'') ='2'" & vbCrLf)
      .Append("                   Then '歲出保留數'  " & vbCrLf)
      .Append("               When IsNull(PV.acvBgtKindSet,'') ='1'" & vbCrLf)
      .Append("                   Then '歲出應付款' " & vbCrLf)
      .Append("               Else ''  " & vbCrLf)
      .Append("           End ) As acvBgtKindSet " & vbCrLf)
      .Append("       , D.dptName As WorkDepName  " & vbCrLf)
      .Append("       , (Select Count(*) FROM actMain MD Where MD.acmYear = M.acmYear + 1 And MD.acmWordNum=M.acmWordNum) AS DoneFlag " & vbCrLf)
      .Append("       , (Select Count(*) From actPay P Where P.acmYear=M.acmYear And P.acmNo=M.acmNo) As PayCnt " & vbCrLf)
      ' Sums non-prepaid actPayVisa1 money that matches this PV row's full key, including pay
      ' year, pay number and acvSubNo, so the total is per prepaid row rather than per budget
      ' line.
      .Append("       , (Select IsNull(Sum(IsNull(PV1D.acvMoney,0)) ,0)  " & vbCrLf)
      .Append("               FROM actPayVisa1 PV1D  " & vbCrLf)
      .Append("               WHERE PV1D.acmYear = PV.acmYear " & vbCrLf)
      .Append("                   AND PV1D.acmNo = PV.acmNo  " & vbCrLf)
      .Append("                   AND PV1D.acmNo1 = PV.acmNo1  " & vbCrLf)
      .Append("                   AND PV1D.acmNo2 = PV.acmNo2   " & vbCrLf)
      .Append("                   AND PV1D.acvNo = PV.acvNo   " & vbCrLf)
      .Append("                   AND PV1D.acvNo1 = PV.acvNo1  " & vbCrLf)
      .Append("                   AND PV1D.acvNo2 = PV.acvNo2 " & vbCrLf)
      .Append("                   AND PV1D.acpPayYear = PV.acpPayYear And PV1D.acpPayNo=PV.acpPayNo And PV1D.acvSubNo=PV.acvSubNo " & vbCrLf)
      .Append("                   And IsNull(PV1D.acvPrePayFlag,'0')='0'  " & vbCrLf)
      .Append("           ) AS TotalTruePaid  " & vbCrLf)
      ' The offset and temporary totals are fixed at 0 here; TotalOffSetPaid has no counterpart in
      ' GetBaseSql.
      .Append("       , 0 AS TotalOffSetPaid " & vbCrLf)
      .Append("        , 0  AS TotalTempPaid   " & vbCrLf)
      .Append("       , (SELECT IsNull(SUM(IsNull(PV1D.acvAdjustMoney,0) ) ,0)  " & vbCrLf)
      .Append("               FROM  actPayVisa1 PV1D   " & vbCrLf)
      .Append("               WHERE PV1D.acmYear = PV.acmYear " & vbCrLf)
      .Append("                   AND PV1D.acmNo = PV.acmNo  " & vbCrLf)
      .Append("                   AND PV1D.acmNo1 = PV.acmNo1  " & vbCrLf)
      .Append("                   AND PV1D.acmNo2 = PV.acmNo2   " & vbCrLf)
      .Append("                   AND PV1D.acvNo = PV.acvNo   " & vbCrLf)
      .Append("                   AND PV1D.acvNo1 = PV.acvNo1  " & vbCrLf)
      .Append("                   AND PV1D.acvNo2 = PV.acvNo2 " & vbCrLf)
      .Append("                   AND PV1D.acpPayYear = PV.acpPayYear And PV1D.acpPayNo=PV.acpPayNo And PV1D.acvSubNo=PV.acvSubNo " & vbCrLf)
      .Append("                   And IsNull(PV1D.acvPrePayFlag,'0')='0'  " & vbCrLf)
      .Append("           ) AS TotalPayAdj  " & vbCrLf)

      ' Still read from actPay and actPayVisa by the V2, V1, V key chain, as in the base query.
      ' When none of those visa rows matched, the key parts are NULL, nothing compares equal, and
      ' the column is NULL.
      .Append("       , (Select Sum(PVD.acvAdjustMoney) From actPay P1D  " & vbCrLf)
      .Append("               Join actPayVisa PVD On P1D.acmYear=PVD.acmYear And P1D.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf)
      .Append("                   And P1D.acpPayYear=PVD.acpPayYear And P1D.acpPayNo=PVD.acpPayNo  " & vbCrLf)
      .Append("               Where PVD.acmYear =  IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf)
      .Append("                   AND PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf)
      .Append("                   AND PVD.acmNo1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf)
      .Append("                   AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf)
      .Append("                   AND PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf)
      .Append("                   AND PVD.acvNo1 = IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf)
      .Append("                   AND PVD.acvNo2 = IsNull(V2.acvNo2, 0)  " & vbCrLf)
      .Append("                   And P1D.acpPayKind = '2'  And IsNull(PVD.acvMoney,0) <> 0  " & vbCrLf)
      .Append("        ) As 歲出保留數  " & vbCrLf)
      .Append("       , (Select Sum(PVD.acvAdjustMoney) From actPay P1D  " & vbCrLf)
      .Append("        Join actPayVisa PVD On P1D.acmYear=PVD.acmYear And P1D.acmNo= IsNull(PVD.acmNoPrv, PVD.acmNo)  " & vbCrLf)
      .Append("       And P1D.acpPayYear=PVD.acpPayYear And P1D.acpPayNo=PVD.acpPayNo  " & vbCrLf)
      .Append("        Where PVD.acmYear =  IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf)
      .Append("        AND PVD.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf)
      .Append("        AND PVD.acmNo1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf)
      .Append("        AND PVD.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf)
      .Append("        AND PVD.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf)
      .Append("        AND PVD.acvNo1 = IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf)
      .Append("        AND PVD.acvNo2 = IsNull(V2.acvNo2, 0)  " & vbCrLf)
      .Append("        And P1D.acpPayKind = '2' And IsNull(PVD.acvMoney,0) =0 " & vbCrLf)
      .Append("        ) as 保留作業調整數  " & vbCrLf)
      ' ResPayNo reads actPay1 and actPayVisa1 here, not the tables the base query uses.
      .Append("        , (Select Top 1 PV1D.acpPayNo From actPay1 P1D  " & vbCrLf)
      .Append("                       Join actPayVisa1 PV1D On P1D.acmYear=PV1D.acmYear And P1D.acmNo= IsNull(PV1D.acmNoPrv, PV1D.acmNo)  " & vbCrLf)
      .Append("         And P1D.acpPayYear=PV1D.acpPayYear And P1D.acpPayNo=PV1D.acpPayNo  " & vbCrLf)
      .Append("         Where PV1D.acmYear =  IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear)   " & vbCrLf)
      .Append("         AND PV1D.acmNo = IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf)
      .Append("         AND PV1D.acmNo1 = IsNull(IsNull(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf)
      .Append("         AND PV1D.acmNo2 = IsNull(V2.acmNo2, 0)  " & vbCrLf)
      .Append("         AND PV1D.acvNo = IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)  " & vbCrLf)
      .Append("         AND PV1D.acvNo1 = IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf)
      .Append("         AND PV1D.acvNo2 = IsNull(V2.acvNo2, 0)  " & vbCrLf)
      .Append("         And P1D.acpPayKind = '2'  " & vbCrLf)
      .Append("         ) as ResPayNo  " & vbCrLf)

      ' The driving rows are the year's actPay headers joined to their pay-visa rows flagged '1',
      ' with a NULL flag excluded. The header is matched through acmNoPrv when set, else acmNo,
      ' plus pay year and pay number.
      .Append(" From (actPay P Join actPayVisa PV On P.acmYear=@parAcmYear And IsNull(PV.acvPrePayFlag,'')='1' And P.acmYear=P.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo ) " & vbCrLf)
      .Append("       Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo" & vbCrLf)
      ' Level masters and the base visa are found through acmNoPrv when set. V1 and V2 chain off
      ' M1 and M2, so they stay NULL whenever that level's master is missing.
      .Append("       Left Join actMain1 M1 On M1.acmYear=PV.acmYear And M1.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M1.acmNo1=PV.acmNo1 " & vbCrLf)
      .Append("       Left Join actMain2 M2 On M2.acmYear=PV.acmYear And M2.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And M2.acmNo1=PV.acmNo1 And M2.acmNo2=PV.acmNo2 " & vbCrLf)
      .Append("       Left Join actVisa V On V.acmYear=PV.acmYear And V.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And V.acvNo=PV.acvNo " & vbCrLf)
      .Append("       Left Join actVisa1 V1 On V1.acmYear=M1.acmYear And V1.acmNo=M1.acmNo And V1.acmNo1=M1.acmNo1 And V1.acvNo=PV.acvNo And V1.acvNo1=PV.acvNo1 " & vbCrLf)
      .Append("       Left Join actVisa2 V2 On V2.acmYear=M2.acmYear And V2.acmNo=M2.acmNo And V2.acmNo1=M2.acmNo1 And V2.acmNo2=M2.acmNo2 And V2.acvNo=PV.acvNo And V2.acvNo1=PV.acvNo1 And V2.acvNo2=PV.acvNo2 " & vbCrLf)
      .Append("       LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode " & vbCrLf)
      .Append("   Where 1=1 " & vbCrLf)
      .Append("       And P.acmYear=@parAcmYear " & vbCrLf)
      ' The payment header must be approved, with NULL counting as not approved; no final-kind
      ' test applies here.
      .Append("       And IsNull(P.acpPassFlag,'0')='1'  " & vbCrLf)
      ' Plan and outlay filters read PV's own codes, still prefix-matched through the %-suffixed
      ' parameters.
      If strPlanCode <> "" Then
        .Append("       And IsNull(PV.acvPlanCode,'') Like @parPlanCode " & vbCrLf)
      End If
      If strWorkDepCode <> Nothing Then
        .Append("       And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= @parWorkDepCode  " & vbCrLf)
      End If
      If strBgtDepCode <> Nothing Then
        .Append("        And IsNull(IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo,  M.acmWorkUnitNo)) ,0)= @parBgtDepCode  " & vbCrLf)
      End If
      If strOulCode <> "" Then
        .Append("        And IsNull(PV.acvOutlayCode,'') Like @parOulCode" & vbCrLf)
      End If
      If strAcmWordNum <> Nothing Then
        .Append("        And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= @parAcmWordNum " & vbCrLf)
      End If
      If strAcmBgtKind <> Nothing Then
        .Append("        And IsNull(M.acmBgtKind,'')=@parAcmBgtKind " & vbCrLf)
      End If

    End With

    GetUnOffSetDataSql = SBSql.ToString
  End Function
#End Region

#Region "載入資料"
  ''' <summary>
  ''' Binds a parameter for each filter field that is set and runs GetReserveSql through GetDBTable,
  ''' returning its table. Each optional parameter's test mirrors the test that appends its
  ''' condition in GetBaseSql.
  ''' </summary>
  Public Function GetReserveDT() As DataTable
    Dim Param As New MyDBTools.DBBaseTool.ParameterCollection
    '****** Param區
    If strPlanCode <> Nothing Then
      Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parPlanCode", strPlanCode & "%", SqlDbType.VarChar))
    End If
    If strOulCode <> Nothing Then
      Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parOulCode", strOulCode & "%", SqlDbType.VarChar))
    End If
    If strPlanCodePN <> Nothing Then
      Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parPlanCodePN", strPlanCodePN & "%", SqlDbType.VarChar))
    End If
    If strOulCodePN <> Nothing Then
      Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parOulCodePN", strOulCodePN & "%", SqlDbType.VarChar))
    End If
    ' CodeVer is the year the SQL reads as @parAcmYear. A CodeVer of 0 or less leaves the
    ' parameter out. A bound value has to fit SmallInt, which tops out at 32767.
    If intCodeVer > 0 Then
      Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmYear", intCodeVer, SqlDbType.SmallInt))
    End If
    ' Unit, budget kind and word number are bound as given, with no wildcard, for the equality
    ' tests.
    If strBgtDepCode <> Nothing Then
      Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parBgtDepCode", strBgtDepCode, SqlDbType.VarChar))
    End If
    If strWorkDepCode <> Nothing Then
      Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parWorkDepCode", strWorkDepCode, SqlDbType.VarChar))
    End If
    If strAcmBgtKind <> Nothing Then
      Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmBgtKind", strAcmBgtKind, SqlDbType.VarChar))
    End If
    If strAcmWordNum <> Nothing Then
      Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmWordNum", strAcmWordNum, SqlDbType.VarChar))
    End If
    ' 組 SQL 碼
    Return MyDBTools.DBSQLTool.GetDBTable(GetReserveSql(), Param)
  End Function
#End Region

#Region "內部ClassType"
  ''' <summary>
  ''' Members start at 1, so a field of this type that was never assigned holds 0 and matches
  ''' neither member.
  ''' </summary>
  Public Enum eumHasOffSetStage
    No = 1
    Yes = 2
  End Enum
#End Region
End Class
