' Checks the session and the menu's permission on every request, then reads the menu's mnuMode
' settings into page fields that decide the layout and which units can be picked. On first load it
' fills the plan, work unit, budget unit and outlay drop-downs. LoadDataSet turns those selections
' and the year and word-number boxes into one reserve query, binds the rows to DataGrid1 and
' totals the rows not yet done into two labels. LoadDDLData binds CBLOutlay to the plan outlay
' codes of one year. The page fields are rebuilt on every request, so later handlers see the
' values set in Page_Load.
Imports System.Data
Imports DB.BasicData.DAT.BasicDataDT
Imports DB.DbSum.DAT.crtPrjCheckDT
Imports DB.DbSum.DAT.crtPrjBudgetDT
Imports DB.DbSum.DAT.codPlanOutlayDT
Imports DB.DbSum.BIZ.crtCarryFun
Imports DB.DbSum.DAT.TempCarrySourceDT

Partial Public Class FrmCarryFun
    Inherits System.Web.UI.Page

    '''<summary>
    '''form1 控制項。
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Label1 控制項。
    '''</summary>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Label2 控制項。
    '''</summary>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BtnList 控制項。
    '''</summary>
    Protected WithEvents BtnList As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCarryNext 控制項。
    '''</summary>
    Protected WithEvents BtnCarryNext As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelReserve 控制項。
    '''</summary>
    Protected WithEvents BtnDelReserve As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''LBVisaTotal 控制項。
    '''</summary>
    Protected WithEvents LBVisaTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LBVisaLeftTotal 控制項。
    '''</summary>
    Protected WithEvents LBVisaLeftTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '宣告變數
    Private intDefMonth As Integer       '系統預設月份
    Private strDefDepNo As String       '系統預設之單位代號
    Private strDefUserNo As String      '系統預設之人員代號
    Private strDefUserName As String     '系統預設之人員名稱
    Private strDefDepName As String    '系統預設之單位名稱
    Private strDefRankNo As String

    Private strLoginDepName As String
    Private strLoginUserNo As String

    ''' <summary>
    ''' Set only by a "mod" entry in mnuMode; when there is none it stays Nothing, and the budget
    ''' unit list then follows the else branch that offers only the default unit.
    ''' </summary>
    Private strModFlag As String    '1.依權限個別帳號／單位
    '2.依權限相同職等主管
    '3.依編列權限科目
    Private strCntTmpPayFlag As String = "1"
    ''' <summary>
    ''' Overwritten by a FunFlag entry in mnuMode; an entry with an empty value such as "FunFlag="
    ''' is turned into "0" later in Page_Load.
    ''' </summary>
    Private strFunFlag As String = "1"    '系統編號   1:統籌單位結轉作業   0:調整單位結轉作業
    Private strTFlag As String = "0"     '學校作業/一般作業
    ''' <summary>
    ''' Filled from the SysKind application setting whenever it is still empty, so it is set on
    ''' every request.
    ''' </summary>
    Private strSysKind As String = ""

    ''' <summary>
    ''' Recomputed from strFunFlag on every request, postback or not.
    ''' </summary>
    Public strShowFlag As String = ""
    Public strGrid1Height As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs before any Session value is read, so the defaults below come from a session this
        ' check has already seen.
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("default_UserName"), DB.LSBAct.DAT.UserRoleType_1)

        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("Default_TeamNo")

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        Dim parMnuNo As String = Request.QueryString("MenuID")

        ' VB treats Nothing as an empty string in this comparison, so both a missing and an empty
        ' MenuID fail the check.
        If parMnuNo <> Nothing Then
            Dim SLData As SortedList
            '檢查單元權限
            SLData = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(parMnuNo, Nothing)
            ' Appending "" turns a Nothing or DBNull PK_MnuNo into "", so a menu with no record
            ' counts as no permission.
            If SLData("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                ' Response.End stops the request here, so no flag parsing or control loading runs
                ' for a refused user.
                Response.End()
            Else
                Dim strArrPar() As String
                ' The mode is a query-like string; for example "mod=2&FunFlag=0" sets strModFlag
                ' to "2" and strFunFlag to "0", and any other key is ignored.
                strArrPar = Split(SLData("mnuMode") & "", "&")
                Dim i As Integer
                For i = 0 To UBound(strArrPar)
                    ' Keys are compared in lower case, and the value is the text after the first
                    ' "=".
                    If LCase(Split(strArrPar(i), "=")(0)) = "mod" Then      '1.依權限個別帳號／單位 2.依權限相同職等主管
                        strModFlag = Split(strArrPar(i), "=")(1)
                    ElseIf LCase(Split(strArrPar(i), "=")(0)) = LCase("CntTmpPayFlag") Then   '1.執行 0.不執行
                        strCntTmpPayFlag = Split(strArrPar(i), "=")(1)
                    ElseIf LCase(Split(strArrPar(i), "=")(0)) = LCase("BgtSubKind") Then     '1.投資類 0.文化及觀光類
                    Else
                        If LCase(Split(strArrPar(i), "=")(0)) = LCase("FunFlag") Then   '1:統籌單位結轉作業   0:調整單位結轉作業 
                            strFunFlag = Split(strArrPar(i), "=")(1)                     '保留款在1.統籌單位結轉作業   2.調整單位結轉作業  不可修改保留數
                        ElseIf LCase(Split(strArrPar(i), "=")(0)) = LCase("TFlag") Then
                            strTFlag = Split(strArrPar(i), "=")(1)
                        End If
                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        If strFunFlag = "" Then
            strFunFlag = "0"
        End If

        If strSysKind = "" Then
            strSysKind = System.Configuration.ConfigurationManager.AppSettings("SysKind") & ""
        End If

        ' FunFlag "1" gives a 600px grid with the section in strShowFlag hidden; any other value
        ' gives a 300px grid and a different button caption.
        If strFunFlag = "1" Then
            strGrid1Height = "600px"
            strShowFlag = "display:none"

            BtnCarryNext.Text = "保留資料存檔"
        Else
            '調整單位
            strShowFlag = "display:balck"
            strGrid1Height = "300px"

            BtnCarryNext.Text = "結轉至下年度"
        End If

        ' Controls are filled only on the first request, so a postback keeps the user's
        ' selections.
        If IsPostBack = False Then
            TBYear.Text = intDefYear
            ' The session year plus 1911 gives the Western year, so a year of 112 with today on
            ' 05/14 gives "2023/05/14".
            Dim strToday As String = (intDefYear + 1911) & "/" & Format(System.DateTime.Today.Date, "MM/dd")

            ' Each plan value has the form "version:code", which LoadDataSet splits apart again.
            ToolsFun.WebDDListFun.SetItems(DDLPlan,
                                        DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, 0, Nothing, Nothing, strToday, 1, ":", False, 2, Nothing, Nothing, False, False),
                                        "......", Nothing, False, True)

            ToolsFun.WebDDListFun.SetItems(DDLWorkDep,
                                            DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing),
                                            "......", Nothing, False, True)

            '單位
            If strModFlag = "2" Then
                '依權限相同職等主管 
                ToolsFun.WebDDListFun.SetItems(DDLBgtDep,
                                                    DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing),
                                                    "......", Nothing, False, True)
            Else
                ' Only the default unit is listed and no "......" entry is added, so a unit is
                ' always selected.
                ToolsFun.WebDDListFun.SetItems(DDLBgtDep,
                                            DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, Nothing, 0, False, Nothing, Nothing),
                                            Nothing, Nothing, False, True)
            End If

            LoadOulData()
        End If
    End Sub

    Private Sub LoadOulData(Optional parOulCode As String = Nothing)
        ' Each Code is the code version and the outlay code joined by ":", and DISTINCT drops the
        ' duplicate pairs.
        ToolsFun.WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", 0, Nothing, Nothing, Nothing, Nothing, Nothing, ":", True, Nothing, Nothing, Nothing),
                                       "......", Nothing, False, False)
    End Sub

    Private Sub LoadDDLData(ByVal parOulYear As Integer)
        Dim dtPlanOutlay As DataTable
        ' The table must have Name and Code columns, because the binding below names them.
        dtPlanOutlay = DB.DbSum.DAT.codPlanOutlayDT.GetPlanCodeDT("=1", Nothing,
                                                          parOulYear, Nothing, Nothing,
                                                          Nothing, 0, False,
                                                          "", Nothing)

        With CBLOutlay
            .DataTextField = "Name"
            .DataValueField = "Code"
            .DataSource = dtPlanOutlay
            .DataBind()
        End With
    End Sub

    ''' <summary>
    ''' The query rows are bound first and then summed, so the grid and the two totals always come
    ''' from the same table.
    ''' </summary>
    Private Sub LoadDataSet()
        Dim dt As DataTable

        Dim Par_OulVer As String = Nothing
        Dim Par_OulCode As String = Nothing

        If DDLPlan.SelectedValue <> "" Then
            ' ":" separates the DDLPlan values, so part 0 is the version and part 1 is the code.
            ' With no plan selected, both stay Nothing and no plan filter is applied.
            Par_OulVer = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(DDLPlan.SelectedValue, 0).Split(":")(0)
            Par_OulCode = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(DDLPlan.SelectedValue, 0).Split(":")(1)
        End If

        ' Every filter taken from a control is passed through the encoding helpers first; the year
        ' box uses the V1 variant, and the last three arguments are fixed.
        dt = GetReserveAllDT(InformationSecurityDefense.Defense_XSS.XSSHtmlEncodeV1(TBYear.Text, 0),
                          Nothing,
                          Par_OulVer,
                          Par_OulCode,
                          InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(DDLWorkDep.SelectedValue, 0),
                          InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(DDLBgtDep.SelectedValue, 0),
                          Nothing,
                          InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(DDLOul.SelectedValue, 0),
                          InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(TBacmWordNum.Text, 0),
                          "1", "0", True)

        DataGrid1.DataSource = dt
        DataGrid1.DataBind()

        Dim dblAcmTotal As Double = 0
        Dim dblLeftTotal As Double = 0

        For i As Integer = 0 To dt.Rows.Count - 1
            ' Only rows whose DoneFlag is 0 are counted; with rows (1000, 400, done 0) and (500,
            ' 500, done 1), the totals are 1,000 and 400.
            If dt.Rows(i)("DoneFlag") = 0 Then
                dblAcmTotal += dt.Rows(i)("acvMoney")
                dblLeftTotal += dt.Rows(i)("TotalMoneyUnPaid")
            End If
        Next

        ' "#,##0" rounds to a whole number and adds thousands separators, so 1234567.6 is shown as
        ' "1,234,568".
        LBVisaTotal.Text = Format(dblAcmTotal, "#,##0")

        LBVisaLeftTotal.Text = Format(dblLeftTotal, "#,##0")
    End Sub

End Class
