Imports System.IO
Imports Xunit

''' <summary>
''' The rules that the jobs rest on, through 001's own modules in this process, on the thread
''' where Main, started with the Console interface, opened the log and set the engine up.
''' </summary>
Public Class RuleTests
    Inherits EngineRules

    Public Sub New()
        Engine.InProcess("Milady|tests|Console|*****|", AddressOf Program.Main)
    End Sub

    ' Pieces, side to move, castling rights (1 means none) and the en passant square.
    <Fact>
    Public Sub SetPositionReadsTheFen()
        Engine.OnEngine(
            Sub()
                Initialisation_Milady()
                Set_Position("r3k2r/8/8/3pP3/8/8/8/R3K2R w Kq d6")
                Assert.Equal({-500, -10000, -500, -100, 100, 500, 10000, 500, 0}, {92, 96, 99, 65, 66, 22, 26, 29, 23}.Select(Function(S) CInt(position(S))).ToArray())
                Assert.Equal({1, 1, 0, 1, 1, 0}, {CInt(Comp), CInt(Comp_Tour), CInt(deja_Proq), CInt(deja_Groq), CInt(deja_P_roque_adver), CInt(deja_G_roque_adver)})
                Assert.Equal(75, CInt(P_e_P(0)))
                Assert.False(IsInBook)
            End Sub)
    End Sub

    ' At ply 4, after a quiet ply 1 and captures at plies 2 and 3, the captures just played
    ' count 2.
    <Fact>
    Public Sub TestTacticCountsTheLastCaptures()
        Engine.OnEngine(Sub() Assert.Equal(2, Test_Tactic(Mask(2) Or Mask(3), 4)))
    End Sub

    ' remove takes back two plies: the board of the two plies before, with the en passant square
    ' of the last double step left.
    <Fact>
    Public Sub RetourArriereTakesBackTwoPlies()
        Engine.OnEngine(
            Sub()
                Initialisation_Milady()
                i_bouc = 0
                Play("e2e4 c7c5")
                Dim After As Integer() = position.Select(Function(P) CInt(P)).ToArray()
                Play("g1f3 d7d5")
                Retour_Arriere()
                Assert.Equal(2, i_bouc)
                Assert.Equal(After, position.Select(Function(P) CInt(P)).ToArray())
                Assert.Equal(Table.Ncol(84) + 0, Table.Ncol(CInt(P_e_P(0))))
                Assert.Equal(84, CInt(P_e_P(0)) + 10)
            End Sub)
    End Sub

    ' Engine black: white 1.e4 e5 2.Nf3 Nc6 3.Bc4 Bc5 4.O-O Nf6 5.d3 d6, then two plies taken back.
    Private Shared Sub TakeBackAfterWhiteCastles()
        Initialisation_Milady()
        i_bouc = 0
        Comp = -1
        Play("e2e4 e7e5 g1f3 b8c6 f1c4 f8c5 e1g1 g8f6 d2d3 d7d6")
        Retour_Arriere()
    End Sub

    ' The replay of white's O-O moves the rook too.
    <Fact>
    Public Sub RetourArriereReplaysWhiteCastling()
        Engine.OnEngine(
            Sub()
                TakeBackAfterWhiteCastles()
                Assert.Equal({0, 500, 10000, 0}, {26, 27, 28, 29}.Select(Function(S) CInt(position(S))).ToArray())
            End Sub)
    End Sub

    ' With the engine black, its own flags are black's (still free to castle) and the user's are
    ' white's (castled).
    <Fact>
    Public Sub RetourArriereLeavesTheCastlingFlagsOfEachSide()
        Engine.OnEngine(
            Sub()
                TakeBackAfterWhiteCastles()
                Assert.Equal(-1, CInt(Comp))
                Assert.Equal({0, 0, 1, 1}, {CInt(deja_Proq), CInt(deja_Groq), CInt(deja_P_roque_adver), CInt(deja_G_roque_adver)})
            End Sub)
    End Sub

End Class
