Imports Xunit

''' <summary>
''' Move generation through Gen2, MakeMove and UnMakeMove, as Alpha_Beta joins them: a move that
''' leaves its own king attacked is not counted.
''' </summary>
Public Class GenerationTests

    ''' <summary>Places the board field of a FEN on position, the engine playing white.</summary>
    Friend Shared Sub Setup(ByVal Board As String)
        ' Row is not assigned before the loop, so it starts at 0 for rank 8 and rises by one per
        ' rank.
        Dim Row, Col As Integer
        Dim Values As New Dictionary(Of Char, Integer) From {
            {"P"c, 100}, {"N"c, 300}, {"B"c, 310}, {"R"c, 500}, {"Q"c, 1000}, {"K"c, 10000}}
        Table.Init_tables()
        ' Enumerable.Range(22, 78) yields squares 22 to 99, which covers every square the
        ' placement below writes; a square holding 1 keeps it and every other square is emptied.
        For Each Sq As Integer In Enumerable.Range(22, 78)
            If Search.position(Sq) <> 1 Then Search.position(Sq) = 0
        Next
        For Each Rank As String In Board.Split("/"c)
            Col = 0
            For Each C As Char In Rank
                If Char.IsDigit(C) Then
                    ' A digit skips that many empty squares: AscW("3") - 48 = 3.
                    Col += AscW(C) - 48
                Else
                    ' Rank 8 is Row 0, so a8 = 92 and a1 = 92 - 70 = 22, and e2 (Row 6, Col 4) =
                    ' 36; uppercase gives white's positive code, lowercase the negated one, so "n"
                    ' stores -300.
                    Search.position(92 - Row * 10 + Col) = If(Char.IsUpper(C), 1, -1) * Values(Char.ToUpper(C))
                    Col += 1
                End If
            Next
            Row += 1
        Next
        Search.Comp = 1
        Search.White_Can_LeftCastle = 1 : Search.White_Can_RightCastle = 1
        Search.Black_Can_LeftCastle = 1 : Search.Black_Can_RightCastle = 1
        Search.deja_Groque_Blanc = 0 : Search.deja_Proque_Blanc = 0
        Search.deja_Groque_Noir = 0 : Search.deja_Proque_Noir = 0
        ' P_e_P(0) = 0 leaves the first ply without an en passant square, since Perft reads
        ' P_e_P(depth - 1).
        Search.P_e_P(0) = 0
        ' Gen2 and MakeMove work on fils, so it must start as a copy of the placed position.
        Search.position.CopyTo(Search.fils, 0)
        Think.Pos_Roi_Ini()
    End Sub

    ''' <summary>
    ''' CQJ is the side to move (1 or -1), depth the ply index into P_e_P, and Left the plies still
    ''' to count.
    ''' </summary>
    Private Function Perft(ByVal CQJ As Integer, ByVal depth As Integer, ByVal Left As Integer) As Long
        Dim N, c1, c2, c3, Promo, Ro As Integer
        Dim fr(128), [to](128), Ord(128) As Integer
        Dim Total As Long
        ' Coul is the sign of the mover's pieces; with Comp = 1 it equals CQJ.
        Dim Coul As Integer = CQJ * Search.Comp
        Generation.Gen2(-20000, CQJ, depth, N, fr, [to], Ord, c1, c2, c3, 0)
        For i As Integer = 1 To N
            Dim c_d As Integer = fr(i), c_a As Integer = [to](i)
            Dim Piece_d As Integer = Search.fils(c_d), Piece_a As Integer = Search.fils(c_a)
            ' En passant needs three things: the target is the square the previous ply stored, the
            ' mover is its own pawn, and the target is empty.
            Dim Ep As Boolean = Search.P_e_P(depth - 1) = c_a AndAlso Piece_d = 100 * Coul AndAlso Piece_a = 0
            Ro = 0
            ' A king stepping two squares is castling: +2 (towards the h-file) gives Ro 1, and -2
            ' gives Ro 2.
            If Math.Abs(Piece_d) = 10000 AndAlso c_a - c_d = 2 Then Ro = 1
            If Math.Abs(Piece_d) = 10000 AndAlso c_d - c_a = 2 Then Ro = 2
            Search.MakeMove(c_d, c_a, Piece_d, Ep, Ro, Coul, depth, Promo)
            ' Echecs(CQJ) = 0 gates both the leaf count and the recursion; at Left = 1 each legal
            ' move counts as one leaf.
            If Search.Echecs(CQJ) = 0 Then Total += If(Left = 1, 1, Perft(-CQJ, depth + 1, Left - 1))
            ' Piece_a, the captured piece read before MakeMove, lets UnMakeMove restore fils for
            ' the next move.
            Search.UnMakeMove(c_d, c_a, Piece_d, Piece_a, Ep, Ro, Coul, depth)
        Next
        Return Total
    End Function

    <Fact>
    Public Sub PerftFromTheStartPosition()
        Setup("rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPP/RNBQKBNR")
        ' Perft(1, 1, d) counts the leaves d plies deep with white to move.
        Assert.Equal(New Long() {20, 400, 8902, 197281}, Enumerable.Range(1, 4).Select(Function(d) Perft(1, 1, d)).ToArray())
    End Sub

    ' Castling on both sides, en passant, pins and captures; no promotion within three plies.
    <Fact>
    Public Sub PerftWithCastlingAndEnPassant()
        Setup("r3k2r/p1ppqpb1/bn2pnp1/3PN3/1p2P3/2N2Q1p/PPPBBPPP/R3K2R")
        Assert.Equal(New Long() {48, 2039, 97862}, Enumerable.Range(1, 3).Select(Function(d) Perft(1, 1, d)).ToArray())
    End Sub

End Class
