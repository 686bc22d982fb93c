Namespace Global.Online_shopping_scraper.DataLayer
    ''' <summary>
    ''' Writes the scraped records to the output CSV file.
    ''' </summary>
    Public Class XmlMethod
        ' Appends one row, each field quoted; a new file gets the header line first.
        Public Sub Write_Data_To_CSV(ByVal filePath As String, ByVal site As String, ByVal itemId As String, ByVal title As String, ByVal description As String,
                                     ByVal sellerId As String, ByVal price As String, ByVal bids As String, ByVal feedbackScore As String, ByVal url As String)
            Dim text As String = ""
            If Not File.Exists(filePath) Then
                text = CsvLine("Site", "Item Id", "Title", "Description", "Seller Id", "Price", "Bids", "Feedback Score", "Url")
            End If
            File.AppendAllText(filePath, text & CsvLine(site, itemId, title, description, sellerId, price, bids, feedbackScore, url))
        End Sub

        Private Function CsvLine(ParamArray fields() As String) As String
            Return String.Join(",", fields.Select(Function(f) """" & f.Replace("""", """""") & """")) & Environment.NewLine
        End Function
    End Class
End Namespace
