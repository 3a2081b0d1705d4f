' Opens the page and posts it back as a browser does, with the form's own fields and hidden fields.
Public Class Browser

    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
    Private address As String
    Public Html As String
    Public Location As String

    Public Sub New(address As String)
        Me.address = address
    End Sub

    Public Sub Open(query As String)
        address = address.Split("?"c)(0) + query
        Read(client.GetAsync(address).Result)
    End Sub

    ' Posts the form back for the control named by target, with the given fields changed: a name,
    ' then its values (none for an unticked box).
    Public Sub PostBack(target As String, ParamArray changes() As Object)
        Dim posted As List(Of KeyValuePair(Of String, String)) = Fields()
        For i As Integer = 0 To changes.Length - 1 Step 2
            Dim name As String = changes(i)
            posted.RemoveAll(Function(field) field.Key = name)
            For Each value As String In If(TypeOf changes(i + 1) Is String, {changes(i + 1)}, changes(i + 1))
                posted.Add(New KeyValuePair(Of String, String)(name, value))
            Next
        Next
        posted.RemoveAll(Function(field) field.Key = "__EVENTTARGET")
        posted.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", target))
        Read(client.PostAsync(address, New FormUrlEncodedContent(posted)).Result)
    End Sub

    Private Sub Read(response As HttpResponseMessage)
        Html = response.Content.ReadAsStringAsync().Result
        Location = response.Headers.Location?.ToString()
    End Sub

    ' What a browser sends: text and hidden fields, ticked boxes, and each list's chosen item.
    Public Function Fields() As List(Of KeyValuePair(Of String, String))
        Fields = New List(Of KeyValuePair(Of String, String))
        For Each input As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim name As String = Attribute(input.Value, "name"), type As String = Attribute(input.Value, "type")
            If name IsNot Nothing AndAlso (type = "text" OrElse type = "hidden" OrElse input.Value.Contains("checked=")) Then
                Fields.Add(New KeyValuePair(Of String, String)(name, If(Attribute(input.Value, "value"), If(type = "checkbox", "on", ""))))
            End If
        Next
        For Each list As Match In Regex.Matches(Html, "<select [^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim options As MatchCollection = Regex.Matches(list.Groups(2).Value, "<option [^>]*>")
            Dim chosen As Match = If(options.FirstOrDefault(Function(item) item.Value.Contains("selected=")), options(0))
            Fields.Add(New KeyValuePair(Of String, String)(list.Groups(1).Value, Attribute(chosen.Value, "value")))
        Next
    End Function

    Private Shared Function Attribute(tag As String, name As String) As String
        Dim found As Match = Regex.Match(tag, " " + name + "=""([^""]*)""")
        Return If(found.Success, WebUtility.HtmlDecode(found.Groups(1).Value), Nothing)
    End Function

    ' The value that the form would send for a field.
    Public Function Value(name As String) As String
        Return Fields().FirstOrDefault(Function(field) field.Key = name).Value
    End Function

    ' The texts of a list's items, each chosen or ticked one marked with a leading "*".
    Public Function Items(id As String) As String()
        Dim list As String = Regex.Match(Html, "id=""" + id + """[^>]*>(.*?)</(select|div)>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(list, "<(option|input)([^>]*)>([^<]*)<").Select(
            Function(item) If(item.Groups(2).Value.Contains("selected=") OrElse item.Groups(2).Value.Contains("checked="), "*", "") + WebUtility.HtmlDecode(item.Groups(3).Value)).ToArray()
    End Function

    Public Function Shows(id As String) As Boolean
        Return Html.Contains("id=""" + id + """")
    End Function

End Class
