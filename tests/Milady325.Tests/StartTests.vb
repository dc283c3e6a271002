Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub AnswersANewGameWithALegalMove()
        Dim Output As String = Engine.Run(Nothing, "xboard" & vbLf & "protover 2" & vbLf & "new" & vbLf & "level 40 1 0" & vbLf &
                                          "time 500" & vbLf & "otim 500" & vbLf & "e2e4" & vbLf & "quit" & vbLf)
        Assert.Contains("feature setboard=1", Output)
        Assert.Contains(Engine.FirstMove(Output), Engine.RepliesToE4)
    End Sub

End Class
