Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports MySqlConnector
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A browser's view of the started site: cookies kept, forms posted back with the fields a browser posts.</summary>
Public Class Site
    Public Const Root As String = "http://127.0.0.1:8080"
    Public Const PageUrl As String = Root & "/src/StoreReturn.aspx"
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    Public Html As String
    Private url As String = PageUrl

    ''' <summary>Signs in through the stand-in as the given outlet and opens the page.</summary>
    Public Shared Function SignedIn(Optional ByVal outlet As String = "W01", Optional ByVal pharmacyModule As Boolean = False) As Site
        Dim s As New Site
        s.Open(Root & "/stubs/SignIn.aspx")
        Dim values As New Dictionary(Of String, String) From {{"OutletCode", outlet}}
        If pharmacyModule Then values("PharmacyModule") = "on"
        s.Click("SignInButton", values)
        Return s
    End Function

    Public Function Open(ByVal address As String) As String
        Return Read(client.GetAsync(address).Result)
    End Function

    Private Function Read(ByVal response As HttpResponseMessage) As String
        url = response.RequestMessage.RequestUri.ToString()
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    ''' <summary>Posts the current form back as a click on the named control (a submit, an image button, or a control posting back by script).</summary>
    Public Function Click(ByVal name As String, Optional ByVal values As Dictionary(Of String, String) = Nothing) As String
        Dim fields As Dictionary(Of String, String) = FormFields()
        If values IsNot Nothing Then
            For Each kv In values
                fields(If(fields.Keys.FirstOrDefault(Function(k) k = kv.Key OrElse k.EndsWith("$" & kv.Key)), kv.Key)) = kv.Value
            Next
        End If
        Dim tag As Match = Regex.Match(Html, "<(input|button)\b[^>]*name=""([^""]*\$)?" & Regex.Escape(name) & """[^>]*>")
        Dim fullName As String = If(tag.Success, Attr(tag.Value, "name"), name)
        Select Case If(tag.Success AndAlso tag.Groups(1).Value = "input", Attr(tag.Value, "type"), "")
            Case "image"
                fields(fullName & ".x") = "1" : fields(fullName & ".y") = "1"
            Case "submit"
                fields(fullName) = Attr(tag.Value, "value")
            Case Else
                fields("__EVENTTARGET") = fullName
        End Select
        Dim body As String = String.Join("&", fields.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value)))
        Dim action As String = Attr(Regex.Match(Html, "<form\b[^>]*>").Value, "action")
        Return Read(client.PostAsync(New Uri(New Uri(url), action), New StringContent(body, Encoding.UTF8, "application/x-www-form-urlencoded")).Result)
    End Function

    ''' <summary>Calls a page method as the page's script does (JSON POST) and returns its result.</summary>
    Public Function Method(ByVal name As String, ByVal args As Object) As Object
        Dim json As New JavaScriptSerializer()
        Dim response = client.PostAsync(PageUrl & "/" & name, New StringContent(json.Serialize(args), Encoding.UTF8, "application/json")).Result
        Return json.DeserializeObject(response.Content.ReadAsStringAsync().Result)("d")
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The fields a browser posts: enabled inputs, checked boxes, each select's chosen option, text areas.</summary>
    Private Function FormFields() As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim name As String = Attr(tag.Value, "name"), type As String = If(Attr(tag.Value, "type"), "text")
            If name Is Nothing OrElse Attr(tag.Value, "disabled") IsNot Nothing OrElse {"submit", "image", "button"}.Contains(type) Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Attr(tag.Value, "checked") Is Nothing Then Continue For
            fields(name) = If(Attr(tag.Value, "value"), "")
        Next
        For Each sel As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim options = Regex.Matches(sel.Groups(2).Value, "<option\b[^>]*>").Cast(Of Match)().Select(Function(o) o.Value).ToList()
            If options.Count > 0 Then fields(Attr(sel.Value, "name")) = Attr(If(options.FirstOrDefault(Function(o) o.Contains("selected=")), options(0)), "value")
        Next
        For Each area As Match In Regex.Matches(Html, "<textarea\b[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            fields(Attr(area.Value, "name")) = WebUtility.HtmlDecode(area.Groups(1).Value).TrimStart(ChrW(10), ChrW(13))
        Next
        Return fields
    End Function

    ''' <summary>Inner text of the first element with that id (the end of its id, before a row's _N).</summary>
    Public Function Text(ByVal id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""([^""]*_)?" & id & "(_\d+)?""[^>]*>([^<]*)<").Groups(3).Value).Trim()
    End Function

    ''' <summary>Values of the inputs with that id, one a row.</summary>
    Public Function Values(ByVal id As String) As List(Of String)
        Return Regex.Matches(Html, "<input\b[^>]*id=""([^""]*_)?" & id & "(_\d+)?""[^>]*>").Cast(Of Match)().Select(Function(m) If(Attr(m.Value, "value"), "")).ToList()
    End Function

    Public Function Value(ByVal id As String) As String
        Return Values(id).FirstOrDefault()
    End Function

    ''' <summary>Values of the options of the select with that id.</summary>
    Public Function Options(ByVal id As String) As List(Of String)
        Dim sel As String = Regex.Match(Html, "<select\b[^>]*id=""" & id & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(sel, "<option\b[^>]*>").Cast(Of Match)().Select(Function(o) Attr(o.Value, "value")).ToList()
    End Function
End Class

''' <summary>Arranges and reads rows of the site's database.</summary>
Public Module Data
    Public Function Rows(ByVal sql As String, ParamArray values() As Object) As DataTable
        Using con As New MySqlConnection("Server=127.0.0.1;Port=3307;Database=cas;User ID=cas;Password=cas;")
            Dim cmd As New MySqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim dt As New DataTable
            Call New MySqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Using
    End Function
End Module
