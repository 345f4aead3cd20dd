' Requests to the site that ./run.sh test starts on 127.0.0.1:$PORT (8080 by default).
Public Module Site

    Function Client() As HttpClient
        ' Redirects are not followed so tests can read the Location header, and the port comes
        ' from PORT or else 8080.
        Return New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080"))}
    End Function

    Function Post(c As HttpClient, url As String, ParamArray pairs As String()) As HttpResponseMessage
        Dim form As New List(Of KeyValuePair(Of String, String))
        ' Arguments alternate name and value, so an odd count throws at the last name when its
        ' value is read.
        For i = 0 To pairs.Length - 1 Step 2
            form.Add(New KeyValuePair(Of String, String)(pairs(i), pairs(i + 1)))
        Next
        Return c.PostAsync(url, New FormUrlEncodedContent(form)).Result
    End Function

    Function Text(r As HttpResponseMessage) As String
        Return r.Content.ReadAsStringAsync().Result
    End Function

    Function Location(r As HttpResponseMessage) As String
        ' OriginalString keeps the relative target as the site sent it, for example the escaped
        ' %2f inside ReturnUrl.
        Return r.Headers.Location.OriginalString
    End Function
End Module
