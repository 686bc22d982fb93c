' Stand-in for eBay's site, which can't be reached here: an HTTP proxy on this machine that computes
' search result pages and item pages from catalogue.txt beside it. Start it with the port to listen on,
' then point the scraper at it with http_proxy=http://127.0.0.1:PORT. An optional second argument slows
' each answer by that many milliseconds, so that a run lasts long enough to be stopped by hand.
Public Module EbaySite
    Private Const PageSize As Integer = 3
    Private Items As List(Of String())
    ' Milliseconds to wait before each answer, as a real site takes time (the optional second argument).
    Private Delay As Integer

    Public Sub Main(ByVal args() As String)
        If args.Length > 1 Then Delay = Integer.Parse(args(1))
        Start(Integer.Parse(args(0)))
        Console.WriteLine("eBay stand-in listening on port " & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Loads the catalogue and answers requests on a background thread until the listener is stopped.
    Public Sub Start(ByVal port As Integer)
        Items = File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "catalogue.txt")).Skip(1).Select(Function(l) l.Split("|"c)).ToList()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://+:" & port & "/")
        listener.Start()
        Dim worker As New Thread(Sub() Serve(listener)) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve(ByVal listener As HttpListener)
        While listener.IsListening
            Try
                Answer(listener.GetContext())
            Catch ex As Exception When listener.IsListening
                Console.WriteLine(ex.Message)
            Catch
            End Try
        End While
    End Sub

    ' The host says which site was asked: cgi.ebay.com for an item, *shop.ebay.com for a search.
    Private Sub Answer(ByVal context As HttpListenerContext)
        Thread.Sleep(Delay)
        Dim url As Uri = context.Request.Url
        Dim query = HttpUtility.ParseQueryString(url.Query)
        Dim body As String = Nothing
        If url.Host = "cgi.ebay.com" Then
            body = ItemPage(Find(query("item")))
        ElseIf url.Host.EndsWith("shop.ebay.com") Then
            body = Search(If(query("_nkw"), ""), query("_sacat"), If(query("_pgn"), "1"))
        End If
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(body, "<html><body>Not found</body></html>"))
        context.Response.StatusCode = If(body Is Nothing, 404, 200)
        context.Response.ContentType = "text/html; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function Find(ByVal id As String) As String()
        Return Items.FirstOrDefault(Function(i) i(0) = id)
    End Function

    ' Items whose title holds every word of the keyword, in the category when one is given, a page at a time.
    ' A keyword that is an item number answers with that item's page.
    Private Function Search(ByVal keyword As String, ByVal category As String, ByVal page As String) As String
        Dim direct As String() = Find(keyword.Trim())
        If direct IsNot Nothing Then Return ItemPage(direct)
        Dim words As String() = keyword.ToLower().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim found = Items.Where(Function(i) (category Is Nothing OrElse i(1) = category) AndAlso words.All(Function(w) i(2).ToLower().Contains(w))).ToList()
        If found.Count = 0 Then Return "<html><body><span class='countClass'>0</span> results found</body></html>"
        Dim number As Integer = Integer.Parse(page)
        Dim html As New StringBuilder("<html><body><a href=""http://www.ebay.com/"" class=""logo"">eBay</a>")
        html.Append("<span class=""page"">Page " & number & " of " & ((found.Count + PageSize - 1) \ PageSize) & "</span>")
        For Each item In found.Skip((number - 1) * PageSize).Take(PageSize)
            Dim link As String = "http://cgi.ebay.com/ws/eBayISAPI.dll?ViewItem&item=" & item(0)
            html.Append("<div><a href=""" & link & """ class=""pic""><img src=""" & item(0) & ".jpg""></a>")
            html.Append("<a href=""" & link & """ class=""vip"">" & WebUtility.HtmlEncode(item(2)) & "</a></div>")
        Next
        Return html.Append("</body></html>").ToString()
    End Function

    Private Function ItemPage(ByVal item As String()) As String
        If item Is Nothing Then Return Nothing
        Return "<html><body><h1 class=""vi-is1-titleH1"">" & WebUtility.HtmlEncode(item(2)) & "</h1><table>" &
            "<tr><td>Item condition:</td><td><span class=""vi-is1-condText"">" & item(3) & "</span></td></tr>" &
            "<tr><td>Price:</td><td><span class=""vi-is1-prcp"">" & item(4) & "</span></td></tr>" &
            "<tr><td>History:</td><td><a href=""http://offer.ebay.com/?item=" & item(0) & """>" & item(7) & " sold</a></td></tr>" &
            "<tr><td>Item number:</td><td valign=""top"">" & item(0) & "</td></tr></table>" &
            "<div>Seller: <span class=""mbg-nw"">" & item(5) & "</span> (<b>Feedback Score Of</b> <a href=""http://feedback.ebay.com/?user=" &
            item(5) & """>" & item(6) & "</a>)</div></body></html>"
    End Function
End Module
