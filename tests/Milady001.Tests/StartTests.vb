Imports Xunit

Public Class StartTests

    ' After its feature line the engine reads three lines, then new, then the four lines that
    ' Start_engine reads.
    <Fact>
    Public Sub AnswersANewGameWithALegalMove()
        Dim Output As String = Engine.Run(Nothing, "xboard" & vbLf & "protover 2" & vbLf & "accepted setboard" & vbLf &
                                          "rejected analyse" & vbLf & "accepted done" & vbLf & "new" & vbLf & "random" & vbLf &
                                          "level 40 1 0" & vbLf & "post" & vbLf & "hard" & vbLf & "time 500" & vbLf &
                                          "otim 500" & vbLf & "e2e4" & vbLf & "quit" & vbLf)
        Assert.Contains("feature setboard=1", Output)
        Assert.Contains(Engine.FirstMove(Output), Engine.RepliesToE4)
    End Sub

End Class
