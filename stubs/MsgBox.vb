' Stand-in for Microsoft.VisualBasic's MsgBox, which needs Windows Forms and throws on this OS:
' it writes the prompt to the console and answers Ok.
Public Module MsgBoxStandIn
    Public Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult
        Console.WriteLine(Prompt)
        Return MsgBoxResult.Ok
    End Function
End Module
