Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web.UI
Imports MyDBTools

Namespace DB.Base.BIZ

    ''' <summary>
    ''' Holds only shared conversions with no state. Both take Object so a caller can pass a field
    ''' value or text. Each first concatenates the value with empty text, so Nothing is read as
    ''' empty text.
    ''' </summary>
    Public Class BaseBiz
        ''' <summary>A date to Minguo text: 2025/12/31 gives 114/12/31; other text comes back as it is.</summary>
        Public Shared Function WDateToCDate(ByVal parDate As Object) As String
            Dim d As Date
            ' Parsing uses the invariant culture, so a text such as 2025/12/31 reads the same
            ' whatever the server's culture is. Text that does not parse comes back unchanged as
            ' text, and Nothing comes back as empty text.
            If Not Date.TryParse(parDate & "", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return parDate & ""
            ' Only the year is shifted, by 1911. Month and day are padded to two digits, so
            ' 2025-01-05 gives 114/01/05. The year is not padded, so 2010 gives 99/01/05.
            Return (d.Year - 1911) & "/" & d.ToString("MM/dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A whole number in Chinese numerals: 114 gives 一百一十四.</summary>
        Public Shared Function WNumToCNum(ByVal parNum As Object) As String
            ' Each digit's value 0 to 9 indexes this text directly, and each decimal place 0 to 3
            ' indexes units, from ones up to thousands.
            Dim digits = "零一二三四五六七八九"
            Dim units = {"", "十", "百", "千"}
            ' Val reads only the leading number of the text, so "12ab" gives 12 and text with no
            ' leading digits gives 0. CInt then rounds any fraction to a whole number. A negative
            ' number skips the loop below and gives empty text.
            Dim n = CInt(Val(parNum & ""))
            If n = 0 Then Return "零"
            Dim s = ""
            ' pos is the decimal place being read, with 0 for ones. zero records that one or more
            ' zero digits lie between the digit about to be added and the non-zero digits already
            ' written.
            Dim pos = 0, zero = False
            ' Only the four lowest places are read, because units stops at thousands. Higher
            ' digits are dropped, so 12345 gives the same text as 2345, 二千三百四十五.
            While n > 0 AndAlso pos < 4
                Dim d = n Mod 10
                ' A zero below every written digit adds nothing, so 100 gives 一百 with no trailing
                ' zero. A zero above a written digit sets the flag, and the flag puts in a single
                ' 零 however many zeros follow. For 1005: 5 gives 五, the two zeros set the flag,
                ' and 1 gives 一千零五.
                If d = 0 Then
                    If s <> "" Then zero = True
                Else
                    ' Digits are put in front because the loop reads from the ones place upward.
                    ' For 114: 4 gives 四, then 1 gives 一十四, then 1 gives 一百一十四.
                    s = digits(d) & units(pos) & If(zero, "零", "") & s
                    zero = False
                End If
                n \= 10 : pos += 1
            End While
            ' A number from 10 to 19 reads without its leading one, so 14 gives 十四 rather than
            ' 一十四. Only a leading 一十 is trimmed, so 114 keeps its inner 一十.
            If s.StartsWith("一十") Then s = s.Substring(1)
            Return s
        End Function
    End Class
End Namespace

Namespace DB.LSBAct.DAT

    Public Module RoleType
        Public Const UserRoleType_1 As String = "1"
    End Module

    Public Class BasicData
        ''' <summary>With no signed-in user, sends the browser to the sign-in page and back.</summary>
        Public Shared Sub CheckSession(ByVal parPage As Page, ByVal parUserName As Object, ByVal parRoleType As Object)
            ' Any non-empty user name lets the page go on. Nothing and empty text both count as
            ' not signed in, because concatenating turns Nothing into empty text.
            If parUserName & "" <> "" Then Return
            ' RawUrl keeps the path and query string of the current request. It is URL-encoded so
            ' that its own ? and & do not break the ReturnUrl query. Passing True ends the
            ' response, so the rest of the page does not run after the redirect.
            parPage.Response.Redirect("SignIn.axd?ReturnUrl=" & parPage.Server.UrlEncode(parPage.Request.RawUrl), True)
        End Sub
    End Class

    Public Class BaseCodeDT
        ''' <summary>Plans valid on parDate; Code is "codCodeVer" parSplit "plnPlanCode".</summary>
        Public Shared Function GetDepPlanDT(Optional ByVal parDepCode As String = Nothing, Optional ByVal parFunNo As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parCodeVer As String = Nothing _
                                            , Optional ByVal parDate As String = Nothing, Optional ByVal parLevel As Integer = 1, Optional ByVal parSplit As String = ":", Optional ByVal parShowCode As Boolean = False _
                                            , Optional ByVal parMaxLevel As Integer = 2, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing _
                                            , Optional ByVal parAllFlag As Boolean = False, Optional ByVal parVerFlag As Boolean = False) As DataTable
            Dim p As New DBBaseTool.ParameterCollection
            ' The Code column joins the version number and the plan code with parSplit. For
            ' example, version 113 and plan A01 with ":" give 113:A01. LTRIM removes the left
            ' padding that STR adds to the number.
            Dim sql = " SELECT LTRIM(STR(codCodeVer)) + @parSplit + plnPlanCode AS Code, plnPlanName AS Name FROM codPlanCode WHERE 1=1 "
            ' The separator goes in as a parameter, so it is never written into the SQL text
            ' itself.
            p.Add(DBSQLTool.GetSqlParameter("@parSplit", parSplit, SqlDbType.VarChar))
            ' parDate <> Nothing is False both for Nothing and for empty text. Either one leaves
            ' the date filter off and returns plans of every period.
            If parDate <> Nothing Then
                sql &= " AND plnBeginDate <= @parDate AND plnEndDate >= @parDate "
                ' The date text is parsed here with the invariant culture, so an unreadable date
                ' throws before any query runs. The range test includes both the begin date and
                ' the end date.
                p.Add(DBSQLTool.GetSqlParameter("@parDate", Date.Parse(parDate, CultureInfo.InvariantCulture), SqlDbType.DateTime))
            End If
            ' Rows come ordered by version, then by plan code, so codes of one version stay
            ' together.
            Return DBSQLTool.GetDBTable(sql & " ORDER BY codCodeVer, plnPlanCode ", p, parSqlCn)
        End Function

        ''' <summary>SELECT parFieldList FROM the outlay codes, aliased A.</summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parFieldList As String, Optional ByVal parFunNo As Integer = 0, Optional ByVal parDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing _
                                                  , Optional ByVal parCodeVer As String = Nothing, Optional ByVal parOutlayCode As String = Nothing, Optional ByVal parDate As String = Nothing _
                                                  , Optional ByVal parSplit As String = ":", Optional ByVal parDistinct As Boolean = True, Optional ByVal parFieldTxt As String = Nothing _
                                                  , Optional ByVal parOrderBy As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
            Dim sql = " SELECT " & parFieldList & " FROM codOutlayCode A "
            ' ORDER BY 1 sorts on the first column of parFieldList, whatever that is. Callers
            ' therefore choose the sort by the order of their field list. No parameters are passed
            ' with this query.
            Return DBSQLTool.GetDBTable(sql & " ORDER BY 1 ", Nothing, parSqlCn)
        End Function
    End Class

    Public Class ReportFun
        ''' <summary>
        ''' The text to put after FROM for the pay detail of the command's @parAcmYear up to @EDate (a date text, e.g.
        ''' 2024/03/31): visa lines not yet paid (acvMoney_Kind 1), and prepaid payment lines (acvMoney_Kind 11). acvMoney_resFlag 2
        ''' would mark an offset account; none is kept here.
        ''' </summary>
        Public Shared Function CreatePayDetailTmpDT(ByVal parEDate As String, ByVal parSDate As String, ByVal parKind As Integer, ByVal parYear As Integer _
                                                    , ByVal parVisaFlag As Boolean, ByVal parPayFlag As Boolean, ByVal parPay1Flag As Boolean, ByVal parAdjFlag As Boolean, ByVal parOffSetFlag As Boolean _
                                                    , ByVal parTableName As String, ByVal parSqlCn As SqlConnection, ByVal parDropFlag As Boolean, ByVal parSqlTrans As SqlTransaction) As String
            ' The end-date limit is added only when parEDate is given; with Nothing or empty text
            ' the amounts cover the whole year. The command that uses the returned text must
            ' define @parAcmYear and, when parEDate is given, @EDate.
            Dim dateCond = If(parEDate <> Nothing, " AND M.acmMarkDate <= CONVERT(datetime, @EDate) ", "")
            ' This pay-date limit is used twice. It limits the payments subtracted in the first
            ' branch, and it limits the prepaid lines of the second branch.
            Dim payDateCond = If(parEDate <> Nothing, " AND P.acpMarkDate <= CONVERT(datetime, @EDate) ", "")
            ' The first branch takes each line of a passed document (acmPassFlag '1') of the year,
            ' less all money paid or adjusted on it by pays not of kind '2'. For example, a line
            ' of 1000 with pays of 300 and 200 and an adjustment of 50 shows 450. Pay lines reach
            ' their pay header through IsNull(acmNoPrv, acmNo). The second branch adds prepaid
            ' lines as they are. The result is a subquery in parentheses, so the caller adds the
            ' alias.
            Return " ( SELECT V.acmYear, V.acmNo, IsNull(V.acmNoPrv, V.acmNo) AS acmNoPrv, 0 AS acmNo1, V.acvOutlayYear, V.acvAccKind, V.acvPlanCode, V.acvOutlayCode " &
                   "   , V.acvMemo, V.acvPrePayFlag, V.acvBgtKindSet " &
                   "   , IsNull(V.acvMoney,0) - IsNull((SELECT SUM(IsNull(PV.acvMoney,0) + IsNull(PV.acvAdjustMoney,0)) FROM actPayVisa PV JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " &
                   "        WHERE PV.acmYear=V.acmYear AND PV.acmNo=V.acmNo AND PV.acvNo=V.acvNo AND IsNull(P.acpPayKind,'0')<>'2' " & payDateCond & "),0) AS acvMoney " &
                   "   , 1 AS acvMoney_Kind, 0 AS acvMoney_resFlag " &
                   "   FROM actMain M JOIN actVisa V ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo " &
                   "   WHERE M.acmYear=@parAcmYear AND IsNull(M.acmPassFlag,'')='1' " & dateCond &
                   " UNION ALL " &
                   " SELECT PV.acmYear, PV.acmNo, IsNull(PV.acmNoPrv, PV.acmNo) AS acmNoPrv, IsNull(PV.acmNo1,0) AS acmNo1, PV.acvOutlayYear, PV.acvAccKind, PV.acvPlanCode, PV.acvOutlayCode " &
                   "   , PV.acvMemo, PV.acvPrePayFlag, PV.acvBgtKindSet, IsNull(PV.acvMoney,0) AS acvMoney, 11 AS acvMoney_Kind, 0 AS acvMoney_resFlag " &
                   "   FROM actPayVisa PV JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo " &
                   "   WHERE PV.acmYear=@parAcmYear AND IsNull(PV.acvPrePayFlag,'0')='1' AND IsNull(P.acpPayKind,'0')<>'2' " & payDateCond & " ) "
        End Function
    End Class
End Namespace

Namespace DB.BasicData.DAT

    Public Class BasicDataDT
        ''' <summary>Departments as Code/Name; only parDepCode's when it is given.</summary>
        Public Shared Function GetDepDT(Optional ByVal parFunNo As String = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal parDepName As String = Nothing, Optional ByVal parKind As String = Nothing _
                                        , Optional ByVal parLevel As Integer = 0, Optional ByVal parShowCode As Boolean = False, Optional ByVal parFieldTxt As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
            Dim p As New DBBaseTool.ParameterCollection
            Dim sql = " SELECT dptCode AS Code, dptName AS Name FROM codDepartName WHERE 1=1 "
            ' Nothing and empty text both leave the filter off, so every department comes back,
            ' ordered by code.
            If parDepCode <> Nothing Then
                sql &= " AND dptCode=@parDepCode "
                p.Add(DBSQLTool.GetSqlParameter("@parDepCode", parDepCode, SqlDbType.VarChar))
            End If
            Return DBSQLTool.GetDBTable(sql & " ORDER BY dptCode ", p, parSqlCn)
        End Function
    End Class
End Namespace

Namespace DB.SystemData.DAT

    Public Class SysDataDT
        ''' <summary>The menu row's PK_MnuNo and mnuMode; empty when the menu is unknown.</summary>
        Public Shared Function GetMenuModeDT(ByVal parMnuNo As String, ByVal parSqlCn As SqlConnection) As SortedList
            Dim sl As New SortedList
            Dim n As Integer
            ' A menu number that is not a whole number returns the empty list and does not touch
            ' the database.
            If Not Integer.TryParse(parMnuNo & "", n) Then Return sl
            Dim p As New DBBaseTool.ParameterCollection
            p.Add(DBSQLTool.GetSqlParameter("@parMnuNo", n, SqlDbType.Int))
            Dim dt = DBSQLTool.GetDBTable(" SELECT PK_MnuNo, mnuMode FROM sysMenu WHERE PK_MnuNo=@parMnuNo ", p, parSqlCn)
            ' When no row matches, the list stays empty, and reading either key from it gives
            ' Nothing.
            If dt.Rows.Count > 0 Then
                sl("PK_MnuNo") = dt.Rows(0)("PK_MnuNo")
                sl("mnuMode") = dt.Rows(0)("mnuMode")
            End If
            Return sl
        End Function
    End Class
End Namespace

Namespace DB.DbSum.DAT

    Public Class codPlanOutlayDT
        ''' <summary>The plan codes of parOulYear as Code/Name.</summary>
        Public Shared Function GetPlanCodeDT(Optional ByVal parFlag As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parOulYear As Integer = 0 _
                                             , Optional ByVal parOutlayCode As String = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal parFieldTxt As String = Nothing _
                                             , Optional ByVal parFunNo As Integer = 0, Optional ByVal parVerFlag As Boolean = False, Optional ByVal parStr As String = Nothing _
                                             , Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
            Dim p As New DBBaseTool.ParameterCollection
            ' parOulYear is matched against codCodeVer, the plan's version number. The default 0
            ' matches only version 0.
            p.Add(DBSQLTool.GetSqlParameter("@parOulYear", parOulYear, SqlDbType.SmallInt))
            ' Name shows the code and the name joined by a space, so the code appears in both
            ' columns.
            Return DBSQLTool.GetDBTable(" SELECT plnPlanCode AS Code, plnPlanCode + ' ' + plnPlanName AS Name FROM codPlanCode WHERE codCodeVer=@parOulYear ORDER BY plnPlanCode ", p, parSqlCn)
        End Function
    End Class
End Namespace
