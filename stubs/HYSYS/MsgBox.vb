' Stand-in for Visual Basic's MsgBox, which needs Windows Forms and throws on this runtime. Code
' that imports HYSYS finds this one first: it writes the message to the console and returns.
Public Module Dialogs

    Public Sub MsgBox(Prompt As Object)
        Console.WriteLine(Prompt)
    End Sub

End Module
