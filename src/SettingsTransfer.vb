''' <summary>
''' Which fields the scraper keeps ("Yes") or blanks ("No"), and whether it saves each page; the caller sets them.
''' </summary>
Public Class SettingsTransfer
    Public Shared ModelNoScrapeorNot As String = "Yes"
    Public Shared TitleScrapeorNot As String = "Yes"
    Public Shared DescScrapeorNot As String = "Yes"
    Public Shared SellerScrapeorNot As String = "Yes"
    Public Shared SelPriceOrNot As String = "Yes"
    Public Shared DebugEnableOrNot As String = "No"
End Class
