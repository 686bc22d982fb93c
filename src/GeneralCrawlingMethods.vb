''' <summary>
''' Fetches pages and cuts text out of them for the scraper.
''' </summary>
Public Class GeneralCrawlingMethods
    ' GETs the page through the default proxy (http_proxy); any failure gives "ERROR: " and its message.
    Public Function str_Getpagesource(ByVal url As String) As String
        _intUrlCount += 1
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function

    ' The text between the first startText and the next endText, both left out; "" when either is missing.
    Public Function str_GetSubString(ByVal source As String, ByVal startText As String, ByVal endText As String) As String
        Dim start As Integer = source.IndexOf(startText)
        If start < 0 Then Return ""
        start += startText.Length
        Dim finish As Integer = source.IndexOf(endText, start)
        If finish < 0 Then Return ""
        Return source.Substring(start, finish - start)
    End Function

    Public Function arr_GetArray(ByVal source As String, ByVal startText As String, ByVal endText As String) As ArrayList
        Dim found As New ArrayList()
        Dim start As Integer = source.IndexOf(startText)
        While start >= 0
            start += startText.Length
            Dim finish As Integer = source.IndexOf(endText, start)
            If finish < 0 Then Exit While
            found.Add(source.Substring(start, finish - start))
            start = source.IndexOf(startText, finish + endText.Length)
        End While
        Return found
    End Function

    Public Function pattern(ByVal text As String, ByVal regexText As String) As String
        Return Regex.Match(text, regexText).Value
    End Function

    Public Function removewhitespace(ByVal text As String) As String
        Return Regex.Replace(text, "\s", "")
    End Function

    ' Drops HTML tags, decodes entities and makes every run of whitespace one space.
    Public Function str_Replace_junkcharacter(ByVal text As String) As String
        text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", ""))
        Return Regex.Replace(text, "\s+", " ")
    End Function
End Class
