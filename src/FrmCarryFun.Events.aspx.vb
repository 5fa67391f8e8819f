' Handles the events of a page that carries budget documents into the next year. DataGrid1 lists
' current-year items and DataGrid2 lists the items already carried over. Row binding formats dates
' and locks rows that are already posted. PreRender then shows one checkbox per run of equal
' document numbers. Deleting from DataGrid2 removes the carried document and then its saved
' reason, and deleting reserve removes the kind '2' payments of the prior-year source voucher
' inside one transaction; both reload both grids afterwards.
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBBaseTool.CodeNameColl
Imports ToolsFun
Imports MyWebTools.ObjCtrlTool
Imports DB.Base.BIZ
Imports DB.DbSum.DAT

Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.SystemData
Imports MyWebTools
Imports DB.BasicData

Partial Public Class FrmCarryFun
    Inherits System.Web.UI.Page

    '刪除年度歸屬支出之付款資料
    Private Sub DeleteCarryOverAcpPayKindData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)
        ' The batch first looks up the source voucher acmBgtAcmNo of the given next-year voucher
        ' and then works in year parAcmYear-1. Example: parAcmYear 99 and parAcmNo 15 with
        ' acmBgtAcmNo 7 deletes the kind '2' payments of year 98, voucher 7.
        Dim strSQL As New System.Text.StringBuilder
        With strSQL
            .Append(" Declare @intAcmBgtNo As Int " & vbCrLf)
            ' If no actMain row matches, @intAcmBgtNo stays NULL and none of the following deletes
            ' match any row.
            .Append(" Select @intAcmBgtNo= acmBgtAcmNo From actMain Where acmYear=@parAcmYear And acmNo=@parAcmNo " & vbCrLf)

            '刪除PayVisa1
            .Append(" Delete FROM actPayVisa1 WHERE acmYear=@parAcmYear -1 AND acmNo=@intAcmBgtNo " & vbCrLf)
            ' Visa rows are deleted before the payment rows, because their IN subqueries read
            ' actPay1 and actPay and would find nothing once those rows were gone.
            .Append(" AND acpPayNo1 IN (SELECT acpPayNo1 FROM actPay1 P1 WHERE P1.acmYear=@parAcmYear-1 AND P1.acmNo=actPayVisa1.acmNo AND P1.acpPayYear=actPayVisa1.acpPayYear AND P1.acpPayNo=actPayVisa1.acpPayNo AND P1.acpPayNo1=actPayVisa1.acpPayNo1 And acpPayKind='2') " & vbCrLf)
            '刪除Pay1
            .Append(" Delete FROM actPay1 WHERE  acmYear=@parAcmYear-1 AND acmNo=@intAcmBgtNo  And acpPayKind='2'" & vbCrLf)
            '刪除Payvisa
            .Append(" DELETE  FROM actPayVisa WHERE acmYear=@parAcmYear-1 AND acmNo=@intAcmBgtNo " & vbCrLf)
            .Append(" AND acpPayNo IN (SELECT acpPayNo FROM actPay WHERE acmYear=@parAcmYear-1 AND acmNo=@intAcmBgtNo And acpPayYear=actPayVisa.acpPayYear And acpPayNo=actPayVisa.acpPayNo And acpPayKind='2')" & vbCrLf)
            '刪除Pay
            .Append(" DELETE FROM actPay WHERE acmYear=@parAcmYear -1 AND acmNo=@intAcmBgtNo And acpPayKind='2'" & vbCrLf)
        End With

        ' The year is sent as SmallInt. GetDBExec runs the batch on the caller's connection and
        ' transaction, so the caller's commit or rollback also covers these deletes.
        Dim FromParameter As New MyDBTools.DBBaseTool.ParameterCollection()
        FromParameter.Add(GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
        FromParameter.Add(GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
        GetDBExec(strSQL.ToString, FromParameter, parSqlCn, parSqlTrans)

    End Sub

    ''' <summary>
    ''' Opens its own connection outside any caller transaction. It removes every reason row for the
    ''' year, voucher and document number, across all acmNo1 values.
    ''' </summary>
    Private Sub DeleteCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0)

        Dim myCmd As New SqlClient.SqlCommand
        Dim strSql As String
        Dim objSqlCn As SqlClient.SqlConnection = MsDbFun.NewConn(Nothing, Nothing)

        objSqlCn.Open()

        strSql = " Delete  From actExtraDtl Where acmYear =@parAcmYear  And acmNo=@parAcmNo And acmWordNum=@parAcmWordNum   "

        With myCmd
            .CommandText = strSql
            .Connection = objSqlCn
            .CommandType = CommandType.Text

            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcmWordNum", parAcmWordNum))
            End With
        End With

        Try

            myCmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed and the command disposed whether or not the delete failed.
            ' Any error was already rethrown to the caller.
            MsDbFun.CloseConn(objSqlCn)
            myCmd.Dispose()
        End Try
    End Sub

    '20090107
    Private Sub UpdateCarryOverReason(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parReason As String, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlTran As SqlClient.SqlTransaction = Nothing, Optional ByRef objSqlCn As SqlClient.SqlConnection = Nothing)

        Dim strSql As String
        ' Deletes and then inserts in one batch, so saving the same acmNo1 twice leaves a single
        ' reason row. parSqlCm must be supplied, because the With block dereferences it.
        strSql = " Delete  From actExtraDtl Where acmYear =@parAcmYear  And acmNo=@parAcmNo  And AcmNo1=@parAcmNo1 And acmWordNum=@parAcmWordNum   "

        strSql += " ; Insert Into actExtraDtl (acmYear, acmNo, acmNo1 ,acmWordNum, acmReason ) Values ( @parAcmYear  , @parAcmNo, @parAcmNo1 , @parAcmWordNum   , @parReason  ) "

        With parSqlCm
            .CommandText = strSql
            .Connection = objSqlCn
            .CommandType = CommandType.Text
            ' The caller's command is reused across calls, so the old parameters are cleared
            ' first; adding the same names again would clash.
            .Parameters.Clear()

            With .Parameters
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlClient.SqlParameter("@parAcmWordNum", parAcmWordNum))
                .Add(New SqlClient.SqlParameter("@parReason", parReason))
            End With

            .ExecuteNonQuery()
        End With

    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound

        '庶務 則不計算預留經費
        If strSysKind = "HPAGFC" Then
            ' This runs before the item-type check, so column 2 is hidden for header and footer
            ' rows as well as data rows.
            e.Item.Cells(2).Style.Value = "display:none"
        End If
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or _
           e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then

            Dim CBdgSelect As CheckBox = CType(e.Item.FindControl("CBdgSelect"), CheckBox)
            Dim CBDel As CheckBox = CType(e.Item.FindControl("CBDel"), CheckBox)
            Dim LabelTemp As Label
            Dim TBTemp As TextBox

            If strSysKind = "HPAGFC" Then
                'if 預留經費不為0 則將付款金額帶入
                TBTemp = CType(ObjCtrlTool.FindCtrl(e.Item, "TBdgReserveMoney"), TextBox)
                ' For HPAGFC any positive reserve is moved into the payable amount. Example:
                ' reserve 500 and unpaid 1200 become reserve 0 and payable 1200.
                If Val(TBTemp.Text) > 0 Then
                    TBTemp.Text = "0"
                    TBTemp = CType(ObjCtrlTool.FindCtrl(e.Item, "TBdgPayableMoney"), TextBox)
                    LabelTemp = CType(ObjCtrlTool.FindCtrl(e.Item, "LBdgTotalMoneyUnPaid"), Label)
                    TBTemp.Text = LabelTemp.Text
                End If
            End If

            '日期轉顯示
            LabelTemp = CType(ObjCtrlTool.FindCtrl(e.Item, "LBdgAcmMarkDate"), Label)
            LabelTemp.Text = BaseBiz.WDateToCDate(LabelTemp.Text)


            '加入該 Control 是否已過帳若過帳則不能拋轉
            LabelTemp = CType(ObjCtrlTool.FindCtrl(e.Item, "LBdgDoneFlag"), Label)
            ' If a row has no done-flag label, its checkboxes keep their current state. A flag
            ' above 0 disables both selecting and deleting the row.
            If LabelTemp IsNot Nothing Then

                If Val(LabelTemp.Text) > 0 Then
                    CBdgSelect.Enabled = False
                    CBDel.Enabled = False
                Else
                    CBdgSelect.Enabled = True
                    CBDel.Enabled = True
                End If
            End If


            ' Mode "2" makes the reason and money boxes read-only. Every other mode makes them
            ' editable.
            If strFunFlag = "2" Then
                SetCtrlEnabled(e.Item, "TBReason", False)
                SetCtrlEnabled(e.Item, "TBdgReserveMoney", False)
                SetCtrlEnabled(e.Item, "TBdgPayableMoney", False)
                SetCtrlEnabled(e.Item, "TBdgAdjustMoney", False)
            Else
                SetCtrlEnabled(e.Item, "TBReason", True)
                SetCtrlEnabled(e.Item, "TBdgReserveMoney", True)
                SetCtrlEnabled(e.Item, "TBdgPayableMoney", True)
                SetCtrlEnabled(e.Item, "TBdgAdjustMoney", True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Compares each row only with the row before it, so rows of one document must be adjacent.
    ''' Example: A, A, B, A shows the checkbox and reason box on rows 1, 3 and 4.
    ''' </summary>
    Private Sub HideCBdgSelect()
        Dim intI As Integer
        Dim strLastWordNum As String = ""
        Dim strWordNum As String = ""

        With DataGrid1
            For intI = 0 To .Items.Count - 1
                strWordNum = GetCtrlVal(DataGrid1.Items(intI), "LBdgAcmWordNum")

                If strLastWordNum = strWordNum Then
                    CType(.Items(intI).FindControl("CBdgSelect"), CheckBox).Visible = False
                    CType(.Items(intI).FindControl("TBReason"), TextBox).Visible = False
                Else
                    CType(.Items(intI).FindControl("CBdgSelect"), CheckBox).Visible = True
                    CType(.Items(intI).FindControl("TBReason"), TextBox).Visible = True
                    strLastWordNum = strWordNum
                End If
            Next
        End With
    End Sub

    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        '刪除DataGrid2
        Dim intI As Integer
        Dim strDoMsg As String
        Dim strAcmWordNum As String
        Dim intAcmYear As Integer
        Dim intAcmBgtAcmNo As Integer
        Dim intRtn As Integer

        With DataGrid2
            For intI = 0 To .Items.Count - 1
                With .Items(intI)
                    ' Rows hidden by HideCBdgSelect2 are not rendered, so only the first row of
                    ' each document can arrive checked.
                    If CType(.FindControl("CBdgSelect2"), CheckBox).Checked And CType(.FindControl("CBdgSelect2"), CheckBox).Enabled Then
                        strAcmWordNum = CType(.FindControl("LBdgAcmWordNum"), Label).Text
                        intAcmYear = CInt(CType(.FindControl("LBdgAcmYear"), Label).Text)
                        ' The label's ToolTip carries last year's voucher number (acmBgtAcmNo),
                        ' the key the reason was saved under; CInt throws if it is blank.
                        intAcmBgtAcmNo = CInt(CType(.FindControl("LBdgAcmWordNum"), Label).ToolTip)
                        ' A negative return means the delete failed, and the message reports that
                        ' value as the reason.
                        intRtn = BudgetDT.DelActNoData(strAcmWordNum, intAcmYear, -1, True, Nothing)
                        ' A refused delete keeps the document, so its reason stays too.
                        If intRtn < 0 Then
                            ' strDoMsg starts as Nothing, which VB concatenates as an empty
                            ' string.
                            strDoMsg = strDoMsg & "動支編號：" & strAcmWordNum & "刪除失敗。(原因：" & intRtn & ")" & vbCrLf
                        Else
                            ' The reason was saved under the previous year and the source voucher,
                            ' so it is deleted with intAcmYear - 1 and the voucher number from the
                            ' ToolTip.
                            DeleteCarryOverReason(strAcmWordNum, intAcmYear - 1, intAcmBgtAcmNo, 0)
                        End If
                    End If
                End With
            Next
        End With
        ' In VB, Nothing <> "" is False, so no message appears when every delete succeeded.
        If strDoMsg <> "" Then WebMsgFun.Show(strDoMsg)


        '重新執行LoadDataSet 一次
        LoadDataSet()
        ' Both grids are reloaded so that deleted documents and their source rows refresh
        ' together.
        LoadDataSetNextYear()

    End Sub

    Private Sub DataGrid2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid2.SelectedIndexChanged

    End Sub

    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or _
        e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then
            '日期轉顯示
            e.Item.Cells(2).Text = BaseBiz.WDateToCDate(InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(e.Item.Cells(2).Text, 0))
        End If
    End Sub

    ''' <summary>
    ''' Uses the same run logic as HideCBdgSelect. A pay count above 0 disables the checkbox,
    ''' because the document already has payments and cannot be deleted.
    ''' </summary>
    Private Sub HideCBdgSelect2()
        Dim intI As Integer
        Dim strLastWordNum As String = ""
        Dim objLBdgAcmWordNum As Label
        Dim objLBdgPayCnt As Label
        With DataGrid2
            For intI = 0 To .Items.Count - 1

                objLBdgAcmWordNum = CType(.Items(intI).FindControl("LBdgAcmWordNum"), Label)
                objLBdgPayCnt = CType(.Items(intI).FindControl("LBdgPayCnt"), Label)

                If strLastWordNum = objLBdgAcmWordNum.Text Then
                    CType(.Items(intI).FindControl("CBdgSelect2"), CheckBox).Visible = False

                    '不為 0 則不能刪除(已作帳)
                    If Val(objLBdgPayCnt.Text & "") > 0 Then
                        CType(.Items(intI).FindControl("CBdgSelect2"), CheckBox).Enabled = False
                    End If

                Else
                    CType(.Items(intI).FindControl("CBdgSelect2"), CheckBox).Visible = True

                    '不為 0 則不能刪除(已作帳)
                    If Val(objLBdgPayCnt.Text & "") > 0 Then
                        CType(.Items(intI).FindControl("CBdgSelect2"), CheckBox).Enabled = False
                    Else
                        CType(.Items(intI).FindControl("CBdgSelect2"), CheckBox).Enabled = True
                    End If

                    strLastWordNum = objLBdgAcmWordNum.Text
                End If

            Next
        End With
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' PreRender runs after the click handlers have rebound the grids, so visibility follows
        ' the final rows.
        HideCBdgSelect()
        HideCBdgSelect2()
    End Sub

    Private Sub BtnList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnList.Click

        ' Mode "1" loads only the current-year grid. Every other mode also loads the next-year
        ' grid.
        If strFunFlag = "1" Then '年度歸屬原預算列出
            LoadDataSet()
        ElseIf strFunFlag = "2" Then
            LoadDataSet()
            LoadDataSetNextYear()
        Else
            LoadDataSet()
            LoadDataSetNextYear()
        End If

        ' The dropdowns are filled for the year after the entered one. An empty year box gives Val
        ' 0 and therefore year 1.
        LoadDDLData(Val(Me.TBYear.Text) + 1)

    End Sub

    Private Function SetOtherCarryOver(ByVal parNextAcmYear As Integer, ByVal parAcmWordNum As String)
    End Function

    Protected Sub BtnDelReserve_Click(sender As Object, e As EventArgs) Handles BtnDelReserve.Click
        Dim command As SqlCommand
        Dim trans As SqlTransaction
        Dim con As SqlConnection
        ' CheckConnection fills the command, transaction and connection by reference. The delete
        ' loop below depends on them.
        CheckConnection(command, trans, con)
        Try
            For Each objItem As DataGridItem In DataGrid2.Items
                Dim objCB As CheckBox = CType(objItem.FindControl("CBdgSelect2"), CheckBox)
                If objCB.Checked And objCB.Enabled Then
                    ' Passes each row's next-year year and voucher. The stored procedure then
                    ' steps back one year to the source voucher itself.
                    DeleteCarryOverAcpPayKindData(CInt(CType(objItem.FindControl("LBdgAcmYear"), Label).Text), CInt(CType(objItem.FindControl("LBdgAcmNo"), Label).Text), command, trans, con)
                End If
            Next
            ' All selected rows commit together. Any failure rolls back every row and rethrows,
            ' and the grids are then not reloaded.
            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Throw ex
        Finally
            ' The connection is closed on both success and failure.
            con.Close()
        End Try
        LoadDataSet()
        LoadDataSetNextYear()
    End Sub

End Class
