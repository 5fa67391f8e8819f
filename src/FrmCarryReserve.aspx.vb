' Lists commitments whose visa lines still have unpaid money for the chosen year, and lets the
' user record a carry-over against each line as an actPay header of kind '2' with one actPayVisa
' detail. Page_Load reads session values into fields on every request; only the first request
' fills the year box and the filter dropdowns. BtnList_Click and the end of BtnSave_Click both run
' LoadDataSet, which goes through GetReserveDT and GetReserveSql to bind DataGrid1. BtnSave_Click
' walks the grid rows and sends each ticked row to the delete, edit or add path. Each path opens
' its own connection and transaction and passes one shared SqlCommand through its helpers. Every
' write takes its keys from DataGrid1 cell text by position, so the grid's column order must match
' the indexes used here.
Imports System.Data
Imports DB.Base.BIZ.BaseBiz
Imports DB.LSBAct.DAT.BasicData
Imports DB.LSBAct.DAT.BaseCodeDT
Imports DB.BasicData.DAT.BasicDataDT
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun.WebDDListFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.MyFile
Imports InformationSecurityDefense.Defense_XSS
Imports InformationSecurityDefense.Defense_Html
Imports WebTools.FilterFun.Filter


''' <summary>
''' Code-behind for the carry-over page. Instance fields are rebuilt on every request, so nothing in
''' them outlives one postback.
''' </summary>
Public Class FrmCarryReserve
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' The session's default year. It fills the year box on first load, and it is the fallback year
    ''' for the mark date in UpdateAddData.
    ''' </summary>
    Dim intDefYear As Integer
    Dim intDefMonth As Integer

    ''' <summary>
    ''' Default-user values from the session. Of these, only strDefTeamNo is written to the
    ''' database, as acpTeaCode in the actPay header.
    ''' </summary>
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo As String

    ''' <summary>
    ''' Logged-in user values. strLoginDepNo and strLoginUserNo become the mark unit and mark user
    ''' of new or edited headers, and strLoginUserName is stored as the create and pass user.
    ''' </summary>
    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String

    ''' <summary>
    ''' Checks the session before any session value is read, then reloads every field because page
    ''' fields are lost between requests.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CheckSession(Me, Session.Item("default_UserName"), DB.LSBAct.DAT.UserRoleType_1)

        ' Session items are Object and convert implicitly. A missing year or month key becomes 0
        ' rather than raising an error.
        intDefYear = Session.Item("Default_Year")
        intDefMonth = Session.Item("Default_Month")

        strDefDepNo = Session.Item("Default_UnitNo")
        strDefUserNo = Session.Item("Default_UserNo")
        strDefUserName = Session.Item("Default_UserName")
        strDefDepName = Session.Item("Default_UnitName")
        strDefRankNo = Session.Item("Default_RankNo")
        strDefTeamNo = Session.Item("Default_TeamNo")

        strLoginDepName = Session.Item("Login_UnitName")
        strLoginUserName = Session.Item("Login_UserName")
        strLoginDepNo = Session.Item("Login_UnitNo")
        strLoginUserNo = Session.Item("Login_UserNo")

        ' Filling controls only on the first request keeps the user's year and dropdown choices
        ' across postbacks instead of resetting them to defaults.
        If IsPostBack = False Then
            TBYear.Text = intDefYear
            LoadDDLData()
            LoadOulData()
        End If

    End Sub


    ''' <summary>
    ''' Fills the outlay dropdown. Each value has the form "version:code" and each text has the form
    ''' "code   name". GetReserveDT later keeps only the part after the colon, so "3:5101" filters
    ''' on "5101". DISTINCT removes repeats of the same version and code pair.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        SetItems(DDLOul, GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code," & _
                   " A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", 0, Nothing, Nothing, Nothing, Nothing, Nothing, ":", True, Nothing, Nothing, Nothing), "......", Nothing, False, False)
    End Sub

    ''' <summary>
    ''' Fills the plan and work-unit dropdowns. The plan list takes a date string built from the
    ''' session year plus 1911 and today's month and day. For example, intDefYear 112 on March 15
    ''' gives "2023/03/15".
    ''' </summary>
    Private Sub LoadDDLData()
        Dim strBgtDate As String

        strBgtDate = CStr(intDefYear + 1911) & "/" & Format(Date.Today.Date, "MM/dd")

        SetItems(DDLPlan, GetDepPlanDT(Nothing, 0, Nothing, Nothing, strBgtDate, 1, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)
        SetItems(DDLWorkDep, GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......", Nothing, False, True)

    End Sub

    ''' <summary>
    ''' Reads the filter controls and binds the query result to the grid. If no plan is chosen,
    ''' strPlanVer and strPlanCode stay Nothing, and GetReserveSql then adds no plan condition. CInt
    ''' on the year box throws if the box is empty or not numeric.
    ''' </summary>
    Private Sub LoadDataSet()
        Dim DTData As DataTable
        Dim strPlanVer As String
        Dim strPlanCode As String

        If DDLPlan.SelectedValue <> "" Then
            ' The plan value is split at its colon: element 0 is the version and element 1 is the
            ' code. A selected value without a colon has no element 1, and the index throws.
            strPlanVer = XSSHtmlEncode(DDLPlan.SelectedValue, 0).Split(":")(0)
            strPlanCode = XSSHtmlEncode(DDLPlan.SelectedValue, 0).Split(":")(1)
        End If

        ' The plan version goes into the second parameter, and the plan code arrives here already
        ' stripped of its version. The work unit, outlay value and word number are passed as
        ' encoded text. An empty dropdown or text box adds no filter for that field.
        DTData = GetReserveDT(CInt(TBYear.Text), strPlanVer, strPlanCode, XSSHtmlEncode(DDLWorkDep.SelectedValue, 0), XSSHtmlEncode(DDLOul.SelectedValue, 0), XSSHtmlEncode(TBacmWordNum.Text, 0))
        DataGrid1.DataSource = DTData
        DataGrid1.DataBind()
    End Sub

    ''' <summary>
    ''' Strips the "version:" prefix from plan and outlay values before building the SQL. IndexOf
    ''' &gt; 0 means a value that starts with a colon is passed unchanged. In VB, comparing a string
    ''' with Nothing treats Nothing as "", so both Nothing and "" skip the split and leave the local
    ''' as Nothing.
    ''' </summary>
    Private Function GetReserveDT(ByVal parYear As Integer, Optional ByVal parOulYear As Integer = 0, _
                            Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, _
                            Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As DataTable
        Dim strSqlCmd As String
        Dim strPlanCode As String

        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                strPlanCode = parPlanCode.Split(":")(1)
            Else
                strPlanCode = parPlanCode
            End If
        End If

        Dim strOulCode As String

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                strOulCode = parOulCode.Split(":")(1)
            Else
                strOulCode = parOulCode
            End If
        End If

        ' Only the stripped codes reach the SQL builder, which matches them as prefixes against
        ' the visa plan and outlay codes.
        strSqlCmd = GetReserveSql(parYear, parOulYear, strPlanCode, parWorkDep, strOulCode, parAcmWordNum)

        Return GetDbTable(strSqlCmd, Nothing, Nothing, Nothing, -1)

    End Function
    ''' <summary>
    ''' Builds the listing query. Base commitments (actMain M with actVisa V) are left-joined to
    ''' second-level (M1/V1) and third-level (M2/V2) records, and each column takes the deepest
    ''' level present through nested ISNULL. TotalPaid sums acvMoney plus acvAdjustmoney in
    ''' actpayVisa for the row's full key. TotalMoneyUnPaid is the visa amount minus that sum. The
    ''' outer query keeps only rows still owing money. For example, amount 1000 with 600 paid and
    ''' 100 adjusted leaves 300 and is listed; at 1000 settled the row drops out.
    ''' </summary>
    Private Function GetReserveSql(ByVal parYear As Integer, Optional ByVal parOulYear As Integer = 0, _
                            Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, _
                            Optional ByVal parOulCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As String

        ' strSqlCmd starts as Nothing. VB string concatenation treats Nothing as "", so the first
        ' += simply starts the text.
        Dim strSqlCmd As String
        strSqlCmd += " Select * From ( " & vbCrLf
        ' DoneFlag counts actMain rows in the following year that carry the same acmWordNum, so
        ' any value above 0 means a successor record exists. acpPayNo picks one pay number of kind
        ' '2' already linked to this visa line. The grid's edit-or-add choice in BtnSave_Click
        ' rests on that value.
        strSqlCmd += " SELECT  Distinct " & vbCrLf & _
                     "   ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmYear " & vbCrLf & _
                     " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & vbCrLf & _
                     " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & vbCrLf & _
                     " , ISNULL(M2.acmNo2, 0) AS acmNo2 " & vbCrLf & _
                           " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & vbCrLf & _
                           " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1 " & vbCrLf & _
                           " , IsNull(V2.acvNo2,0) As acvNo2  " & vbCrLf & _
                           " , IsNull(IsNull(V2.acmNoPrv, V1.acmNoPrv), V.acmNo) As acmNoPrv " & vbCrLf & _
                     " , M.acmWordNum, D.dptName " & vbCrLf & _
                     " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate " & vbCrLf & _
                     " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & vbCrLf & _
                     " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & vbCrLf & _
                     " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0) " & vbCrLf & _
                     " FROM actpayVisa PVD " & vbCrLf & _
                     " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & vbCrLf & _
                     " AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & vbCrLf & _
                     " AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0) " & vbCrLf & _
                     " AND PVD.acmno2 = ISNULL(V2.acmNo2, 0) " & vbCrLf & _
                     " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf & _
                     " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf & _
                     " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0) " & vbCrLf & _
                     "  ) AS TotalPaid " & vbCrLf & _
                     " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo " & vbCrLf & _
                     " , ( ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) - " & vbCrLf & _
                     "   ( SELECT IsNull( SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0) " & vbCrLf & _
                     " FROM actpayVisa PVD " & vbCrLf & _
                     " WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) " & vbCrLf & _
                     " AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & vbCrLf & _
                     " AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & vbCrLf & _
                     " AND PVD.acmno2 = ISNULL(M2.acmNo2, 0) " & vbCrLf & _
                     " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & vbCrLf & _
                     " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & vbCrLf & _
                     " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0) " & vbCrLf & _
                     " ) ) as TotalMoneyUnPaid " & vbCrLf & _
                     " ,(Select COUNT(*) FROM actMain MD" & vbCrLf & _
                     "               WHERE (MD.acmYear = M.acmYear + 1 And MD.acmWordNum = M.acmWordNum)" & vbCrLf & _
                     "            ) AS DoneFlag " & vbCrLf & _
                     ", (Select top 1 PVD.acpPayNo From actPay PD  " & vbCrLf & _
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
                     " ) as acpPayNo  " & vbCrLf & _
                     " , IsNull(V1.acvPlanCode, V.acvPlanCode) as acvPlanCode, IsNull(V1.acvOutlayYear, V.acvOutlayYear) As acvOutlayYear, IsNull(V1.acvOutlayCode, V.acvOutlayCode) As acvOutlayCode " & vbCrLf & _
                     " , IsNull(V1.acvAccKind, V.acvAccKind) As acvAccKind, IsNull(V1.acvBizCode, V.acvBizCode) As acvBizCode " & vbCrLf & _
                     " , IsNull(V1.acvBgtSourceCode, V.acvBgtSourceCode) As acvBgtSourceCode " & vbCrLf & _
                     " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )  " & vbCrLf & _
                     " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNoPrv And M1.acmNo1=V1.acmNo1 )   " & vbCrLf & _
                           "                   ON V1.acmYear = V.acmYear AND V1.acmNo = V.acmNo   And V1.acvNo=V.acvNo  " & vbCrLf & _
                      " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNoPrv And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2) " & vbCrLf & _
                           "                   ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) AND V2.acmNo = ISNULL(V1.acmNo,V.acmNo)  AND V2.acvNo = ISNULL(V1.acvNo,V.acvNo)  " & vbCrLf & _
                           "                       AND V2.acmNo1 = ISNULL(V1.acmNo1, 0) AND V2.acvNo1 = ISNULL(V1.acvNo1, 0)   " & vbCrLf & _
                     " LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode  " & vbCrLf & _
                     " Where 1=1 "

        ' Filters on the deepest level's year. parYear is an Integer, so it is concatenated as a
        ' bare number.
        strSqlCmd = strSqlCmd & " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear & vbCrLf
        ' A missing final kind counts as '0' and is kept. A missing pass flag becomes '' and is
        ' excluded, so only records passed with '1' are listed.
        strSqlCmd += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0'  " & vbCrLf
        strSqlCmd += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1'   " & vbCrLf

        ' Plan and outlay codes filter by prefix through LIKE, so "5101" also matches "510101".
        ' Single quotes are doubled, so O'x is sent as O''x.
        If parPlanCode <> "" Then
            strSqlCmd = strSqlCmd & " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%' " & vbCrLf
        End If
        If parOulCode <> "" Then
            strSqlCmd = strSqlCmd & " And IsNull(IsNull(IsNull(V2.acvOutlayCode, V1.acvOutlayCode), V.acvOutlayCode) ,'') Like  '" & Replace(parOulCode, "'", "''") & "%' " & vbCrLf
        End If

        ' The work unit must match exactly. The second-level work unit is preferred when one
        ' exists.
        If parWorkDep <> Nothing Then
            strSqlCmd = strSqlCmd & " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "' " & vbCrLf
        End If

        ' The word-number filter compares against acmTopWordNum, then acmSourWordNum, then
        ' acmWordNum, whichever is first non-null.
        If parAcmWordNum <> Nothing Then
            strSqlCmd = strSqlCmd & " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum) ,acmWordNum)= '" & Replace(parAcmWordNum, "'", "''") & "' " & vbCrLf
        End If

        ' Wraps the inner select as DS so the computed TotalMoneyUnPaid can be filtered. Results
        ' are ordered by word number and then by the level numbers.
        strSqlCmd += " ) DS  Where TotalMoneyUnPaid >0 " & vbCrLf & _
                     "   Order By acmWordNum, acmNo, acvNo, acmNo1, acvNo1 "
        Return strSqlCmd
    End Function


    ''' <summary>
    ''' A second form of the listing query that GetReserveDT does not call. It filters by outlay
    ''' year when parOulYear &gt; 0 instead of by outlay code, and it takes no word-number filter.
    ''' DoneFlag here counts following-year records with the same number chain rather than the same
    ''' word number. Its M1 and M2 joins key on acmNo instead of acmNoPrv, and the output has no
    ''' ordering.
    ''' </summary>
    Private Function GetReserveSql1(ByVal parYear As Integer, Optional ByVal parOulYear As Integer = 0, _
                            Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing) As String

        Dim strSqlCmd As String
        strSqlCmd += " Select * From ( "
        strSqlCmd += " SELECT     ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) AS acmYear " & _
                     " , ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) AS acmNo " & _
                     " , ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) AS acmNo1 " & _
                     " , ISNULL(M2.acmNo2, 0) AS acmNo2 " & _
                           " , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) as acvNo " & _
                           " , IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) as acvNo1 " & _
                           " , IsNull(V2.acvNo2,0) As acvNo2  " & _
                           " , IsNull(IsNull(V2.acmNoPrv, V1.acmNoPrv), V.acmNo) As acmNoPrv " & _
                     " , M.acmWordNum, D.dptName " & _
                     " , IsNull(M1.acmMarkDate, M.acmMarkDate) as acmMarkDate " & _
                     " , ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo " & _
                     " , ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) AS acvMoney " & _
                     " , (   SELECT IsNull(SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0) " & _
                     " FROM actpayVisa PVD " & _
                     " WHERE PVD.acmyear = ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear) " & _
                     " AND PVD.acmno = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & _
                     " AND PVD.acmno1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0) " & _
                     " AND PVD.acmno2 = ISNULL(V2.acmNo2, 0) " & _
                     " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & _
                     " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & _
                     " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0) " & _
                     "  ) AS TotalPaid " & _
                     " , ISNULL(ISNULL(IsNull(V2.acvMemo, M2.acmMemo), IsNull(V1.acvMemo, M1.acmMemo)), IsNull(V.acvMemo, M.acmMemo)) AS acmMemo " & _
                     " , ( ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) - " & _
                     "   ( SELECT IsNull( SUM(IsNull(PVD.acvMoney,0)+ IsNull(PVD.acvAdjustmoney,0) ),0) " & _
                     " FROM actpayVisa PVD " & _
                     " WHERE PVD.acmyear = ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) " & _
                     " AND PVD.acmno = ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & _
                     " AND PVD.acmno1 = ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0) " & _
                     " AND PVD.acmno2 = ISNULL(M2.acmNo2, 0) " & _
                     " AND PVD.acvNo =  ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & _
                     " AND PVD.acvNo1 =  ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & _
                     " AND PVD.acvNo2 =  ISNULL(V2.acvNo2, 0) " & _
                     " ) ) as TotalMoneyUnPaid" & _
                     " , (    SELECT COUNT(*)" & _
                     " FROM actMain MD " & _
                     " LEFT OUTER JOIN actMain1 MD1 ON MD1.acmYear = MD.acmYear AND MD1.acmNo = MD.acmNo " & _
                     " LEFT OUTER JOIN actMain2 MD2 ON MD2.acmYear = ISNULL(MD1.acmYear, MD.acmYear) " & _
                     " AND MD2.acmNo = ISNULL(MD1.acmNo, MD.acmNo) " & _
                     " AND MD2.acmNo1 = ISNULL(MD1.acmNo1, MD2.acmNo1) " & _
                     " WHERE  ISNULL(ISNULL(MD2.acmYear, MD1.acmYear), MD.acmYear)= ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear) + 1 " & _
                     " AND ISNULL(ISNULL(MD2.acmNo, MD1.acmNo), MD.acmNo)=ISNULL(ISNULL(M2.acmNo, M1.acmNo), M.acmNo) " & _
                     " And ISNULL(ISNULL(MD2.acmNo1, MD1.acmNo1), 0) =ISNULL(ISNULL(M2.acmNo1, M1.acmNo1), 0)  " & _
                     " And ISNULL(MD2.acmNo2, 0) =ISNULL(M2.acmNo2, 0) " & _
                     " ) AS DoneFlag, (Select top 1 PVD.acpPayNo From actPay PD " & _
                     " Join actPayVisa PVD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & _
                     " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo=PVD.acpPayNo " & _
                     " Where PVD.acmYear =  ISNULL(ISNULL(V2.acmYear, V1.acmYear), V.acmYear)  " & _
                     " AND PVD.acmNo = ISNULL(ISNULL(V2.acmNo, V1.acmNo), V.acmNo) " & _
                     " AND PVD.acmNo1 = ISNULL(ISNULL(V2.acmNo1, V1.acmNo1), 0) " & _
                     " AND PVD.acmNo2 = ISNULL(V2.acmNo2, 0) " & _
                     " AND PVD.acvNo = ISNULL(ISNULL(V2.acvNo, V1.acvNo), V.acvNo) " & _
                     " AND PVD.acvNo1 = ISNULL(ISNULL(V2.acvNo1, V1.acvNo1), 0) " & _
                     " AND PVD.acvNo2 = ISNULL(V2.acvNo2, 0) " & _
                     " And PD.acpPayKind = '2' " & _
                     " ) as acpPayNo " & _
                     " FROM  (actMain M Join actVisa V On  M.acmYear=V.acmYear And M.acmNo=V.acmNo )" & _
                     " LEFT OUTER JOIN (actMain1 M1 Join actVisa1 V1 On M1.acmYear=V1.acmYear And M1.acmNo=V1.acmNo And M1.acmNo1=V1.acmNo1 ) ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo  " & _
                     " LEFT OUTER JOIN (actMain2 M2 Join actVisa2 V2 On M2.acmYear=V2.acmYear And M2.acmNo=V2.acmNo And M2.acmNo1=V2.acmNo1 And M2.acmNo2=V2.acmNo2)" & _
                     " ON M2.acmYear = ISNULL(M1.acmYear, M.acmYear) " & _
                     " AND M2.acmNo = ISNULL(M1.acmNo, M.acmNo) " & _
                     " AND M2.acmNo1 = ISNULL(M1.acmNo1, M2.acmNo1) " & _
                     " LEFT OUTER JOIN codDepartName D ON ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = D.dptCode " & _
                     " Where 1=1 "

        ' Same year, final-kind and pass-flag conditions as GetReserveSql. No line breaks are
        ' added, so every fragment keeps its leading space.
        strSqlCmd = strSqlCmd & " And ISNULL(ISNULL(M2.acmYear, M1.acmYear), M.acmYear)= " & parYear
        strSqlCmd += " And IsNull(IsNull(M1.acmFinalKind, M.acmFinalKind),'0') = '0' "
        strSqlCmd += " And IsNull(IsNull(M1.acmPassFlag,M.acmPassFlag),'')='1' "

        If parPlanCode <> "" Then
            strSqlCmd = strSqlCmd & " And IsNull(IsNull(IsNull(V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) ,'') Like  '" & Replace(parPlanCode, "'", "''") & "%'"
        End If
        ' An outlay year of 0, the parameter default, adds no outlay-year condition.
        If parOulYear > 0 Then
            strSqlCmd = strSqlCmd & " And IsNull(IsNull(IsNull(V2.acvOutlayYear, V1.acvOutlayYear), V.acvOutlayYear) ,0)= " & parOulYear
        End If

        If parWorkDep <> Nothing Then
            strSqlCmd = strSqlCmd & " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) ,0)= '" & Replace(parWorkDep, "'", "''") & "'"
        End If

        ' Keeps only rows still owing money, without an ORDER BY, so row order is left to the
        ' server.
        strSqlCmd += " ) DS  Where TotalMoneyUnPaid >0 "

        Return strSqlCmd
    End Function


    ''' <summary>
    ''' Removes a row's carry-over inside one transaction and returns "Y" or "N". The detail is
    ''' deleted first because its WHERE clause looks up the matching actPay kind '2' header. If the
    ''' header went first, that subquery would find nothing and the detail would stay. On any
    ''' exception the message is shown, nothing is committed, and the pending transaction is
    ''' discarded when the connection closes.
    ''' </summary>
    Private Function UpdateDeleteData(Optional ByVal parIndex As Integer = -1) As String
        Dim DbCn As SqlConnection = NewConn(Nothing, Nothing)
        DbCn.Open()

        Dim DbTrans As SqlTransaction
        Dim SqlCmd As SqlCommand = DbCn.CreateCommand
        SqlCmd.CommandType = CommandType.Text

        DbTrans = DbCn.BeginTransaction
        SqlCmd.Connection = DbCn
        SqlCmd.Transaction = DbTrans

        Try
            ' Both helpers share SqlCmd and its transaction, and each clears its parameters, so
            ' the next statement starts with an empty parameter list.
            UpdateDeleteDetailData(SqlCmd, parIndex)
            UpdateDeleteActPay(SqlCmd, parIndex)
            DbTrans.Commit()
            ' BtnSave_Click discards this flag, so the user learns of a failure only from the
            ' shown message.
            Return "Y"
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            SqlCmd.Dispose()
            DbCn.Close()
            DbCn.Dispose()
        End Try

    End Function


    Private Function UpdateEditData(Optional ByVal parIndex As Integer = -1) As String
        Dim DbCn As SqlConnection = NewConn(Nothing, Nothing)
        DbCn.Open()

        Dim DbTrans As SqlTransaction
        Dim SqlCm As SqlCommand = DbCn.CreateCommand
        SqlCm.CommandType = CommandType.Text

        DbTrans = DbCn.BeginTransaction
        SqlCm.Connection = DbCn
        SqlCm.Transaction = DbTrans

        With SqlCm
            .CommandText = " Update actPay " & _
                            "Set    acpMoney=  acpMoney + @paracpMoney" & _
                            ", acpMemo=@paracpMemo  , acpPayCnt=@paracpPayCnt" & _
                            ", acpProdVisaKind=@paracpProdVisaKind, acpGroupNo=@paracpGroupNo  " & _
                            ", acpModifyDTime=@paracpModifyDTime, acpModifyUser=@paracpModifyUser " & _
                            ", acpPassFlag=@paracpPassFlag, acpPassDate=@paracpPassDate" & _
                            ", acpPassDTime=@paracpPassDTime, acpPassUser=@paracpPassUser " & _
                            " Where acmYear=@paracmYear And acmNo=@paracmNo And acpPayYear=@paracpPayYear And acpPayNo=@paracpPayNo and acpPayKind=@paracpPayKind"

            Try
                With .Parameters
                    ' Cell 2 gives the document year, cell 11 the document number and cell 14 the
                    ' existing pay number. The year box supplies the pay year.
                    .Add(New SqlParameter("@paracmYear", DataGrid1.Items(parIndex).Cells(2).Text))
                    .Add(New SqlParameter("@paracmNo", Trim(DataGrid1.Items(parIndex).Cells(11).Text)))
                    .Add(New SqlParameter("@paracpPayYear", TBYear.Text))
                    .Add(New SqlParameter("@paracpPayNo", Val(DataGrid1.Items(parIndex).Cells(14).Text)))
                    .Add(New SqlParameter("@paracpPayMonth", 12))
                    .Add(New SqlParameter("@paracpPayDay", 31))
                    .Add(New SqlParameter("@paracpPayKind", "2"))
                    .Add(New SqlParameter("@paracpBgtUnitNo", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpMarkDate", TBYear.Text & "/12/31"))
                    .Add(New SqlParameter("@paracpTeaCode", strDefTeamNo))
                    .Add(New SqlParameter("@paracpMarkUnitNo", strLoginDepNo))
                    .Add(New SqlParameter("@paracpMarkUnitSubNo", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpMarkUserNo", strLoginUserNo))
                    .Add(New SqlParameter("@paracpMoney", 0.0))
                    ' Fixed memo text written to every carry-over header. UpdateAddData writes the
                    ' same value.
                    .Add(New SqlParameter("@paracpMemo", "結轉保留"))
                    .Add(New SqlParameter("@paracpPayCnt", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpProdVisaKind", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpGroupNo", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpCreateDTime", Date.Today))
                    .Add(New SqlParameter("@paracpCreateUser", strLoginUserName))
                    .Add(New SqlParameter("@paracpModifyDTime", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpModifyUser", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpPassFlag", "1"))
                    .Add(New SqlParameter("@paracpPassDate", Date.Today.Date))
                    .Add(New SqlParameter("@paracpPassDTime", Date.Today))
                    .Add(New SqlParameter("@paracpPassUser", strLoginUserName))
                    SqlCm.ExecuteNonQuery()

                    ' Clearing is required because the same command is reused. UpdateDetailData
                    ' adds parameters with the same names, and keeping the old ones would
                    ' duplicate them.
                    SqlCm.Parameters.Clear()

                    UpdateDetailData(SqlCm, parIndex)

                End With
                ' Commit comes only after both the header update and the detail update succeed, so
                ' neither is kept without the other.
                DbTrans.Commit()
                Return "Y"
            Catch ex As Exception
                ToolsFun.WebMsgFun.Show(ex.Message)
                Return "N"
            Finally
                SqlCm.Dispose()
                DbCn.Close()
                DbCn.Dispose()
            End Try
        End With
    End Function


    ''' <summary>
    ''' Inserts a new kind '2' header for the row and then its detail, in one transaction, returning
    ''' "Y" or "N". The pay date is fixed at month 12, day 31, and the pass flag is '1' with today's
    ''' date.
    ''' </summary>
    Private Function UpdateAddData(Optional ByVal parIndex As Integer = -1)
        Dim DbCn As SqlConnection = NewConn(Nothing, Nothing)
        DbCn.Open()

        Dim DbTrans As SqlTransaction
        Dim SqlCm As SqlCommand = DbCn.CreateCommand
        SqlCm.CommandType = CommandType.Text
        DbTrans = DbCn.BeginTransaction
        SqlCm.Connection = DbCn
        SqlCm.Transaction = DbTrans

        With SqlCm
            .CommandText = " Insert Into actPay" & _
               " (  acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay" & _
                 " , acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo" & _
                 " , acpMarkUnitSubNo, acpMarkUserNo, acpMoney, acpMemo" & _
                 " , acpPayCnt, acpProdVisaKind, acpGroupNo " & _
                 " , acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser" & _
                 " , acpPassFlag, acpPassDate, acpPassDTime, acpPassUser , acmNo1 )" & _
               " Values ( @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo, @paracpPayMonth, @paracpPayDay" & _
                       " , @paracpPayKind, @paracpBgtUnitNo, @paracpMarkDate, @paracpTeaCode, @paracpMarkUnitNo" & _
                       " , @paracpMarkUnitSubNo, @paracpMarkUserNo, @paracpMoney, @paracpMemo, @paracpPayCnt, @paracpProdVisaKind, @paracpGroupNo" & _
                       " , @paracpCreateDTime, @paracpCreateUser, @paracpModifyDTime, @paracpModifyUser" & _
                       " , @paracpPassFlag, @paracpPassDate, @paracpPassDTime, @paracpPassUser  , @parAcmNo1)"
            Try
                With .Parameters
                    ' Takes the next pay number and writes it into cell 14 before anything else.
                    ' The header parameter below and UpdateAddDetailData both read cell 14, so
                    ' they share the same number. For example, an existing maximum of 3 gives 4,
                    ' and no existing rows gives 1. CInt throws on non-numeric cell text.
                    DataGrid1.Items(parIndex).Cells(14).Text = GetPayNo(CInt(DataGrid1.Items(parIndex).Cells(2).Text), CInt(DataGrid1.Items(parIndex).Cells(11).Text), CInt(TBYear.Text))

                    .Add(New SqlParameter("@paracmYear", DataGrid1.Items(parIndex).Cells(2).Text))
                    ' The inserted acmNo and acmNo1 come from cells 18 and 12. UpdateDeleteActPay
                    ' matches on the same cells.
                    .Add(New SqlParameter("@paracmNo", Trim(DataGrid1.Items(parIndex).Cells(18).Text)))
                    .Add(New SqlParameter("@paracmNo1", Trim(DataGrid1.Items(parIndex).Cells(12).Text)))
                    .Add(New SqlParameter("@paracpPayYear", TBYear.Text))
                    .Add(New SqlParameter("@paracpPayNo", Val(DataGrid1.Items(parIndex).Cells(14).Text)))
                    .Add(New SqlParameter("@paracpPayMonth", 12))
                    .Add(New SqlParameter("@paracpPayDay", 31))
                    .Add(New SqlParameter("@paracpPayKind", "2"))
                    .Add(New SqlParameter("@paracpBgtUnitNo", System.DBNull.Value))
                    ' Val on an empty or non-numeric year box returns 0, so the session year is
                    ' used instead. Either year is offset by 1911. For example, 112 gives
                    ' "2023/12/31".
                    .Add(New SqlParameter("@paracpMarkDate", IIf(Val(TBYear.Text) = 0, intDefYear + 1911, Val(TBYear.Text) + 1911) & "/12/31"))
                    .Add(New SqlParameter("@paracpTeaCode", strDefTeamNo))
                    .Add(New SqlParameter("@paracpMarkUnitNo", strLoginDepNo))
                    .Add(New SqlParameter("@paracpMarkUnitSubNo", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpMarkUserNo", strLoginUserNo))
                    ' The header is created with a zero amount. The row's adjustment is carried
                    ' only in the detail's acvAdjustMoney.
                    .Add(New SqlParameter("@paracpMoney", 0.0))
                    .Add(New SqlParameter("@paracpMemo", "結轉保留"))
                    .Add(New SqlParameter("@paracpPayCnt", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpProdVisaKind", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpGroupNo", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpCreateDTime", Date.Today))
                    .Add(New SqlParameter("@paracpCreateUser", strLoginUserName))
                    .Add(New SqlParameter("@paracpModifyDTime", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpModifyUser", System.DBNull.Value))
                    .Add(New SqlParameter("@paracpPassFlag", "1"))
                    .Add(New SqlParameter("@paracpPassDate", Date.Today.Date))
                    .Add(New SqlParameter("@paracpPassDTime", Date.Today))
                    .Add(New SqlParameter("@paracpPassUser", strLoginUserName))

                    ' The header must exist before the detail insert, because the detail carries
                    ' the same pay number. Parameters are cleared so the detail helper can add its
                    ' own.
                    SqlCm.ExecuteNonQuery()
                    SqlCm.Parameters.Clear()

                    UpdateAddDetailData(SqlCm, parIndex)
                End With

                DbTrans.Commit()
                Return "Y"
            Catch ex As Exception
                ToolsFun.WebMsgFun.Show(ex.Message)
                Return "N"
            Finally
                SqlCm.Dispose()
                DbCn.Close()
                DbCn.Dispose()
            End Try
        End With
    End Function

    ''' <summary>
    ''' Inserts the actPayVisa line for a new header. It does nothing when the row's TBdgMoney text
    ''' is zero, empty or non-numeric, since Val returns 0 after commas are stripped. In that case
    ''' the header from UpdateAddData is committed with no detail. The line is inserted with
    ''' acvMoney 0 and the difference stored as acvAdjustMoney.
    ''' </summary>
    Private Sub UpdateAddDetailData(ByVal parSqlCm As SqlCommand, Optional ByVal parIndex As Integer = -1)
        Dim strSqlCmd As String

        If Val(Replace(DirectCast(DataGrid1.Items(parIndex).FindControl("TBdgMoney"), TextBox).Text, ",", "")) = 0 Then
            Exit Sub
        End If

        strSqlCmd = " Insert Into actPayVisa" & _
                       " (  acmYear, acmNo, acpPayYear, acpPayNo" & _
                       " , acvNo  , acmNo1, acvNo1, acmNo2, acvNo2 , acvSubNo  , acvPlanCode" & _
                       ", acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind " & _
                       " , acvBizCode, acvPrePayFlag, acvMoney" & _
                       " , acvMemo, acvFinalKind, acvFinalDate, acvAdjustMoney , acmNoPrv  )" & _
                       " Values (  @paracmYear, @paracmNo, @paracpPayYear, @paracpPayNo, @paracvNo" & _
                       " , @paracmNo1, @paracvNo1, @paracmNo2, @paracvNo2, @paracvSubNo" & _
                       " , @paracvPlanCode, @paracvOutlayYear, @paracvOutlayCode, @paracvBgtSourceCode, @paracvAccKind " & _
                       " , @paracvBizCode, @paracvPrePayFlag, @paracvMoney" & _
                       " , @paracvMemo, @paracvFinalKind, @paracvFinalDate, @paracvAdjustMoney , @parAcmNoPrv )"


        parSqlCm.CommandText = strSqlCmd

        With parSqlCm.Parameters
            ' Parameters are declared with SQL types first and given values by name below. Val
            ' results are numbers, so the typed Int and SmallInt parameters receive numeric
            ' values.
            .Add(New SqlParameter("@paracmYear", SqlDbType.SmallInt))
            .Add(New SqlParameter("@paracmNo", SqlDbType.Int))
            .Add(New SqlParameter("@paracpPayYear", SqlDbType.Int))
            .Add(New SqlParameter("@paracpPayNo", SqlDbType.Int))
            .Add(New SqlParameter("@paracvNo", SqlDbType.Int))
            .Add(New SqlParameter("@paracmNo1", SqlDbType.Int))
            .Add(New SqlParameter("@parAcvNo1", SqlDbType.Int))
            .Add(New SqlParameter("@paracmNo2", SqlDbType.Int))
            .Add(New SqlParameter("@parAcvNo2", SqlDbType.Int))
            .Add(New SqlParameter("@paracvSubNo", SqlDbType.SmallInt))

            .Add(New SqlParameter("@paracvPlanCode", SqlDbType.VarChar))
            .Add(New SqlParameter("@paracvOutlayYear", SqlDbType.SmallInt))
            .Add(New SqlParameter("@paracvOutlayCode", SqlDbType.VarChar))
            .Add(New SqlParameter("@paracvBgtSourceCode", SqlDbType.VarChar))
            .Add(New SqlParameter("@paracvAccKind", SqlDbType.VarChar))

            .Add(New SqlParameter("@paracvBizCode", SqlDbType.VarChar))
            .Add(New SqlParameter("@paracvPrePayFlag", SqlDbType.VarChar))
            .Add(New SqlParameter("@paracvMoney", SqlDbType.Money))
            .Add(New SqlParameter("@paracvMemo", SqlDbType.NVarChar))
            .Add(New SqlParameter("@paracvFinalKind", SqlDbType.VarChar))
            .Add(New SqlParameter("@paracvFinalDate", SqlDbType.DateTime))
            .Add(New SqlParameter("@paracvAdjustMoney", SqlDbType.Money))
            .Add(New SqlParameter("@paracmNoPrv", SqlDbType.Int))
        End With
        With parSqlCm
            .Parameters("@paracmYear").Value = Val(DataGrid1.Items(parIndex).Cells(2).Text)
            .Parameters("@paracmNo").Value = Val(DataGrid1.Items(parIndex).Cells(11).Text)
            .Parameters("@paracpPayYear").Value = Val(TBYear.Text)
            .Parameters("@paracpPayNo").Value = Val(DataGrid1.Items(parIndex).Cells(14).Text)
            ' Cells 15, 16 and 17 hold the visa line numbers at each level, and cells 12 and 13
            ' hold the second- and third-level document numbers. These mirror the key columns the
            ' listing query returns.
            .Parameters("@paracvNo").Value = Val(DataGrid1.Items(parIndex).Cells(15).Text)

            .Parameters("@paracmNo1").Value = Val(DataGrid1.Items(parIndex).Cells(12).Text)
            .Parameters("@parAcvNo1").Value = Val(DataGrid1.Items(parIndex).Cells(16).Text)
            .Parameters("@paracmNo2").Value = Val(DataGrid1.Items(parIndex).Cells(13).Text)
            .Parameters("@parAcvNo2").Value = Val(DataGrid1.Items(parIndex).Cells(17).Text)

            ' The sub number is always 1. UpdateDetailData matches acvSubNo 1, which is how a
            ' later edit finds this line.
            .Parameters("@paracvSubNo").Value = "1"

            ' An empty grid cell renders as "&nbsp;". Removing it stores an empty string instead
            ' of that markup.
            .Parameters("@paracvPlanCode").Value = Replace(DataGrid1.Items(parIndex).Cells(20).Text, "&nbsp;", "")  '計畫碼
            .Parameters("@paracvOutlayYear").Value = Replace(DataGrid1.Items(parIndex).Cells(21).Text, "&nbsp;", "")   '預算科目年度
            .Parameters("@paracvOutlayCode").Value = Replace(DataGrid1.Items(parIndex).Cells(22).Text, "&nbsp;", "")  '預算科目代碼
            .Parameters("@paracvBgtSourceCode").Value = Replace(DataGrid1.Items(parIndex).Cells(23).Text, "&nbsp;", "")  '資金來源
            .Parameters("@paracvAccKind").Value = Replace(DataGrid1.Items(parIndex).Cells(24).Text, "&nbsp;", "")  '帳冊別
            .Parameters("@paracvBizCode").Value = Replace(DataGrid1.Items(parIndex).Cells(25).Text, "&nbsp;", "")  '業務計畫碼

            .Parameters("@paracvPrePayFlag").Value = "0"
            .Parameters("@paracvMoney").Value = 0  '實付數
            .Parameters("@paracvMemo").Value = "結轉"
            .Parameters("@paracvFinalKind").Value = System.DBNull.Value
            .Parameters("@paracvFinalDate").Value = System.DBNull.Value

            ' Adjustment = cell 7 amount minus the entered TBdgMoney, with commas stripped from
            ' both. For example, "1,000" and "300" give 700.
            .Parameters("@paracvAdjustMoney").Value = Val(Replace(DataGrid1.Items(parIndex).Cells(7).Text, ",", "")) - Val(Replace(DirectCast(DataGrid1.Items(parIndex).FindControl("TBdgMoney"), TextBox).Text, ",", ""))

            ' acmNoPrv is taken from cell 18, the same cell the header used for acmNo.
            .Parameters("@paracmNoPrv").Value = Trim(DataGrid1.Items(parIndex).Cells(18).Text)
            .ExecuteNonQuery()

        End With
    End Sub


    ''' <summary>
    ''' Deletes the row's kind '2' header after its detail has been removed, on the shared command
    ''' and transaction. Limiting the delete to kind '2' keeps headers of other pay kinds with the
    ''' same number untouched. Parameters are cleared afterwards for any later statement.
    ''' </summary>
    Private Sub UpdateDeleteActPay(ByVal parSqlCm As SqlCommand, Optional ByVal parIndex As Integer = -1)
        With parSqlCm
            .CommandText = "Delete From actPay " & _
                                    " Where acmYear=@paracmYear And acmNo=@paracmNo And acpPayYear=@paracpPayYear  " & _
                                    " and acmNo1=@parAcmNo1 And acpPayKind='2' And acpPayNo=@paracpPayNo "

            With .Parameters
                .Add(New SqlParameter("@paracmYear", (DataGrid1.Items(parIndex).Cells(2).Text)))
                ' acmNo comes from cell 18, the same cell UpdateAddData inserts as acmNo, so a
                ' delete finds the header that was added. Only the row's own pay number (cell 14)
                ' goes; the other lines of the document keep theirs.
                .Add(New SqlParameter("@paracmNo", (DataGrid1.Items(parIndex).Cells(18).Text)))
                .Add(New SqlParameter("@paracmNo1", (DataGrid1.Items(parIndex).Cells(12).Text)))
                .Add(New SqlParameter("@paracpPayYear", (TBYear.Text)))
                .Add(New SqlParameter("@paracpPayNo", Val(DataGrid1.Items(parIndex).Cells(14).Text)))
            End With
            .ExecuteNonQuery()
            .Parameters.Clear()
        End With
    End Sub
    ''' <summary>
    ''' Deletes the detail lines for the row's pay number (cell 14). The IN subquery limits the
    ''' delete to lines whose header of the same year, number, pay year and acmNo1 is a kind '2'
    ''' pay. Parameters left from an earlier use of the command are cleared first so names do not
    ''' collide.
    ''' </summary>
    Private Sub UpdateDeleteDetailData(ByVal parSqlCm As SqlCommand, Optional ByVal parIndex As Integer = -1)
        Dim strSqlCmd As String

        If parSqlCm.Parameters.Count > 0 Then parSqlCm.Parameters.Clear()

        strSqlCmd = " Delete From actPayVisa Where acmYear = @paracmYear and acmNo=@paracmNo  "
        strSqlCmd += " And acpPayYear=@paracpPayYear  And acmNo1=@parAcmNo1 And acpPayNo=@paracpPayNo  "
        strSqlCmd += " And acpPayNo in (select acpPayNo  From actPay " & _
                     " Where acmYear=actPayVisa.acmYear And acmNo=actPayVisa.acmNo" & _
                     " And acpPayYear=actPayVisa.acpPayYear  " & _
                     "   and acmNo1=actPayVisa.acmNo1 And acpPayKind='2' )   "

        With parSqlCm
            .CommandText = strSqlCmd
            With .Parameters
                .Add(New SqlParameter("@paracmYear", DataGrid1.Items(parIndex).Cells(2).Text))
                .Add(New SqlParameter("@paracmNo", DataGrid1.Items(parIndex).Cells(18).Text))
                .Add(New SqlParameter("@paracmNo1", DataGrid1.Items(parIndex).Cells(12).Text))
                .Add(New SqlParameter("@paracpPayYear", TBYear.Text))
                .Add(New SqlParameter("@paracpPayNo", Val(DataGrid1.Items(parIndex).Cells(14).Text)))
            End With
            .ExecuteNonQuery()
            .Parameters.Clear()

        End With
    End Sub

    ''' <summary>
    ''' Changes an existing detail line for an edited row. Like the insert path, it skips rows whose
    ''' TBdgMoney is zero. Because the difference is added to acvAdjustMoney rather than assigned,
    ''' every save adds again. For example, a stored 700 plus a new difference of 200 becomes 900.
    ''' </summary>
    Private Sub UpdateDetailData(ByVal parSqlCm As SqlCommand, Optional ByVal parIndex As Integer = -1)
        Dim strSqlCmd As String

        If Val(Replace(DirectCast(DataGrid1.Items(parIndex).FindControl("TBdgMoney"), TextBox).Text, ",", "")) = 0 Then
            Exit Sub
        End If

        ' The WHERE clause uses the full nine-part key, including acvSubNo 1, so only the single
        ' line created by UpdateAddDetailData is matched.
        strSqlCmd = " Update actPayVisa set   acvAdjustMoney=acvAdjustMoney + @paracvAdjustMoney" & _
                    "     Where   acmYear=@paracmYear And acmNo=@paracmNo And acpPayYear=@paracpPayYear" & _
                    " And acpPayNo=@paracpPayNo And acvNo=@paracvNo " & _
                    " And acmNo1=@paracmNo1 And acvNo1=@paracvNo1 And acmNo2=@paracmNo2 And acvNo2=@paracvNo2 And acvSubNo=@paracvSubNo "

        parSqlCm.CommandText = strSqlCmd

        With parSqlCm.Parameters
            .Add(New SqlParameter("@paracmYear", SqlDbType.SmallInt))
            .Add(New SqlParameter("@paracmNo", SqlDbType.Int))
            .Add(New SqlParameter("@paracpPayYear", SqlDbType.Int))
            .Add(New SqlParameter("@paracpPayNo", SqlDbType.Int))
            .Add(New SqlParameter("@paracvNo", SqlDbType.Int))
            .Add(New SqlParameter("@paracmNo1", SqlDbType.Int))
            .Add(New SqlParameter("@parAcvNo1", SqlDbType.Int))
            .Add(New SqlParameter("@paracmNo2", SqlDbType.Int))
            .Add(New SqlParameter("@parAcvNo2", SqlDbType.Int))
            .Add(New SqlParameter("@paracvSubNo", SqlDbType.SmallInt))
            .Add(New SqlParameter("@paracvMoney", SqlDbType.Money))
            .Add(New SqlParameter("@paracvMemo", SqlDbType.NVarChar))

            .Add(New SqlParameter("@paracvAdjustMoney", SqlDbType.Money))

        End With
        With parSqlCm
            .Parameters("@paracmYear").Value = Val(DataGrid1.Items(parIndex).Cells(2).Text)
            ' As in UpdateEditData, the document number here comes from cell 11, while the add and
            ' delete paths use cell 18.
            .Parameters("@paracmNo").Value = Val(DataGrid1.Items(parIndex).Cells(11).Text)
            .Parameters("@paracpPayYear").Value = Val(TBYear.Text)
            .Parameters("@paracpPayNo").Value = Val(DataGrid1.Items(parIndex).Cells(14).Text)
            .Parameters("@paracvNo").Value = Val(DataGrid1.Items(parIndex).Cells(15).Text)

            .Parameters("@paracmNo1").Value = Val(DataGrid1.Items(parIndex).Cells(12).Text)
            .Parameters("@parAcvNo1").Value = Val(DataGrid1.Items(parIndex).Cells(16).Text)
            .Parameters("@paracmNo2").Value = Val(DataGrid1.Items(parIndex).Cells(13).Text)
            .Parameters("@parAcvNo2").Value = Val(DataGrid1.Items(parIndex).Cells(17).Text)

            .Parameters("@paracvSubNo").Value = "1"
            .Parameters("@paracvMoney").Value = 0  '實付數
            .Parameters("@paracvMemo").Value = "結轉"

            ' Same difference as on insert: cell 7 minus TBdgMoney, with commas stripped from
            ' both.
            .Parameters("@paracvAdjustMoney").Value = Val(Replace(DataGrid1.Items(parIndex).Cells(7).Text, ",", "")) - Val(Replace(DirectCast(DataGrid1.Items(parIndex).FindControl("TBdgMoney"), TextBox).Text, ",", ""))

            .ExecuteNonQuery()

        End With
    End Sub

    ''' <summary>
    ''' Returns one more than the highest pay number for the document and pay year, counting headers
    ''' of every pay kind. With none, ISNULL gives 0 and the result is 1. The arguments are
    ''' Integers, so concatenating them into the SQL needs no quoting.
    ''' </summary>
    Private Function GetPayNo(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPayYear As Integer) As String
        Dim strSqlCmd As String

        strSqlCmd = "SELECT ISNULL(MAX(acpPayNo),0)" & _
                    " FROM actPay " & _
                    " WHERE  acmYear = " & parAcmYear & _
                    " And acmNo= " & parAcmNo & _
                    " And acpPayYear= " & parPayYear & " "

        Return GetDbVal(strSqlCmd, Nothing, Nothing, Nothing, -1) + 1
    End Function

    ''' <summary>
    ''' Selecting a grid row triggers no work. All writes wait for BtnSave.
    ''' </summary>
    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        Exit Sub
    End Sub

    ''' <summary>
    ''' For data, alternating, selected and edit rows only, converts cell 1 (encoded first) through
    ''' WDateToCDate. Header and footer rows keep their text.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then
            e.Item.Cells(1).Text = WDateToCDate(XSSHtmlEncodeV1(e.Item.Cells(1).Text, 0))
        End If
    End Sub

    ''' <summary>
    ''' Changing the year box does not requery. The new year takes effect only through BtnList or
    ''' BtnSave.
    ''' </summary>
    Private Sub TBYear_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TBYear.TextChanged
        Exit Sub
    End Sub


    ''' <summary>
    ''' Handles each grid row on its own. A ticked delete box wins and skips the select box. A
    ''' selected row with a pay number greater than 0 in cell 14 is edited, and one without is
    ''' added. Each row runs in its own transaction, so a failure leaves earlier rows committed.
    ''' Reloading afterwards refreshes the unpaid totals and drops rows now fully settled.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        For i As Integer = 0 To DataGrid1.Items.Count - 1
            If DirectCast(DataGrid1.Items(i).FindControl("CBDel"), CheckBox).Checked = True Then
                UpdateDeleteData(i)
                Continue For
            End If

            If DirectCast(DataGrid1.Items(i).FindControl("CBdgSelect"), CheckBox).Checked = True Then

                '若預付單號未入帳張數仍有值，則就是修改否則新增(狀況：預付單已轉入帳後，再變更金額，故原來的預付單號仍有數，即使張數均扣完)
                If Val(DataGrid1.Items(i).Cells(14).Text) > 0 Then
                    UpdateEditData(i)
                    Continue For
                Else
                    UpdateAddData(i)
                    Continue For
                End If

            End If

        Next
        ' Rebinding recomputes cell 14 and the amounts from the database, so the next save sees
        ' the current pay numbers.
        LoadDataSet()
    End Sub

    ''' <summary>
    ''' Runs the query with the current year box and filter values.
    ''' </summary>
    Private Sub BtnList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnList.Click
        LoadDataSet()
    End Sub

End Class
