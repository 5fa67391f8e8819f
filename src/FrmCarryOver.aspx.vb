' Lists approved spending documents of a chosen year that still have money left, lets the user
' carry selected ones into the next year with a reason, and lists or deletes what has already been
' carried. BtnList_Click, BtnCarryNext_Click and BtnDelete_Click all end by calling LoadDataSet
' and LoadDataSetNextYear. Both pass the filter controls to GetReserveDT, which trims
' "version:code" values to the code and runs the SQL built by GetReserveSql. The results are bound
' to DataGrid1 and DataGrid2. After each successful BudgetDT call, the carry and delete handlers
' update the matching actExtraDtl reason rows. Page_PreRender then hides or disables checkboxes
' against whatever rows were bound last.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.LSBAct.DAT.BudgetDT
Imports DB.LSBAct.DAT
Imports InformationSecurityDefense.Defense_XSS
Imports ToolsFun


Public Class FrmCarryOver
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Copied from Session on every request in Page_Load, because a new page instance is created
    ''' for each request. A missing session value turns into 0 for the integers and Nothing for the
    ''' strings.
    ''' </summary>
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo As String
    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Runs before any session value is read, so the copies below are only taken once
        ' CheckSession has let the request through.
        BasicData.CheckSession(Me, Session("default_UserName"), UserRoleType_1)

        intDefYear = CInt(Session("Default_Year"))
        intDefMonth = CInt(Session("Default_Month"))
        strDefDepNo = CStr(Session("Default_UnitNo"))
        strDefUserNo = CStr(Session("Default_UserNo"))
        strDefUserName = CStr(Session("Default_UserName"))
        strDefDepName = CStr(Session("Default_UnitName"))
        strDefRankNo = CStr(Session("Default_RankNo"))
        strDefTeamNo = CStr(Session("Default_TeamNo"))
        strLoginDepName = CStr(Session("Login_UnitName"))
        strLoginUserName = CStr(Session("Login_UserName"))
        strLoginDepNo = CStr(Session("Login_UnitNo"))
        strLoginUserNo = CStr(Session("Login_UserNo"))

        ' The dropdowns are filled only on the first request and keep their items through view
        ' state on postbacks, so refilling them here would reset the user's choices.
        If Not Me.IsPostBack Then
            Me.TBYear.Text = CStr(intDefYear)

            Dim strPlanDate As String
            ' Builds the date used to pick plans by adding 1911 to the session year. For example,
            ' year 112 on a day in March gives "2023/03/dd".
            strPlanDate = CStr(intDefYear + 1911) & "/" & Strings.Format(Today.Date, "MM/dd")

            WebDDListFun.SetItems(DDLPlan, BaseCodeDT.GetDepPlanDT(, , , , strPlanDate), "......")

            '承辦單位
            WebDDListFun.SetItems(DDLWorkDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(), "......")
            ' The outlay dropdown comes last. Its values have the form "version:code", which
            ' GetReserveDT later trims to the bare code.
            Call Me.LoadOulData()
        End If

    End Sub

    ''' <summary>
    ''' Sends a column list to GetDepPlanOutlayDT instead of a table. LTRIM(STR(...)) removes the
    ''' padding STR adds, so version 3 and outlay code A1 give the value "3:A1" and the text "A1   "
    ''' followed by the outlay name. DISTINCT removes repeated version/code pairs.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        WebDDListFun.SetItems(DDLOul, BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", 0, Nothing, Nothing, Nothing, Nothing, Nothing, ":", True, Nothing, Nothing, Nothing), "......", Nothing, False, False)
    End Sub

    ''' <summary>
    ''' Fills the CBLOutlay checkbox list with the plan codes of the given year. BtnList_Click
    ''' passes the entered year plus one, and the items ticked here are what BtnCarryNext_Click
    ''' sends to ActNoToNextYearRest.
    ''' </summary>
    Private Sub LoadDDLData(ByVal parOulYear As Integer)
        Dim LvTable As DataTable

        LvTable = DB.DbSum.DAT.codPlanOutlayDT.GetPlanCodeDT(, , parOulYear)
        With CBLOutlay
            .DataTextField = "Name"
            .DataValueField = "Code"
            .DataSource = LvTable
            .DataBind()
        End With

    End Sub

    ''' <summary>
    ''' Loads the current-year documents that are still open into DataGrid1. It also shows two
    ''' totals (visa amount and unpaid amount) for the rows not yet carried.
    ''' </summary>
    Private Sub LoadDataSet()

        Dim LvTable As DataTable
        Dim LvPlanVer As String
        Dim LvPlanCode As String
        ' The plan value has the form "version:code", for example "2:P01", which gives version 2
        ' and code "P01". With no plan chosen both variables stay Nothing, and CInt turns the
        ' version into 0.
        If DDLPlan.SelectedValue <> "" Then
            LvPlanVer = (XSSHtmlEncode(DDLPlan.SelectedValue)).Split(":")(0)
            LvPlanCode = (XSSHtmlEncode(DDLPlan.SelectedValue)).Split(":")(1)
        End If

        ' Here the plan code has no colon, so GetReserveDT passes it through unchanged. The outlay
        ' value still carries its "version:" prefix, and GetReserveDT removes it.
        LvTable = GetReserveDT(CInt(Me.TBYear.Text), , CInt(LvPlanVer), LvPlanCode, XSSHtmlEncode(DDLWorkDep.SelectedValue), , XSSHtmlEncode(DDLOul.SelectedValue), XSSHtmlEncode(TBacmWordNum.Text))

        Me.DataGrid1.DataSource = LvTable
        Me.DataGrid1.DataBind()

        Dim LvVisaSum As Double = 0
        Dim LvVisaLeftSum As Double = 0
        Dim intIndex As Integer

        ' DoneFlag counts next-year documents with the same acmWordNum. Only rows with a count of
        ' 0 are added, so documents already carried drop out of both totals.
        For intIndex = 0 To LvTable.Rows.Count - 1
            If LvTable.Rows(intIndex).Item("DoneFlag") = 0 Then
                LvVisaSum += LvTable.Rows(intIndex).Item("acvMoney")
                LvVisaLeftSum += LvTable.Rows(intIndex).Item("TotalMoneyUnPaid")
            End If
        Next

        ' The "#,##0" format rounds to whole units and groups thousands. For example, 1234567.4 is
        ' shown as "1,234,567".
        Me.LBVisaTotal.Text = Strings.Format(LvVisaSum, "#,##0")
        Me.LBVisaLeftTotal.Text = Strings.Format(LvVisaLeftSum, "#,##0")

    End Sub

    ''' <summary>
    ''' Loads the documents of the following year that came from carrying into DataGrid2. Passing
    ''' "1" as the kind limits rows to acmBgtKind '1' and links each reason through acmBgtYear and
    ''' acmBgtAcmNo.
    ''' </summary>
    Private Sub LoadDataSetNextYear()

        Dim LvTable As DataTable
        Dim LvPlanVer As String
        Dim LvPlanCode As String
        If XSSHtmlEncode(DDLPlan.SelectedValue) <> "" Then
            LvPlanVer = (XSSHtmlEncode(DDLPlan.SelectedValue)).Split(":")(0)
            LvPlanCode = (XSSHtmlEncode(DDLPlan.SelectedValue)).Split(":")(1)
        End If
        ' The year text is added to 1 as a number, so "112" asks for year 113. Apart from that,
        ' the same plan, department, outlay and word-number filters as in LoadDataSet apply.
        LvTable = GetReserveDT(CInt(XSSHtmlEncode(Me.TBYear.Text) + 1), "1", CInt(LvPlanVer), LvPlanCode, XSSHtmlEncode(DDLWorkDep.SelectedValue), , XSSHtmlEncode(DDLOul.SelectedValue), XSSHtmlEncode(TBacmWordNum.Text))

        Me.DataGrid2.DataSource = LvTable
        Me.DataGrid2.DataBind()

        Dim LvVisaSum As Double = 0
        Dim LvVisaLeftSum As Double = 0
        Dim intIndex As Integer

        ' Unlike LoadDataSet, no DoneFlag check is made here; every next-year row counts toward
        ' the carried total.
        For intIndex = 0 To LvTable.Rows.Count - 1
            LvVisaSum += LvTable.Rows(intIndex).Item("acvMoney")
            LvVisaLeftSum += LvTable.Rows(intIndex).Item("TotalMoneyUnPaid")
        Next

        Me.LBCarryTotal.Text = Strings.Format(LvVisaSum, "#,##0")

    End Sub


    ''' <summary>
    ''' Strips anything up to the first colon from the plan and outlay codes, so "3:A1" becomes
    ''' "A1". A value that starts with a colon, or has none, is kept whole because IndexOf must be
    ''' above 0. The SQL is then run and its table returned.
    ''' </summary>
    Private Function GetReserveDT(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As DataTable
        Dim LvStr As String
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                LvStr = (parPlanCode.Split(":")(1))
            Else
                LvStr = parPlanCode
            End If
        End If
        Dim LvOulCodeSTr As String
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                LvOulCodeSTr = (parOulCode.Split(":")(1))
            Else
                LvOulCodeSTr = parOulCode
            End If
        End If

        ' Empty or missing codes stay Nothing here, and GetReserveSql then leaves out their LIKE
        ' filters.
        Dim LvSql As String = GetReserveSql(parYear, parAcmBgtKind, parOulYear, LvStr, parWorkDep, parFieldTxt, LvOulCodeSTr, parAcmWordNum)
        Return ToolsFun.MsDbFun.GetDbTable(LvSql, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Builds one query whose inner part (DS) returns a row per visa line and payment match, with
    ''' its paid and unpaid sums. The outer part adds the carry reason from actExtraDtl and keeps
    ''' only rows that still have money left.
    ''' </summary>
    Private Function GetReserveSql(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As String
        Dim LvSql As String

        ' DISTINCT removes rows that the payment join repeats exactly. Rows whose payment-level
        ' columns (TotalOffSetPaid, TotalTempPayLeft) differ stay separate.
        LvSql += " Select Distinct DS.*, ED.acmReason From ( " & vbCrLf

        ' Each ISNULL chain prefers the level-2 record, then level 1, then the base record. Key
        ' parts with no deeper level fall back to 0.
        LvSql += " SELECT  " & vbCrLf & _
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
        " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf

        ' Sums the payments for this visa line whose prepay flag is '0' or null.
        LvSql += " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)  " & vbCrLf & _
        " FROM actpayVisa PVD  " & vbCrLf & _
        " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
        "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)  " & vbCrLf & _
        "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)  " & vbCrLf & _
        "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)   " & vbCrLf & _
        "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)   " & vbCrLf & _
        "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
        "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='0'  " & vbCrLf & _
        " ) AS TotalTruePaid  " & vbCrLf

        ' Same sum as TotalTruePaid, but only for payments flagged '1' (prepaid).
        LvSql += " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ) ,0)   " & vbCrLf & _
        " FROM actpayVisa PVD   " & vbCrLf & _
        " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & vbCrLf & _
        "   AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo)   " & vbCrLf & _
        "   AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0)   " & vbCrLf & _
        "   AND PVD.acmno2 = ISNULL(V2.acmNo2, 0)    " & vbCrLf & _
        "   AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo)    " & vbCrLf & _
        "   AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0)  " & vbCrLf & _
        "   AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0)  And IsNull(PVD.acvPrePayFlag,'0')='1'   " & vbCrLf & _
        "  ) AS TotalTempPaid   " & vbCrLf

        ' Sums the actpayVisa1 rows tied to the single payment row PV. When no payment matched,
        ' every key becomes 0 and the sum is normally 0.
        LvSql += " , (   SELECT IsNull(SUM(IsNull(PVD1.acvMoney,0)+ IsNull(PVD1.acvAdjustmoney,0) ) ,0)   " & vbCrLf & _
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

        LvSql += " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf

        ' Visa amount minus all payments of both flags. For example, an amount of 1000 with 300
        ' paid under flag '0' and 200 under flag '1' leaves 500.
        LvSql += " , ( " & vbCrLf & _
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

        ' Only for a prepaid payment row: what was prepaid on that payment minus what actpayVisa1
        ' has offset against it. For example, 200 prepaid with 150 offset leaves 50. Any other row
        ' gets 0.
        LvSql += " , Case When IsNull(PV.acvPrePayFlag,0)='1' Then " & vbCrLf & _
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


        ' DoneFlag is the number of next-year actMain rows with the same acmWordNum. LoadDataSet
        ' skips rows above 0, and DataGrid1 disables the checkbox for a positive value in cell 11.
        ' PayCount counts only payments made in the document's own year.
        LvSql += ", (    SELECT COUNT(*) FROM actMain MD  " & vbCrLf & _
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
        " And PVD.acpPayYear=PVD.acmYear " & vbCrLf & _
        " ) as PayCount "

        LvSql += " , M.acmBgtYear, M.acmBgtAcmNo " & vbCrLf

        ' The base document and its visa are inner-joined, so only documents that have a visa
        ' appear. Levels 1 and 2 are left-joined, so a missing deeper level leaves its columns
        ' null for the ISNULL chains.
        LvSql += " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf & _
        " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo   " & vbCrLf & _
        " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear)  " & vbCrLf & _
        " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo)  AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode "

        ' A left join on payments, so a visa line with several payments yields one DS row per
        ' payment. One with none still yields a single row.
        LvSql += " Left Join  ( actPayVisa PV INNER JOIN actPay P ON PV.acmYear = P.acmYear AND PV.acmNo = P.acmNo  AND PV.acmNo1=P.acmNo1 and PV.acpPayYear = P.acpPayYear AND PV.acpPayNo = P.acpPayNo )  On PV.acmYear =IsNull(IsNull(V2.acmYear, V1.acmYear),V.acmYear) And PV.acmNo=IsNull(IsNull(V2.acmNo ,V1.acmNo),V.acmNo )  And PV.acvNo=IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo)   And PV.acmNo1= IsNull(IsNull(V2.acmNo1,V1.acmNo1),0) And PV.acvNo1=IsNull(IsNull(V2.acvNo1, V1.acvNo1),0)   And PV.acmNo2=IsNull(V2.acmNo2,0)  And PV.acvNo2= IsNull(V2.acvNo2,0) "

        ' The condition 1=1 lets every following filter start with " And".
        LvSql += "      Where 1=1 "

        ' parYear is an Integer, so it is concatenated as digits. The string filters below double
        ' their single quotes before being placed inside quotes.
        LvSql += " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "

        ' Keeps documents whose final kind is '0' or null and whose pass flag is '1'. The level-1
        ' values win over the base values.
        LvSql += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        LvSql += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "

        ' Plan and outlay codes match as prefixes. For example, "P01" also matches "P011".
        If parPlanCode <> "" Then
            LvSql += " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%'"
        End If

        If parWorkDep <> Nothing Then
            LvSql += " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'"
        End If

        If parOulCode <> "" Then
            LvSql += " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  '" & Replace(parOulCode, "'", "''") & "%' " & vbCrLf
        End If

        If parAcmWordNum <> Nothing Then
            ' Compares against the top word number, then the source word number, then the
            ' document's own word number, taking the first one that is not null.
            LvSql += " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
        End If

        If parAcmBgtKind <> Nothing Then
            LvSql += " And IsNull(M.acmBgtKind,'')='1' "
        End If

        LvSql += " ) DS  "

        ' Carried documents link their reason through the source document stored in acmBgtYear and
        ' acmBgtAcmNo. Other documents link on their own year, number and sub-number.
        If parAcmBgtKind <> Nothing Then
            LvSql += " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            LvSql += " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If

        ' A row stays if it still has unpaid money or an open prepaid balance. Sorting by word
        ' number keeps rows of one document next to each other, which HideCBdgSelect and
        ' HideCBdgSelect2 rely on.
        LvSql += " Where (TotalTempPayLeft >0 Or TotalMoneyUnPaid >0) "
        LvSql += " Order by DS.acmWordNum , DS.acmNo "

        Return LvSql

    End Function


    ''' <summary>
    ''' Builds a query like GetReserveSql, but with a single TotalPaid sum, no payment-level columns
    ''' and no DISTINCT. It filters on outlay year instead of outlay code and keeps only rows with
    ''' TotalMoneyUnPaid above 0.
    ''' </summary>
    Private Function GetReserveSqlV1(ByVal parYear As Integer, Optional ByVal parAcmBgtKind As String = Nothing, Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parFieldTxt As String = Nothing) As String
        Dim LvSql As String

        LvSql += " Select DS.*, ED.acmReason From ( " & vbCrLf

        LvSql += " SELECT  " & vbCrLf & _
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
        " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo  " & vbCrLf & _
        " , ( ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) -  " & vbCrLf & _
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

        LvSql += " , M.acmBgtYear, M.acmBgtAcmNo " & vbCrLf

        LvSql += " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )   " & vbCrLf & _
        " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo   " & vbCrLf & _
        " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear)  " & vbCrLf & _
        " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo)  AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1)  LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode  Where 1=1 "

        LvSql += " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & " "

        LvSql += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        LvSql += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "

        If parPlanCode <> "" Then
            LvSql += " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%'"
        End If

        ' A year of 0 or less adds no outlay-year filter.
        If parOulYear > 0 Then
            LvSql += " And IsNull(IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) ,0)= " & parOulYear
        End If

        If parWorkDep <> Nothing Then
            LvSql += " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'"
        End If

        If parAcmBgtKind <> Nothing Then
            LvSql += " And IsNull(M.acmBgtKind,'')='1' "
        End If

        LvSql += " ) DS  "

        If parAcmBgtKind <> Nothing Then
            LvSql += " Left Join actExtraDtl ED On ED.acmYear=IsNull(DS.acmBgtYear,0) And ED.acmNo= IsNull(DS.acmBgtAcmNo,0)  "
        Else
            LvSql += " Left Join actExtraDtl ED On ED.acmYear=DS.acmYear And ED.acmNo=DS.acmNo And IsNull(ED.acmNo1,0)=IsNull(DS.acmNo1,0) "
        End If


        LvSql += " Where TotalMoneyUnPaid >0 "
        LvSql += " Order by DS.acmWordNum , DS.acmNo "

        Return LvSql

    End Function

    Private Sub TBYear_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBYear.TextChanged
    End Sub

    Private Sub BtnCarryNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCarryNext.Click
        Dim intDataGridIndex As Integer
        Dim LvMsg As String
        Dim LvResult As Integer

        ' Only rows whose checkbox is both ticked and enabled are carried. A row disabled in
        ' DataGrid1_ItemDataBound is skipped even if it was ticked before.
        For intDataGridIndex = 0 To Me.DataGrid1.Items.Count - 1
            Dim LvItm As DataGridItem = Me.DataGrid1.Items.Item(intDataGridIndex)

            If CType(LvItm.FindControl("CBdgSelect"), CheckBox).Checked And CType(LvItm.FindControl("CBdgSelect"), CheckBox).Enabled Then

                Dim LvOutlayStr As String = Nothing
                Dim intIndex As Integer

                ' Selected outlay values are joined with commas, e.g. "A,B". With none selected,
                ' Nothing is passed. The string starts empty for each row, so it is the same for
                ' every row.
                For intIndex = 0 To Me.CBLOutlay.Items.Count - 1
                    If Me.CBLOutlay.Items(intIndex).Selected Then
                        If Len(Trim(LvOutlayStr)) > 0 Then
                            LvOutlayStr += ","
                        End If
                        LvOutlayStr += CBLOutlay.Items(intIndex).Value
                    End If
                Next

                ' Passes the word number from cell 4, the year from cell 3, the outlay list and
                ' the target year. Val turns empty or non-numeric text into 0. A negative result
                ' means the carry was refused.
                LvResult = DB.DbSum.DAT.BudgetDT.ActNoToNextYearRest(LvItm.Cells(4).Text, LvItm.Cells(3).Text, , True, , LvOutlayStr, CInt(Val(Me.TBNextYear.Text)))

                ' A refused carry moves nothing, so no reason is kept for it.
                If LvResult < 0 Then
                    ' Collects one line per failed row, so all failures appear in a single message
                    ' after the loop.
                    LvMsg += "動支編號：" & LvItm.Cells(4).Text & "更新失敗。(原因：" & LvResult & ")" & vbCrLf
                Else
                    ' The reason is saved under the source year from cell 3 and the numbers from
                    ' cells 12 and 13. BtnDelete_Click later finds it by taking one from the
                    ' next-year row's year.
                    UpdateCarryOverReason(LvItm.Cells(4).Text, CInt(LvItm.Cells(3).Text), CInt(Val(LvItm.Cells(12).Text)), CInt(Val(LvItm.Cells(13).Text)), Trim(CType(LvItm.FindControl("TBReason"), TextBox).Text))
                End If
            End If

        Next
        If LvMsg <> "" Then ToolsFun.WebMsgFun.Show(LvMsg)

        ' Both grids are rebound so carried rows leave the first list and appear in the second.
        ' Page_PreRender then reapplies the checkbox rules to the new rows.
        Me.LoadDataSet()
        Me.LoadDataSetNextYear()


    End Sub

    ''' <summary>
    ''' Removes every reason row for the given year, number and word number, whatever its acmNo1. A
    ''' database error is rethrown after the connection is closed.
    ''' </summary>
    Private Sub DeleteCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0)
        Dim LvSql As String

        Dim LvDbCmd As New SqlCommand
        Dim LvDbConn As SqlConnection = ToolsFun.MsDbFun.NewConn

        LvDbConn.Open()

        LvSql = " Delete  From actExtraDtl Where acmYear =@parAcmYear  And acmNo=@parAcmNo   And acmWordNum=@parAcmWordNum   "

        With LvDbCmd
            .CommandText = LvSql
            .Connection = LvDbConn
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
            End With
            Try

                .ExecuteNonQuery()
            Catch ex As Exception

                Throw ex
            Finally
                ToolsFun.MsDbFun.CloseConn(LvDbConn)
                LvDbCmd.Dispose()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Runs a delete and an insert in one batch, so any reason already stored under the same four
    ''' key values is replaced by the new text.
    ''' </summary>
    Private Sub UpdateCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parReason As String)
        Dim LvSql As String

        Dim LvDbCmd As New SqlCommand
        Dim LvDbConn As SqlConnection = ToolsFun.MsDbFun.NewConn

        LvDbConn.Open()

        LvSql = " Delete  From actExtraDtl Where acmYear =@parAcmYear  And acmNo=@parAcmNo  And AcmNo1=@parAcmNo1 And acmWordNum=@parAcmWordNum   "
        LvSql += " ; Insert Into actExtraDtl (acmYear, acmNo, acmNo1 ,acmWordNum, acmReason ) Values ( @parAcmYear  , @parAcmNo, @parAcmNo1 , @parAcmWordNum   , @parReason  ) "

        With LvDbCmd
            .CommandText = LvSql
            .Connection = LvDbConn
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                .Add(New SqlParameter("@parReason", parReason))
            End With
            Try

                .ExecuteNonQuery()
            Catch ex As Exception

                Throw ex
            Finally
                ' Runs whether the command succeeds or throws, so the connection is always
                ' returned.
                ToolsFun.MsDbFun.CloseConn(LvDbConn)
                LvDbCmd.Dispose()
            End Try
        End With

    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Formats the date in cell 2 for data rows only, since header and footer rows have no data. A
    ''' positive value in cell 11 disables the row's checkbox, which BtnCarryNext_Click then
    ''' ignores.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.Item _
        Or e.Item.ItemType = ListItemType.SelectedItem _
        Or e.Item.ItemType = ListItemType.AlternatingItem _
        Or e.Item.ItemType = ListItemType.EditItem Then
            e.Item.Cells(2).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(XSSHtmlEncode(e.Item.Cells(2).Text))

            If CType(e.Item.FindControl("CBdgSelect"), CheckBox) IsNot Nothing Then
                ' CDbl throws if cell 11 holds text that is not a number.
                If (CDbl(e.Item.Cells(11).Text) > 0) Then
                    CType(e.Item.FindControl("CBdgSelect"), CheckBox).Enabled = False
                Else
                    CType(e.Item.FindControl("CBdgSelect"), CheckBox).Enabled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the checkbox and reason box only on the first row of each run of equal word numbers in
    ''' cell 4. For example, rows A, A, B are shown, hidden, shown. Because of this, one document is
    ''' carried once even when the payment join produced several rows.
    ''' </summary>
    Private Sub HideCBdgSelect()

        Dim LvAcmWordNum As String = ""
        With Me.DataGrid1
            Dim intIndex As Integer
            For intIndex = 0 To .Items.Count - 1
                If LvAcmWordNum = .Items(intIndex).Cells(4).Text Then
                    CType(.Items(intIndex).FindControl("CBdgSelect"), CheckBox).Visible = False
                    CType(.Items(intIndex).FindControl("TBReason"), TextBox).Visible = False
                Else
                    CType(.Items(intIndex).FindControl("CBdgSelect"), CheckBox).Visible = True
                    CType(.Items(intIndex).FindControl("TBReason"), TextBox).Visible = True
                    LvAcmWordNum = .Items(intIndex).Cells(4).Text
                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Deletes each ticked and enabled DataGrid2 row through DelActNoData, using the word number
    ''' from cell 4 and the year from cell 3. A negative result is reported and the reason is left
    ''' in place.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        Dim intDataGridIndex As Integer
        Dim LvMsg As String

        For intDataGridIndex = 0 To Me.DataGrid2.Items.Count - 1

            Dim LvItm As DataGridItem = Me.DataGrid2.Items.Item(intDataGridIndex)

            If CType(LvItm.FindControl("CBdgSelect2"), CheckBox).Checked And CType(LvItm.FindControl("CBdgSelect2"), CheckBox).Enabled Then
                Dim LvResult As Integer

                LvResult = DB.DbSum.DAT.BudgetDT.DelActNoData(LvItm.Cells(4).Text, CInt(LvItm.Cells(3).Text))

                ' A refused delete keeps the carried document, so its reason stays too.
                If LvResult < 0 Then

                    LvMsg += "動支編號：" & LvItm.Cells(4).Text & "刪除失敗。(原因：" & LvResult & ")" & vbCrLf
                Else
                    ' Deletes the reason under the source year, one less than the carried year.
                    ' For example, a row of year 113 clears the reason stored under 112, with the
                    ' number taken from cell 19.
                    DeleteCarryOverReason(LvItm.Cells(4).Text, Val(LvItm.Cells(3).Text) - 1, Val(LvItm.Cells(19).Text))
                End If

            End If

        Next
        If LvMsg <> "" Then ToolsFun.WebMsgFun.Show(LvMsg)

        Me.LoadDataSet()
        Me.LoadDataSetNextYear()

    End Sub

    Private Sub DataGrid2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid2.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Formats only the date in cell 2. The checkbox rules for this grid are applied in
    ''' HideCBdgSelect2.
    ''' </summary>
    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        If e.Item.ItemType = ListItemType.Item _
        Or e.Item.ItemType = ListItemType.SelectedItem _
        Or e.Item.ItemType = ListItemType.AlternatingItem _
        Or e.Item.ItemType = ListItemType.EditItem Then
            e.Item.Cells(2).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(XSSHtmlEncode(e.Item.Cells(2).Text))

        End If
    End Sub

    ''' <summary>
    ''' Groups DataGrid2 rows by word number the same way as HideCBdgSelect. It also disables the
    ''' first row's checkbox when that row, or any later row in the group, has a positive value in
    ''' cell 15. For example, rows A(0), A(5) leave the first row's checkbox visible but disabled.
    ''' </summary>
    Private Sub HideCBdgSelect2()

        Dim LvAcmWordNum As String = ""
        Dim LvIsRollBack As Boolean = False
        Dim LvRollBackIndex As Integer = -1
        With Me.DataGrid2
            Dim intIndex As Integer
            For intIndex = 0 To .Items.Count - 1
                If LvAcmWordNum = .Items(intIndex).Cells(4).Text Then
                    CType(.Items(intIndex).FindControl("CBdgSelect2"), CheckBox).Visible = False

                    If CDbl(.Items(intIndex).Cells(15).Text) > 0 Then
                        ' The flag is cleared right after use, so each row can only disable the
                        ' group's first checkbox and never re-enables it.
                        LvIsRollBack = True
                    End If
                    If LvIsRollBack Then
                        CType(.Items(LvRollBackIndex).FindControl("CBdgSelect2"), CheckBox).Enabled = False
                        LvIsRollBack = False
                    End If
                Else
                    CType(.Items(intIndex).FindControl("CBdgSelect2"), CheckBox).Visible = True
                    LvRollBackIndex = intIndex
                    LvAcmWordNum = .Items(intIndex).Cells(4).Text
                    If CDbl(.Items(intIndex).Cells(15).Text) > 0 Then
                        LvIsRollBack = True
                    End If
                    If LvIsRollBack Then
                        CType(.Items(LvRollBackIndex).FindControl("CBdgSelect2"), CheckBox).Enabled = False
                        LvIsRollBack = False
                    End If
                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Runs after every event handler has rebound the grids, so the hiding and disabling apply to
    ''' the rows actually sent to the browser.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        HideCBdgSelect()
        HideCBdgSelect2()
    End Sub

    Private Sub BtnList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnList.Click
        Me.LoadDataSet()
        Me.LoadDataSetNextYear()
        ' Val reads the year text, so "112" gives 113 and empty text gives 1. The outlay choices
        ' offered for carrying belong to the year being carried into.
        Me.LoadDDLData(CInt(Val(Me.TBYear.Text) + 1))
    End Sub

End Class
