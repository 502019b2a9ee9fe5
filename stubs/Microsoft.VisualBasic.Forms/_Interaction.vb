' Stand-in for the Windows Forms part of the Visual Basic runtime, which .NET on Linux lacks: the
' runtime's MsgBox hands on to this class, which writes the prompt on a line of standard output and
' answers OK, as a user would.
Public Class _Interaction
    Public Shared Function MsgBox(Prompt As Object, Buttons As MsgBoxStyle, Title As Object) As MsgBoxResult
        Console.WriteLine(Prompt)
        Return MsgBoxResult.Ok
    End Function
End Class
