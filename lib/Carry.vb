Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization

''' <summary>Runs the carry-over members' SQL on the caller's connection and transaction, or on its own.</summary>
Friend Module CarryDb
    ''' <summary>
    ''' Turns a flat list of name, value pairs into parameters: item 0 is a name, item 1 is its
    ''' value, and so on. The list must have an even length, because an odd count reads past the end
    ''' and throws. Nothing values become DBNull, so SQL gets NULL. No SqlDbType is set, so each
    ''' type follows its value.
    ''' </summary>
    Private Function Params(ByVal parNameValues() As Object) As MyDBTools.DBBaseTool.ParameterCollection
        Dim p As New MyDBTools.DBBaseTool.ParameterCollection
        For i = 0 To parNameValues.Length - 1 Step 2
            Dim v = parNameValues(i + 1)
            p.Add(New SqlParameter(CStr(parNameValues(i)), If(v Is Nothing, DBNull.Value, v)))
        Next
        Return p
    End Function

    ''' <summary>
    ''' Returns GetDBExec's result and passes the caller's connection and transaction straight
    ''' through. Every write in these classes goes through this method.
    ''' </summary>
    Friend Function Exec(ByVal parSql As String, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction, ByVal ParamArray parNameValues() As Object) As Integer
        Return MyDBTools.DBSQLTool.GetDBExec(parSql, Params(parNameValues), parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' Every read in these classes goes through this method. It builds parameters from the same
    ''' name, value pairs as Exec.
    ''' </summary>
    Friend Function Table(ByVal parSql As String, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction, ByVal ParamArray parNameValues() As Object) As DataTable
        Return MyDBTools.DBSQLTool.GetDBTable(parSql, Params(parNameValues), parSqlCn, parSqlTrans)
    End Function

    Friend Function IntVal(ByVal parSql As String, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction, ByVal ParamArray parNameValues() As Object) As Integer
        Dim dt = Table(parSql, parSqlCn, parSqlTrans, parNameValues)
        ' An empty result or a NULL first cell gives 0, so COUNT and MAX+1 queries need no null
        ' check. Only the first column of the first row is read.
        If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return 0
        Return CInt(dt.Rows(0)(0))
    End Function

    ''' <summary>"2024/12/31" or a Date to a Date; Nothing stays Nothing.</summary>
    Friend Function ToDate(ByVal parValue As Object) As Object
        ' A Date passes through unchanged. Nothing stays Nothing, so Params stores it as NULL.
        If parValue Is Nothing OrElse TypeOf parValue Is Date Then Return parValue
        Dim d As Date
        ' Text is read with the invariant culture. Text that does not parse, empty text included,
        ' becomes Nothing and is stored as NULL, so the insert does not fail.
        If Date.TryParse(parValue & "", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Friend Function NullIfEmpty(ByVal parValue As Object) As Object
        ' Nothing and empty text both give Nothing, which Params stores as NULL. Any other value
        ' passes unchanged, including 0 or a single space.
        If parValue Is Nothing OrElse parValue & "" = "" Then Return Nothing
        Return parValue
    End Function
End Module

''' <summary>Records one line's reserve, payable and adjustment amounts as carry-over pay lines.</summary>
Public Class ActReserveData
    Public Shared Sub InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer _
                                 , ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer _
                                 , ByVal parPayYear As Integer, ByVal parPayNo As Integer, ByVal parReserveMoney As Double, ByVal parPayableMoney As Double, ByVal parAdjustMoney As Double _
                                 , ByVal parSqlCm As SqlCommand, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction)
        ' kinds and amounts run in step. Index 0 is the reserve with kind '2', index 1 is the
        ' payable with kind '1', and index 2 is the adjustment with kind '0'.
        Dim kinds = {"2", "1", "0"}
        Dim amounts = {parReserveMoney, parPayableMoney, parAdjustMoney}
        For i = 0 To 2
            ' A zero amount writes no row, so a call with all three amounts at zero inserts
            ' nothing.
            If amounts(i) = 0 Then Continue For
            ' Each row gets the sub-number parAcvSubNo * 10 + i + 1. Sub-number 3 gives 31 for the
            ' reserve, 32 for the payable and 33 for the adjustment, so the rows of one line
            ' differ. acvMoney is always 0. The reserve or payable goes in acvBgtKindMoney and the
            ' adjustment in acvAdjustMoney. acmNoPrv takes the document's own number.
            Exec(" INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acvMoney, acvBgtKindSet, acvBgtKindMoney, acvAdjustMoney) " &
                 " VALUES (@y, @n, @py, @pn, @v, @n1, @v1, @n2, @v2, @s, @n, 0, @k, @m, @adj) ", parSqlCn, parSqlTrans,
                 "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo, "@v", parAcvNo, "@n1", parAcmNo1, "@v1", parAcvNo1, "@n2", parAcmNo2, "@v2", parAcvNo2,
                 "@s", parAcvSubNo * 10 + i + 1, "@k", kinds(i), "@m", If(i < 2, amounts(i), 0), "@adj", If(i = 2, amounts(i), 0))
        Next
    End Sub
End Class

Namespace DB.DbSum.DAT

    Public Class BudgetDT
        ' the word number a page shows for a document: its top, its source, else its own
        Private Const ShownWordNum As String = " IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) "

        Public Shared Function ActNoToNextYearRest(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, Optional ByVal parAcmNo As Integer = -1, Optional ByVal parFlag As Boolean = True _
                                                   , Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parOutlayCodes As String = Nothing, Optional ByVal parNextOulYear As Integer = 0) As Integer
            ' This entry always carries with budget kind '1' and runs without a caller
            ' transaction. A parNextOulYear of 0 keeps each line's own outlay year.
            Return CarryToNextYear(parAcmWordNum, parAcmYear, parAcmNo, parOutlayCodes, parNextOulYear, "1", parSqlCn, Nothing)
        End Function

        Public Shared Function ActNoToNextYearRestV1(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parFlag As Boolean, ByVal parSqlCn As SqlConnection _
                                                     , ByVal parOutlayCodes As String, ByVal parNextOulYear As Integer, Optional ByVal parBgtKind As String = "1", Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            ' This works like ActNoToNextYearRest, but the caller picks the budget kind for the
            ' new documents and can run the whole carry inside its own transaction.
            Return CarryToNextYear(parAcmWordNum, parAcmYear, parAcmNo, parOutlayCodes, parNextOulYear, parBgtKind, parSqlCn, parSqlTrans)
        End Function

        Public Shared Function ActNoToNextYearRestV2(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parFlag As Boolean, ByVal parSqlCn As SqlConnection _
                                                     , ByVal parOutlayCodes As String, ByVal parNextOulYear As Integer, Optional ByVal parBgtKind As String = "1", Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            ' Runs exactly the same carry as ActNoToNextYearRestV1, with the same arguments passed
            ' through.
            Return CarryToNextYear(parAcmWordNum, parAcmYear, parAcmNo, parOutlayCodes, parNextOulYear, parBgtKind, parSqlCn, parSqlTrans)
        End Function

        ''' <summary>
        ''' Carries each document of parAcmYear that shows parAcmWordNum into parAcmYear + 1: a new
        ''' actMain pointing back through acmBgtYear / acmBgtAcmNo, with a line for each old line that
        ''' has unpaid money (only plan codes of parOutlayCodes when given). Returns the new number
        ''' of the document whose own word number it is; -1 when there is no such document, -2 when
        ''' it is already carried, -3 when no line has money left.
        ''' </summary>
        Private Shared Function CarryToNextYear(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parOutlayCodes As String _
                                                , ByVal parNextOulYear As Integer, ByVal parBgtKind As String, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction) As Integer
            ' Documents are found by the word number they show. A document whose top or source
            ' word number is parAcmWordNum is therefore carried along with the one that owns it.
            ' An @n of 0 or below selects every such document; a positive @n selects only that
            ' number. Ordering by acmNo makes the new numbers follow the old order.
            Dim docs = Table(" SELECT M.acmNo, M.acmWordNum FROM actMain M WHERE M.acmYear=@y AND " & ShownWordNum & "=@w AND (@n <= 0 OR M.acmNo=@n) ORDER BY M.acmNo ",
                             parSqlCn, parSqlTrans, "@y", parAcmYear, "@w", parAcmWordNum, "@n", parAcmNo)
            If docs.Rows.Count = 0 Then Return -1
            ' Plan codes are split on commas, and blanks and spaces around each code are dropped,
            ' so " A01, ,B02 " gives A01 and B02. Nothing or empty text gives an empty list, which
            ' later means every plan code.
            Dim codes = If(parOutlayCodes & "", "").Split(","c).Where(Function(c) c.Trim() <> "").Select(Function(c) c.Trim()).ToList()
            ' result starts at -2 (already carried) and can change only to -3 or to a new number.
            ' Once any document is carried, result stays non-negative. If the first document has
            ' nothing left and the rest are already carried, the result is -3.
            Dim result = -2
            For Each doc As DataRow In docs.Rows
                ' A document counts as carried when next year already holds a document with its
                ' own word number. Such a document is skipped, so running the carry a second time
                ' adds nothing.
                If IntVal(" SELECT COUNT(*) FROM actMain WHERE acmYear=@y+1 AND acmWordNum=@w ", parSqlCn, parSqlTrans, "@y", parAcmYear, "@w", doc("acmWordNum")) > 0 Then Continue For
                ' UnPaid is the line amount less two sums. The first is the payments and
                ' adjustments of pays not of kind '2'. The second is the adjustments of kind '2'
                ' pays on lines whose acvBgtKindSet is '0'. For example, 1000 with 400 paid, 50
                ' adjusted and a kind '2' adjustment of 100 gives 450.
                Dim lines = Table(" SELECT V.*, IsNull(V.acvMoney,0) " &
                                  "  - IsNull((SELECT SUM(IsNull(PV.acvMoney,0) + IsNull(PV.acvAdjustMoney,0)) FROM actPayVisa PV JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " &
                                  "      WHERE PV.acmYear=V.acmYear AND PV.acmNo=V.acmNo AND PV.acvNo=V.acvNo AND IsNull(P.acpPayKind,'0')<>'2'),0) " &
                                  "  - IsNull((SELECT SUM(IsNull(PV.acvAdjustMoney,0)) FROM actPayVisa PV JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " &
                                  "      WHERE PV.acmYear=V.acmYear AND PV.acmNo=V.acmNo AND PV.acvNo=V.acvNo AND P.acpPayKind='2' AND IsNull(PV.acvBgtKindSet,'0')='0'),0) AS UnPaid " &
                                  " FROM actVisa V WHERE V.acmYear=@y AND V.acmNo=@n ORDER BY V.acvNo ", parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", doc("acmNo"))
                ' Only lines with money left go over; a zero or negative UnPaid stays behind. When
                ' plan codes are given, a line's plan code must also equal one of them exactly,
                ' compared as text.
                Dim carried = lines.Rows.Cast(Of DataRow).Where(Function(r) CDbl(r("UnPaid")) > 0 AndAlso (codes.Count = 0 OrElse codes.Contains(r("acvPlanCode") & ""))).ToList()
                If carried.Count = 0 Then
                    ' A document with nothing to carry turns -2 into -3. It never overwrites a new
                    ' number or an earlier -3.
                    If result = -2 Then result = -3
                    Continue For
                End If
                ' The new number is one above next year's highest, or 1 when next year has no
                ' documents. It is read through the same connection and transaction as the inserts
                ' that use it.
                Dim newNo = IntVal(" SELECT IsNull(MAX(acmNo),0)+1 FROM actMain WHERE acmYear=@y+1 ", parSqlCn, parSqlTrans, "@y", parAcmYear)
                ' The new header copies the old one into the next year. It keeps all three word
                ' numbers, so ShownWordNum still finds it, and stores the old year and number in
                ' acmBgtYear and acmBgtAcmNo. It takes parBgtKind, sets acmFinalKind to '0' and
                ' marks the document passed with '1'.
                Exec(" INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmTopWordNum, acmSourWordNum, acmBgtKind, acmBgtYear, acmBgtAcmNo, acmBgtUnitNo, acmWorkUnitNo, acmWorkUserNo " &
                     "  , acmMarkDate, acmMemo, acmFinalKind, acmPassFlag, acmKidNum, acmPayName, acmProdCaseSDate, acmProdCaseEDate) " &
                     " SELECT acmYear+1, @new, acmWordNum, acmTopWordNum, acmSourWordNum, @kind, acmYear, acmNo, acmBgtUnitNo, acmWorkUnitNo, acmWorkUserNo " &
                     "  , acmMarkDate, acmMemo, '0', '1', acmKidNum, acmPayName, acmProdCaseSDate, acmProdCaseEDate FROM actMain WHERE acmYear=@y AND acmNo=@n ",
                     parSqlCn, parSqlTrans, "@new", newNo, "@kind", parBgtKind, "@y", parAcmYear, "@n", doc("acmNo"))
                For Each r In carried
                    ' Each carried line keeps its old line number, so the new document has gaps
                    ' where old lines had nothing left. The unpaid amount becomes the new
                    ' acvMoney, and the prepay flag and budget kind set start at '0'. A
                    ' parNextOulYear above 0 replaces the outlay year.
                    Exec(" INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvMoney, acvMemo, acvBgtKindSet, acvBgtDepCode) " &
                         " VALUES (@y+1, @new, @v, @plan, @oy, @oul, @src, @acc, @biz, '0', @money, @memo, '0', @dep) ", parSqlCn, parSqlTrans,
                         "@y", parAcmYear, "@new", newNo, "@v", r("acvNo"), "@plan", r("acvPlanCode"), "@oy", If(parNextOulYear > 0, parNextOulYear, r("acvOutlayYear")),
                         "@oul", r("acvOutlayCode"), "@src", r("acvBgtSourceCode"), "@acc", r("acvAccKind"), "@biz", r("acvBizCode"), "@money", CDbl(r("UnPaid")),
                         "@memo", r("acvMemo"), "@dep", r("acvBgtDepCode"))
                Next
                ' The first document carried sets the result. A later one replaces it only when
                ' its own word number is parAcmWordNum, so the caller gets the number of the
                ' document it named even when others were carried with it.
                If result < 0 OrElse doc("acmWordNum") & "" = parAcmWordNum Then result = newNo
            Next
            Return result
        End Function

        ''' <summary>Removes the carried documents of parAcmYear showing parAcmWordNum and their lines; -1 when one has payments.</summary>
        Public Shared Function DelActNoData(ByVal parAcmWordNum As String, ByVal parAcmYear As Integer, Optional ByVal parAcmNo As Integer = -1, Optional ByVal parFlag As Boolean = True, Optional ByVal parSqlCn As SqlConnection = Nothing) As Integer
            ' Only documents of budget kind '1' are taken, and that is the kind
            ' ActNoToNextYearRest gives. An @n of 0 or below takes every matching document.
            Dim docs = Table(" SELECT M.acmNo FROM actMain M WHERE M.acmYear=@y AND " & ShownWordNum & "=@w AND IsNull(M.acmBgtKind,'')='1' AND (@n <= 0 OR M.acmNo=@n) ",
                             parSqlCn, Nothing, "@y", parAcmYear, "@w", parAcmWordNum, "@n", parAcmNo)
            For Each doc As DataRow In docs.Rows
                ' Every document is checked before anything is deleted. One pay of any kind other
                ' than '2' stops the whole call with -1, and nothing is removed.
                If IntVal(" SELECT COUNT(*) FROM actPay WHERE acmYear=@y AND acmNo=@n AND IsNull(acpPayKind,'0')<>'2' ", parSqlCn, Nothing, "@y", parAcmYear, "@n", doc("acmNo")) > 0 Then Return -1
            Next
            For Each doc As DataRow In docs.Rows
                ' Rows are removed from pay lines first, then from the numbered line and header
                ' tables, and last from actVisa and actMain, so child rows go before their header.
                For Each t In {"actPayVisa", "actVisa2", "actMain2", "actVisa1", "actMain1", "actVisa", "actMain"}
                    Exec(" DELETE FROM " & t & " WHERE acmYear=@y AND acmNo=@n ", parSqlCn, Nothing, "@y", parAcmYear, "@n", doc("acmNo"))
                Next
            Next
            ' Returns how many documents were removed, or 0 when none matched.
            Return docs.Rows.Count
        End Function
    End Class
End Namespace

Namespace DB.BaseSql.DAT

    Public Class BasePayVal
        ''' <summary>The next free pay number of a document in parAcpPayYear.</summary>
        Public Shared Function GetNewPayNoVal(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection) As Integer
            ' Gives one above the highest pay number of the document in that pay year, or 1 when
            ' it has no pay yet.
            Return IntVal(" SELECT IsNull(MAX(acpPayNo),0)+1 FROM actPay WHERE acmYear=@y AND acmNo=@n AND acpPayYear=@py ", parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear)
        End Function

        ''' <summary>The next pay number free both in the pay headers and in the pay lines that point to the document.</summary>
        Public Shared Function GetNewPayNoVal2(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection) As Integer
            ' Takes the larger of the two next numbers. A number used only by pay lines, including
            ' lines filed under another document through acmNoPrv, is therefore not given out
            ' again. For example, headers up to 4 and lines up to 6 give 7.
            Return Math.Max(GetNewPayNoVal(parAcmYear, parAcmNo, parAcpPayYear, parSqlCm, parSqlTrans, parSqlCn),
                            IntVal(" SELECT IsNull(MAX(acpPayNo),0)+1 FROM actPayVisa WHERE acmYear=@y AND IsNull(acmNoPrv, acmNo)=@n AND acpPayYear=@py ", parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear))
        End Function

        ''' <summary>The next free sub-pay number under a pay number.</summary>
        Public Shared Function GetMaxAcpPayNo1Val(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection) As Integer
            ' Sub-pay numbers start at 1 under each pay number, so every pay number has its own
            ' sequence.
            Return IntVal(" SELECT IsNull(MAX(acpPayNo1),0)+1 FROM actPay1 WHERE acmYear=@y AND acmNo=@n AND acpPayYear=@py AND acpPayNo=@pn ", parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo)
        End Function
    End Class

    ''' <summary>The actPay / actPayVisa rows of a carry-over (acpPayKind '2').</summary>
    Public Class BasePayMDL

        Public Shared Function ActMainData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection) As DataTable
            ' This overload finds the header by its key, the year and the document number.
            Return Table(" SELECT * FROM actMain WHERE acmYear=@y AND acmNo=@n ", parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", parAcmNo)
        End Function

        Public Shared Function ActMainData(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection) As DataTable
            ' This overload matches acmWordNum alone, not the shown word number. A document that
            ' carries the number only as its top or source word number is not returned.
            Return Table(" SELECT * FROM actMain WHERE acmYear=@y AND acmWordNum=@w ", parSqlCn, parSqlTrans, "@y", parAcmYear, "@w", parAcmWordNum)
        End Function

        ''' <summary>The kind '2' pay rows of the document with that word number.</summary>
        Public Shared Function CheckHaveActPayData(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection) As DataTable
            ' The join to the header allows the lookup by word number. Rows come in pay-number
            ' order.
            Return Table(" SELECT P.* FROM actPay P JOIN actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo WHERE M.acmYear=@y AND M.acmWordNum=@w AND P.acpPayKind='2' ORDER BY P.acpPayNo ",
                         parSqlCn, parSqlTrans, "@y", parAcmYear, "@w", parAcmWordNum)
        End Function

        Public Shared Sub InsertActPayData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayMonth As Integer, ByVal parAcpPayDay As Integer _
                                           , ByVal parAcpPayDate As Object, ByVal parAcpPayKind As String, ByVal parAcpBgtUnitNo As String, ByVal parAcpMarkDate As Object, ByVal parAcpTeaCode As String _
                                           , ByVal parAcpMarkUnitNo As String, ByVal parAcpMarkUnitSubNo As String, ByVal parAcpMarkUserNo As String, ByVal parAcpMoney As Double, ByVal parAcpMemo As String _
                                           , ByVal parAcpPayCnt As Object, ByVal parAcpProdVisaKind As Object, ByVal parAcpGroupNo As Object, ByVal parAcpPayName As Object, ByVal parAcpCreateDTime As Object _
                                           , ByVal parAcpCreateUser As String, ByVal parAcpModifyDTime As Object, ByVal parAcpModifyUser As String, ByVal parAcpPassFlag As String, ByVal parAcpPassDate As Object _
                                           , ByVal par27 As Object, ByVal par28 As Object, ByVal par29 As Object, ByVal par30 As Object, ByVal par31 As Object, ByVal par32 As Object _
                                           , ByVal par33 As Object, ByVal par34 As Object, ByVal par35 As Object, ByVal par36 As Object, ByVal par37 As Object, ByVal parTimeOut As Integer _
                                           , ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection _
                                           , Optional ByVal par42 As Object = Nothing, Optional ByVal par43 As Object = Nothing, Optional ByVal par44 As Object = Nothing, Optional ByVal par45 As Object = Nothing _
                                           , Optional ByVal par46 As Object = Nothing, Optional ByVal par47 As Object = Nothing, Optional ByVal par48 As Object = Nothing)
            ' acmNo1 is always 0. The creation time and user also fill acpPassDTime and
            ' acpPassUser. Dates go through ToDate, so text, a Date or Nothing are all accepted,
            ' and text that does not parse is stored as NULL. An empty budget unit is stored as
            ' NULL.
            Exec(" INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayMonth, acpPayDay, acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUnitNo, acpMarkUnitSubNo " &
                 "  , acpMarkUserNo, acpMoney, acpMemo, acpPayCnt, acpProdVisaKind, acpGroupNo, acpPayName, acpCreateDTime, acpCreateUser, acpModifyDTime, acpModifyUser, acpPassFlag, acpPassDate, acpPassDTime, acpPassUser) " &
                 " VALUES (@y, @n, 0, @py, @pn, @m, @d, @kind, @bgt, @mark, @tea, @unit, @sub, @user, @money, @memo, @cnt, @prod, @grp, @name, @cdt, @cuser, @mdt, @muser, @pass, @pdate, @cdt, @cuser) ",
                 parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo, "@m", parAcpPayMonth, "@d", parAcpPayDay, "@kind", parAcpPayKind,
                 "@bgt", NullIfEmpty(parAcpBgtUnitNo), "@mark", ToDate(parAcpMarkDate), "@tea", parAcpTeaCode, "@unit", parAcpMarkUnitNo, "@sub", parAcpMarkUnitSubNo, "@user", parAcpMarkUserNo,
                 "@money", parAcpMoney, "@memo", parAcpMemo, "@cnt", parAcpPayCnt, "@prod", parAcpProdVisaKind, "@grp", parAcpGroupNo, "@name", parAcpPayName,
                 "@cdt", ToDate(parAcpCreateDTime), "@cuser", parAcpCreateUser, "@mdt", ToDate(parAcpModifyDTime), "@muser", parAcpModifyUser, "@pass", parAcpPassFlag, "@pdate", ToDate(parAcpPassDate))
        End Sub

        Public Shared Sub DeleteActPayData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parUserName As String, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection)
            ' Only kind '2' pays are removed, so a regular pay with the same key is left alone.
            ' Its lines are not touched here; DeleteActPayVisaData removes those.
            Exec(" DELETE FROM actPay WHERE acmYear=@y AND acmNo=@n AND acpPayYear=@py AND acpPayNo=@pn AND acpPayKind='2' ", parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo)
        End Sub

        Public Shared Sub InsertActPayVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer _
                                               , ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer, ByVal parAcmNoPrv As Integer _
                                               , ByVal parAcvPlanCode As String, ByVal parAcvOutlayYear As Object, ByVal parAcvOutlayCode As String, ByVal parAcvBgtSourceCode As String, ByVal parAcvAccKind As String _
                                               , ByVal parAcvBizCode As String, ByVal parAcvPrePayFlag As String, ByVal parAcvVisaMoney As Double, ByVal parAcvMoney As Double, ByVal parAcvDateMemo As Object _
                                               , ByVal parAcvMemo As String, ByVal parAcvFinalKind As Object, ByVal parAcvFinalDate As Object, ByVal parAcvAdjustMoney As Double _
                                               , ByVal par26 As Object, ByVal par27 As Object, ByVal par28 As Object, ByVal par29 As Object, ByVal par30 As Object _
                                               , ByVal parAcvPassMoney As Double, ByVal parAcvPassAdjustMoney As Double, ByVal par33 As Object _
                                               , ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection _
                                               , Optional ByVal par37 As Object = Nothing, Optional ByVal par38 As Object = Nothing, Optional ByVal parAcvBgtDepCode As String = Nothing _
                                               , Optional ByVal parAcvBgtKindSet As String = Nothing, Optional ByVal parMemo As String = Nothing)
            ' A parMemo that is not Nothing replaces parAcvMemo, even when it is empty text.
            ' acvBgtKindMoney stays NULL. The sub-pay columns are left out because parAcpPayNo1 is
            ' passed as Nothing.
            InsertPayVisa("actPayVisa", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, Nothing, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, Nothing, parAcmNoPrv,
                          parAcvPlanCode, parAcvOutlayYear, parAcvOutlayCode, parAcvBgtSourceCode, parAcvAccKind, parAcvBizCode, parAcvPrePayFlag, parAcvVisaMoney, parAcvMoney,
                          If(parMemo, parAcvMemo), parAcvAdjustMoney, parAcvBgtDepCode, parAcvBgtKindSet, Nothing, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>As InsertActPayVisaData, with the carried amount in acvBgtKindMoney.</summary>
        Public Shared Sub InsertActPayVisaDataForCarryOver(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer _
                                               , ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer, ByVal parAcmNoPrv As Integer _
                                               , ByVal parAcvPlanCode As String, ByVal parAcvOutlayYear As Object, ByVal parAcvOutlayCode As String, ByVal parAcvBgtSourceCode As String, ByVal parAcvAccKind As String _
                                               , ByVal parAcvBizCode As String, ByVal parAcvPrePayFlag As String, ByVal parAcvVisaMoney As Double, ByVal parAcvMoney As Double, ByVal parAcvDateMemo As Object _
                                               , ByVal parAcvMemo As String, ByVal parAcvFinalKind As Object, ByVal parAcvFinalDate As Object, ByVal parAcvAdjustMoney As Double _
                                               , ByVal par26 As Object, ByVal par27 As Object, ByVal par28 As Object, ByVal par29 As Object, ByVal par30 As Object _
                                               , ByVal parAcvPassMoney As Double, ByVal parAcvPassAdjustMoney As Double, ByVal par33 As Object _
                                               , ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection _
                                               , ByVal par37 As Object, ByVal par38 As Object, ByVal parAcvBgtDepCode As String _
                                               , ByVal parAcvBgtKindSet As String, ByVal parMemo As String, ByVal parAcvBgtKindMoney As Double)
            InsertPayVisa("actPayVisa", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, Nothing, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, Nothing, parAcmNoPrv,
                          parAcvPlanCode, parAcvOutlayYear, parAcvOutlayCode, parAcvBgtSourceCode, parAcvAccKind, parAcvBizCode, parAcvPrePayFlag, parAcvVisaMoney, parAcvMoney,
                          If(parMemo, parAcvMemo), parAcvAdjustMoney, parAcvBgtDepCode, parAcvBgtKindSet, parAcvBgtKindMoney, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>Writes one carry-over pay line into actPayVisa or actPayVisa1 (parAcpPayNo1 set).</summary>
        Friend Shared Sub InsertPayVisa(ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Object _
                                        , ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer _
                                        , ByVal parAcvSubNo1 As Object, ByVal parAcmNoPrv As Integer, ByVal parAcvPlanCode As String, ByVal parAcvOutlayYear As Object, ByVal parAcvOutlayCode As String _
                                        , ByVal parAcvBgtSourceCode As String, ByVal parAcvAccKind As String, ByVal parAcvBizCode As String, ByVal parAcvPrePayFlag As String, ByVal parAcvVisaMoney As Double _
                                        , ByVal parAcvMoney As Double, ByVal parAcvMemo As String, ByVal parAcvAdjustMoney As Double, ByVal parAcvBgtDepCode As String, ByVal parAcvBgtKindSet As String _
                                        , ByVal parAcvBgtKindMoney As Object, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction)
            ' A parAcpPayNo1 that is not Nothing marks a sub-pay line. Only then do acpPayNo1 and
            ' acvSubNo1 join the column and value lists. Their parameters are always sent, and SQL
            ' Server accepts parameters the statement does not use.
            Dim pay1 = parAcpPayNo1 IsNot Nothing
            ' parTable goes straight into the statement, so it must be one of the pay-line tables.
            ' An acmNoPrv of 0 is stored as the document's own number, which keeps
            ' IsNull(acmNoPrv, acmNo) joins on the same document. An empty outlay year or budget
            ' department is stored as NULL.
            Exec(" INSERT INTO " & parTable & " (acmYear, acmNo, acpPayYear, acpPayNo, " & If(pay1, "acpPayNo1, acvSubNo1, ", "") & "acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv " &
                 "  , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney, acvMoney, acvMemo, acvAdjustMoney, acvBgtDepCode, acvBgtKindSet, acvBgtKindMoney) " &
                 " VALUES (@y, @n, @py, @pn, " & If(pay1, "@pn1, @s1, ", "") & "@v, @n1, @v1, @n2, @v2, @s, @prv, @plan, @oy, @oul, @src, @acc, @biz, @pre, @visa, @money, @memo, @adj, @dep, @kind, @kmoney) ",
                 parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo, "@pn1", parAcpPayNo1, "@s1", parAcvSubNo1,
                 "@v", parAcvNo, "@n1", parAcmNo1, "@v1", parAcvNo1, "@n2", parAcmNo2, "@v2", parAcvNo2, "@s", parAcvSubNo, "@prv", If(parAcmNoPrv = 0, parAcmNo, parAcmNoPrv),
                 "@plan", parAcvPlanCode, "@oy", NullIfEmpty(parAcvOutlayYear), "@oul", parAcvOutlayCode, "@src", parAcvBgtSourceCode, "@acc", parAcvAccKind, "@biz", parAcvBizCode,
                 "@pre", parAcvPrePayFlag, "@visa", parAcvVisaMoney, "@money", parAcvMoney, "@memo", parAcvMemo, "@adj", parAcvAdjustMoney, "@dep", NullIfEmpty(parAcvBgtDepCode),
                 "@kind", parAcvBgtKindSet, "@kmoney", parAcvBgtKindMoney)
        End Sub

        Public Shared Sub DeleteActPayVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcmNo1 As Integer _
                                               , ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection)
            ' Lines are matched through IsNull(acmNoPrv, acmNo). Lines filed under another
            ' document whose acmNoPrv points here are removed with the rest of the pay.
            Exec(" DELETE FROM actPayVisa WHERE acmYear=@y AND IsNull(acmNoPrv, acmNo)=@n AND acpPayYear=@py AND acpPayNo=@pn ", parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo)
        End Sub
    End Class
End Namespace

Namespace DB.OffSet.DAT

    ''' <summary>The actPay1 / actPayVisa1 rows of a carry-over (offsets of a prepayment).</summary>
    Public Class DML

        Public Shared Sub InsertActPay1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer _
                                            , ByVal parAcpPayYear1 As Integer, ByVal parAcpPayMonth As Integer, ByVal parAcpPayDay As Integer, ByVal parAcpPayDate As Object, ByVal parAcpMarkDate As Object _
                                            , ByVal parAcpTeaCode As String, ByVal parAcpBgtUnitNo As String, ByVal parAcpMarkUnitSubNo As String, ByVal parAcpMarkUserNo As String, ByVal parAcpMoney As Double _
                                            , ByVal parAcpMemo As String, ByVal par17 As Object, ByVal parAcpCreateDTime As Object, ByVal parAcpCreateUser As String, ByVal parAcpModifyDTime As Object _
                                            , ByVal parAcpModifyUser As String, ByVal parAcpPassFlag As String, ByVal parAcpPassDate As Object, ByVal par24 As Object, ByVal par25 As Object _
                                            , ByVal parAcpPassUser As String, ByVal par27 As Object, ByVal par28 As Object _
                                            , ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection _
                                            , ByVal par32 As Object, ByVal parAcpPayKind As String)
            ' acmNo1 is always 0, and the pay kind comes from parAcpPayKind. Dates and the budget
            ' unit get the same NULL handling as in InsertActPayData.
            Exec(" INSERT INTO actPay1 (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpPayMonth, acpPayDay, acpPayKind, acpBgtUnitNo, acpMarkDate, acpTeaCode, acpMarkUserNo " &
                 "  , acpMoney, acpMemo, acpCreateDTime, acpCreateUser, acpPassFlag, acpPassDate, acpPassUser) " &
                 " VALUES (@y, @n, 0, @py, @pn, @pn1, @m, @d, @kind, @bgt, @mark, @tea, @user, @money, @memo, @cdt, @cuser, @pass, @pdate, @puser) ",
                 parSqlCn, parSqlTrans, "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo, "@pn1", parAcpPayNo1, "@m", parAcpPayMonth, "@d", parAcpPayDay,
                 "@kind", parAcpPayKind, "@bgt", NullIfEmpty(parAcpBgtUnitNo), "@mark", ToDate(parAcpMarkDate), "@tea", parAcpTeaCode, "@user", parAcpMarkUserNo, "@money", parAcpMoney,
                 "@memo", parAcpMemo, "@cdt", ToDate(parAcpCreateDTime), "@cuser", parAcpCreateUser, "@pass", parAcpPassFlag, "@pdate", ToDate(parAcpPassDate), "@puser", parAcpPassUser)
        End Sub

        Public Shared Sub DeleteActPay1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer _
                                            , ByVal parUserName As String, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection)
            ' As in DeleteActPayData, only kind '2' rows are removed, here for a single sub-pay
            ' number.
            Exec(" DELETE FROM actPay1 WHERE acmYear=@y AND acmNo=@n AND acpPayYear=@py AND acpPayNo=@pn AND acpPayNo1=@pn1 AND acpPayKind='2' ", parSqlCn, parSqlTrans,
                 "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo, "@pn1", parAcpPayNo1)
        End Sub

        Public Shared Sub InsertActPayVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer _
                                                , ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer, ByVal parAcmNoPrv As Integer _
                                                , ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer, ByVal parAcvPlanCode As String, ByVal parAcvOutlayYear As Object, ByVal parAcvOutlayCode As String _
                                                , ByVal parAcvBgtSourceCode As String, ByVal parAcvAccKind As String, ByVal parAcvBizCode As String, ByVal parAcvPrePayFlag As String, ByVal parAcvVisaMoney As Double _
                                                , ByVal parAcvMoney As Double, ByVal parAcvMemo As String, ByVal par24 As Object, ByVal par25 As Object, ByVal parAcvAdjustMoney As Double _
                                                , ByVal par27 As Object, ByVal par28 As Object, ByVal par29 As Object, ByVal par30 As Object, ByVal par31 As Object, ByVal par32 As Object, ByVal par33 As Object, ByVal par34 As Object _
                                                , ByVal parAcvPassMoney As Double, ByVal parAcvPassAdjustMoney As Double, ByVal par37 As Object _
                                                , ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection _
                                                , Optional ByVal parAcvBgtKindSet As String = Nothing, Optional ByVal parAcvBgtDepCode As String = Nothing, Optional ByVal parMemo As String = Nothing)
            ' parAcpPayNo1 is an Integer, so the boxed value passed on is never Nothing and the
            ' sub-pay columns are always written. A parMemo that is not Nothing replaces
            ' parAcvMemo, and acvBgtKindMoney stays NULL.
            DB.BaseSql.DAT.BasePayMDL.InsertPayVisa("actPayVisa1", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, parAcvSubNo1, parAcmNoPrv,
                          parAcvPlanCode, parAcvOutlayYear, parAcvOutlayCode, parAcvBgtSourceCode, parAcvAccKind, parAcvBizCode, parAcvPrePayFlag, parAcvVisaMoney, parAcvMoney,
                          If(parMemo, parAcvMemo), parAcvAdjustMoney, parAcvBgtDepCode, parAcvBgtKindSet, Nothing, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>As InsertActPayVisa1Data, with the carried amount in acvBgtKindMoney.</summary>
        Public Shared Sub InsertActPayVisa1DataForCarryOver(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer _
                                                , ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcvSubNo As Integer, ByVal parAcmNoPrv As Integer _
                                                , ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer, ByVal parAcvPlanCode As String, ByVal parAcvOutlayYear As Object, ByVal parAcvOutlayCode As String _
                                                , ByVal parAcvBgtSourceCode As String, ByVal parAcvAccKind As String, ByVal parAcvBizCode As String, ByVal parAcvPrePayFlag As String, ByVal parAcvVisaMoney As Double _
                                                , ByVal parAcvMoney As Double, ByVal parAcvMemo As String, ByVal par24 As Object, ByVal par25 As Object, ByVal parAcvAdjustMoney As Double _
                                                , ByVal par27 As Object, ByVal par28 As Object, ByVal par29 As Object, ByVal par30 As Object, ByVal par31 As Object, ByVal par32 As Object, ByVal par33 As Object, ByVal par34 As Object _
                                                , ByVal parAcvPassMoney As Double, ByVal parAcvPassAdjustMoney As Double, ByVal par37 As Object _
                                                , ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection _
                                                , ByVal parAcvBgtKindSet As String, ByVal parAcvBgtDepCode As String, ByVal parMemo As String, ByVal parAcvBgtKindMoney As Double)
            ' parAcvBgtKindSet comes before parAcvBgtDepCode in this method's parameters, the
            ' reverse of InsertActPayVisaDataForCarryOver. Callers of both must keep the two
            ' apart.
            DB.BaseSql.DAT.BasePayMDL.InsertPayVisa("actPayVisa1", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcvSubNo, parAcvSubNo1, parAcmNoPrv,
                          parAcvPlanCode, parAcvOutlayYear, parAcvOutlayCode, parAcvBgtSourceCode, parAcvAccKind, parAcvBizCode, parAcvPrePayFlag, parAcvVisaMoney, parAcvMoney,
                          If(parMemo, parAcvMemo), parAcvAdjustMoney, parAcvBgtDepCode, parAcvBgtKindSet, parAcvBgtKindMoney, parSqlCn, parSqlTrans)
        End Sub

        Public Shared Sub DeleteActPayVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer _
                                                , ByVal parAcmNo1 As Integer, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection)
            ' Lines are matched through IsNull(acmNoPrv, acmNo) and a single sub-pay number, so
            ' only the lines of that sub-pay are removed.
            Exec(" DELETE FROM actPayVisa1 WHERE acmYear=@y AND IsNull(acmNoPrv, acmNo)=@n AND acpPayYear=@py AND acpPayNo=@pn AND acpPayNo1=@pn1 ", parSqlCn, parSqlTrans,
                 "@y", parAcmYear, "@n", parAcmNo, "@py", parAcpPayYear, "@pn", parAcpPayNo, "@pn1", parAcpPayNo1)
        End Sub
    End Class
End Namespace
