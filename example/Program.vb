' Example caller: fills the scraper's state as a user's program would, runs it and prints what it found.
' Ctrl+C stops the run with its progress saved; "resume" in a later run goes on from there.
Module Program
    Sub Main(ByVal args() As String)
        Dim keywords As List(Of String) = args.Skip(2).ToList()
        If args.Length > 3 AndAlso args(2) = "--category" Then
            Dim category As String() = args(3).Split("="c)
            _selectedCategory = category(0)
            _arrUrlParamValue.AddRange({"", category(1)})
            _selectedIndex = 1
            keywords = args.Skip(4).ToList()
        End If
        If keywords.Count = 0 OrElse (args(0) <> "start" AndAlso args(0) <> "resume") Then
            Console.WriteLine("Usage: Example start|resume OUTPUT.csv [--category NAME=ID] KEYWORD...")
            Return
        End If
        arrTotalProcessedKeyword.AddRange(keywords)
        _strOutPutpath = Path.GetFullPath(args(1))
        strSourcePath = Path.Combine(Path.GetDirectoryName(_strOutPutpath), "pages")
        strProcessbutttontext = If(args(0) = "start", "btnstartkeyword", "btnresume")
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               isStopped = True
                                           End Sub
        Call New EbayScrapper().mainScraping()
        For Each record As String In CurrentRecordQueue
            Console.WriteLine(record)
        Next
        Console.WriteLine("Keywords completed: " & String.Join(", ", arrCompleteKeyword.ToArray()))
        Console.WriteLine(strStatusProcess)
        Console.WriteLine(strStatusProcessUrl)
    End Sub
End Module
