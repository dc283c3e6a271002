Imports Xunit

''' <summary>
''' The rules that the jobs rest on, through 002's own modules in this process, on the thread
''' where Main, started with a configuration that runs no job, opened the log.
''' </summary>
Public Class RuleTests
    Inherits EngineRules

    Public Sub New()
        Engine.InProcess("Milady|tests|Console|NullMove = True|Debug = False|*****|", AddressOf Program.Main)
    End Sub

    ' Pieces, side to move, castling rights, en passant square and the mirrored FEN.
    <Fact>
    Public Sub SetPositionReadsTheFen()
        Engine.OnEngine(
            Sub()
                Dim Sym As String = ""
                Initialisation_Milady()
                Set_Position("r3k2r/8/8/3pP3/8/8/8/R3K2R w Kq d6 0 1", Sym)
                Assert.Equal({-500, -10000, -500, -100, 100, 500, 10000, 500, 0}, {92, 96, 99, 65, 66, 22, 26, 29, 23}.Select(Function(S) CInt(position(S))).ToArray())
                Assert.Equal({1, 1, 1, 0, 1, 0}, {Comp, Comp_Tour, White_Can_RightCastle, White_Can_LeftCastle, Black_Can_LeftCastle, Black_Can_RightCastle})
                Assert.False(IsInBook)
                Assert.Equal(75, CInt(P_e_P(0)))
                Assert.Equal("r3k2r/8/8/8/3Pp3/8/8/R3K2R b kQ d3 40 ;", Sym)
            End Sub)
    End Sub

    ' Perft through Gen2, MakeMove and UnMakeMove, as Alpha_Beta_Perft joins them: castling on both
    ' sides, en passant and pins.
    <Fact>
    Public Sub GenerationGivesThePerftCounts()
        Engine.OnEngine(
            Sub()
                Dim Sym As String = ""
                Initialisation_Milady()
                Set_Position("r3k2r/p1ppqpb1/bn2pnp1/3PN3/1p2P3/2N2Q1p/PPPBBPPP/R3K2R w KQkq - 0 1", Sym)
                Pos_Roi_Ini()
                position.CopyTo(fils, 0)
                Assert.Equal(48L, Perft(1, 1, 1))
                Assert.Equal(2039L, Perft(1, 1, 2))
            End Sub)
    End Sub

    Private Function Perft(ByVal CQJ As Integer, ByVal Ply As Integer, ByVal Left As Integer) As Long
        Dim N, a, b, c, Promo, Ro, Ep As Integer
        Dim fr(128), [to](128), Ord(128), LPP(8) As Integer
        Dim Total As Long
        Dim Coul As Integer = CQJ * Comp
        Gen2(CQJ, Ply, N, fr, [to], Ord, a, b, c, 0, LPP)
        For i As Integer = 1 To N
            take_Next_Move(i, N, Ply, fr, [to], Ord)
            Dim Piece_d As Integer = fils(fr(i)), Piece_a As Integer = fils([to](i))
            Ep = If(P_e_P(Ply - 1) = [to](i) AndAlso Piece_d = 100 * Coul AndAlso Piece_a = 0, 1, 0)
            Ro = If(Groq(Ply) = i, 2, If(Proq(Ply) = i, 1, 0))
            MakeMove(fr(i), [to](i), Piece_d, Ep, Ro, Coul, Ply, Promo)
            If Echecs(CQJ) = 0 Then Total += If(Left = 1, 1, Perft(-CQJ, Ply + 1, Left - 1))
            UnMakeMove(fr(i), [to](i), Piece_d, Piece_a, Ep, Ro, Coul, Ply)
        Next
        Return Total
    End Function

    ' White castled, its king since gone to h2, with the engine black: the castled flag is the
    ' adversary's (2), not the engine's (1).
    <Fact>
    Public Sub EvalPhaseCreditsCastlingToTheSideThatCastled()
        Engine.OnEngine(
            Sub()
                Dim Sym As String = ""
                Dim Roi1, Roi2, Devel1, Devel2 As Integer
                Initialisation_Milady()
                Set_Position("rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPK/RNBQ1BNR b kq - 0 1", Sym)
                position.CopyTo(fils, 0)
                Comp = -1
                deja_Groque_Blanc = 1
                Eval_Phase(Roi1, Roi2, Devel1, Devel2, 4000, 4000, 2)
                Assert.Equal({0, 1}, {Roi1, Roi2})
            End Sub)
    End Sub

    ' A pawn with no adversary pawn ahead on its file or the next is listed as passed, unless an
    ' adversary piece stands in front of it.
    <Theory>
    <InlineData("k7/8/8/4P3/8/8/8/4K3 w - - 0 1", 1)>
    <InlineData("k7/8/4n3/4P3/8/8/8/4K3 w - - 0 1", 0)>
    Public Sub NewEvalListsThePassedPawns(ByVal Fen As String, ByVal Count As Integer)
        Engine.OnEngine(
            Sub()
                Dim Sym As String = ""
                Dim Passed(8) As Integer
                Initialisation_Milady()
                Set_Position(Fen, Sym)
                Pos_Roi_Ini()
                position.CopyTo(fils, 0)
                New_eval(1, -20000, 20000, Passed)
                Assert.Equal(Count, Passed(0))
            End Sub)
    End Sub

    ' Taking back two plies replays the game: the board of the start, and no en passant square
    ' left from the double steps taken back.
    <Fact>
    Public Sub RetourArriereReplaysTheGame()
        Engine.OnEngine(
            Sub()
                Initialisation_Milady()
                i_bouc = 0
                Dim Start As Integer() = CType(position.Clone(), Integer())
                Play("e2e4 c7c5 g1f3 d7d5")
                Assert.NotEqual(0, CInt(P_e_P(0)))
                i_bouc -= 4
                Retour_Arriere()
                Assert.Equal(0, CInt(P_e_P(0)))
                Assert.Equal(Start, position)
            End Sub)
    End Sub

End Class
