Imports Xunit

''' <summary>
''' Each job of 003, run from its start command as a GUI or a user runs it: the protocol lines on
''' standard input, Milady.cfg set as the job needs.
''' </summary>
Public Class JobTests
    Inherits XboardJobs

    ''' <summary>Milady.cfg with all six flags True.</summary>
    Protected Overrides Function Cfg(ByVal Interface_Name As String, ByVal ParamArray Lines() As String) As String
        Dim Flags As String() = {"AllowNullMove", "AllowLMR", "AllowFullEval", "AllowExtensions", "AllowHash", "Debug"}
        Return String.Join(vbLf, {"Milady", "tests", Interface_Name}.Concat(Flags.Select(Function(F) F & " = True")).Concat(Lines).Concat({"*****", ""}))
    End Function

    ' Both colours with the hash and every other flag on: the book's move first, then a search
    ' at every turn.
    <Theory>
    <InlineData("e2e4|time 490|otim 490|a2a3|time 480|otim 480|h2h3", "black")>
    <InlineData("go|time 490|otim 490|a7a6|time 480|otim 480|h7h6", "white")>
    Public Sub PlaysBothColoursWithTheHash(ByVal Moves As String, ByVal Colour As String)
        Dim Output As String = Engine.Run(Cfg("Winboard"), Xboard & "time 500|otim 500|" & Moves & "|quit|")
        Dim Played As String() = Engine.Moves(Output)
        Assert.Equal(3, Played.Length)
        Assert.Contains(Played(0), If(Colour = "white", {"e2e4", "d2d4"}, Engine.RepliesToE4))
        Assert.DoesNotContain("Root_value", Output.Substring(0, Output.IndexOf("move ")))
        Assert.Contains("Root_value", Output)
    End Sub

    ' A long analysis deepens past depth 23, where the tables grow: behind a closed pawn wall the
    ' search gets there in seconds. The analysis goes on (45 minutes a move), so the run is cut.
    <Fact>
    Public Sub AnalysisDeepensPastDepth23()
        Dim Output As String = Engine.Run(Engine.Folder(), Cfg("Winboard"), Xboard & "setboard 7k/8/8/8/1p1p1p1p/pPpPpPpP/P1P1P1P1/4K3 w - - 0 1|analyze|",
                                          180, "(?m)^24 ")
        Assert.Matches("(?m)^24 -?\d+ \d+ \d+ ", Output)
    End Sub

    ' Manual = NAME searches each position of NAME.fen and prints its move.
    <Fact>
    Public Sub ManualRunsTheFile()
        Dim Output As String = Engine.Run(Cfg("Console", "Manual = TestMats"), "")
        Assert.Contains("Test numero 2", Output)
        Assert.Equal({"d1d8", "d8d1"}, Engine.Moves(Output))
    End Sub

End Class
