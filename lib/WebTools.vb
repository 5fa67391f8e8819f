Imports System.Data
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ToolsFun

    Public Class WebMsgFun
        ''' <summary>Shows the message as a browser alert on the page being answered.</summary>
        Public Shared Sub Show(ByVal parMsg As String)
            ' JavaScriptStringEncode escapes quotes and backslashes so the message cannot close
            ' the string literal. Appending "" turns Nothing into an empty alert. The script lands
            ' wherever the response output currently is.
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert(""" & HttpUtility.JavaScriptStringEncode(parMsg & "") & """);</script>")
        End Sub
    End Class

    Public Class WebDDListFun
        ''' <summary>Fills a list from a Code/Name table, after a first item of parFirstText when one is given.</summary>
        Public Shared Sub SetItems(ByVal parList As ListControl, ByVal parDT As DataTable, Optional ByVal parFirstText As String = Nothing, Optional ByVal parFirstValue As String = Nothing, Optional ByVal parShowCode As Boolean = False, Optional ByVal parClear As Boolean = True)
            If parClear Then parList.Items.Clear()
            ' The first item's value is "" when parFirstValue is Nothing. With parClear False,
            ' items are appended after the existing ones.
            If parFirstText IsNot Nothing Then parList.Items.Add(New ListItem(parFirstText, If(parFirstValue, "")))
            For Each r As DataRow In parDT.Rows
                Dim text = r("Name") & ""
                ' The table must have Code and Name columns. With parShowCode, a row with Code A1
                ' and Name Rent shows as "A1 Rent" with value A1.
                If parShowCode Then text = r("Code") & " " & text
                parList.Items.Add(New ListItem(text, r("Code") & ""))
            Next
        End Sub
    End Class

    Public Class WebDateFun
        ''' <summary>The working Minguo year: the signed-in year, else this year.</summary>
        Public Shared Function GetWorkCYear() As Integer
            Dim ctx = HttpContext.Current
            If ctx IsNot Nothing AndAlso ctx.Session IsNot Nothing AndAlso ctx.Session("Default_Year") IsNot Nothing Then Return CInt(ctx.Session("Default_Year"))
            ' Falls back to the Minguo year, which is the Gregorian year minus 1911: 2025 gives
            ' 114. A non-numeric session value makes CInt throw.
            Return Date.Today.Year - 1911
        End Function

        ''' <summary>"114/12/31" to "2025/12/31"; "114/12" takes parDay, 31 meaning the month's last day.</summary>
        Public Shared Function StrToDate(ByVal parCDate As String, ByVal parDay As Integer) As String
            Dim parts = (parCDate & "").Split("/"c, "-"c, "."c)
            ' For "113/02" with parDay 31, y is 2024, m is 2 and d is Min(31, 29) = 29, giving
            ' "2024/02/29". A year alone takes month 12. An explicit day is not clamped, so
            ' "113/02/30" throws in the Date constructor.
            Dim y = CInt(Val(parts(0))) + 1911
            Dim m = If(parts.Length > 1, CInt(Val(parts(1))), 12)
            Dim d = If(parts.Length > 2, CInt(Val(parts(2))), Math.Min(parDay, Date.DaysInMonth(y, m)))
            Return New Date(y, m, d).ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class StrFun
        Public Shared Function atoi(ByVal parValue As Object) As Integer
            ' Fix truncates toward zero, so -2.7 gives -2.
            Return CInt(Fix(atof(parValue)))
        End Function
        Public Shared Function atof(ByVal parValue As Object) As Double
            Dim d As Double
            ' Commas are stripped and the invariant culture is used, so "1,234.5" reads as 1234.5.
            ' Nothing or unparsable text gives 0.
            If Double.TryParse((parValue & "").Replace(",", ""), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return 0
        End Function
    End Class
End Namespace

Namespace MyWebTools

    Public Class ObjCtrlTool
        Public Shared Function FindCtrl(ByVal parItem As Control, ByVal parID As String) As Control
            Return parItem.FindControl(parID)
        End Function

        ''' <summary>A Label's or TextBox's text, "1" or "0" for a CheckBox.</summary>
        Public Shared Function GetCtrlVal(ByVal parItem As Control, ByVal parID As String) As String
            ' Returns Nothing when the control is missing or of another type. A ListControl with
            ' nothing selected gives an empty string.
            Dim c = parItem.FindControl(parID)
            If TypeOf c Is CheckBox Then Return If(DirectCast(c, CheckBox).Checked, "1", "0")
            If TypeOf c Is ITextControl Then Return DirectCast(c, ITextControl).Text
            If TypeOf c Is ListControl Then Return DirectCast(c, ListControl).SelectedValue
            Return Nothing
        End Function

        Public Shared Sub SetCtrlEnabled(ByVal parItem As Control, ByVal parID As String, ByVal parEnabled As Boolean)
            ' A missing control, or one that is not a WebControl, is silently skipped.
            Dim c = TryCast(parItem.FindControl(parID), WebControl)
            If c IsNot Nothing Then c.Enabled = parEnabled
        End Sub
    End Class
End Namespace

Namespace InformationSecurityDefense

    Public Class Defense_XSS
        ''' <summary>HTML-encodes user text before it is used.</summary>
        Public Shared Function XSSHtmlEncode(ByVal parText As String, Optional ByVal parMode As Integer = 0) As String
            ' Nothing stays Nothing instead of becoming an empty string.
            If parText Is Nothing Then Return Nothing
            Return HttpUtility.HtmlEncode(parText)
        End Function

        Public Shared Function XSSHtmlEncodeV1(ByVal parText As String, ByVal parMode As Integer) As String
            Return XSSHtmlEncode(parText, parMode)
        End Function
    End Class
End Namespace
