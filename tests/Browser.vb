' Uses the page over HTTP as a browser does: it posts back every field of the form with the value it
' shows (__VIEWSTATE and __EVENTVALIDATION among them), with the pressed button or, for an
' auto-postback control, __EVENTTARGET, and with what the test types or selects.
Public Class Browser

    Public Const Page As String = "http://127.0.0.1:8080/frmScheduleDtl.aspx"
    Public Html, Location As String
    Private Url As String
    Private ReadOnly Cookies As New CookieContainer

    Public Sub New(ByVal query As String)
        Url = Page & query
        Send(Nothing)
    End Sub

    ' control: the button pressed or the control that posts back; changes: "name=value", where the
    ' first change of a name replaces its values and the next ones add to them (a multiple selection).
    Public Sub Post(ByVal control As String, ParamArray changes() As String)
        Dim fields = FormFields(), changed As New List(Of String)
        If Regex.IsMatch(Html, "type=""(submit|image)"" name=""" & control & """") Then
            fields.Add({control, "x"})
        Else
            fields.RemoveAll(Function(f) f(0) = "__EVENTTARGET")
            fields.Add({"__EVENTTARGET", control})
        End If
        For Each change In changes
            Dim pair = change.Split({"="c}, 2)
            If Not changed.Contains(pair(0)) Then fields.RemoveAll(Function(f) f(0) = pair(0)) : changed.Add(pair(0))
            fields.Add(pair)
        Next
        Send(String.Join("&", fields.Select(Function(f) Uri.EscapeDataString(f(0)) & "=" & Uri.EscapeDataString(f(1)))))
    End Sub

    Private Sub Send(ByVal body As String)
        Dim request = CType(WebRequest.Create(Url), HttpWebRequest)
        request.CookieContainer = Cookies
        request.AllowAutoRedirect = False
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New IO.StreamWriter(request.GetRequestStream())
                writer.Write(body)
            End Using
        End If
        Using response = request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream())
            Html = reader.ReadToEnd()
            Location = response.Headers("Location")
        End Using
    End Sub

    ' The text of the element with this id; Items: the texts of a list's options.
    Public Function Text(ByVal id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function

    Public Function Items(ByVal id As String) As String()
        Dim list = Regex.Match(Html, "<select[^>]*id=""" & id & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(list, "<option[^>]*>([^<]*)<").Cast(Of Match).Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    Private Function FormFields() As List(Of String())
        Dim fields As New List(Of String())
        For Each tag As Match In Regex.Matches(Html, "<(input|select|textarea)\b([^>]*)>(.*?)(?=<input|<select|<textarea|</form)", RegexOptions.Singleline)
            Dim a = Attributes(tag.Groups(2).Value), name = a("name")
            If name Is Nothing OrElse a.ContainsKey("disabled") Then Continue For
            Select Case tag.Groups(1).Value
                Case "input"
                    If {"submit", "image", "button"}.Contains(a("type")) Then Continue For
                    If {"radio", "checkbox"}.Contains(a("type")) AndAlso Not a.ContainsKey("checked") Then Continue For
                    fields.Add({name, If(a("value"), "")})
                Case "select"
                    Dim options = Regex.Matches(tag.Groups(3).Value, "<option([^>]*)>").Cast(Of Match).Select(Function(m) Attributes(m.Groups(1).Value)).ToList()
                    Dim chosen = options.Where(Function(o) o.ContainsKey("selected")).ToList()
                    If chosen.Count = 0 AndAlso Not a.ContainsKey("multiple") Then chosen = options.Take(1).ToList()
                    fields.AddRange(chosen.Select(Function(o) {name, o("value")}))
                Case "textarea"
                    ' Mono writes a newline and tabs before a multi-line text box's text: the host's.
                    fields.Add({name, WebUtility.HtmlDecode(tag.Groups(3).Value.Split({"</textarea>"}, StringSplitOptions.None)(0).TrimStart())})
            End Select
        Next
        Return fields
    End Function

    Private Shared Function Attributes(ByVal tag As String) As Dictionary(Of String, String)
        Dim a As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(tag, "([\w:]+)(?:=""([^""]*)"")?")
            a(m.Groups(1).Value) = If(m.Groups(2).Success, WebUtility.HtmlDecode(m.Groups(2).Value), Nothing)
        Next
        For Each key In {"name", "type", "value"}
            If Not a.ContainsKey(key) Then a(key) = Nothing
        Next
        Return a
    End Function

End Class
