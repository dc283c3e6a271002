Imports System.IO
Imports Xunit

''' <summary>
''' Each job of 003, run from its start command as a GUI or a user runs it: the protocol lines on
''' standard input, Milady.cfg set as the job needs.
''' </summary>
Public Class JobTests

    Private Const Xboard As String = "xboard|protover 2|new|level 40 1 0|"
    Private Const Mate_W As String = "6k1/5ppp/8/8/8/8/5PPP/3R2K1 w - - 0 1"
    Private Const Mate_B As String = "3r2k1/5ppp/8/8/8/8/5PPP/6K1 b - - 0 1"

    ''' <summary>Milady.cfg with all six flags True.</summary>
    Private Shared Function Cfg(ByVal Interface_Name As String, ByVal ParamArray Lines() As String) As String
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

    ' The engine plays the side to move after setboard, or after moves in force mode.
    <Theory>
    <InlineData("setboard " & Mate_W, "d1d8")>
    <InlineData("setboard " & Mate_B, "d8d1")>
    <InlineData("force|e2e4", "")>
    Public Sub GoPlaysTheSideToMove(ByVal Setup As String, ByVal Expected As String)
        Dim Output As String = Engine.Run(Nothing, Xboard & Setup & "|time 500|otim 500|go|quit|")
        If Expected = "" Then
            Assert.Contains(Engine.FirstMove(Output), Engine.RepliesToE4)
        Else
            Assert.Equal(Expected, Engine.FirstMove(Output))
        End If
    End Sub

    ' After a take-back the game goes on: the engine answers every move.
    <Fact>
    Public Sub GoesOnAfterUndoAndRemove()
        Dim Output As String = Engine.Run(Nothing, Xboard & "time 500|otim 500|e2e4|time 490|otim 490|g1f3|remove|time 480|otim 480|d2d4|" &
                                          "undo|undo|time 470|otim 470|b1c3|quit|")
        Assert.Equal(4, Engine.Moves(Output).Length)
        Assert.DoesNotContain("Exception", Output)
    End Sub

    <Fact>
    Public Sub AnalyzesThePosition()
        Dim Output As String = Engine.Run(Nothing, Xboard & "setboard " & Mate_W & "|analyze|quit|")
        Assert.Matches("(?m)^\d+ 19997 ", Output)
        Assert.Equal("d1d8", Engine.FirstMove(Output))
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

    ' NewBook writes Milady.book from Milady.pgn; the engine then opens with the book's move.
    <Fact>
    Public Sub NewBookWritesTheBookThatThePlayUses()
        Dim Dir As String = Engine.Folder()
        Dim Game As String = "[Event ""x""]" & vbLf & vbLf & "1.d4 d5 2.c4 e6" & vbLf & "1-0" & vbLf
        File.WriteAllText(Path.Combine(Dir, "Milady.pgn"), Game & Game)
        File.Delete(Path.Combine(Dir, "Milady.book"))
        Engine.Run(Dir, Cfg("Console", "NewBook 20"), "", 60)
        Assert.True(File.Exists(Path.Combine(Dir, "Milady.book")))
        Dim Output As String = Engine.Run(Dir, Cfg("Winboard"), Xboard & "time 500|otim 500|go|quit|", 60)
        Assert.Equal("d2d4", Engine.FirstMove(Output))
        Assert.DoesNotContain("Root_value", Output)
    End Sub

End Class
