' Helpers: the started site (start.sh) and its SQL Server stand-in, as a browser and a client see them.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

Public Module Site
    ''' <summary>
    ''' The port comes from WEB_PORT, or 8080 when that is not set.
    ''' </summary>
    Public ReadOnly BaseUrl As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("WEB_PORT"), "8080") & "/"
    ''' <summary>
    ''' Every direct read and write the tests make uses this connection, without encryption.
    ''' </summary>
    Public Const ConnectionString As String = "Data Source=127.0.0.1,14330;User ID=carryover;Password=standin;Encrypt=false"

    ''' <summary>
    ''' nameValues alternate parameter name and value, so an odd count fails at i + 1; a new
    ''' connection is made on each call.
    ''' </summary>
    Public Function Sql(text As String, ParamArray nameValues() As Object) As DataTable
        Using cn As New SqlConnection(ConnectionString)
            Dim cm As New SqlCommand(text, cn)
            For i = 0 To nameValues.Length - 1 Step 2
                cm.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
            Next
            ' A batch of several statements runs as one command; a statement that returns no rows
            ' gives an empty table.
            Return Fill(cm)
        End Using
    End Function

    Public Function Fill(cm As SqlCommand) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(cm)
            ' The adapter opens the closed connection for the fill and closes it again.
            da.Fill(dt)
        End Using
        Return dt
    End Function
End Module

''' <summary>A browser session: keeps the cookies and posts a page's form back with its hidden fields.</summary>
Public Class Browser
    ''' <summary>
    ''' One cookie container per session, so the server session lasts across every Open and Post.
    ''' </summary>
    Private ReadOnly Client As HttpClient
    ''' <summary>
    ''' The last page received, which FormFields, Span and Row all read.
    ''' </summary>
    Public Html As String
    ''' <summary>
    ''' The last page opened; every post goes back to it.
    ''' </summary>
    Private Url As String

    Public Sub New()
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    End Sub

    Public Function Open(page As String) As String
        Url = BaseUrl & page
        ' Blocks until the page has arrived.
        Html = Client.GetStringAsync(Url).Result
        Return Html
    End Function

    Public Function FormFields() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' These patterns match only the exact attribute order in which the page renders its
        ' inputs.
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            d(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' A text box with no value attribute gives an empty string.
        For Each m As Match In Regex.Matches(Html, "<input type=""text"" (?:value=""([^""]*)"" )?name=""([^""]+)""")
            d(m.Groups(2).Value) = WebUtility.HtmlDecode(m.Groups(1).Value)
        Next
        ' A select takes its selected option, or else its first option; checkboxes are never
        ' collected, so they count as unticked unless Submit adds them.
        For Each m As Match In Regex.Matches(Html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim sel = Regex.Match(m.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not sel.Success Then sel = Regex.Match(m.Groups(2).Value, "<option value=""([^""]*)""")
            If sel.Success Then d(m.Groups(1).Value) = WebUtility.HtmlDecode(sel.Groups(1).Value)
        Next
        Return d
    End Function

    Public Function Post(fields As Dictionary(Of String, String)) As HttpResponseMessage
        ' Returns the raw response, so a caller can read headers such as the print download's, and
        ' Html is left unchanged.
        Return Client.PostAsync(Url, New FormUrlEncodedContent(fields)).Result
    End Function

    ''' <summary>Posts the form as it stands, with the given fields set (a button's name clicks it).</summary>
    Public Function Submit(ParamArray nameValues() As String) As String
        Dim f = FormFields()
        For i = 0 To nameValues.Length - 1 Step 2
            ' A later pair overwrites an earlier one and any field the page rendered.
            f(nameValues(i)) = nameValues(i + 1)
        Next
        Dim r = Post(f)
        Html = r.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Public Function Span(id As String) As String
        ' The text of the element with this id, up to its first tag; it is empty when no such
        ' element exists.
        Return Regex.Match(Html, "id=""" & id & """>([^<]*)<").Groups(1).Value
    End Function

    ''' <summary>The cell texts of the first row of a grid that shows the given text in a cell.</summary>
    Public Function Row(gridId As String, cellText As String) As List(Of String)
        ' Only the text from the grid's id up to the next </table> is searched.
        Dim grid = Html.Substring(Html.IndexOf("id=""" & gridId & """"))
        For Each tr As Match In Regex.Matches(grid.Substring(0, grid.IndexOf("</table>")), "<tr>(.*?)</tr>", RegexOptions.Singleline)
            ' Tags are stripped from each cell and the text is trimmed, so a cell holding an input
            ' compares by its remaining text.
            Dim cells = Regex.Matches(tr.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).Select(Function(c) Regex.Replace(c.Groups(1).Value, "<[^>]+>", "").Trim()).ToList()
            ' The cell must match exactly; Nothing is returned when no row matches.
            If cells.Contains(cellText) Then Return cells
        Next
        Return Nothing
    End Function

    Public Function Options(selectId As String) As List(Of String)
        Dim m = Regex.Match(Html, "<select name=""" & selectId & """[^>]*>(.*?)</select>", RegexOptions.Singleline)
        ' The value of every option of the named select, in page order.
        Return Regex.Matches(m.Groups(1).Value, "<option[^>]*value=""([^""]*)""").Cast(Of Match).Select(Function(x) x.Groups(1).Value).ToList()
    End Function
End Class
