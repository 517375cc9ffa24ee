Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

' Drives the pages over HTTP as a browser does: keeps the session cookie and posts the form back
' with its hidden fields, text boxes and list selections, the button pressed or the __doPostBack
' target, and the values the test types in.
Public Class Browser
    Public Shared BaseUrl As String
    Private ReadOnly Cookies As New CookieContainer()
    Private Page As String
    Public Html As String
    Public Status As Integer
    Public Headers As WebHeaderCollection

    Public Function Open(ByVal pageName As String) As Browser
        Page = pageName
        Return Send(Nothing)
    End Function

    ' fields: "name=value" pairs typed in by the user; button: the submit button pressed;
    ' target/argument: a __doPostBack call (links, AutoPostBack boxes).
    Public Function Post(Optional ByVal button As String = Nothing, Optional ByVal target As String = "", Optional ByVal argument As String = "",
                         Optional ByVal fields As String() = Nothing) As Browser
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim type = Attr(m.Value, "type"), name = Attr(m.Value, "name")
            If name Is Nothing OrElse m.Value.Contains("disabled=") Then Continue For
            If type = "submit" AndAlso name <> button Then Continue For
            form(name) = If(Attr(m.Value, "value"), "")
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            If Not m.Value.Contains("disabled=") Then form(m.Groups(1).Value) = SelectedValue(m.Groups(1).Value)
        Next
        form("__EVENTTARGET") = target
        form("__EVENTARGUMENT") = argument
        For Each f In If(fields, New String() {})
            form(f.Substring(0, f.IndexOf("="c))) = f.Substring(f.IndexOf("="c) + 1)
        Next
        Return Send(String.Join("&", form.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(kv.Value))))
    End Function

    Private Function Send(ByVal body As String) As Browser
        Dim req = CType(WebRequest.Create(BaseUrl & Page), HttpWebRequest)
        req.CookieContainer = Cookies
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes = Encoding.UTF8.GetBytes(body)
            req.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Dim res As HttpWebResponse
        Try
            res = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            res = CType(ex.Response, HttpWebResponse)
        End Try
        Using reader As New IO.StreamReader(res.GetResponseStream(), Encoding.UTF8)
            Status = CInt(res.StatusCode)
            Headers = res.Headers
            Html = reader.ReadToEnd()
        End Using
        Return Me
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ' The option values of a list, and the selected one (the first when none is marked).
    Public Function Options(ByVal listName As String) As List(Of String)
        Return Regex.Matches(ListHtml(listName), "<option\b[^>]*>").Cast(Of Match)().Select(Function(o) Attr(o.Value, "value")).ToList()
    End Function

    Public Function SelectedValue(ByVal listName As String) As String
        Dim sel = Regex.Match(ListHtml(listName), "<option\b[^>]*selected=""selected""[^>]*>")
        Return If(sel.Success, Attr(sel.Value, "value"), Options(listName).FirstOrDefault())
    End Function

    Private Function ListHtml(ByVal listName As String) As String
        Return Regex.Match(Html, "<select\b[^>]*name=""" & listName & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
    End Function

    Public Function TextOf(ByVal inputName As String) As String
        Return Attr(Regex.Match(Html, "<input\b[^>]*name=""" & inputName & """[^>]*>").Value, "value")
    End Function

    ' The __doPostBack targets of the links that show text (grid headers, select links, pager).
    Public Function LinkTarget(ByVal text As String, Optional ByVal index As Integer = 0) As String
        Return Regex.Matches(Html, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" & Regex.Escape(text) & "<")(index).Groups(1).Value
    End Function
End Class
