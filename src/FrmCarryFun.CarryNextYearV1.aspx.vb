' Carries checked budget-commitment rows from DataGrid1 into the next year, writing every change
' through one SQL transaction that CheckConnection supplies. ReserveMethod reads keys and three
' amounts from each selected row and hands them to ActReserveData.InsertData, committing once
' after the loop. CarryNextYearMethodV1 either undoes a row's reserved pay record or validates the
' row's amounts and writes a year-end pay record with up to two visa lines, then, depending on
' strFunFlag, calls ActNoToNextYearRestV1. A row that fails validation is reported in a message
' while the other rows still go through, and an exception rolls back the whole batch. Both methods
' close and dispose the command, transaction and connection in Finally.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports MyWebTools
Imports ToolsFun

Partial Class FrmCarryFun
    Inherits System.Web.UI.Page

#Region " Web 表單設計工具產生的程式碼 "

    ''' <summary>
    ''' The values of the selected items are joined with commas into the outlay code list passed to
    ''' ActNoToNextYearRestV1, so selecting items "A" and "B" gives "A,B".
    ''' </summary>
    Protected WithEvents CBLOutlay As System.Web.UI.WebControls.CheckBoxList
    ''' <summary>
    ''' Each row carries its keys in labels and its editable amounts in text boxes, and both methods
    ''' read them by control ID.
    ''' </summary>
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' Parsed with Val as the target year for ActNoToNextYearRestV1, so text that does not start
    ''' with a number gives 0.
    ''' </summary>
    Protected WithEvents TBNextYear As System.Web.UI.WebControls.TextBox

#End Region

    ''' <summary>
    ''' The year under which pay records are deleted, numbered and written, as distinct from the
    ''' row's own year.
    ''' </summary>
    Private intDefYear As Integer
    Private strDefTeamNo As String
    ''' <summary>
    ''' Written as the acting user on the pay records and passed along when a pay record is deleted.
    ''' </summary>
    Private strLoginUserName As String
    Private strLoginDepNo As String
    '0:正常動支核准， 1:保留結轉， 2:動支檢查還復
#Region " 動支核准作業 "

    '手動批次結轉
    Private Sub ReserveMethod()
        ' Writes one reserve row per selected grid row, and every row shares one transaction so
        ' the batch succeeds or fails as a whole.
        Dim intCount As Integer = 0
        Dim strRes As String = ""
        Dim strMsg As String = ""
        Dim intAcm_Year, intAcm_No, intAcm_No_Prv As Integer
        Dim intAcv_No As Integer
        Dim intAcm_No1, intAcv_No1, intAcm_No2, intAcv_No2 As Integer
        Dim intAcpPay_Year, intAcpPay_No As Integer
        Dim intAcv_SubNo As Integer
        Dim strCmdText As String
        Dim objPayConn As SqlClient.SqlConnection
        Dim objSqlCmd As SqlClient.SqlCommand
        Dim objSqlTran As SqlClient.SqlTransaction
        Dim blnExistPayData As Boolean
        ' CheckConnection fills the command, transaction and connection by reference, and
        ' InsertData reuses all three for every row.
        blnExistPayData = MyDBTools.DBSQLTool.CheckConnection(objSqlCmd, objSqlTran, objPayConn)
        Dim dblAdjustMoney As Double = 0
        Dim dblDefMoney As Double = 0
        Dim dblTotalMoney As Double = 0

        Dim strLastWordNum As String = ""
        Dim strCurWordNum As String = ""

        Dim dgItem As DataGridItem
        Try
            For i As Integer = 0 To DataGrid1.Items.Count - 1
                dgItem = DataGrid1.Items(i)
                intCount = Val(ObjCtrlTool.GetCtrlVal(dgItem, "CBdgSelect") & "")
                strCmdText = ObjCtrlTool.GetCtrlVal(dgItem, "CBdgSelect")
                ' A row is written only when its select control reports "1", so any other value,
                ' including an empty one, skips it.
                If strCmdText = "1" Then
                    intAcm_Year = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcmYear") & "")
                    intAcm_No = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcmNo") & "")
                    intAcm_No_Prv = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcmNoPrv") & "")
                    intAcv_No = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcvNo") & "")

                    intAcm_No1 = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcmNo1") & "")
                    intAcv_No1 = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcvNo1") & "")

                    intAcm_No2 = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcmNo2") & "")
                    intAcv_No2 = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcvNo2") & "")

                    intAcpPay_Year = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcpPayYear") & "")
                    intAcpPay_No = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcpPayNo") & "")

                    intAcv_SubNo = Val(ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcvSubNo") & "")


                    ' Separators are removed before Val because Val stops at the first comma:
                    ' "1,250" would give 1 instead of 1250.
                    dblAdjustMoney = Val(Replace(ObjCtrlTool.GetCtrlVal(dgItem, "TBdgAdjustMoney") & "", ",", ""))
                    dblDefMoney = Val(Replace(ObjCtrlTool.GetCtrlVal(dgItem, "TBdgReserveMoney") & "", ",", ""))
                    dblTotalMoney = Val(Replace(ObjCtrlTool.GetCtrlVal(dgItem, "TBdgPayableMoney") & "", ",", ""))

                    ' Runs inside the shared transaction, so if a later row throws, the rollback
                    ' also removes the rows already inserted.
                    ActReserveData.InsertData(intAcm_Year, intAcm_No, intAcv_No, intAcm_No1, intAcv_No1, intAcm_No2, intAcv_No2, intAcpPay_Year, intAcpPay_No, intAcv_SubNo, 0, 0, dblDefMoney, dblTotalMoney, dblAdjustMoney, objSqlCmd, objPayConn, objSqlTran)

                    strCurWordNum = ObjCtrlTool.GetCtrlVal(dgItem, "LBdgAcmWordNum") & ""

                    If i = 0 Then strLastWordNum = strCurWordNum
                    If strLastWordNum <> strCurWordNum OrElse i = DataGrid1.Items.Count - 1 Then
                        strLastWordNum = strCurWordNum

                    End If
                End If
            Next
            ' One commit covers every row; an exception rolls all of them back.
            objSqlTran.Commit()
        Catch ex As Exception
            objSqlTran.Rollback()
            Throw ex
        Finally
            ' Runs on both success and failure, so the connection is released even when the
            ' exception is rethrown.
            objPayConn.Close()
            objSqlCmd.Dispose()
            objSqlTran.Dispose()
            objPayConn.Dispose()
        End Try
    End Sub

    '結轉次年度
    Private Sub CarryNextYearMethodV1()
        ' Each row is handled one of two ways: a checked CBDel undoes its reserved pay record, and
        ' a checked, enabled CBdgSelect carries it over; CBDel wins when both are set.
        Dim intCount As Integer = 0
        Dim strRes As String = ""
        Dim strMsg As String = ""
        Dim intAcm_Year, intAcm_No, intAcm_No_Prv As Integer
        Dim intAcv_No As Integer
        Dim intAcm_No1, intAcv_No1, intAcm_No2, intAcv_No2 As Integer
        Dim intAcpPay_Year, intAcpPay_No As Integer
        Dim intAcv_SubNo As Integer
        Dim strAcvPlanCode, strAcvOutlayCode, strAcvOutlayYear, strAcvBgtSourceCode As String
        Dim strAcvAccKind, strAcvBizCode As String
        Dim objPayConn As SqlClient.SqlConnection
        Dim objSqlCmd As SqlClient.SqlCommand
        Dim objSqlTran As SqlClient.SqlTransaction
        ' The three objects are filled by reference here and then shared by every delete, insert
        ' and carry call below.
        MyDBTools.DBSQLTool.CheckConnection(objSqlCmd, objSqlTran, objPayConn)
        Dim strBgtDepCode As String
        Dim intResPayNo As Integer

        Dim lbl As Label
        ' Opens the connection only if CheckConnection left it closed, so that no command runs on
        ' a closed connection.
        If objPayConn.State = ConnectionState.Closed Then objPayConn.Open()
        Try
            Dim dgItem As DataGridItem
            For i As Integer = 0 To DataGrid1.Items.Count - 1
                dgItem = DataGrid1.Items(i)
                Dim cb As CheckBox = dgItem.FindControl("CBDel")

                Dim cbSelect As CheckBox = dgItem.FindControl("CBdgSelect")
                ' A disabled select box is ignored even when checked, so such a row with CBDel
                ' unchecked is skipped entirely.
                If cb.Checked = True OrElse (cbSelect.Checked = True And cbSelect.Enabled = True) Then
                    lbl = dgItem.FindControl("LBdgAcmYear")
                    ' These variables are declared outside the loop, so if a label is missing, the
                    ' value read from the previous processed row remains.
                    If Not lbl Is Nothing Then
                        intAcm_Year = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If
                    lbl = dgItem.FindControl("LBdgAcmNo")
                    If Not lbl Is Nothing Then
                        intAcm_No = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If
                    lbl = dgItem.FindControl("LBdgAcmNoPrv")
                    If Not lbl Is Nothing Then
                        intAcm_No_Prv = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If

                    lbl = dgItem.FindControl("LBdgAcvNo")
                    If Not lbl Is Nothing Then
                        intAcv_No = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If
                    lbl = dgItem.FindControl("LBdgAcvNo1")
                    If Not lbl Is Nothing Then
                        intAcv_No1 = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If
                    lbl = dgItem.FindControl("LBdgAcmNo1")
                    If Not lbl Is Nothing Then
                        intAcm_No1 = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If

                    lbl = dgItem.FindControl("LBdgAcmNo2")
                    If Not lbl Is Nothing Then
                        intAcm_No2 = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If
                    lbl = dgItem.FindControl("LBdgAcvNo2")
                    If Not lbl Is Nothing Then
                        intAcv_No2 = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If

                    lbl = dgItem.FindControl("LBdgAcpPayYear")
                    If Not lbl Is Nothing Then
                        intAcpPay_Year = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If
                    lbl = dgItem.FindControl("LBdgAcpPayNo")
                    If Not lbl Is Nothing Then
                        intAcpPay_No = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If

                    lbl = dgItem.FindControl("LBdgAcvSubNo")
                    If Not lbl Is Nothing Then
                        intAcv_SubNo = Val(Replace(lbl.Text, "&nbsp;", ""))
                    End If

                    lbl = dgItem.FindControl("LBdgAcvPlanCode")
                    If Not lbl Is Nothing Then
                        ' Empty grid cells render as "&nbsp;". Stripping it keeps that text out of
                        ' the codes written below.
                        strAcvPlanCode = Replace(lbl.Text, "&nbsp;", "")
                    End If
                    lbl = dgItem.FindControl("LBdgAcvOutlayCode")
                    If Not lbl Is Nothing Then
                        strAcvOutlayCode = Replace(lbl.Text, "&nbsp;", "")
                    End If

                    lbl = dgItem.FindControl("LBdgAcvOutlayYear")
                    If Not lbl Is Nothing Then
                        strAcvOutlayYear = Replace(lbl.Text, "&nbsp;", "")
                    End If
                    lbl = dgItem.FindControl("LBdgAcvBgtSourceCode")
                    If Not lbl Is Nothing Then
                        strAcvBgtSourceCode = Replace(lbl.Text, "&nbsp;", "")
                    End If

                    lbl = dgItem.FindControl("LBdgAcvAccKind")
                    If Not lbl Is Nothing Then
                        strAcvAccKind = Replace(lbl.Text, "&nbsp;", "")
                    End If
                    lbl = dgItem.FindControl("LBdgAcvBizCode")
                    If Not lbl Is Nothing Then
                        strAcvBizCode = Replace(lbl.Text, "&nbsp;", "")
                    End If

                    lbl = dgItem.FindControl("LBdgResPayNo")
                    If Not lbl Is Nothing Then
                        ' Holds 0 when the row has no reserved pay number yet. That decides
                        ' whether an undo has anything to delete and whether a new number is
                        ' requested below.
                        intResPayNo = Val(lbl.Text)
                    End If

                    lbl = dgItem.FindControl("LBdgBgtDepCode")
                    If Not lbl Is Nothing Then
                        strBgtDepCode = Replace(lbl.Text, "&nbsp;", "")
                    End If

                    ' Undo only acts when a pay number exists; a row marked for deletion with no
                    ' number writes nothing.
                    If cb.Checked = True Then
                        '如果勾選軟刪除，還復
                        If intResPayNo > 0 Then
                            ' Removes the pay record first, then its visa lines, both keyed by the
                            ' row's year and number, intDefYear and the pay number.
                            DB.BaseSql.DAT.BasePayMDL.DeleteActPayData(intAcm_Year, intAcm_No, intDefYear, intResPayNo, strLoginUserName, objSqlCmd, objSqlTran, objPayConn)
                            DB.BaseSql.DAT.BasePayMDL.DeleteActPayVisaData(intAcm_Year, intAcm_No, intDefYear, intResPayNo, intAcm_No1, 0, 0, objSqlCmd, objSqlTran, objPayConn)
                        End If
                    ElseIf cbSelect.Checked = True And cbSelect.Enabled = True Then
                        Dim dblTotalMoneyUnPaid As Double = 0
                        Dim dblTotalMoneyUnPaidAct As Double = 0

                        ' The unpaid amount comes from a read-only label, while the adjustment and
                        ' the reserve come from text boxes the user edits.
                        Dim dblTotalMoneyUnPaidReal As Double = Val(Replace(DirectCast(dgItem.FindControl("LBdgTotalMoneyUnPaid"), Label).Text, ",", ""))
                        Dim dblAdjustMoney As Double = Val(Replace(DirectCast(dgItem.FindControl("TBdgAdjustMoney"), TextBox).Text, ",", ""))
                        Dim dblDefMoney As Double = Val(Replace(DirectCast(dgItem.FindControl("TBdgReserveMoney"), TextBox).Text, ",", ""))

                        Dim rc As Integer
                        ''check 保留數不能大於 實際未付數+調整數
                        If (dblAdjustMoney < 0 OrElse dblDefMoney < 0) OrElse dblAdjustMoney + dblDefMoney > dblTotalMoneyUnPaidReal Then
                            ' Each failure message goes on its own line.
                            If strMsg <> "" Then strMsg += vbCrLf
                            strMsg = strMsg & "簽証編號：" & ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum") & " 保留金額大於剩餘金額，或是輸入負數，故未存檔成功。"
                        Else
                            ' The residual is the unpaid amount minus the reserve minus the
                            ' adjustment, so 1000 − 600 − 300 = 100, and it becomes the type 1
                            ' visa line.
                            dblTotalMoneyUnPaidAct = Val(Replace(DirectCast(dgItem.FindControl("LBdgTotalMoneyUnPaid"), Label).Text, ",", "")) - Val(Replace(DirectCast(dgItem.FindControl("TBdgReserveMoney"), TextBox).Text, ",", "")) - Val(Replace(DirectCast(dgItem.FindControl("TBdgAdjustMoney"), TextBox).Text, ",", ""))
                            dblDefMoney = Val(Replace(DirectCast(dgItem.FindControl("TBdgReserveMoney"), TextBox).Text, ",", ""))

                            '調整數結轉次年度
                            Dim strOutLayCode As String = ""
                            ' Pay records are written only for flags "0" and "1". With any other
                            ' flag strOutLayCode stays empty when it reaches
                            ' ActNoToNextYearRestV1.
                            If strFunFlag = "1" OrElse strFunFlag = "0" Then
                                ' Skips the write when there is nothing to carry: 1000 − 700 − 300
                                ' = 0 with reserve 700 is still written because the reserve is
                                ' positive, but a zero residual with zero reserve writes nothing.
                                If dblTotalMoneyUnPaidAct > 0 OrElse dblDefMoney > 0 Then
                                    For k As Integer = 0 To CBLOutlay.Items.Count - 1
                                        If CBLOutlay.Items(k).Selected = True Then
                                            If Len(Trim(strOutLayCode)) > 0 Then strOutLayCode += ","
                                            strOutLayCode += CBLOutlay.Items(k).Value
                                        End If
                                    Next
                                    Dim intResPayNo1 As Integer = intResPayNo
                                    ' An existing pay number on the row is reused. A new one is
                                    ' requested only when the row has none, inside the shared
                                    ' transaction so it sees the rows written before it.
                                    If intResPayNo1 = 0 Then
                                        ' A new number is requested only when the row has none,
                                        ' inside the shared transaction so it sees the rows
                                        ' written earlier in this batch.
                                        intResPayNo1 = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal(intAcm_Year, intAcm_No, intDefYear, objSqlCmd, objSqlTran, objPayConn)
                                    End If
                                    ' Deletes under the same keys before inserting, so running the
                                    ' carry again for a row replaces its earlier record instead of
                                    ' adding a second one.
                                    DB.BaseSql.DAT.BasePayMDL.DeleteActPayData(intAcm_Year, intAcm_No, intDefYear, intResPayNo1, strLoginUserName, objSqlCmd, objSqlTran, objPayConn)
                                    ' Dated the last day of the row's year plus 1911, so year 112
                                    ' gives "2023/12/31", with month 12 and day 31 also passed
                                    ' separately.
                                    DB.BaseSql.DAT.BasePayMDL.InsertActPayData(intAcm_Year, intAcm_No, intDefYear, intResPayNo1, 12, 31, intAcm_Year + 1911 & "/12/31", "2", strBgtDepCode, intAcm_Year + 1911 & "/12/31", strDefTeamNo, strLoginDepNo, Nothing, strLoginUserName, 0, "結轉保留", 0, 0, Nothing, Nothing, DateTime.Now, strLoginUserName, Nothing, Nothing, "1", Date.Today.Date, 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, -1, objSqlCmd, objSqlTran, objPayConn, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing)
                                    ' Clears existing visa lines for this pay number before
                                    ' writing at most two new ones.
                                    DB.BaseSql.DAT.BasePayMDL.DeleteActPayVisaData(intAcm_Year, intAcm_No, intDefYear, intResPayNo1, intAcm_No1, 0, 0, objSqlCmd, objSqlTran, objPayConn)
                                    If dblTotalMoneyUnPaidAct > 0 Then
                                        ' The type 1 line carries the residual amount and is
                                        ' written only when the residual is positive.
                                        DB.BaseSql.DAT.BasePayMDL.InsertActPayVisaData(intAcm_Year, intAcm_No, intDefYear, intResPayNo1, intAcv_No, intAcm_No1, intAcv_No1, intAcm_No2, intAcv_No2, 1, intAcm_No_Prv, strAcvPlanCode, strAcvOutlayYear, strAcvOutlayCode, strAcvBgtSourceCode, strAcvAccKind, strAcvBizCode, "0", 0, 0, Nothing, "保留調整數結轉", Nothing, Nothing, dblTotalMoneyUnPaidAct, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, objSqlCmd, objSqlTran, objPayConn, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    End If
                                    If dblDefMoney > 0 Then
                                        ' The type 2 line carries the reserve and passes it both
                                        ' negated and as is, so a reserve of 600 is sent as −600
                                        ' and 600.
                                        DB.BaseSql.DAT.BasePayMDL.InsertActPayVisaData(intAcm_Year, intAcm_No, intDefYear, intResPayNo1, intAcv_No, intAcm_No1, intAcv_No1, intAcm_No2, intAcv_No2, 2, intAcm_No_Prv, strAcvPlanCode, strAcvOutlayYear, strAcvOutlayCode, strAcvBgtSourceCode, strAcvAccKind, strAcvBizCode, "0", 0, dblDefMoney * -1, Nothing, "保留數準備結轉", Nothing, Nothing, dblDefMoney, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, objSqlCmd, objSqlTran, objPayConn, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    End If
                                    Dim strCarryWordNum As String = ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum")
                                    ' Records the trimmed reason text under the row's word number
                                    ' and keys after the pay lines are written.
                                    Call UpdateCarryOverReason(strCarryWordNum, intAcm_Year, intAcm_No, intAcm_No1, Trim(DirectCast(dgItem.FindControl("TBReason"), TextBox).Text), Nothing, Nothing, Nothing)
                                End If

                            End If

                            ' Runs for every flag except "1", so flag "0" gets both the pay
                            ' records and this call, and other flags get only this call. A
                            ' negative return code is added to the message without stopping the
                            ' loop.
                            If strFunFlag <> "1" Then
                                rc = DB.DbSum.DAT.BudgetDT.ActNoToNextYearRestV1(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum"), intAcm_Year, -1, True, objPayConn, strOutLayCode, Val(TBNextYear.Text), "1", objSqlTran)
                                If rc < 0 Then
                                    If strMsg <> "" Then strMsg += vbCrLf
                                    strMsg = strMsg & "動支編號：" & ObjCtrlTool.GetCtrlVal(DataGrid1.Items(i), "LBdgAcmWordNum") & "更新失敗。(原因：" & rc & ")"
                                End If
                            End If
                        End If
                    End If
                End If
                dgItem = Nothing
            Next

            ' One commit covers every row written. Rejected rows wrote nothing, so the rows that
            ' passed are kept.
            objSqlTran.Commit()
            ' Shows "更新成功。" when nothing failed. Otherwise it lists the failures followed by a
            ' note that the other rows were saved.
            If strMsg = "" Then strMsg = "更新成功。" Else strMsg += vbCrLf & "其他則資料更新成功。"
            ' Both grids are reloaded after the commit so they show the committed state before the
            ' message appears.
            LoadDataSet()

            LoadDataSetNextYear()
            WebMsgFun.Show(strMsg)
        Catch ex As Exception
            ' After the commit the transaction has no connection and nothing to roll back.
            If objSqlTran.Connection IsNot Nothing Then objSqlTran.Rollback()
            Throw ex
        Finally
            objPayConn.Close()
            objSqlCmd.Dispose()
            objSqlTran.Dispose()
            objPayConn.Dispose()
        End Try

    End Sub
#End Region

End Class
