' Carries the year-end balances of the commitments listed in DataGrid1 into the next year, all
' inside one SQL transaction. When the first grid row is checked, the rows that share its word
' number form one selected group. For each group row, CarryNextYearMethodV2 reads the grid labels
' and the three entered amounts and checks them against the unpaid total. It then writes pay and
' visa records through the ActPay routines, or through the ActPay1 routines when the row already
' has a pay number. The group is moved to the year in TBNextYear once, on the last grid row, while
' every other row is moved on its own, and strFunFlag decides which of these steps run. Per-row
' errors collect in one message, the transaction is committed after the loop, both data sets are
' reloaded and the message is shown.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports MyDBTools.DBSQLTool
Imports ToolsFun
Imports MyWebTools
Imports DB.BaseSql.DAT
Imports DB.BaseSql.DAT.BasePayVal
Imports DB.BaseSql.DAT.BasePayMDL

Partial Public Class FrmCarryFun
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A row that fails the amount check is reported and skipped, while the other rows still
    ''' commit. An exception instead rolls back everything written so far and is rethrown.
    ''' </summary>
    Private Sub CarryNextYearMethodV2()
        Dim i As Integer
        Dim strMsg As String
        ' These locals are declared outside the loop and only assigned when a label is found, so a
        ' label missing from a row leaves the previous row's value in place.
        Dim intActYear As Integer
        Dim intAcmNo As Integer
        Dim intAcmNoPrv As Integer
        Dim intAcvNo As Integer
        Dim intAcvNo1 As Integer
        Dim intAcpPayNo As Integer, intAcpPayYear As Integer
        Dim intAcmNo1 As Integer
        Dim intAcmNo2 As Integer
        Dim intAcvNo2 As Integer

        Dim intAcvSubNo As Integer
        Dim strAcvPlanCode As String
        Dim strAcvOutlayCode As String
        Dim strAcvOutlayYear As String
        Dim strAcvBgtSourceCode As String
        Dim strAcvAccKind As String
        Dim strAcvBizCode As String
        Dim strBgtDepCode As String
        Dim intResPayNo As Integer
        Dim intResPayNo1 As Integer
        '先檢查畫面資料
        Dim conn As SqlConnection
        Dim command As SqlCommand
        Dim trans As SqlTransaction
        ' CheckConnection fills in command, trans and conn; every data call below takes all three,
        ' so they all share this one transaction.
        CheckConnection(command, trans, conn)
        ' The open is skipped when the connection is already open, so this works in whichever
        ' state CheckConnection leaves it.
        If conn.State = ConnectionState.Closed Then
            conn.Open()
        End If

        Try
            ' Word number and checked state of the first grid row; for every row they decide
            ' whether it belongs to the selected group.
            Dim strSelectWordNum As String = ""
            Dim strSelectCheckd As String = ""

            For i = 0 To DataGrid1.Items.Count - 1
                Dim dgItem As DataGridItem = DataGrid1.Items(i)

                Dim CBDel As CheckBox = dgItem.FindControl("CBDel")
                Dim CBSelect As CheckBox = dgItem.FindControl("CBdgSelect")
                ' Only row 0 sets the group. If its CBdgSelect box is unchecked, strSelectCheckd
                ' is "0" and every row, row 0 included, takes the Else branch below.
                If i = 0 Then
                    strSelectWordNum = ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum")
                    strSelectCheckd = IIf(CBSelect.Checked, "1", "0")
                End If
                '檢查部分，其他部分再說。
                If strSelectCheckd = "1" AndAlso strSelectWordNum = ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum") Then

                    ' Group row: each value is read from its label by control ID, and a control
                    ' that is not found leaves the variable unchanged.
                    Dim lblTemp As System.Web.UI.WebControls.Label
                    lblTemp = dgItem.FindControl("LBdgAcmYear")
                    If Not lblTemp Is Nothing Then
                        ' Empty DataGrid cells render as "&nbsp;", so it is stripped first. Val
                        ' then gives 0 for an empty cell instead of failing.
                        intActYear = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcmNo")
                    If Not lblTemp Is Nothing Then
                        intAcmNo = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcmNoPrv")
                    If Not lblTemp Is Nothing Then
                        intAcmNoPrv = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcvNo")
                    If Not lblTemp Is Nothing Then
                        intAcvNo = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcvNo1")
                    If Not lblTemp Is Nothing Then
                        intAcvNo1 = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcmNo1")
                    If Not lblTemp Is Nothing Then
                        intAcmNo1 = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcmNo2")
                    If Not lblTemp Is Nothing Then
                        intAcmNo2 = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcvNo2")
                    If Not lblTemp Is Nothing Then
                        intAcvNo2 = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcpPayYear")
                    If Not lblTemp Is Nothing Then
                        intAcpPayYear = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcpPayNo")
                    If Not lblTemp Is Nothing Then
                        intAcpPayNo = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcvSubNo")
                    If Not lblTemp Is Nothing Then
                        intAcvSubNo = Val(Replace(lblTemp.Text, "&nbsp;", ""))
                    End If
                    '
                    lblTemp = dgItem.FindControl("LBdgAcvPlanCode")
                    If Not lblTemp Is Nothing Then
                        strAcvPlanCode = Replace(lblTemp.Text, "&nbsp;", "")
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcvOutlayCode")
                    If Not lblTemp Is Nothing Then
                        strAcvOutlayCode = Replace(lblTemp.Text, "&nbsp;", "")
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcvOutlayYear")
                    If Not lblTemp Is Nothing Then
                        strAcvOutlayYear = Replace(lblTemp.Text, "&nbsp;", "")
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcvBgtSourceCode")
                    If Not lblTemp Is Nothing Then
                        strAcvBgtSourceCode = Replace(lblTemp.Text, "&nbsp;", "")
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcvAccKind")
                    If Not lblTemp Is Nothing Then
                        strAcvAccKind = Replace(lblTemp.Text, "&nbsp;", "")
                    End If
                    lblTemp = dgItem.FindControl("LBdgAcvBizCode")
                    If Not lblTemp Is Nothing Then
                        strAcvBizCode = Replace(lblTemp.Text, "&nbsp;", "")
                    End If
                    '
                    lblTemp = dgItem.FindControl("LBdgResPayNo")
                    If Not lblTemp Is Nothing Then
                        ' Unlike most labels, this text is not stripped of "&nbsp;". A zero result
                        ' makes the code below obtain a pay number instead of reusing one.
                        intResPayNo = Val(lblTemp.Text)
                    End If
                    '
                    lblTemp = dgItem.FindControl("LBdgResPayNo1")
                    If Not lblTemp Is Nothing Then
                        ' Same rule for the ActPay1 branch: a zero here sends it to
                        ' GetMaxAcpPayNo1Val.
                        intResPayNo1 = Val(lblTemp.Text)
                    End If
                    '
                    lblTemp = dgItem.FindControl("LBdgBgtDepCode")
                    If Not lblTemp Is Nothing Then
                        strBgtDepCode = Replace(lblTemp.Text, "&nbsp;", "")
                    End If
                    Dim dblAdjustMoney As Double = 0
                    Dim dblReserveMoney As Double = 0
                    Dim dblPayableMoney As Double = 0
                    Dim dblUnPaidTotal As Double
                    '
                    dblUnPaidTotal = Val(Replace(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgTotalMoneyUnPaid"), ",", ""))
                    dblAdjustMoney = Val(Replace(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "TBdgAdjustMoney"), ",", ""))
                    dblReserveMoney = Val(Replace(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "TBdgReserveMoney"), ",", ""))
                    dblPayableMoney = Val(Replace(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "TBdgPayableMoney"), ",", ""))
                    ' A row is rejected when any entered amount is negative or their sum exceeds
                    ' the unpaid total. For example, unpaid 1000 with adjust 200, reserve 300 and
                    ' payable 600 sums to 1100 and fails, while payable 500 sums to 1000 and
                    ' passes. A rejected row writes nothing, and this includes the group move on
                    ' the last row.
                    If dblAdjustMoney < 0 OrElse dblReserveMoney < 0 OrElse dblPayableMoney < 0 OrElse dblAdjustMoney + dblReserveMoney + dblPayableMoney > dblUnPaidTotal Then
                        ' strMsg starts as Nothing, which VB compares equal to "", so the first
                        ' message gets no leading line break.
                        If strMsg <> "" Then strMsg &= vbCrLf
                        ' i is zero-based, so adding 1 gives the row number the user sees.
                        strMsg &= " 第 " & i + 1 & " 保留金額大於剩餘金額，或是輸入負數，故未存檔成功。"
                    Else
                        If dblReserveMoney > 0 Then

                        End If
                        Dim strOutlayCode As String = ""
                        ' Flag "1" or "0" writes the pay records, while the next-year move below
                        ' runs for any flag except "1"; so "0" does both, "1" only writes and
                        ' other values only move.
                        If strFunFlag = "1" OrElse strFunFlag = "0" Then
                            ' Records are written only when payable or reserve is positive. An
                            ' adjustment alone, with both at zero, produces no records and no
                            ' reason update.
                            If dblPayableMoney > 0 OrElse dblReserveMoney > 0 Then
                                Dim j As Integer
                                ' Builds a comma-separated list of the selected CBLOutlay values;
                                ' the Len(Trim()) test keeps a comma from leading the list.
                                For j = 0 To CBLOutlay.Items.Count - 1
                                    If CBLOutlay.Items(j).Selected Then
                                        If Len(Trim(strOutlayCode)) > 0 Then strOutlayCode = strOutlayCode & ","
                                        strOutlayCode = strOutlayCode & CBLOutlay.Items(j).Value
                                    End If
                                Next
                                ' A row whose pay number is zero is written through the ActPay
                                ' routines. A row that has one is written through the ActPay1
                                ' routines under that number.
                                If intAcpPayNo = 0 Then
                                    '原來程式碼
                                    Dim intPayNo As Integer = intResPayNo
                                    ' Reuses the pay number shown in the grid and asks
                                    ' GetNewPayNoVal for one only when it is zero.
                                    If intPayNo = 0 Then
                                        intPayNo = GetNewPayNoVal(intActYear, intAcmNo, intDefYear, command, trans, conn)
                                    End If
                                    ' The delete uses the same year, number and pay number keys as
                                    ' the insert and runs first, so saving this row again rewrites
                                    ' its pay record rather than adding another.
                                    DeleteActPayData(intActYear, intAcmNo, intDefYear, intPayNo, strLoginUserName, command, trans, conn)
                                    ' The record is dated on the last day of intActYear plus 1911;
                                    ' for example, 112 gives "2023/12/31", with month 12 and day
                                    ' 31 also passed separately.
                                    InsertActPayData(intActYear, intAcmNo, intDefYear, intPayNo, 12, 31, (intActYear + 1911) & "/12/31", "2", strBgtDepCode, (intActYear + 1911) & "/12/31", strDefTeamNo, strLoginDepNo, Nothing, strLoginUserName, 0, "結轉保留", 0, 0, Nothing, Nothing, Now, strLoginUserName, Nothing, Nothing, "1", Now.Date, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, -1, command, trans, conn, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing)
                                    ' Clears the visa lines under intAcmNo1 before up to three new
                                    ' ones are inserted.
                                    DeleteActPayVisaData(intActYear, intAcmNo, intDefYear, intPayNo, intAcmNo1, 0, 0, command, trans, conn)
                                        If dblPayableMoney > 0 Then
                                        InsertActPayVisaData(intActYear, intAcmNo, intDefYear, intPayNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, 1, intAcmNoPrv, strAcvPlanCode, strAcvOutlayYear, strAcvOutlayCode, strAcvBgtSourceCode, strAcvAccKind, strAcvBizCode, "0", 0, dblPayableMoney * -1, Nothing, "歲出應付款結轉", Nothing, Nothing, dblPayableMoney, Nothing, Nothing, Nothing, _
                                                         Nothing, Nothing, 0, 0, Nothing, command, trans, conn, Nothing, Nothing, Nothing, "1", Nothing)
                                        End If
                                        If dblReserveMoney > 0 Then
                                            InsertActPayVisaData(intActYear, intAcmNo, intDefYear, intPayNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, 2, intAcmNoPrv, strAcvPlanCode, strAcvOutlayYear, strAcvOutlayCode, strAcvBgtSourceCode, strAcvAccKind, strAcvBizCode, "0", 0, dblReserveMoney * -1, Nothing, "保留數準備結轉", Nothing, Nothing, dblReserveMoney, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, conn, Nothing, Nothing, Nothing, "2", Nothing)
                                        End If
                                        If dblAdjustMoney > 0 Then
                                            InsertActPayVisaData(intActYear, intAcmNo, intDefYear, intPayNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, 3, intAcmNoPrv, strAcvPlanCode, strAcvOutlayYear, strAcvOutlayCode, strAcvBgtSourceCode, strAcvAccKind, strAcvBizCode, "0", 0, 0, Nothing, "結轉釋放預算", Nothing, Nothing, dblAdjustMoney, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, conn)
                                        End If
                                    Else
                                        ' Same pattern in the ActPay1 tables: the grid's second
                                        ' pay number is used, or GetMaxAcpPayNo1Val supplies one
                                        ' when it is zero, all keyed under intAcpPayNo.
                                        Dim intPayNo As Integer = intResPayNo1
                                        If intPayNo = 0 Then
                                        intPayNo = GetMaxAcpPayNo1Val(intActYear, intAcmNo, intDefYear, intAcpPayNo, command, trans, conn)
                                        End If
                                        ' Delete before insert with the same keys, so a repeated
                                        ' save rewrites this sub-record.
                                        DB.OffSet.DAT.DML.DeleteActPay1Data(intActYear, intAcmNo, intAcmNo1, intDefYear, intAcpPayNo, intPayNo, strLoginUserName, command, trans, conn)
                                        DB.OffSet.DAT.DML.InsertActPay1Data(intActYear, intAcmNo, intDefYear, intAcpPayNo, intPayNo, intDefYear, 12, 31, (intActYear + 1911) & "/12/31", (intActYear + 1911) & "/12/31", strDefTeamNo, strBgtDepCode, Nothing, strLoginUserName, 0, "結轉保留", Nothing, Now, strLoginUserName, Nothing, strLoginUserName, "1", Now.Date, 0, Nothing, strLoginUserName, 0, Nothing, command, trans, conn, Nothing, "2")
                                        '
                                        DB.OffSet.DAT.DML.DeleteActPayVisa1Data(intActYear, intAcmNo, intDefYear, intAcpPayNo, intPayNo, intAcmNo1, command, trans, conn)
                                        ' Visa1 lines use the same 1, 2, 3 numbering and signs as
                                        ' the ActPay branch, and they also carry intAcvSubNo.
                                        If dblPayableMoney > 0 Then
                                            DB.OffSet.DAT.DML.InsertActPayVisa1Data(intActYear, intAcmNo, intDefYear, intAcpPayNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, intAcvSubNo, intAcmNoPrv, intPayNo, 1, strAcvPlanCode, strAcvOutlayYear, strAcvOutlayCode, strAcvBgtSourceCode, strAcvAccKind, strAcvBizCode, "0", 0, dblPayableMoney * -1, "歲出應付數結轉", Nothing, Nothing, dblPayableMoney, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, conn, "1", Nothing, Nothing)
                                        End If
                                        If dblReserveMoney > 0 Then
                                            DB.OffSet.DAT.DML.InsertActPayVisa1Data(intActYear, intAcmNo, intDefYear, intAcpPayNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, intAcvSubNo, intAcmNoPrv, intPayNo, 2, strAcvPlanCode, strAcvOutlayYear, strAcvOutlayCode, strAcvBgtSourceCode, strAcvAccKind, strAcvBizCode, "0", 0, dblReserveMoney * -1, "保留數準備結轉", Nothing, Nothing, dblReserveMoney, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, conn, "2", Nothing, Nothing)
                                        End If
                                        If dblAdjustMoney > 0 Then
                                            DB.OffSet.DAT.DML.InsertActPayVisa1Data(intActYear, intAcmNo, intDefYear, intAcpPayNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, intAcvSubNo, intAcmNoPrv, intPayNo, 3, strAcvPlanCode, strAcvOutlayYear, strAcvOutlayCode, strAcvBgtSourceCode, strAcvAccKind, strAcvBizCode, "0", 0, 0, "結轉釋放預算", Nothing, Nothing, dblAdjustMoney, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, conn)
                                        End If

                                    End If

                                    ' Saves the trimmed reason text for this row. It runs after
                                    ' either branch, but only when payable or reserve is positive.
                                    UpdateCarryOverReason(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum"), intActYear, intAcmNo, intAcmNo1, Trim(CType(dgItem.FindControl("TBReason"), TextBox).Text), command, trans, conn)

                                End If

                            End If
                        ' The group is moved to the next year only once, when the current row is
                        ' the last grid row, using that row's word number and numbers. A group
                        ' that does not reach the last row, or whose last row fails the amount
                        ' check, is not moved here.
                        If i = DataGrid1.Items.Count - 1 Then
                            If strFunFlag <> "1" Then
                                ' Moves the word number to the year typed in TBNextYear. A
                                ' negative result is a failure code shown to the user, and any
                                ' other result is passed on to UpdateCarryOverData.
                                Dim intResult As Integer = DB.DbSum.DAT.BudgetDT.ActNoToNextYearRestV2(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum"), intActYear, -1, True, conn, Nothing, Val(TBNextYear.Text), "1", trans)
                                If intResult < 0 Then
                                    If strMsg <> "" Then strMsg &= vbCrLf
                                    strMsg &= "動支編號：" & ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum") & "更新失敗。(原因：" & intResult & ")"
                                Else
                                    UpdateCarryOverData(intActYear, intAcmNo, intAcpPayYear, intResult, command, trans, conn, -1, -1)
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Rows outside the selected group are still moved to the next year one by one,
                    ' unless the flag is "1", under their own year and numbers.
                    intActYear = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcmYear"))
                    ' Only the year, number and pay year are read for a row outside the group; its
                    ' amounts are not checked and no pay records are written for it.
                    intAcmNo = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcmNo"))
                    intAcpPayYear = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcpPayYear"))
                    ' Each ungrouped row is moved and updated with its own values, so several such
                    ' rows each make a separate call.
                    If strFunFlag <> "1" Then
                        Dim intResult As Integer = DB.DbSum.DAT.BudgetDT.ActNoToNextYearRestV2(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum"), intActYear, -1, True, conn, Nothing, Val(TBNextYear.Text), "1", trans)
                        If intResult < 0 Then
                            If strMsg <> "" Then strMsg &= vbCrLf
                            strMsg &= "動支編號：" & ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum") & "更新失敗。(原因：" & intResult & ")"
                        Else
                            UpdateCarryOverData(intActYear, intAcmNo, intAcpPayYear, intResult, command, trans, conn, -1, -1)
                        End If
                    End If
                End If

                dgItem = Nothing
            Next
            ' The commit happens once, after every row, even when some rows were rejected, because
            ' those rows wrote nothing.
            trans.Commit()
            ' With rejected rows, the message lists each of them and then adds that the rest were
            ' saved.
            If strMsg = "" Then strMsg = "更新成功。" Else strMsg &= vbCrLf & "其他則資料更新成功。"
            ' Both grids are reloaded after the commit, so the page shows the saved state next to
            ' the message.
            LoadDataSet()
            LoadDataSetNextYear()
            WebMsgFun.Show(strMsg)

        Catch ex As System.Exception
            ' After the commit the transaction has no connection and nothing to roll back.
            If trans.Connection IsNot Nothing Then trans.Rollback()
            Throw ex
        Finally
            ' Runs on both success and failure, closing the connection before disposing the
            ' command, transaction and connection that CheckConnection supplied.
            conn.Close()
            command.Dispose()
            trans.Dispose()
            conn.Dispose()
        End Try
    End Sub


End Class
