Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports ToolsFun
Imports InformationSecurityDefense
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.UI

Partial Public Class FrmCarryFun
    Inherits System.Web.UI.Page


#Region "后续年度Begin"
    ''' <summary>
    ''' Fills DataGrid2 with the following year's carry-over lines and totals their acvMoney into
    ''' LBCarryTotal.
    ''' </summary>
    Private Sub LoadDataSetNextYear()
        Dim dsNextYear As DataTable
        Dim Par_OulVer As String
        Dim Par_OulCode As String
        ' The plan value must hold a colon, with the version before it and the code after it. When
        ' nothing is selected, both stay Nothing and no plan filter is applied.
        If Not DDLPlan.SelectedValue = "" Then
            Par_OulVer = Defense_XSS.XSSHtmlEncode(DDLPlan.SelectedValue, 0).Split(":")(0)
            Par_OulCode = Defense_XSS.XSSHtmlEncode(DDLPlan.SelectedValue, 0).Split(":")(1)
        End If


        ' TBYear must be numeric, or CDbl throws; 2023 queries 2024. Final kind "" skips the
        ' final-kind filter, and False keeps fully paid lines.
        dsNextYear = GetReserveAllDT(CDbl(Me.TBYear.Text) + 1, 1, Par_OulVer, Par_OulCode, Defense_XSS.XSSHtmlEncode(DDLWorkDep.SelectedValue, 0), Defense_XSS.XSSHtmlEncode(DDLBgtDep.SelectedValue, 0), Nothing, Defense_XSS.XSSHtmlEncode(DDLOul.SelectedValue, 0), Defense_XSS.XSSHtmlEncode(TBacmWordNum.Text, 0), "1", "", False)
        Me.DataGrid2.DataSource = dsNextYear
        Me.DataGrid2.DataBind()

        Dim sumApply As Double = 0
        Dim i As Integer
        ' Appending "" lets Val read a null as 0. For example, 1000, null and 250 add up to 1250
        ' and display as "1,250".
        For i = 0 To dsNextYear.Rows.Count - 1
            sumApply = sumApply + Val(dsNextYear.Rows(i)("acvMoney") & "")
        Next
        Me.LBCarryTotal.Text = Format(sumApply, "#,##0")
    End Sub
#End Region

#Region "后续年度End"

#Region "Public Function"

    Private Function GetReserveDT(ByVal parYear As Integer, _
                                  Optional ByVal parAcmBgtKind As String = Nothing, _
                                  Optional ByVal parOulYear As Integer = 0, _
                                  Optional ByVal parPlanCode As String = Nothing, _
                                  Optional ByVal parWorkDep As String = Nothing, _
                                  Optional ByVal parBgtDepCode As String = Nothing, _
                                  Optional ByVal parFieldTxt As String = Nothing, _
                                  Optional ByVal parOulCode As String = Nothing, _
                                  Optional ByVal parAcmWordNum As String = Nothing) As DataTable
        ' Plan and outlay codes keep only the part after the first colon, so "A:123" becomes
        ' "123". Because IndexOf must be above 0, a value that starts with a colon is kept whole.
        Dim strPCode As String
        If Not parPlanCode = Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                strPCode = parPlanCode.Split(":")(1)
            Else
                strPCode = parPlanCode

            End If

        End If
        Dim strOulCode As String
        If Not parOulCode = Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                strOulCode = parOulCode.Split(":")(1)
            Else
                strOulCode = parOulCode
            End If
        End If
        ' Unlike the next-year load, this call fixes final kind "0" and drops lines with no money
        ' left.
        Dim Sql As String = GetReserveSql(parYear, parAcmBgtKind, parOulYear, strPCode, parWorkDep, parBgtDepCode, parFieldTxt, strOulCode, parAcmWordNum, strCntTmpPayFlag, "0", True, False)
        Return MsDbFun.GetDbTable(Sql, Nothing, Nothing, Nothing, -1)
    End Function

#End Region
#End Region
    ''' <summary>
    ''' WithEvents lets the Handles clauses in this class attach to these page controls.
    ''' </summary>
    Protected WithEvents TBYear As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBacmWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLBgtDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLWorkDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLPlan As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLOul As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LBCarryTotal As System.Web.UI.WebControls.Label

    Protected WithEvents DataGrid2 As System.Web.UI.WebControls.DataGrid
End Class
