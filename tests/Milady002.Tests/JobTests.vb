Imports Xunit

''' <summary>
''' Each job of 002, run from its start command as a GUI or a user runs it: the protocol lines on
''' standard input, Milady.cfg set as the job needs.
''' </summary>
Public Class JobTests
    Inherits XboardJobs

    Protected Overrides Function Cfg(ByVal Interface_Name As String, ByVal ParamArray Lines() As String) As String
        Return String.Join(vbLf, {"Milady", "tests", Interface_Name, "NullMove = True", "Debug = False"}.Concat(Lines).Concat({"*****", ""}))
    End Function

    <Fact>
    Public Sub AnswersANewGameWithALegalMove()
        Dim Output As String = Engine.Run(Nothing, Xboard & "time 500|otim 500|e2e4|quit|")
        Assert.Contains("feature setboard=1", Output)
        Assert.Contains(Engine.FirstMove(Output), Engine.RepliesToE4)
    End Sub

    ' White through go: the first move comes from the book (no search line), the next, out of the
    ' book, from the search.
    <Fact>
    Public Sub PlaysWhiteFromTheBookThenFromTheSearch()
        Dim Output As String = Engine.Run(Nothing, Xboard & "time 500|otim 500|go|time 490|otim 490|a7a6|quit|")
        Dim Moves As String() = Engine.Moves(Output)
        Assert.Equal(2, Moves.Length)
        Assert.Contains(Moves(0), {"e2e4", "d2d4"})
        Assert.DoesNotContain("Root_value", Output.Substring(0, Output.IndexOf("move ")))
        Assert.Contains("Root_value", Output)
    End Sub

    ' Each Console keyword runs its suite: every position of its file searched, its move printed.
    <Theory>
    <InlineData("Manual = TestMats")>
    <InlineData("Combi")>
    <InlineData("Tests")>
    <InlineData("Final")>
    <InlineData("FastM")>
    <InlineData("NewIQ")>
    <InlineData("WAC")>
    <InlineData("NullM")>
    <InlineData("WCSAC")>
    <InlineData("BT263")>
    <InlineData("LCT2")>
    <InlineData("ECM")>
    <InlineData("Echec")>
    Public Sub RunsTheSuite(ByVal Keyword As String)
        Dim Output As String = Engine.Run(Cfg("Console", Keyword), "")
        Assert.Contains("Test numero 2", Output)
        Assert.Equal(2, Engine.Moves(Output).Length)
    End Sub

    ' Perft prints the leaf count of each depth; the job goes deeper for minutes, so it is cut.
    <Fact>
    Public Sub PerftPrintsTheLeafCounts()
        Dim Output As String = Engine.Run(Engine.Folder(), Cfg("Console", "Perft"), "", 25, "(?m)^4 1 \d+ 197281 ")
        Engine.Assert_Leaf_Counts(Output)
    End Sub

End Class
