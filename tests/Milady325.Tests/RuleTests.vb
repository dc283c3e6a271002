Imports Xunit

''' <summary>
''' The rules that the jobs rest on, through 003's own modules in this process, on the thread
''' where Main, started with a configuration that runs no job (all six flags True), opened the log.
''' </summary>
Public Class RuleTests
    Inherits EngineRules

    Public Sub New()
        Engine.InProcess("Milady|tests|Console|AllowNullMove = True|AllowLMR = True|AllowFullEval = True|AllowExtensions = True|AllowHash = True|Debug = False|*****|",
                         AddressOf Program.Main)
    End Sub

    ' With the hash on, the root position is stored by one search; the next search at the same
    ' depth must still score the root moves and give a best line.
    <Fact>
    Public Sub RootSearchScoresItsMovesWithTheHashOn()
        Engine.OnEngine(
            Sub()
                Initialisation_Milady()
                Comp = 1
                Comp_Tour = 1
                i_bouc = 1
                depth_term = 32
                For Pass As Integer = 1 To 2
                    Clear_Tables()
                    Pos_Roi_Ini()
                    position.CopyTo(fils, 0)
                    depth_max = 2
                    max_d = depth_max + 9
                    Alpha_Beta(1, 1, -20000, 20000, 0, 0, 0, 0, hist_bitboard(i_bouc - 1), 0)
                    Assert.NotEqual(0, tab_best_variante1_from(1, 1))
                Next
            End Sub)
    End Sub

    ' Taking back two plies replays the game: the board of two plies before, with the en passant
    ' square of the last double step; the history arrays hold 512 plies.
    <Fact>
    Public Sub RetourArriereTakesBackTwoPlies()
        Engine.OnEngine(
            Sub()
                Initialisation_Milady()
                i_bouc = 0
                Play("e2e4 c7c5")
                Dim After As Integer() = CType(position.Clone(), Integer())
                Play("g1f3 d7d5")
                i_bouc -= 2
                Retour_Arriere()
                Assert.Equal(After, position)
                Assert.Equal(74, P_e_P(0))
            End Sub)
    End Sub

    ' A passed pawn with an adversary piece in front of it scores less than with that piece aside.
    <Fact>
    Public Sub NewEvalScoresABlockedPassedPawnLower()
        Engine.OnEngine(
            Sub()
                Dim Scores As New List(Of Integer)
                For Each Board As String In {"k6r/4n3/4P3/2B5/8/8/8/4K2R", "k6r/n7/4P3/2B5/8/8/8/4K2R"}
                    Initialisation_Milady()
                    GenerationTests.Setup(Board)
                    MAJ_cases_controlees()
                    Scores.Add(New_eval(1, -20000, 20000))
                Next
                Assert.True(Scores(0) < Scores(1) - 50, String.Join(" ", Scores))
            End Sub)
    End Sub

    ' The quiescence search in a position where white has 36 captures, more than the 32 that its
    ' capture lists hold.
    <Fact>
    Public Sub QuiescenceTakesMoreCapturesThanItsListHolds()
        Engine.OnEngine(
            Sub()
                Initialisation_Milady()
                GenerationTests.Setup("7k/8/8/2Bq4/1r1R2r1/KQQRNQ1B/1nQnQbb1/2QNQQQ1")
                depth_term = 32
                Clear_Tables()
                max_d = 12
                Assert.InRange(Quiescence(1, 1, -20000, 20000, 0, 0, True), -20000, 20000)
            End Sub)
    End Sub

End Class
