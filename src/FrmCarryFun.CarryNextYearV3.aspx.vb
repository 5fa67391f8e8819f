' Carries the ticked rows of DataGrid1 into the next year inside one SQL transaction.
' CarryNextYearMethodV3 walks the grid row by row. A row with a hidden checkbox joins the group
' opened by the last visible checkbox. For each selected row it reads keys and amounts from the
' row's labels and text boxes and checks that the three entered amounts add up to the unpaid
' balance. It then writes a payment header and up to three detail lines. When a run of rows with
' the same word number ends, it calls ActNoToNextYearRestV2 and UpdateCarryOverData. Everything
' commits once after the loop and the grids are reloaded.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun
Imports MyDBTools.DBSQLTool

Partial Public Class FrmCarryFun
    Inherits System.Web.UI.Page

#Region "變數宣告"
#End Region

#Region "自動結轉下年度演算法 V3"
    ''' <summary>
    ''' 自動結轉下年度演算法 V3
    ''' </summary>
    Private Sub CarryNextYearMethodV3()
        ' result holds the return code of the next-year transfer, where a negative value means
        ' failure. strResult collects one message per rejected row or failed transfer, joined by
        ' line breaks, and is shown to the user at the end.
        Dim A, result As Integer
        Dim strResult As String
        ' These values live outside the loop. A row whose label is missing keeps the value read
        ' for an earlier row. intActNoOri is the top document's number on the split path and the
        ' row's own number otherwise.
        Dim intActYear, intActNo, intActNoPrv, intAcvNo, intAcvNo1, intAcmNo1, intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNo, intActNoOri As Integer
        Dim strBgtDepCode, strBgtDepCodeScope, strPlanCode, strOutlayCode, strOutlayYear, strBgtSourceCode, strAccKind, strBizCode As String
        Dim intResPayNo, intResPayNo1 As Integer
        Dim con As SqlConnection
        Dim command As SqlCommand
        Dim trans As SqlTransaction

        ' The code after this call uses con, command and trans directly, so CheckConnection must
        ' supply all three. The same transaction is then handed to every database call in the
        ' loop.
        CheckConnection(command, trans, con)
        ' The connection is opened only if it is closed, so a connection that is already open is
        ' reused as is.
        If con.State = ConnectionState.Closed Then
            con.Open()
        End If
        Try
            Dim strSameWordNum As String
            Dim strCheck As String
            strSameWordNum = ""
            strCheck = ""
            ' strSameWordNum and strCheck carry state from one row to the next. They hold the word
            ' number and the tick state of the group the current row belongs to.
            For A = 0 To DataGrid1.Items.Count - 1
                With DataGrid1.Items(A)
                    Dim objlb As Label
                    Dim objcb As CheckBox
                    objcb = CType(.FindControl("CBdgSelect"), CheckBox)
                    ' On the first row the group state is seeded even when its checkbox is hidden.
                    ' Without this, strCheck would start as "" and a hidden first row could never
                    ' be selected.
                    If A = 0 Then
                        strSameWordNum = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "LBdgAcmWordNum")
                        strCheck = IIf(objcb.Checked = True, "1", "0")
                    End If
                    ' A visible checkbox starts a new group. Its tick state then applies to the
                    ' hidden-checkbox rows that follow it.
                    If objcb.Visible = True Then
                        strCheck = IIf(objcb.Checked = True, "1", "0")
                        strSameWordNum = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "LBdgAcmWordNum")
                    End If
                    ' And binds tighter than Or here, so a row is processed when it is visible and
                    ' ticked, or hidden with its group's strCheck set to "1". For example, a
                    ' ticked visible row followed by two hidden rows processes all three.
                    If objcb.Visible = True And objcb.Checked = True Or objcb.Visible = False And strCheck = "1" Then
                        objlb = CType(.FindControl("LBdgAcmYear"), Label)
                        If Not objlb Is Nothing Then
                            ' An empty DataGrid cell renders as "&nbsp;", so it is removed before
                            ' parsing. Val returns 0 for empty or non-numeric text instead of
                            ' throwing.
                            intActYear = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcmNo"), Label)
                        If Not objlb Is Nothing Then
                            intActNo = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcmNoPrv"), Label)
                        If Not objlb Is Nothing Then
                            intActNoPrv = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcvNo"), Label)
                        If Not objlb Is Nothing Then
                            intAcvNo = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcvNo1"), Label)
                        If Not objlb Is Nothing Then
                            intAcvNo1 = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcmNo1"), Label)
                        If Not objlb Is Nothing Then
                            intAcmNo1 = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcmNo2"), Label)
                        If Not objlb Is Nothing Then
                            intAcmNo2 = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcvNo2"), Label)
                        If Not objlb Is Nothing Then
                            intAcvNo2 = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcpPayYear"), Label)
                        If Not objlb Is Nothing Then
                            intAcpPayYear = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcpPayNo"), Label)
                        If Not objlb Is Nothing Then
                            intAcpPayNo = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcvSubNo"), Label)
                        If Not objlb Is Nothing Then
                            intAcvSubNo = Val(Replace(objlb.Text, "&nbsp;", ""))
                        End If
                        objlb = CType(.FindControl("LBdgAcvPlanCode"), Label)
                        If Not objlb Is Nothing Then
                            strPlanCode = Replace(objlb.Text, "&nbsp;", "")
                        End If
                        objlb = CType(.FindControl("LBdgAcvOutlayCode"), Label)
                        If Not objlb Is Nothing Then
                            strOutlayCode = Replace(objlb.Text, "&nbsp;", "")
                        End If
                        objlb = CType(.FindControl("LBdgAcvOutlayYear"), Label)
                        If Not objlb Is Nothing Then
                            strOutlayYear = Replace(objlb.Text, "&nbsp;", "")
                        End If
                        objlb = CType(.FindControl("LBdgAcvBgtSourceCode"), Label)
                        If Not objlb Is Nothing Then
                            strBgtSourceCode = Replace(objlb.Text, "&nbsp;", "")
                        End If
                        objlb = CType(.FindControl("LBdgAcvAccKind"), Label)
                        If Not objlb Is Nothing Then
                            strAccKind = Replace(objlb.Text, "&nbsp;", "")
                        End If
                        objlb = CType(.FindControl("LBdgAcvBizCode"), Label)
                        If Not objlb Is Nothing Then
                            strBizCode = Replace(objlb.Text, "&nbsp;", "")
                        End If
                        objlb = CType(.FindControl("LBdgResPayNo"), Label)
                        If Not objlb Is Nothing Then
                            intResPayNo = Val(objlb.Text)
                        End If
                        objlb = CType(.FindControl("LBdgResPayNo1"), Label)
                        If Not objlb Is Nothing Then
                            intResPayNo1 = Val(objlb.Text)
                        End If
                        objlb = CType(.FindControl("LBdgBgtDepCode"), Label)
                        If Not objlb Is Nothing Then
                            strBgtDepCode = Replace(objlb.Text, "&nbsp;", "")
                        End If
                        objlb = CType(.FindControl("LBdgAcvBgtDepCode"), Label)
                        If Not objlb Is Nothing Then
                            strBgtDepCodeScope = Replace(objlb.Text, "&nbsp;", "")
                        End If

                        ' blnExistFlag marks a split transfer and is set only on the new-payment
                        ' path. These flags are declared inside the loop, so they start False
                        ' again for every row.
                        Dim blnExistFlag As Boolean = False
                        Dim blnPayNoExistFlag As Boolean = False
                        Dim dblAdjustMoney, dblAcpReservedMoney, dblAcpPayMoney, dblPayableMoney, dblAcpUnpaidMoney As Double
                        ' Commas are thousands separators in the displayed amounts and are removed
                        ' first. Val would stop at the first comma, so "1,000" would read as 1.
                        dblAcpUnpaidMoney = Val(Replace(MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "LBdgTotalMoneyUnPaid"), ",", ""))
                        dblAdjustMoney = Val(Replace(MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "TBdgAdjustMoney"), ",", ""))
                        dblAcpReservedMoney = Val(Replace(MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "TBdgReserveMoney"), ",", ""))
                        dblPayableMoney = Val(Replace(MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "TBdgPayableMoney"), ",", ""))
                        ' Once the sum check below passes, this equals the payable amount up to
                        ' rounding. Example: unpaid 1000, adjust 100, reserved 300 and payable 600
                        ' give a pay amount of 600.
                        dblAcpPayMoney = dblAcpUnpaidMoney - dblAcpReservedMoney - dblAdjustMoney

                        ' This is refreshed to the current row's own word number. The group-end
                        ' test below then compares it with the next row.
                        strSameWordNum = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "LBdgAcmWordNum")

                        'CheckMehtod-1:檢查剩餘金額欄位是否等於三個欄位加總
                        ' The sum is rounded to cents so that amounts with decimals compare exactly.
                        If Math.Round(dblAdjustMoney + dblAcpReservedMoney + dblPayableMoney, 2) <> dblAcpUnpaidMoney Then
                            ' Rows are numbered from 1 in the message, so A = 0 is reported as
                            ' item 1.
                            Dim ErrMsg As String = ""
                            ErrMsg &= " 第 " & 1 + A & " 項的保留數、歲出數及釋放金額的加總需等於剩餘金額。"
                            WebMsgFun.Show(ErrMsg)
                            ' Exit Sub skips the commit but still runs Finally. Disposing the
                            ' uncommitted SqlTransaction rolls back what earlier rows wrote, so
                            ' one bad sum cancels the whole run.
                            Exit Sub
                        Else
                            'CheckMehtod-2:檢查三個欄位是否有負數或超過剩餘數
                            If dblAdjustMoney < 0 Or dblAcpReservedMoney < 0 Or dblPayableMoney < 0 Or Math.Round(dblAdjustMoney + dblAcpReservedMoney + dblPayableMoney, 2) > dblAcpUnpaidMoney Then
                                ' A negative field is not fatal: the row is skipped with a message
                                ' and later rows still run and commit. Example: adjust -100,
                                ' reserved 600 and payable 500 sum to an unpaid 1000 but are still
                                ' rejected.
                                If strResult <> "" Then strResult += vbCrLf
                                strResult &= " 第 " & 1 + A & " 保留金額大於剩餘金額，或是輸入負數，故未存檔成功。"
                            Else
                                '結轉動支釋放預算(強制於上市派下件才釋放)
                                Dim strOutlayYearEX As String = ""

                                ' Rows are written only when strFunFlag is "1" or "0". For any
                                ' other value a valid row writes nothing here, though its reason
                                ' text is still saved further down.
                                If strFunFlag = "1" Or strFunFlag = "0" Then
                                    If dblPayableMoney > 0 Or dblAcpReservedMoney > 0 Or dblAdjustMoney > 0 Then
                                        ' Builds a comma-joined list of the selected CBLOutlay
                                        ' values. For example, selecting items with values "110"
                                        ' and "111" gives "110,111".
                                        For B As Integer = 0 To CBLOutlay.Items.Count - 1
                                            If CBLOutlay.Items(B).Selected = True Then
                                                If Len(Trim(strOutlayYearEX)) > 0 Then
                                                    strOutlayYearEX = strOutlayYearEX + ","
                                                End If
                                                strOutlayYearEX = strOutlayYearEX + CBLOutlay.Items(B).Value
                                            End If
                                        Next
                                        ' A row without a payment number takes the new-payment
                                        ' path: a header plus detail lines. A row that already has
                                        ' one instead gets sub-records under that number in the
                                        ' Else branch.
                                        If intAcpPayNo = 0 Then
                                            ' The payment number shown in the grid is used when
                                            ' present. A new one is fetched only when the grid
                                            ' shows 0.
                                            Dim intResPayNoTemp As Integer = intResPayNo
                                            If intResPayNoTemp = 0 Then
                                                intResPayNoTemp = DB.BaseSql.DAT.BasePayVal.GetNewPayNoVal2(intActYear, intActNo, intDefYear, command, trans, con)
                                            End If

                                            Dim strTopWordNum As String = ""
                                            ' The main record's word numbers are read to detect a
                                            ' split transfer. If no row comes back, blnExistFlag
                                            ' stays False and the header is written under the
                                            ' row's own number.
                                            Dim dt As System.Data.DataTable = DB.BaseSql.DAT.BasePayMDL.ActMainData(intActYear, intActNo, command, trans, con)
                                            If dt.Rows.Count > 0 Then
                                                Dim strWordNum As String = dt.Rows(0).Item("acmWordNum") & ""
                                                Dim strSourWordNum As String = dt.Rows(0).Item("acmSourWordNum") & ""
                                                strTopWordNum = dt.Rows(0).Item("acmTopWordNum") & ""
                                                If strSourWordNum.Length > 0 Then
                                                    If strSourWordNum <> strWordNum Then
                                                        blnExistFlag = True
                                                    End If
                                                End If
                                                If strTopWordNum.Length > 0 Then
                                                    If strTopWordNum <> strWordNum Then
                                                        blnExistFlag = True
                                                    End If
                                                End If
                                                ' A source or top word number that differs from the
                                                ' row's own word number marks a split transfer. The
                                                ' payment then belongs to the top record, looked up
                                                ' by strTopWordNum.
                                                If blnExistFlag = True Then
                                                    Dim dtTemp As System.Data.DataTable = DB.BaseSql.DAT.BasePayMDL.ActMainData(intActYear, strTopWordNum, command, trans, con)
                                                    If dtTemp.Rows.Count > 0 Then
                                                        intActNoOri = StrFun.atoi(dtTemp.Rows(0).Item("acmNo"))
                                                    End If

                                                    ' If the top record already has payment data, its
                                                    ' payment number is reused and no new header is
                                                    ' written. Otherwise a header is created under the
                                                    ' top record's number.
                                                    Dim dtPayNo As System.Data.DataTable = DB.BaseSql.DAT.BasePayMDL.CheckHaveActPayData(intActYear, strTopWordNum, command, trans, con)
                                                    If dtPayNo.Rows.Count > 0 Then
                                                        blnPayNoExistFlag = True
                                                        intResPayNoTemp = StrFun.atoi(dtPayNo.Rows(0).Item("acpPayNo"))
                                                    Else
                                                        ' The delete uses the same year, number, default
                                                        ' year and payment number as the insert that
                                                        ' follows. The header is therefore rewritten, not
                                                        ' added alongside an old one.
                                                        DB.BaseSql.DAT.BasePayMDL.DeleteActPayData(intActYear, intActNoOri, intDefYear, intResPayNoTemp, strLoginUserName, command, trans, con)

                                                        ' The year is a Minguo year; adding 1911 gives the
                                                        ' Gregorian year before "/12/31" is appended.
                                                        ' Because + binds tighter than &, 112 becomes
                                                        ' "2023/12/31".
                                                        DB.BaseSql.DAT.BasePayMDL.InsertActPayData(intActYear, intActNoOri, intDefYear, intResPayNoTemp, 12, 31, intActYear + 1911 & "/12/31", "2", strBgtDepCode, intActYear + 1911 & "/12/31", strDefTeamNo, strLoginDepNo,
                                                                                                   Nothing, strLoginUserName, Nothing, "結轉保留", Nothing, Nothing, Nothing, Nothing, Now(), strLoginUserName, Nothing,
                                                                                                   Nothing, "1",
                                                                                                   Date.Today.Date, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing,
                                                                                                   Nothing, Nothing, Nothing, Nothing, -1, command, trans, con)

                                                        DB.BaseSql.DAT.BasePayMDL.DeleteActPayVisaData(intActYear, intActNoOri, intDefYear, intResPayNoTemp, intAcvNo1, 0, 0, command, trans, con)
                                                    End If
                                                Else
                                                    '不是分割轉帳件
                                                    intActNoOri = intActNo
                                                End If
                                            End If
                                            ' A split row skips this block, because its header was
                                            ' written, or found, under the top record.
                                            If blnExistFlag = False Then
                                                DB.BaseSql.DAT.BasePayMDL.DeleteActPayData(intActYear, intActNo, intDefYear, intResPayNoTemp, strLoginUserName, command, trans, con)
                                                DB.BaseSql.DAT.BasePayMDL.InsertActPayData(intActYear, intActNo, intDefYear, intResPayNoTemp, 12, 31, intActYear + 1911 & "/12/31", "2", strBgtDepCode, intActYear + 1911 & "/12/31", strDefTeamNo, strLoginDepNo,
                                                                                           Nothing, strLoginUserName, Nothing, "結轉保留", Nothing, Nothing, Nothing, Nothing, Now(), strLoginUserName, Nothing,
                                                                                           Nothing, "1",
                                                                                           Date.Today.Date, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing,
                                                                                           Nothing, Nothing, Nothing, Nothing, -1, command, trans, con)

                                                ' Detail lines of this payment for intAcvNo1 are
                                                ' cleared before the new ones below are added.
                                                DB.BaseSql.DAT.BasePayMDL.DeleteActPayVisaData(intActYear, intActNo, intDefYear, intResPayNoTemp, intAcvNo1, 0, 0, command, trans, con)
                                            Else
                                            End If

                                            ' Each positive amount becomes one detail line, typed
                                            ' 1 for pay, 2 for reserved and 3 for adjust. With
                                            ' reserved at 0, only types 1 and 3 are written. CInt
                                            ' throws on an empty or non-numeric outlay year, which
                                            ' ends in the rollback below.
                                            If dblAcpPayMoney > 0 Then
                                                DB.BaseSql.DAT.BasePayMDL.InsertActPayVisaDataForCarryOver(intActYear, intActNo, intDefYear, intResPayNoTemp, intAcvNo, intAcvNo1, intAcmNo1, intAcmNo2, intAcvNo2, 1, intActNoOri, strPlanCode, CInt(strOutlayYear), strOutlayCode, strBgtSourceCode, strAccKind, strBizCode, "0", 0, 0, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, con, Nothing, Nothing, strBgtDepCodeScope, "1", "歲出應付款結轉", dblAcpPayMoney)
                                            End If

                                            If dblAcpReservedMoney > 0 Then
                                                DB.BaseSql.DAT.BasePayMDL.InsertActPayVisaDataForCarryOver(intActYear, intActNo, intDefYear, intResPayNoTemp, intAcvNo, intAcvNo1, intAcmNo1, intAcmNo2, intAcvNo2, 2, intActNoOri, strPlanCode, CInt(strOutlayYear), strOutlayCode, strBgtSourceCode, strAccKind, strBizCode, "0", 0, 0, Nothing, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, con, Nothing, Nothing, strBgtDepCodeScope, "2", "保留數準備結轉", dblAcpReservedMoney)
                                            End If
                                            ' The adjust amount goes through InsertActPayVisaData
                                            ' and not the carry-over variant, so it is passed in a
                                            ' different argument position with no type code.
                                            If dblAdjustMoney > 0 Then
                                                DB.BaseSql.DAT.BasePayMDL.InsertActPayVisaData(intActYear, intActNo, intDefYear, intResPayNoTemp, intAcvNo, intAcvNo1, intAcmNo1, intAcmNo2, intAcvNo2, 3, intActNoOri, strPlanCode, CInt(strOutlayYear), strOutlayCode, strBgtSourceCode, strAccKind, strBizCode, "0", 0, 0, Nothing, Nothing, Nothing, Nothing, dblAdjustMoney, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, con, Nothing, Nothing, strBgtDepCodeScope, Nothing, "結轉釋放預算")
                                            End If
                                        Else
                                            ' The sub-payment number from the grid is used when
                                            ' non-zero. Otherwise it is looked up under the
                                            ' existing payment number intAcpPayNo.
                                            Dim intResPayNo1Temp As Integer = intResPayNo1
                                            If intResPayNo1Temp = 0 Then
                                                intResPayNo1Temp = DB.BaseSql.DAT.BasePayVal.GetMaxAcpPayNo1Val(intActYear, intActNo, intDefYear, intAcpPayNo, command, trans, con)
                                            End If
                                            ' The same "/12/31" date rule applies. The header's
                                            ' key includes intAcpPayNo and intResPayNo1Temp, so
                                            ' each carry-over adds a sub-record under the existing
                                            ' payment.
                                            DB.OffSet.DAT.DML.InsertActPay1Data(intActYear, intActNo, intDefYear, intAcpPayNo, intResPayNo1Temp, intDefYear, 12, 31, intActYear + 1911 & "/12/31", intActYear + 1911 & "/12/31", strDefTeamNo, strBgtDepCode, Nothing, strLoginUserName, Nothing, "結轉保留", Nothing,
                                                                               Now(), strLoginUserName, Nothing, strLoginUserName,
                                                                               "1",
                                           Date.Today.Date, Nothing, Nothing, strLoginUserName, Nothing, Nothing, command, trans, con, Nothing, "2")

                                            ' Uses the same 1, 2, 3 typing of pay, reserved and
                                            ' adjust as the new-payment path. Here the sub-number
                                            ' intAcvSubNo and intResPayNo1Temp are added to the
                                            ' key.
                                            If dblAcpPayMoney > 0 Then
                                                DB.OffSet.DAT.DML.InsertActPayVisa1DataForCarryOver(intActYear, intActNo, intDefYear, intAcpPayNo, intAcvNo, intAcvNo1, intAcmNo1, intAcmNo2, intAcvNo2, intAcvSubNo, intActNoOri, intResPayNo1Temp, 1, strPlanCode, CInt(strOutlayYear), strOutlayCode, strBgtSourceCode, strAccKind, strBizCode, "0", 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, con, "1", strBgtDepCodeScope, "歲出應付數結轉", dblAcpPayMoney)
                                            End If
                                            If dblAcpReservedMoney > 0 Then
                                                DB.OffSet.DAT.DML.InsertActPayVisa1DataForCarryOver(intActYear, intActNo, intDefYear, intAcpPayNo, intAcvNo, intAcvNo1, intAcmNo1, intAcmNo2, intAcvNo2, intAcvSubNo, intActNoOri, intResPayNo1Temp, 2, strPlanCode, CInt(strOutlayYear), strOutlayCode, strBgtSourceCode, strAccKind, strBizCode, "0", 0, 0, Nothing, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, con, "2", strBgtDepCodeScope, "保留數準備結轉", dblAcpReservedMoney)
                                            End If

                                            If dblAdjustMoney > 0 Then
                                                DB.OffSet.DAT.DML.InsertActPayVisa1Data(intActYear, intActNo, intDefYear, intAcpPayNo, intAcvNo, intAcvNo1, intAcmNo1, intAcmNo2, intAcvNo2, intAcvSubNo, intActNoOri, intResPayNo1Temp, 3, strPlanCode, CInt(strOutlayYear), strOutlayCode, strBgtSourceCode, strAccKind, strBizCode, "0", 0, 0, Nothing, Nothing, Nothing, dblAdjustMoney, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, Nothing, command, trans, con, Nothing, strBgtDepCodeScope, "結轉釋放預算")
                                            End If

                                        End If
                                    End If

                                    ' The next-year transfer runs once per group of consecutive
                                    ' rows sharing a word number, on the group's last row.
                                    ' Example: rows A, A, B transfer A at the second row and B at
                                    ' the last. The amounts passed are those of that last row.
                                    If A = DataGrid1.Items.Count - 1 Then
                                        If strFunFlag <> "1" Then
                                            result = DB.DbSum.DAT.BudgetDT.ActNoToNextYearRestV2(MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "LBdgAcmWordNum"), intActYear, -1, True, con, Nothing, Val(TBNextYear.Text), "1", trans)
                                            If result < 0 Then
                                                If strResult <> "" Then strResult += vbCrLf
                                                strResult += "動支編號：" & MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "LBdgAcmWordNum") & "更新失敗。(原因：" & result & ")"
                                            Else
                                                ' The positive result of the transfer is passed on
                                                ' to UpdateCarryOverData, together with the same
                                                ' transaction.
                                                UpdateCarryOverData(intActYear, intActNoOri, intAcpPayYear, result, command, trans, con, dblAcpReservedMoney, dblAcpPayMoney)
                                            End If
                                        End If
                                    Else
                                        If strCheck = "1" Then
                                            If A + 1 <= DataGrid1.Items.Count - 1 Then
                                                ' The group ends when the next row has a different
                                                ' word number, so rows are expected to come sorted
                                                ' by word number.
                                                If strSameWordNum <> MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A + 1), "LBdgAcmWordNum") Then
                                                    If strFunFlag <> "1" Then
                                                        result = DB.DbSum.DAT.BudgetDT.ActNoToNextYearRestV2(strSameWordNum, intActYear, -1, True, con, Nothing, Val(TBNextYear.Text), "1", trans)
                                                        If result < 0 Then
                                                            If strResult <> "" Then strResult += vbCrLf
                                                            strResult += "動支編號：" & strSameWordNum & "更新失敗。(原因：" & result & ")"
                                                        Else
                                                            UpdateCarryOverData(intActYear, intActNoOri, intAcpPayYear, result, command, trans, con, dblAcpReservedMoney, dblAcpPayMoney)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                Else
                                End If
                            End If
                        End If

                        ' The reason text is saved for every selected row whose TBReason is shown.
                        ' This happens even if the row was skipped by the negative-amount check.
                        Dim TB As TextBox = CType(MyWebTools.ObjCtrlTool.FindCtrl(DataGrid1.Items(A), "TBReason"), TextBox)
                        If TB.Visible = True Then
                            UpdateCarryOverReason(MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "LBdgAcmWordNum"), intActYear, intActNo, intAcvNo1, Trim(CType(.FindControl("TBReason"), TextBox).Text), command, trans, con)
                        End If
                    Else
                        ' An unselected row still updates the group state. A following hidden row
                        ' then takes its selection from this row and not from an older one.
                        strSameWordNum = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(A), "LBdgAcmWordNum")
                        strCheck = IIf(objcb.Checked = True, "1", "0")
                    End If
                End With
            Next
            ' This is the only commit, so all rows succeed or fail together. It is reached even
            ' when some rows were skipped with messages.
            trans.Commit()

            If strResult = "" Then
                strResult = "更新成功。"
            Else
                strResult += vbCrLf & "其他則資料更新成功。"
            End If
            ' The grids are reloaded only after the commit, so they show the saved state before
            ' the summary message appears.
            LoadDataSet()
            LoadDataSetNextYear()
            WebMsgFun.Show(strResult)
        Catch ex As Exception
            ' Any exception undoes the writes of every row in this run, not just the current one,
            ' and is then rethrown to the caller. After the commit there is nothing to undo.
            If trans.Connection IsNot Nothing Then trans.Rollback()
            Throw ex
        Finally
            ' This runs on every exit, including the early Exit Sub and rethrown exceptions. The
            ' connection, command and transaction end here whatever happened.
            con.Close()
            command.Dispose()
            trans.Dispose()
            con.Dispose()
        End Try
    End Sub
#End Region

End Class
