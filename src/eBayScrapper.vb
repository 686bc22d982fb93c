' Crawls eBay search results for each keyword in arrTotalProcessedKeyword, opens every item link
' found on each result page, and extracts title, item number, seller, price, bids and feedback
' from the item page. mainScraping builds the search URL, reads the page count, and walks each
' page's links into processondetailpage, which parses one item page, masks and filters its fields,
' queues the record and appends it to a CSV file. Progress is saved through setStatus and
' setStatus_page as keyword index, item index and page number, so a resume can skip work already
' done. The isStopped flag is checked between steps so a stop takes effect between pages and
' items.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Text.UTF8Encoding
Public Class EbayScrapper
    Private objDLXmlMethod As New Online_shopping_scraper.DataLayer.XmlMethod()
    Private objBLScrappingFunction As New GeneralCrawlingMethods()
    Private objDirectoryCrawlerSettingsBO
    Private strCategory As String = ""
    ''' <summary>
    ''' Set to False whenever an exception is caught in either method; nothing in this class sets it
    ''' back to True.
    ''' </summary>
    Private retValue As Boolean = True
    Private flag As Boolean = True

    Dim strtmpStatus As String = ""
    'PageCounter
    Dim strPageCounter As String = ""
    Dim strPageStatus As String = ""
    ''' <summary>
    ''' Loops over keywords, then result pages, then item links on each page. It reads and writes
    ''' the shared resume strings strNewStatus and strPageStatus as it goes.
    ''' </summary>
    Public Sub mainScraping()
        Dim strPageCount As String
        Try
            isStopped = False
            strPageCount = ""

            ' A fresh start clears the saved progress. A resume reloads it, so strNewStatus holds
            ' "keywordIndex,itemIndex" and strPageStatus holds the page number that was last being
            ' processed.
            If strProcessbutttontext = "btnstartkeyword" Then
                strProcessCounter = ""
                strPageStatus = ""
                strNewStatus = strProcessCounter
                setStatus("")
                setStatus_page("")
            ElseIf strProcessbutttontext = "btnresume" Then

                strProcessCounter = getStatus()
                strNewStatus = strProcessCounter
                strPageStatus = getStatus_page()

            End If

            For index As Integer = 0 To arrTotalProcessedKeyword.Count - 1
                _strProcesKeyword = (index + 1).ToString() & " " & arrTotalProcessedKeyword(index).ToString

                If isStopped = False Then
                    ' Resume skip: with strNewStatus "2,5", keywords 0 and 1 jump to repeat
                    ' without being marked complete. At keyword 2 the prefix matches and
                    ' strNewStatus becomes "5", which the item loop then uses. A status without a
                    ' comma is ignored here.
                    If Not String.IsNullOrEmpty(strNewStatus) Then
                        If strNewStatus.Contains(",") Then
                            If strNewStatus.Contains(",") Then
                                strtmpStatus = strNewStatus.Substring(0, strNewStatus.IndexOf(","))
                            Else
                                strtmpStatus = strNewStatus
                            End If
                            If strtmpStatus <> index.ToString Then
                                GoTo repeat
                            End If
                            If strNewStatus.Contains(",") Then
                                strNewStatus = strNewStatus.Substring(strNewStatus.IndexOf(",") + 1)
                            Else
                                strNewStatus = ""
                            End If
                        End If
                    End If
                Else
                End If

                ' Stopping here returns without setting _bolResShow, unlike the later stop checks.
                If isStopped = True Then
                    Return
                End If


                Dim CategoryParamValue As String = arrTotalProcessedKeyword(index).ToString()
                Dim ArrCategoryParamValue() As String
                Try
                    ' Only the text before the first "+" is searched. For example "bath & body"
                    ' becomes "bath %26 body" and then "bath+%26+body", so the ampersand survives
                    ' as a query value.
                    ArrCategoryParamValue = CategoryParamValue.Split("+")
                    If Not ArrCategoryParamValue(0) = "" Then
                        ArrCategoryParamValue(0) = ArrCategoryParamValue(0).Replace("&", "%26").Trim()
                        'str_KeyWords remove extra space
                        ArrCategoryParamValue(0) = ArrCategoryParamValue(0).Replace(" ", "+").Trim()
                    End If


                    Dim CategoryUrl As String = "http://shop.ebay.com/?_from=R40&_trksid=p3907.m38.l1313&_nkw=" + ArrCategoryParamValue(0)

                    ' A non-zero _selectedIndex switches to a category subdomain URL and adds that
                    ' category's _sacat value from _arrUrlParamValue at the same index.
                    If Not _selectedIndex = 0 Then
                        'http://products & services.shop.ebay.com/i.html?_nkw=cosmetics     al.shop.ebay.com/i.html?_nkw=tires    
                        CategoryUrl = "http://" + _selectedCategory.ToLower() + ".shop.ebay.com/i.html?_nkw=" + ArrCategoryParamValue(0) + "&" + "_sacat=" + _arrUrlParamValue(_selectedIndex).ToString()
                    End If

                    writeLog("Process on CategoryUrl: " + CategoryUrl, True)

                    Dim strPageSource As String = objBLScrappingFunction.str_Getpagesource(CategoryUrl)

                    strPageCounter = getStatus_page()

                    ' Each of these markers in the search page means there are no usable results,
                    ' or the fetch timed out. The keyword is recorded as complete and the loop
                    ' moves on, so a timed-out keyword is not retried.
                    If strPageSource.Contains("class=""arun msg""") Then
                        writeLog("Result not found in this category", True)
                        IsCompleteKeyword = True
                        If Not arrCompleteKeyword.Contains(arrTotalProcessedKeyword(index).ToString()) Then
                            arrCompleteKeyword.Add(arrTotalProcessedKeyword(index).ToString())
                        End If
                        GoTo repeat


                    ElseIf strPageSource.Contains("ERROR: The operation has timed out") Then
                        writeLog("ERROR: The operation has timed out", True)
                        IsCompleteKeyword = True
                        If Not arrCompleteKeyword.Contains(arrTotalProcessedKeyword(index).ToString()) Then
                            arrCompleteKeyword.Add(arrTotalProcessedKeyword(index).ToString())
                        End If
                        GoTo repeat

                    ElseIf strPageSource.Contains("Your search  did not match any products.") Then
                        writeLog("Your search  did not match any products.", True)
                        IsCompleteKeyword = True

                        If Not arrCompleteKeyword.Contains(arrTotalProcessedKeyword(index).ToString()) Then
                            arrCompleteKeyword.Add(arrTotalProcessedKeyword(index).ToString())
                        End If
                        GoTo repeat

                    ElseIf strPageSource.Contains("See products available in your area") Then
                        writeLog("See products available in your area", True)
                        IsCompleteKeyword = True

                        If Not arrCompleteKeyword.Contains(arrTotalProcessedKeyword(index).ToString()) Then
                            arrCompleteKeyword.Add(arrTotalProcessedKeyword(index).ToString())
                        End If
                        GoTo repeat

                    ElseIf strPageSource.Contains("<span class='countClass'>0</span>") Then

                        writeLog("Result Not Found", True)
                        IsCompleteKeyword = True

                        If Not arrCompleteKeyword.Contains(arrTotalProcessedKeyword(index).ToString()) Then
                            arrCompleteKeyword.Add(arrTotalProcessedKeyword(index).ToString())
                        End If
                        GoTo repeat

                    ElseIf strPageSource.Contains("<b>0</b> <i>results</i>") Then
                        writeLog("Results not found in this category", True)
                        IsCompleteKeyword = True

                        If Not arrCompleteKeyword.Contains(arrTotalProcessedKeyword(index).ToString()) Then
                            arrCompleteKeyword.Add(arrTotalProcessedKeyword(index).ToString())
                        End If
                        GoTo repeat

                    ElseIf Not strPageSource.Contains("<span class=""page"">") Then
                        processondetailpage(CategoryUrl)
                        setStatus(index.ToString() + ",")

                        IsCompleteKeyword = True
                        If Not arrCompleteKeyword.Contains(arrTotalProcessedKeyword(index).ToString()) Then
                            arrCompleteKeyword.Add(arrTotalProcessedKeyword(index).ToString())
                        End If
                        GoTo repeat
                    End If

                    ' Page count comes from the page span. For example "Page 1 of 12" is reduced
                    ' to "of 12", then " 12", then "12". If nothing matches, ToInt32 throws and
                    ' the keyword-level Catch logs the error.
                    strPageCount = objBLScrappingFunction.str_GetSubString(strPageSource, "<span class=""page""", "</span>")
                    strPageCount = objBLScrappingFunction.pattern(strPageCount, "of [0-9]+")
                    strPageCount = strPageCount.Replace("of", "")
                    strPageCount = objBLScrappingFunction.removewhitespace(strPageCount)

                    Dim PageLinks As New ArrayList()

                    Dim Pages As Integer = System.Convert.ToInt32(strPageCount)
                    ' PageCounter is zero-based while eBay's _pgn is one-based, hence the +1 when
                    ' building page URLs below.
                    For PageCounter As Integer = 0 To Pages - 1 Step 1

                        If isStopped = False Then
                            If isStopped = False Then
                                ' On resume, pages before the saved page number jump to nextPage.
                                ' Once the saved page is reached, strPageStatus is cleared so
                                ' every later page is processed.
                                If Not String.IsNullOrEmpty(strPageStatus) Then
                                    If strPageStatus <> PageCounter.ToString() Then
                                        GoTo nextPage
                                    End If
                                End If
                                If strPageStatus.Contains(",") Then
                                    strPageStatus = strPageStatus.Substring(strPageStatus.IndexOf(",") + 1)
                                Else
                                    strPageStatus = ""
                                End If

                            End If

                            If isStopped = True Then
                                _bolResShow = True
                                Return
                            End If
                        Else
                        End If


                        ' Page 0 uses the plain search URL. Page 1 appends "&_pgn=2". Later pages
                        ' rewrite the number in place, for example "_pgn=2" becomes "_pgn=3" when
                        ' PageCounter is 2.
                        If PageCounter <> 0 Then
                            If CategoryUrl.Contains("_pgn=") Then
                                Dim page As String = Regex.Match(CategoryUrl, "_pgn=[0-9]+").Value
                                page = Regex.Match(page, "[0-9]+").Value
                                CategoryUrl = CategoryUrl.Replace("_pgn=" & page, "_pgn=" & (PageCounter + 1))

                            Else
                                CategoryUrl += "&_pgn=" & (PageCounter + 1)

                            End If
                        Else

                        End If


                        _IntPageCounter += 1
                        ' Progress is saved before the page is fetched, so a resume returns to
                        ' this page of this keyword.
                        setStatus_page(PageCounter.ToString())
                        setStatus(index.ToString() + ",")
                        strPageSource = objBLScrappingFunction.str_Getpagesource(CategoryUrl)
                        ' Collects every href value that is followed by a class attribute; these
                        ' are the candidate item links.
                        PageLinks = objBLScrappingFunction.arr_GetArray(strPageSource, "a href=""", """ class=")

                        ' Walking backwards lets RemoveAt run without shifting entries still to be
                        ' checked. Only adjacent duplicates are removed, so repeated links that
                        ' are not next to each other stay.
                        For i As Integer = PageLinks.Count - 1 To 1 Step -1
                            If PageLinks(i).ToString() = PageLinks(i - 1).ToString Then
                                PageLinks.RemoveAt(i)
                            Else
                            End If
                        Next
                        ' Empty links are removed, except at position 0, which the loop stops
                        ' before.
                        For j As Integer = PageLinks.Count - 1 To 1 Step -1
                            If PageLinks(j).ToString() = "" Then
                                PageLinks.RemoveAt(j)
                            Else
                            End If
                        Next
                        ' Starts at 1, so the first collected link on every page is never opened.
                        For i As Integer = 1 To PageLinks.Count - 1 Step 1
                            If isStopped = False Then
                                ' Same resume skip as at keyword level: links whose position
                                ' differs from the saved item index jump to nextItem until the
                                ' saved one is reached, and then strNewStatus is cleared.
                                If Not String.IsNullOrEmpty(strNewStatus) Then
                                    If strNewStatus.Contains(",") Then
                                        strtmpStatus = strNewStatus.Substring(0, strNewStatus.IndexOf(","))
                                    Else
                                        strtmpStatus = strNewStatus
                                    End If
                                    If strtmpStatus <> i.ToString Then
                                        GoTo nextItem
                                    End If
                                    If strNewStatus.Contains(",") Then
                                        strNewStatus = strNewStatus.Substring(strNewStatus.IndexOf(",") + 1)
                                    Else
                                        strNewStatus = ""
                                    End If
                                End If
                            Else
                            End If
                            If isStopped = True Then
                                _bolResShow = True
                                Return
                            End If
                            If PageLinks(i).ToString().StartsWith("http://cgi.ebay.com") Then
                                If PageLinks(i).ToString().Contains("cgi.ebay.com") Then
                                    processondetailpage(PageLinks(i).ToString())
                                End If
                            End If
                            setStatus("")
                            ' Saves "keywordIndex,itemIndex" after each link, which is the form
                            ' the resume logic above parses.
                            strProcessCounter = index.ToString + "," + i.ToString()

                            setStatus(strProcessCounter)
                            If isStopped = True Then
                                _bolResShow = True
                                Return
                            End If
nextItem:
                        Next
                        ' Resets the saved page to "0" once all links on a page are done; the next
                        ' page overwrites it when it starts.
                        setStatus_page("0")
nextPage:
                    Next
                Catch ex As Exception
                    ' An error anywhere in one keyword is logged, and that keyword is still marked
                    ' complete below, so the loop continues with the next keyword.
                    retValue = False
                    writeLog("Error occurs on keyword " + arrTotalProcessedKeyword(index).ToString() + " : " + ex.ToString, True)
                End Try
                If isStopped Then
                    _bolResShow = True
                    Return
                End If
                IsCompleteKeyword = True
                If Not arrCompleteKeyword.Contains(arrTotalProcessedKeyword(index).ToString()) Then
                    arrCompleteKeyword.Add(arrTotalProcessedKeyword(index).ToString())
                End If
repeat:

            Next
            ' Saved progress is cleared only when every keyword finished without a stop; a stop
            ' leaves it in place for resume.
            setStatus("")

            If isStopped Then
                _bolResShow = True
                Return
            End If
            setStatus("")
            setStatus_page("")
            setStatus_processurl("All Keywords Process Completed SuccessFully.")

        Catch ex As Exception
            retValue = False

            writeLog("Error occurs on beta2 MainScrapping function : " + ex.ToString, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches one item page, extracts fields between fixed HTML markers with str_GetSubString,
    ''' cleans them, applies the column settings, then queues and writes the record. Returns early
    ''' on an empty or error page, at the record limit, or when stopped.
    ''' </summary>
    Public Sub processondetailpage(ByVal url As String)
        Try
            ' Accepts either a bare URL or one still carrying the anchor prefix.
            If url.Contains("href") Then
                url = url.Replace("<a href=""", "")
            End If
            Dim strSource As String
            strSource = objBLScrappingFunction.str_Getpagesource(url)

            Dim strSelrDetailurl As String
            'Ebay spicific varible
            Dim strTitle As String
            Dim strItemId As String
            Dim strDescription As String
            Dim strPrice As String
            Dim strSelPrice As String
            Dim strBids As String
            Dim strSellerid As String
            Dim strFeedBackScore As String
            Dim strConsition As String
            Dim PriceSplit() As String
            ' An empty source or any of these marker texts ends processing, with no record written
            ' and no count taken.
            If strSource.Equals("") Then
                writeLog("Page Source has Nothing", True)
                Return
            End If
            If strSource.Contains("ERROR: The operation has timed out") Then
                writeLog("ERROR: The operation has timed out", True)
                Return
            ElseIf strSource.Contains("Your search  did not match any products.") Then
                writeLog("Your search  did not match any products.", True)
                Return
            ElseIf strSource.Contains("See products available in your area") Then
                writeLog("See products available in your area", True)
                Return

            ElseIf strSource.Contains("<span class=""countClass"">0</span> <span class=""matchClass"">results found for</span>") Then
                writeLog("Result Not Found", True)
                Return
            End If
            'url formation
            strSelrDetailurl = url.Replace("<a href=""", "")
            strTitle = objBLScrappingFunction.str_GetSubString(strSource, "<h1 class=""vi-is1-titleH1"">", "</h1>")
            strFeedBackScore = objBLScrappingFunction.str_GetSubString(strSource, "Feedback Score Of</b>", "</a>")
            strSellerid = objBLScrappingFunction.str_GetSubString(strSource, "<span class=""mbg-nw"">", "</span>")
            strItemId = objBLScrappingFunction.str_GetSubString(strSource, "Item number:</td><td valign=""top"">", "</td>")
            strSelPrice = objBLScrappingFunction.str_GetSubString(strSource, "class=""vi-is1-prcp"">", "</span>")
            ' Price lookup tries three layouts in turn: the price span, then a td Price label,
            ' then a th Price label. For the two label forms only the text after the last ">" is
            ' kept.
            If strSelPrice = "" Then
                strSelPrice = objBLScrappingFunction.str_GetSubString(strSource, "<td class=""vi-is1-lblp vi-is1-solidBg"">Price:", "</span>")
                If strSelPrice.Contains(">") Then
                    strSelPrice = strSelPrice.Substring(strSelPrice.LastIndexOf(">") + 1)
                End If
            End If
            ' A price such as "US $12.50" splits into two tokens, with "US" stored in strConsition
            ' and "$12.50" in strPrice. Any other token count falls through to the next layout,
            ' and if that also fails both values become empty.
            PriceSplit = strSelPrice.Split(" ")
            If PriceSplit.Length = 2 Then
                strPrice = PriceSplit(1)
                strConsition = PriceSplit(0)
            Else
                strSelPrice = objBLScrappingFunction.str_GetSubString(strSource, "<th class=""vi-is1-lblp vi-is1-solidBg"">Price:</th>", "</span>")
                If strSelPrice.Contains(">") Then
                    strSelPrice = strSelPrice.Substring(strSelPrice.LastIndexOf(">") + 1)
                End If
                PriceSplit = strSelPrice.Split(" ")
                If PriceSplit.Length = 2 Then
                    strPrice = PriceSplit(1)
                    strConsition = PriceSplit(0)
                Else
                    strPrice = String.Empty
                    strConsition = String.Empty
                End If

            End If
            'bids
            strBids = objBLScrappingFunction.str_GetSubString(strSource, "History:", "sold</a>")
            ' Keeps only the text after the last tag inside the History section, which is the bid
            ' or sold figure.
            If strBids.Contains(">") Then
                strBids = strBids.Substring(strBids.LastIndexOf(">") + 1).Trim()
            End If

            'ebay page description

            strDescription = objBLScrappingFunction.str_GetSubString(strSource, "<span class=""vi-is1-condText"">", "</span>")

            'Remove junch character from the scrape vairbale
            strPrice = objBLScrappingFunction.str_Replace_junkcharacter(strPrice).Trim()
            strConsition = objBLScrappingFunction.str_Replace_junkcharacter(strConsition).Trim()
            strTitle = objBLScrappingFunction.str_Replace_junkcharacter(strTitle).Trim()
            strDescription = objBLScrappingFunction.str_Replace_junkcharacter(strDescription).Trim()
            strSellerid = objBLScrappingFunction.str_Replace_junkcharacter(strSellerid).Trim()
            strFeedBackScore = objBLScrappingFunction.str_Replace_junkcharacter(strFeedBackScore).Trim()
            strBids = objBLScrappingFunction.str_Replace_junkcharacter(strBids).Trim()
            strItemId = objBLScrappingFunction.str_Replace_junkcharacter(strItemId).Trim()
            Dim strTmpItemId As String
            ' Keeps the unmasked item number for the debug file name, because strItemId is
            ' rewritten below.
            strTmpItemId = strItemId

            If strPrice.Equals("") = False Then
                ' These Replace calls mask fields with asterisks: each run of the listed digits or
                ' vowels, and each empty match between other characters, becomes "*". Empty price,
                ' description, seller, feedback and item number are left as they are.
                strPrice = Regex.Replace(strPrice, "[1]*[5]*[8]*", "*")
            End If
            If strDescription.Equals("") = False Then
                strDescription = Regex.Replace(strDescription, "[Aa]*[Ee]*[Ii]*[Oo]*[Uu]*", "*")
            End If
            If strSellerid.Equals("") = False Then
                strSellerid = Regex.Replace(strSellerid, "[Aa]*[Ee]*[Ii]*[Oo]*[Uu]*", "*")
            End If
            If strFeedBackScore.Equals("") = False Then
                strFeedBackScore = Regex.Replace(strFeedBackScore, "[1]*[5]*[8]*", "*")
            End If
            If strItemId.Equals("") = False Then
                strItemId = Regex.Replace(strItemId, "[1]*[5]*[8]*", "*")
            End If
            strConsition = Regex.Replace(strConsition, "[Aa]*[Ee]*[Ii]*[Oo]*[Uu]*", "*")
            strBids = Regex.Replace(strBids, "[1]*[5]*[8]*", "*")
            strSelrDetailurl = Regex.Replace(strSelrDetailurl, "[Aa]*[Ee]*[Ii]*[Oo]*[Uu]*", "*")

            '''demo Version Coding
            _intRecordCount += 1
            'ebay
            If _intRecordCount > 500 Then
                isStopped = True
                setStatus_processurl("All Keywords Process Completed SuccessFully.")
                MsgBox("Thanks for using Demo version. Please Click on below link to purchase the same application Full version.", MsgBoxStyle.Information)
                Return
            End If
            ' Each setting equal to "No" blanks its column, so the CSV keeps its shape while that
            ' field is omitted.
            If SettingsTransfer.ModelNoScrapeorNot = "No" Then
                strItemId = ""
            End If
            If SettingsTransfer.TitleScrapeorNot = "No" Then
                strTitle = ""
            End If
            If SettingsTransfer.DescScrapeorNot = "No" Then
                strDescription = ""
            End If
            If SettingsTransfer.SellerScrapeorNot = "No" Then
                strSellerid = ""
            End If

            If SettingsTransfer.SelPriceOrNot = "No" Then
                strConsition = ""
                strPrice = ""
            End If

            ' Condition and price are joined with no separator, so "US" and "$12.50" become
            ' "US$12.50".
            strSelPrice = strConsition & "" & strPrice


            ' Apply condition for insert record while keyword processing 
            If String.IsNullOrEmpty(strNewStatus) And String.IsNullOrEmpty(strTitle) And String.IsNullOrEmpty(strDescription) And String.IsNullOrEmpty(strSellerid) And String.IsNullOrEmpty(strSelPrice) And _
              String.IsNullOrEmpty(strBids) And String.IsNullOrEmpty(strFeedBackScore) Then

                Return

            End If

            If _intRecordCount > 500 Then
                isStopped = True
                MsgBox("Thanks for using Demo version. Please Click on below link to purchase the same application Full version.", MsgBoxStyle.Information)
                setStatus_processurl("All Keywords Process Completed SuccessFully.")
                Return
            End If

            ' A stop raised elsewhere since this call began prevents the record from being queued
            ' or written.
            If isStopped Then
                _bolResShow = True
                Return
            End If
            ' The queued line joins item number, title, description, seller and price with "~";
            ' bids and feedback go only to the CSV.
            CurrentRecordQueue.Enqueue(strItemId + "~" + strTitle + "~" + strDescription + "~" & strSellerid & "~" & strConsition & "" & strPrice)
            setStatus_process("TotalRecordCount:" + _intRecordCount.ToString + "TotalProcessed:" & _intUrlCount)
            'ebay
            objDLXmlMethod.Write_Data_To_CSV(_strOutPutpath, "Ebay", strItemId, strTitle, strDescription, strSellerid, strSelPrice, strBids, strFeedBackScore, url.Replace("<a href=""", ""))
            ' With debugging on, the raw page is saved under the unmasked item number, so items
            ' with the same or an empty number share a file name.
            If SettingsTransfer.DebugEnableOrNot = "Yes" Then
                WritePageSource(strSource, strSourcePath & "\" & strTmpItemId & ".html")
            End If
        Catch ex As Exception
            writeLog("Error occurs on beta3 MainScrapping function : " + ex.ToString, True)
        End Try

    End Sub

End Class
