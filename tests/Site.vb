''' <summary>
''' One browser on the site that run.sh serves: its own cookies, the sign-in stand-in, and Web
''' Forms postbacks that send the form as the last page rendered it.
''' </summary>
Public Class Site
    ''' <summary>
    ''' The tests need the site already running at this address.
    ''' </summary>
    Public Const Root As String = "http://127.0.0.1:8080"
    ''' <summary>
    ''' One cookie container per Site carries the session between requests, which is what keeps a
    ''' browser signed in.
    ''' </summary>
    Private ReadOnly _cookies As New CookieContainer
    ''' <summary>
    ''' Html and Url always describe the last response, and Post rebuilds its form from them.
    ''' </summary>
    Public Property Html As String = ""
    Public Property Url As String = ""

    ''' <summary>A browser signed in to hospital hoCode.</summary>
    Public Shared Function SignedIn(ByVal hoCode As String) As Site
        Dim browser As New Site
        browser.Open("/stubs/SignIn.aspx?ReturnUrl=/stubs/SignIn.aspx")
        browser.Post("btnSignIn", "txtUserCode=tester", "txtHoCode=" & hoCode)
        Return browser
    End Function

    Public Function Open(ByVal path As String) As String
        ' A null body makes Send issue a GET.
        Return Send(Root & path, Nothing)
    End Function

    ''' <summary>
    ''' Posts the form back with target raising the event. Each change is "name=value", or a bare
    ''' name to leave that field out (an unchecked box).
    ''' </summary>
    Public Function Post(ByVal target As String, ByVal ParamArray changes() As String) As String
        Dim form As New Dictionary(Of String, String)
        ' Inputs are collected the way a browser would submit them: those without a name, disabled
        ' ones, submit buttons and unchecked boxes are left out, and a checked box is sent as
        ' "on". Hidden inputs such as the Web Forms state fields are kept with their values.
        For Each input As Match In Regex.Matches(Html, "<input\b([^>]*)>")
            Dim a = input.Groups(1).Value, name = Attr(a, "name"), type = Attr(a, "type")
            If name = "" OrElse a.Contains("disabled") OrElse type = "submit" OrElse (type = "checkbox" AndAlso Not a.Contains("checked")) Then Continue For
            form(name) = If(type = "checkbox", "on", Attr(a, "value"))
        Next
        ' \1 makes the closing tag match the opening one, and Singleline lets the body span lines.
        For Each list As Match In Regex.Matches(Html, "<(select|textarea)\b([^>]*)>(.*?)</\1>", RegexOptions.Singleline)
            Dim name = Attr(list.Groups(2).Value, "name"), id = Attr(list.Groups(2).Value, "id")
            If list.Groups(2).Value.Contains("disabled") Then Continue For
            If list.Groups(1).Value = "textarea" Then
                ' The first line break after <textarea> is dropped, as browsers do.
                form(name) = WebUtility.HtmlDecode(list.Groups(3).Value.TrimStart(ControlChars.Cr, ControlChars.Lf))
            ElseIf Options(id).Count > 0 Then
                ' Lists are read by id but posted by name. With nothing selected the first option
                ' is sent.
                form(name) = If(Selected(id), Options(id)(0))
            End If
        Next
        ' A real submit button named target is sent as the clicked button. Any other target is
        ' posted as a script postback through __EVENTTARGET, as used for grid paging, list changes
        ' and btnRowClick.
        If Regex.IsMatch(Html, "type=""submit"" name=""" & target & """") Then form(target) = "x" Else form("__EVENTTARGET") = target
        For Each change In changes
            ' The split limit of 2 keeps any "=" inside the value.
            Dim parts = change.Split({"="c}, 2)
            If parts.Length = 1 Then form.Remove(parts(0)) Else form(parts(0)) = parts(1)
        Next
        ' The form's action is resolved against the current Url, so relative actions work after
        ' redirects.
        Dim action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        ' Values are URL-escaped; keys are sent as they are.
        Return Send(New Uri(New Uri(Url), action).ToString, String.Join("&", form.Select(Function(f) f.Key & "=" & Uri.EscapeDataString(f.Value))))
    End Function

    Private Function Send(ByVal address As String, ByVal body As String) As String
        Dim request = CType(WebRequest.Create(address), HttpWebRequest)
        request.CookieContainer = _cookies
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using stream = request.GetRequestStream(), writer As New IO.StreamWriter(stream)
                writer.Write(body)
            End Using
        End If
        ' ResponseUri is the address after any redirects, which the sign-in and error tests read
        ' back. The whole body is kept as Html.
        Using response = request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream())
            Url = response.ResponseUri.ToString
            Html = reader.ReadToEnd()
        End Using
        Return Html
    End Function

    Private Shared Function Attr(ByVal attributes As String, ByVal name As String) As String
        ' Returns the decoded value of the first name="..." in the attribute text, or "" if there
        ' is none.
        Return WebUtility.HtmlDecode(Regex.Match(attributes, "\b" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>The value of input id, or the text of element id.</summary>
    Public Function Value(ByVal id As String) As String
        ' An input gives its value attribute. Any other element gives its inner text, decoded and
        ' trimmed.
        Dim input = Regex.Match(Html, "<input[^>]*\bid=""" & id & """[^>]*>")
        If input.Success Then Return Attr(input.Value, "value")
        Return WebUtility.HtmlDecode(Regex.Match(Html, "<(\w+)[^>]*\bid=""" & id & """[^>]*>(.*?)</\1>", RegexOptions.Singleline).Groups(2).Value).Trim
    End Function

    Private Function ListBody(ByVal id As String) As String
        ' Returns "" when no list has that id, so Options gives an empty list and Selected gives
        ' Nothing.
        Return Regex.Match(Html, "<select[^>]*\bid=""" & id & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
    End Function

    Public Function Options(ByVal id As String) As List(Of String)
        ' Option values are returned in page order, including placeholders such as "0".
        Return Regex.Matches(ListBody(id), "<option[^>]*value=""([^""]*)""").Cast(Of Match).Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList
    End Function

    ''' <summary>The selected option's value of list id, or Nothing.</summary>
    Public Function Selected(ByVal id As String) As String
        ' Matches only an option whose markup has selected="selected" just before value=.
        Dim chosen = Regex.Match(ListBody(id), "<option selected=""selected"" value=""([^""]*)""")
        Return If(chosen.Success, WebUtility.HtmlDecode(chosen.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The opening tag of element id, to read its attributes.</summary>
    Public Function Tag(ByVal id As String) As String
        ' Returns "" when no element has that id, which the tests use to check that an element is
        ' absent.
        Return Regex.Match(Html, "<\w+[^>]*\bid=""" & id & """[^>]*>").Value
    End Function
End Class
