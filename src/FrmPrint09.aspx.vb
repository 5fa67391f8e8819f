' Serves a second report page built like FrmPrint, with a session check, a menu rights check, an
' end date prefilled from the session year and an Excel download on print. Its print step calls
' ShowRpt09V1 for the session year itself, not the following year. Page_Load fills intDefYear and
' strRptFlag on every request, including the button's postback, so the click handler sees current
' values.
Imports ToolsFun.MsDbFun '取得資料庫的連線
Imports System.Data.SqlClient
Imports System.Data
Imports MyWebTools.WebTools
Imports ToolsFun.WebMsgFun
Imports DB.LSBAct.DAT
Imports ExcelHelper
Imports DB.Base.BIZ.BaseBiz
Public Class FrmPrint09
    Inherits System.Web.UI.Page
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim strRptFlag As String
#Region "Init Event"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '檢查使用者權限
        BasicData.CheckSession(Me, Session("Default_UserName"), UserRoleType_1)
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        '設定年度
        LBAcmYear.Text = intDefYear & "年度資料"
        If Not IsPostBack Then TBEDate.Text = (intDefYear + 1) & "/12/31"
        '--------------------------------------
        '20151021 權控
        Dim arryMode As String()
        Dim I As Integer
        Dim strMenuID As String = Request.QueryString("MenuID")
        If Not strMenuID = Nothing Then

        End If
        '20151102 權控 -------
        Dim sysMenu As Collections.SortedList
        sysMenu = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID, Nothing)
        ' A null or missing PK_MnuNo becomes "" after the append, so a request without a valid
        ' MenuID is refused and the response ends here.
        If (sysMenu("PK_MnuNo") & "") = "" Then
            Call ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        Else
            ' Entries look like key=value separated by &. An empty mnuMode yields one empty entry
            ' that matches nothing, leaving strRptFlag Nothing.
            arryMode = Split(sysMenu("mnuMode") & "", "&")
            For I = 0 To UBound(arryMode)
                Dim KEY As String = LCase(Split(arryMode(I), "=")(0))
                If KEY = LCase("RptFlag") Then strRptFlag = Split(arryMode(I), "=")(1) & ""
            Next
        End If
        '------權控
        If Not IsPostBack Then
            ' With today in 2024 (113 after subtracting 1911), Default_Year 112 gives 112/12/31.
            ' Default_Year 113 or later converts the last day of the current month with
            ' WDateToCDate.
            If Date.Today.Year - 1911 > intDefYear Then
                TBEDate.Text = intDefYear & "/12/31"
            Else
                TBEDate.Text = WDateToCDate((intDefYear + 1911) & "/" & Date.Today.Month & "/" & DateTime.DaysInMonth(intDefYear + 1911, Date.Today.Month))
            End If

        End If
        '設定年度
        LBAcmYear.Text = intDefYear & "年度資料"
        ' On the first load this comes after the branch above, so the page opens with it:
        ' Default_Year 113 gives 114/12/31. A postback keeps the date the user entered.
        If Not IsPostBack Then TBEDate.Text = (intDefYear + 1) & "/12/31"
        '-------------------


    End Sub
#End Region

    Protected Sub BtnPrint_Click(sender As Object, e As EventArgs) Handles BtnPrint.Click
        Dim MyConn As SqlConnection = NewConn(Nothing, Nothing)
        Dim MyRpt As DataTable
        MyConn.Open()
        Try
            ' Unlike FrmPrint, this passes intDefYear unchanged, with TBEDate as the end date.
            ' Finally closes the connection even if the query throws.
            MyRpt = ReportsClass.ShowRpt09V1(intDefYear, Nothing, Nothing, TBEDate.Text, Nothing, 0, Nothing, MyConn)
        Finally
            CloseConn(MyConn)
        End Try
        ' RptFlag 9 gives Report09.xls through the "0#" format. A missing flag makes Val return 0,
        ' so the name is Report00.xls.
        ShowExcelObj.ShowExcel(MyRpt, "Report" & Format(Val(strRptFlag), "0#") & ".xls", Nothing, True, Nothing, True, Nothing, 1, 0, "1", Nothing, Nothing)
    End Sub
    Private Sub LoadDDLAcmYear()
        Dim strSelect As String
        strSelect = " Select Distinct acmYear From actMain Order By "

    End Sub
End Class
