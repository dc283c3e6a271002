Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Each job of 002, run from its start command as a GUI or a user runs it: the protocol lines on
''' standard input, Milady.cfg set as the job needs.
''' </summary>
Public Class JobTests

    Private Const Xboard As String = "xboard|protover 2|new|level 40 1 0|"
    Private Const Mate_W As String = "6k1/5ppp/8/8/8/8/5PPP/3R2K1 w - - 0 1"
    Private Const Mate_B As String = "3r2k1/5ppp/8/8/8/8/5PPP/6K1 b - - 0 1"

    Private Shared Function Cfg(ByVal Interface_Name As String, ByVal ParamArray Lines() As String) As String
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
        Dim Output As String = Engine.Run(Nothing, Xboard & "setboard " & Mate_B & "|analyze|quit|")
        Assert.Matches("(?m)^\d+ 19997 ", Output)
        Assert.Equal("d8d1", Engine.FirstMove(Output))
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
        Dim Output As String = Engine.Run(Engine.Folder(), Cfg("Console", "Perft"), "", 25)
        For Each Count As String In {"1 20", "2 400", "3 8902", "4 197281"}
            Dim Parts As String() = Count.Split(" "c)
            Assert.Matches("(?m)^" & Parts(0) & " 1 \d+ " & Parts(1) & " ", Output)
        Next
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
