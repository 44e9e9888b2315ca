''' <summary>
''' Talks to a served page as a browser does: GET it, then post its form back with its hidden
''' fields, __EVENTTARGET and __EVENTARGUMENT.
''' </summary>
Public Class BrowserPage
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New System.Net.CookieContainer()})
    Private url As String
    Public Html As String

    Public Sub New(ByVal pageUrl As String)
        url = pageUrl
        Html = client.GetStringAsync(url).Result
    End Sub

    Public Sub PostBack(ByVal target As String, ByVal argument As String)
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            fields(m.Groups(1).Value) = System.Net.WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        fields("__EVENTTARGET") = target
        fields("__EVENTARGUMENT") = argument
        Dim response = client.PostAsync(url, New FormUrlEncodedContent(fields)).Result
        Html = response.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
    End Sub

    Public Function Count(ByVal text As String) As Integer
        Return Regex.Matches(Html, Regex.Escape(text)).Count
    End Function
End Class
