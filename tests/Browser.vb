Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions

' The pages' tests share the running site and its views file: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Talks HTTP to cgWebQuery on http://127.0.0.1:8080/ as a browser does: keeps the session cookie,
''' follows redirects and posts a page's form back with its hidden fields, inputs, checked boxes and
''' selected options, and __EVENTTARGET for the lists and links that post back.
''' </summary>
Public Class Browser
    Private ReadOnly Cookies As New CookieContainer
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = Cookies})
    Private Address As New Uri("http://127.0.0.1:8080/")
    Public Html As String
    Public ContentType As String
    Public Location As String            ' where the last action was redirected, if it was
    Public ReadOnly Form As New Dictionary(Of String, String)

    Public Function Open(ByVal Path As String) As Browser
        Location = Nothing
        Return Answer(Client.GetAsync(New Uri(Address, Path)).Result)
    End Function

    Public Sub ForgetSession()
        ' As when the session has expired: the next request starts a new one.
        For Each Cookie As Cookie In Cookies.GetAllCookies()
            Cookie.Expired = True
        Next
    End Sub

    Public Sub Choose(ByVal List As String, ByVal Text As String)
        Form(List) = Options(List).First(Function(o) o.Text = Text).Value
        Post(List)
    End Sub

    Public Sub Click(ByVal Button As String)
        Dim Tag As String = Regex.Match(Html, "<input[^>]*name=""" & Regex.Escape(Button) & """[^>]*>").Value
        Post("", Button, Attribute(Tag, "value"))
    End Sub

    Public Sub ClickLink(ByVal Text As String, Optional ByVal Index As Integer = 0)
        Dim Links = Regex.Matches(Html, "<a[^>]*href=""javascript:__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)""[^>]*>" & Text & "</a>")
        Post(Links(Index).Groups(1).Value)
    End Sub

    Private Sub Post(ByVal Target As String, Optional ByVal Button As String = Nothing, Optional ByVal ButtonValue As String = Nothing)
        Dim Fields As New Dictionary(Of String, String)(Form)
        Fields("__EVENTTARGET") = Target
        Fields("__EVENTARGUMENT") = ""
        If Button IsNot Nothing Then Fields(Button) = ButtonValue
        Location = Nothing
        Answer(Client.PostAsync(Address, New FormUrlEncodedContent(Fields)).Result)
    End Sub

    Private Function Answer(ByVal Response As HttpResponseMessage) As Browser
        If Response.StatusCode = HttpStatusCode.Found Then
            Location = Response.Headers.Location.OriginalString
            Return Answer(Client.GetAsync(New Uri(Address, Location)).Result)
        End If
        Assert.Equal(HttpStatusCode.OK, Response.StatusCode)
        Address = Response.RequestMessage.RequestUri
        Html = Response.Content.ReadAsStringAsync().Result
        ContentType = Response.Content.Headers.ContentType.MediaType
        Form.Clear()
        For Each Input As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim Name As String = Attribute(Input.Value, "name")
            Select Case Attribute(Input.Value, "type")
                Case "submit", "button"
                Case "checkbox", "radio"
                    If Input.Value.Contains("checked=""checked""") Then Form(Name) = If(Attribute(Input.Value, "value"), "on")
                Case Else
                    If Name IsNot Nothing Then Form(Name) = If(Attribute(Input.Value, "value"), "")
            End Select
        Next
        For Each List As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]*)""")
            Dim Name As String = WebUtility.HtmlDecode(List.Groups(1).Value)
            Dim Choices = Options(Name)
            If Choices.Count > 0 Then Form(Name) = Choices.Where(Function(o) o.Selected).DefaultIfEmpty(Choices(0)).First().Value
        Next
        For Each TextArea As Match In Regex.Matches(Html, "<textarea[^>]*name=""([^""]*)""[^>]*>\r?\n?(.*?)</textarea>", RegexOptions.Singleline)
            Form(WebUtility.HtmlDecode(TextArea.Groups(1).Value)) = WebUtility.HtmlDecode(TextArea.Groups(2).Value)
        Next
        Return Me
    End Function

    Public Function Options(ByVal List As String) As List(Of (Text As String, Value As String, Selected As Boolean))
        Dim Body As String = Regex.Match(Html, "<select[^>]*name=""" & Regex.Escape(List) & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(Body, "<option([^>]*)>(.*?)</option>").Select( _
            Function(o) (WebUtility.HtmlDecode(o.Groups(2).Value), Attribute(o.Value, "value"), o.Groups(1).Value.Contains("selected"))).ToList()
    End Function

    Public Function Selected(ByVal List As String) As String
        Return Options(List).First(Function(o) o.Selected).Text
    End Function

    Public Function RowField(ByVal Grid As String, ByVal Column As String, ByVal Field As String) As String
        ' The name of the input named Field in the row of the grid that shows Column.
        Dim Row As String = Rows(Grid, False).First(Function(r) r.Contains(">" & Column & "<"))
        Return WebUtility.HtmlDecode(Regex.Match(Row, "name=""([^""]*\$" & Field & ")""").Groups(1).Value)
    End Function

    Public Sub Check(ByVal Grid As String, ByVal Column As String, ByVal Checked As Boolean)
        Dim Name As String = RowField(Grid, Column, "chkIncludeInReport")
        If Checked Then Form(Name) = "on" Else Form.Remove(Name)
    End Sub

    Public Function Cells(ByVal Grid As String) As List(Of String())
        ' The text of each cell of the grid, row by row, its header first.
        Return Rows(Grid, True).Select(Function(r) Regex.Matches(r, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline) _
            .Select(Function(c) WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]*>", "")).Trim()).ToArray()).ToList()
    End Function

    Private Function Rows(ByVal Grid As String, ByVal Header As Boolean) As IEnumerable(Of String)
        Dim Table As String = Regex.Match(Html, "<table[^>]*id=""" & Grid & """.*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(Table, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Select(Function(r) r.Groups(1).Value).Skip(If(Header, 0, 1))
    End Function

    Public Function Text(ByVal Id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & Id & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    Public Function Alert() As String
        ' The message of the page's alert box, Nothing when it shows none.
        Dim Script As Match = Regex.Match(Html, "alert\((""(?:[^""\\]|\\.)*"")\);")
        Return If(Script.Success, JsonSerializer.Deserialize(Of String)(Script.Groups(1).Value), Nothing)
    End Function

    Private Shared Function Attribute(ByVal Tag As String, ByVal Name As String) As String
        Dim Value As Match = Regex.Match(Tag, "\b" & Name & "=""([^""]*)""")
        Return If(Value.Success, WebUtility.HtmlDecode(Value.Groups(1).Value), Nothing)
    End Function
End Class
