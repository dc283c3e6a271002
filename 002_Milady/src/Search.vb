''' <summary>
''' Searches chess moves on the signed-integer board fils, where a rank step is 10 squares and a
''' piece's sign tells its side relative to Comp. Alpha_Beta is a negamax search: it gets moves from
''' Generation (or from Think at the root), hashes each resulting position with UpdateBoard, applies
''' the move with MakeMove, and recurses with null moves, late-move reductions and zero-window
''' probes before undoing the move with UnMakeMove. When the remaining depth runs out it hands over
''' to Quiescence, which uses the lighter MakeMoveQS2/UnMakeMoveQS2 pair. Echecs reports an attacker
''' of a king, and any node where the side that just moved left its king attacked returns Infini
''' minus its ply. Per-ply state lives in shared module arrays (P_e_P, hist_bitboard, the variation
''' tables, Proq, Groq), so each make is undone in the same ply before the next sibling move is
''' tried.
''' </summary>
Module Search
    ''' <summary>
    ''' Piece codes are stored signed in fils, one side positive and the other negative. The same
    ''' numbers double as magnitudes: the history bonus scales by Dam, and the pawn-threat test
    ''' compares against Pio.
    ''' </summary>
    Public Const Fou As Integer = 310
    Public Const Cav As Integer = 300
    Public Const Pio As Integer = 100
    Public Const Tou As Integer = 500
    Public Const Dam As Integer = 1000
    Public Const Roi As Integer = 10000
    Public Const Score_Positionnel_Max As Integer = 100
    Public Const R As Integer = 2
    ''' <summary>
    ''' King-capture score: a node that finds the previous mover's king attacked returns Infini
    ''' minus its ply, so a capture nearer the root scores higher; at ply 3 it is 19997.
    ''' </summary>
    Public Const Infini As Integer = 20000
    ''' <summary>
    ''' Cmin..Cmin+7 and Cmax-7..Cmax are the two end ranks used for promotion, that is 22–29 and
    ''' 92–99.
    ''' </summary>
    Public Const Cmin As Integer = 22
    Public Const Cmax As Integer = 99
    Public Const C10 As Integer = 10
    Public Const C20 As Integer = 20
    Public Const C9 As Integer = 9
    Public Const C11 As Integer = 11
    Public Const C1 As Integer = 1
    Public Const C21 As Integer = 21
    Public Const C19 As Integer = 19
    Public Const C8 As Integer = 8
    Public Const C12 As Integer = 12
    Public Const C2 As Integer = 2
    Public Const C3 As Integer = 3
    Public Const C4 As Integer = 4
    Public Const C5 As Integer = 5
    Public Const C7 As Integer = 7
    Public Const C14 As Integer = 14
    Public Const C15 As Integer = 15
    Public Const C30 As Integer = 30
    Public Const C40 As Integer = 40
    Public Const C50 As Integer = 50
    Public Const C70 As Integer = 70
    Public Const C150 As Integer = 150

    ''' <summary>
    ''' CQJC = CQJ * Comp turns the side to move into a piece sign. A king with Piece * Comp = Roi
    ''' is tracked in Position_Roi_Ordi, one with -Roi in Position_Roi_Adver.
    ''' </summary>
    Public Comp As Integer
    Public Comp_Tour As Integer
    Public ComptA As Integer
    Public IsInBook As Boolean
    ''' <summary>
    ''' Ply d writes its hash to hist_bitboard(i_bouc - 1 + d). The repetition scan looks back
    ''' min_bouc + d \ 2 pairs of plies from that slot.
    ''' </summary>
    Public Num_coup As Integer, i_bouc As Integer, min_bouc As Integer
    Public AllowNullMove As Boolean, Debug As Boolean
    Public depth_max As Integer, max_d As Integer, B_F_G As Integer, depth_term As Integer
    Public deja_Groque_Blanc As Integer, White_Can_LeftCastle As Integer, White_Can_RightCastle As Integer
    Public Black_Can_LeftCastle As Integer, Black_Can_RightCastle As Integer, deja_Groque_Noir As Integer
    Public deja_Proque_Blanc As Integer, deja_Proque_Noir As Integer
    Public TimePerMove As Integer
    Public Position_Roi_Adver As Integer, Position_Roi_Ordi As Integer
    ''' <summary>
    ''' Echecs slides along a ray while fils(sq) + cp(sq) equals 1, so cp must make that sum differ
    ''' from 1 at the first blocked or off-board square.
    ''' </summary>
    Public position(128) As Integer, fils(128) As Integer, cc(128) As Integer, cp(128) As Integer
    ''' <summary>
    ''' P_e_P(d) holds the square a pawn skipped on a double step at ply d, or 0. Ply d+1 compares
    ''' its target square against it to detect en passant.
    ''' </summary>
    Public ccc(128) As Integer, cca(128) As Integer, P_e_P(16) As Integer
    ''' <summary>
    ''' Triangular best-line table: row d holds the move of ply d at column d, followed by the
    ''' continuation copied from row d+1.
    ''' </summary>
    Public tab_best_variante1_from(16, 16) As Integer, tab_best_variante1_to(16, 16) As Integer
    Public tab_actuelle_variante_from(16) As Integer, tab_actuelle_variante_to(16) As Integer
    Public tab_best_move_from(16) As Integer, old_best_move_from(16) As Integer, tab_best_move_to(16) As Integer
    ''' <summary>
    ''' Echecs uses Dep(3..6) as rays checked for Fou/Dam and Dep(7..10) as rays checked for
    ''' Tou/Dam. Dep(3..10) are the squares next to the king, and Dep(13..20) are Cav jumps.
    ''' </summary>
    Public old_best_move_to(16) As Integer, Dep(C20) As Integer, history(300) As String
    ''' <summary>
    ''' Groq(d) and Proq(d) give the list index of a castling move at ply d, which sets Proi to 2 or
    ''' 1.
    ''' </summary>
    Public Bitboard_ini As Long, hist_bitboard(300) As Long, Groq(16) As Integer, Proq(16) As Integer

    ''' <summary>
    ''' HashPos2 is keyed by Table.trc(square) + 10 * piece. A key that is absent makes the
    ''' Dictionary indexer throw KeyNotFoundException.
    ''' </summary>
    Public HashPos2 As New Dictionary(Of Integer, Long)(16)
    Public Mybook2 As New Dictionary(Of Long, Integer)

    ''' <summary>
    ''' Applies a move to fils for ply depth. Castling also relocates the rook and returns. For a
    ''' pawn of colour Coul it removes the en-passant victim, records a double step, or turns a pawn
    ''' on an end rank into Coul * Dam and sets TestPromo to 1. TestPromo is never cleared here, so
    ''' the caller zeroes it first.
    ''' </summary>
    Sub MakeMove(ByVal c_d As Integer, ByVal c_a As Integer, ByVal Piece_d As Integer, ByVal Ep As Integer, ByVal Ro As Integer, ByVal Coul As Integer, ByVal depth As Integer, ByRef TestPromo As Integer)

        ' P_e_P(depth) is cleared before any early exit, so only a double step made at this ply
        ' leaves a target for the next ply.
        fils(c_a) = Piece_d : fils(c_d) = 0 : P_e_P(depth) = 0
        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_a
            ' Ro = 1 moves the rook from c_a+1 to c_a-1, and Ro = 2 moves it from c_a-2 to c_a+1.
            ' UnMakeMove reverses these only when the king went from c_d to c_d+2 or c_d-2; for
            ' example, king 25 to 27 moves the rook from 28 to 26.
            If Ro = 1 Then fils(c_a - 1) = fils(c_a + 1) : fils(c_a + 1) = 0 : Exit Sub
            If Ro = 2 Then fils(c_a + 1) = fils(c_a - 2) : fils(c_a - 2) = 0 : Exit Sub
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_a
            If Ro = 1 Then fils(c_a - 1) = fils(c_a + 1) : fils(c_a + 1) = 0 : Exit Sub
            If Ro = 2 Then fils(c_a + 1) = fils(c_a - 2) : fils(c_a - 2) = 0 : Exit Sub
        End If
        If Piece_d = Pio * Coul Then
            ' The victim stands 10*Coul beyond the skipped square, seen from the capturer.
            ' Example: an opposing pawn going 35 to 55 stores 45; with Coul = -1 the cleared
            ' square is 45 + 10 = 55.
            If Ep = 1 Then fils(P_e_P(depth - 1) - C10 * Coul) = 0 : Exit Sub
            ' A two-rank step (20 * Coul) stores the passed-over square for the next ply and
            ' returns before the promotion test.
            If c_a = c_d + C20 * Coul Then P_e_P(depth) = c_d + C10 * Coul : Exit Sub
            ' TestPromotion_fils reads fils(c_a), so it must follow the write at the top of the
            ' sub.
            If TestPromotion_fils(c_a) = True Then fils(c_a) = Coul * Dam : TestPromo = 1
        End If
    End Sub
    ''' <summary>
    ''' Quiescence counterpart of MakeMove, taking its squares in the reversed order (c_a, c_d). It
    ''' tracks kings and promotes to Coul * Dam, but does no castling, en passant or P_e_P
    ''' bookkeeping and raises no promotion flag.
    ''' </summary>
    Private Sub MakeMoveQS2(ByVal c_a As Integer, ByVal c_d As Integer, ByVal Piece_d As Integer, ByVal Coul As Integer)

        fils(c_a) = Piece_d : fils(c_d) = 0
        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_a
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_a
        Else
            If Piece_d = Pio * Coul Then If TestPromotion_fils(c_a) = True Then fils(c_a) = Coul * Dam
        End If
    End Sub
    ''' <summary>
    ''' Restores both squares from Piece_d and Piece_a, which also undoes a promotion because
    ''' Piece_d is the pawn that moved. Castling puts the rook back on c_d+3 or c_d-4. En passant
    ''' restores -Coul * Pio on the victim square, located exactly as in MakeMove.
    ''' </summary>
    Sub UnMakeMove(ByVal c_d As Integer, ByVal c_a As Integer, ByVal Piece_d As Integer, ByVal Piece_a As Integer, ByVal Ep As Integer, _
                   ByVal Ro As Integer, ByVal Coul As Integer, ByVal depth As Integer)

        fils(c_a) = Piece_a : fils(c_d) = Piece_d
        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_d
            If Ro = 1 Then fils(c_d + 3) = fils(c_d + 1) : fils(c_d + 1) = 0 : Exit Sub
            If Ro = 2 Then fils(c_d - 4) = fils(c_d - 1) : fils(c_d - 1) = 0 : Exit Sub
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_d
            If Ro = 1 Then fils(c_d + 3) = fils(c_d + 1) : fils(c_d + 1) = 0 : Exit Sub
            If Ro = 2 Then fils(c_d - 4) = fils(c_d - 1) : fils(c_d - 1) = 0 : Exit Sub
        End If
        If Ep = 1 Then fils(P_e_P(depth - 1) - C10 * Coul) = -Coul * Pio
    End Sub
    ''' <summary>
    ''' Undoes MakeMoveQS2, with the same (c_a, c_d) order; the king position goes back to c_d.
    ''' </summary>
    Private Sub UnMakeMoveQS2(ByVal c_a As Integer, ByVal c_d As Integer, ByVal Piece_d As Integer, ByVal Piece_a As Integer)

        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_d
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_d
        End If
        fils(c_a) = Piece_a : fils(c_d) = Piece_d
    End Sub
    ''' <summary>
    ''' Returns True for a -Pio on the Cmin rank or a Pio on the Cmax rank, so each colour promotes
    ''' on one end only.
    ''' </summary>
    Private Function TestPromotion_fils(ByVal ii As Integer) As Boolean
        If ii >= Cmin AndAlso ii <= Cmin + C7 AndAlso fils(ii) = -Pio Then Return True
        If ii >= Cmax - C7 AndAlso ii <= Cmax AndAlso fils(ii) = Pio Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns the square of a piece attacking a king, or 0 when none is found. QuiJoue = 1 checks
    ''' Position_Roi_Ordi; any other value checks Position_Roi_Adver. Comp decides which sign the
    ''' attackers carry, which is why there are four mirrored blocks. Rays are scanned first, then
    ''' Cav jumps and an adjacent Roi, then two pawn squares, and the first hit is returned.
    ''' </summary>
    Function Echecs(ByVal QuiJoue As Integer) As Integer
        Dim c_pi As Integer, i As Integer

        If QuiJoue = 1 Then
            If Comp = 1 Then
                'On a fait notre coup et on regarde si on est en echec (Alpha_Beta_Quies))
                For i = 3 To 6
                    c_pi = Position_Roi_Ordi + Dep(i)
                    ' The first square where fils + cp is not 1 is the only one on this ray tested
                    ' for an attacker.
                    While fils(c_pi) + cp(c_pi) = 1
                        c_pi = c_pi + Dep(i)
                    End While
                    If fils(c_pi) = -Dam Or fils(c_pi) = -Fou Then Return c_pi
                    c_pi = Position_Roi_Ordi + Dep(i + C4)
                    While fils(c_pi) + cp(c_pi) = 1
                        c_pi = c_pi + Dep(i + C4)
                    End While
                    If fils(c_pi) = -Dam Or fils(c_pi) = -Tou Then Return c_pi
                Next i
                For i = 3 To C10
                    If fils(Position_Roi_Ordi + Dep(i + C10)) = -Cav Then Return Position_Roi_Ordi + Dep(i + C10)
                    If fils(Position_Roi_Ordi + Dep(i)) = -Roi Then Return Position_Roi_Ordi + Dep(i)
                Next i
                'On teste si en j3 ou j4, un pion enemi est attaquant
                If fils(Position_Roi_Ordi + Dep(3)) = -Pio Then Return Position_Roi_Ordi + Dep(3)
                If fils(Position_Roi_Ordi + Dep(4)) = -Pio Then Return Position_Roi_Ordi + Dep(4)
                Return 0
            End If
            For i = 3 To 6
                c_pi = Position_Roi_Ordi + Dep(i)
                While fils(c_pi) + cp(c_pi) = 1
                    c_pi = c_pi + Dep(i)
                End While
                If fils(c_pi) = Dam Or fils(c_pi) = Fou Then Return c_pi
                c_pi = Position_Roi_Ordi + Dep(i + C4)
                While fils(c_pi) + cp(c_pi) = 1
                    c_pi = c_pi + Dep(i + C4)
                End While
                If fils(c_pi) = Dam Or fils(c_pi) = Tou Then Return c_pi
            Next i
            For i = 3 To C10
                If fils(Position_Roi_Ordi + Dep(i + C10)) = Cav Then Return Position_Roi_Ordi + Dep(i + C10)
                If fils(Position_Roi_Ordi + Dep(i)) = Roi Then Return Position_Roi_Ordi + Dep(i)
            Next i
            ' With the attacker sign reversed, attacking pawns are looked for in the opposite
            ' direction: king minus Dep(3) and Dep(4).
            If fils(Position_Roi_Ordi - Dep(3)) = Pio Then Return Position_Roi_Ordi - Dep(3)
            If fils(Position_Roi_Ordi - Dep(4)) = Pio Then Return Position_Roi_Ordi - Dep(4)
            Return 0
        End If
        If Comp = 1 Then
            For i = 3 To 6
                c_pi = Position_Roi_Adver + Dep(i)
                While fils(c_pi) + cp(c_pi) = 1
                    c_pi = c_pi + Dep(i)
                End While
                If fils(c_pi) = Dam Or fils(c_pi) = Fou Then Return c_pi
                c_pi = Position_Roi_Adver + Dep(i + C4)
                While fils(c_pi) + cp(c_pi) = 1
                    c_pi = c_pi + Dep(i + C4)
                End While
                If fils(c_pi) = Dam Or fils(c_pi) = Tou Then Return c_pi
            Next i
            For i = 3 To C10
                If fils(Position_Roi_Adver + Dep(i + C10)) = Cav Then Return Position_Roi_Adver + Dep(i + C10)
                If fils(Position_Roi_Adver + Dep(i)) = Roi Then Return Position_Roi_Adver + Dep(i)
            Next i
            If fils(Position_Roi_Adver - Dep(3)) = Pio Then Return Position_Roi_Adver - Dep(3)
            If fils(Position_Roi_Adver - Dep(4)) = Pio Then Return Position_Roi_Adver - Dep(4)
            Return 0
        End If
        For i = 3 To 6
            c_pi = Position_Roi_Adver + Dep(i)
            While fils(c_pi) + cp(c_pi) = 1
                c_pi = c_pi + Dep(i)
            End While
            If fils(c_pi) = -Dam Or fils(c_pi) = -Fou Then Return c_pi
            c_pi = Position_Roi_Adver + Dep(i + C4)
            While fils(c_pi) + cp(c_pi) = 1
                c_pi = c_pi + Dep(i + C4)
            End While
            If fils(c_pi) = -Dam Or fils(c_pi) = -Tou Then Return c_pi
        Next i
        For i = 3 To C10
            If fils(Position_Roi_Adver + Dep(i + C10)) = -Cav Then Return Position_Roi_Adver + Dep(i + C10)
            If fils(Position_Roi_Adver + Dep(i)) = -Roi Then Return Position_Roi_Adver + Dep(i)
        Next i
        If fils(Position_Roi_Adver + Dep(3)) = -Pio Then Return Position_Roi_Adver + Dep(3)
        If fils(Position_Roi_Adver + Dep(4)) = -Pio Then Return Position_Roi_Adver + Dep(4)
        Return 0
    End Function
    ''' <summary>
    ''' Negamax search scored from the view of CQJ. Adepth is the remaining depth and may go
    ''' negative while TacTic, which counts checks and forcing moves on the path, keeps the search
    ''' going. Total_Depth_reduced and TotalNullMove count plies removed by reductions and null
    ''' moves. FPV marks the principal-variation path, and Board is the parent hash.
    ''' </summary>
    Function Alpha_Beta(ByVal CQJ As Integer, ByVal Adepth As Integer, ByVal Alpha As Integer, ByVal Beta As Integer, _
                        ByVal TacTic As Integer, ByVal Reduced As Integer, ByVal Total_Depth_reduced As Integer, ByVal FPV As Boolean, _
                        ByVal NPV As Integer, ByVal NullMove As Integer, ByVal TotalNullMove As Integer, ByVal Board As Long) As Integer
        Dim i As Integer, c_pi As Integer, c_a As Integer, c_d As Integer, Score As Integer
        Dim Depth_compl As Integer, depth As Integer, Piece_pr As Integer, Piece_pf As Integer, Proi As Integer
        Dim Note_NPV As Boolean, qa As Integer, Pro As Integer, is_encore_dans_la_Pos As Integer
        Dim Eval_Nulle As Integer, best_score As Integer, CQJC As Integer, test As Integer
        Dim qa1(C8) As Integer, action As Integer, TestPromo As Integer, TestGagneMat As Integer
        Dim attack_adv As Integer, Prof_Reduce As Integer
        Dim save_board As Long, save_fils(128) As Integer, num As Integer

        ' Ply from the root. Each kind of child (normal, reduced or null move) adds to
        ' Total_Depth_reduced or TotalNullMove exactly what it removes from Adepth beyond one, so
        ' a child is always one ply deeper. Depth 1 is the ply whose scores go to Think.
        depth = depth_max - Total_Depth_reduced - Adepth - TotalNullMove
        'test if king has been capture in previous move
        If Echecs(-CQJ) <> 0 Then Return Infini - depth

        ComptA += 1

        ' Echecs gives a positive square or 0; negating and shifting down the sign bit yields 1 or
        ' 0. Example: 45 becomes -45, then -1 after >> 31, then 1 after And 1.
        attack_adv = Echecs(CQJ) : attack_adv = (-attack_adv >> 31) And 1 : TacTic += attack_adv
        ' Always hands over at Adepth -4 or at ply depth_term - 3. The next four tests do so at
        ' Adepth 0 or -2 only when not in check and TacTic is small for the ply; for example, at
        ' ply 8 with Adepth 0, a TacTic of 5 is below 8 - 2 and stops here.
        If Adepth <= -C4 OrElse depth = depth_term - C3 Then Return Quiescence(CQJ, Adepth, Alpha, Beta, Reduced, Total_Depth_reduced, TotalNullMove)
        If Adepth <= 0 AndAlso attack_adv = 0 AndAlso TacTic < depth >> 2 Then Return Quiescence(CQJ, Adepth, Alpha, Beta, Reduced, Total_Depth_reduced, TotalNullMove)
        If Adepth <= -2 AndAlso attack_adv = 0 AndAlso TacTic < depth >> 1 Then Return Quiescence(CQJ, Adepth, Alpha, Beta, Reduced, Total_Depth_reduced, TotalNullMove)
        If Adepth <= -2 AndAlso attack_adv = 0 AndAlso TacTic < depth - 1 Then Return Quiescence(CQJ, Adepth, Alpha, Beta, Reduced, Total_Depth_reduced, TotalNullMove)
        If Adepth <= 0 AndAlso attack_adv = 0 AndAlso TacTic < depth - 2 Then Return Quiescence(CQJ, Adepth, Alpha, Beta, Reduced, Total_Depth_reduced, TotalNullMove)
        'Evaluation post NullMove
        Score = Evaluation.New_eval(CQJ, Alpha, Beta, qa1)

        'null move
        If TacTic < depth >> 1 AndAlso AllowNullMove AndAlso Score >= Beta AndAlso Not FPV AndAlso attack_adv = 0 AndAlso depth > C3 AndAlso NullMove < C2 Then
            Dim v_I As Integer

            ' Null move: the same position is searched with -CQJ to move. Adepth drops by 3 while
            ' TotalNullMove rises by 2, so the child is still one ply deeper. NullMove caps
            ' nesting at two, and a zero-window result at or above Beta cuts this node.
            NullMove += 1 : TotalNullMove += C2

            ' fils is snapshotted here and copied back after the null search, so this node
            ' continues from the same board.
            save_board = Board : fils.CopyTo(save_fils, 0)
            v_I = -Alpha_Beta(-CQJ, Adepth - C2 - 1, -Beta, -Beta + 1, TacTic, Reduced, Total_Depth_reduced, FPV, NPV, NullMove, TotalNullMove, Board)

            NullMove -= 1 : TotalNullMove -= C2
            Board = save_board : save_fils.CopyTo(fils, 0)

            If v_I >= Beta Then Return v_I
        End If

        'initialization
        NPV = 0 : CQJC = CQJ * Comp : Dim liste_a(128) As Integer : Dim liste_d(128) As Integer
        Dim liste_point(128) As Integer : best_score = -Infini : Note_NPV = False

        Dim tab_gen2 As Integer = 0

        'do the move from generation or unserialized from transposition table
        If depth_max > C2 AndAlso depth = C1 Then
            ' At the root of a search deeper than 2, the move list comes from Think instead of the
            ' generator. Either way, Pro is the move count and moves are read at indexes 1 to Pro.
            Think.Restore_Liste_Tactique(Pro, liste_d, liste_point, liste_a)
        Else
            qa = 0 : Proi = 0
            ' qa1, filled by New_eval, is read later as a list of from-squares (qa1(0) is its
            ' length); moves starting there are never reduced.
            Generation.Gen2(CQJ, depth, Pro, liste_d, liste_point, liste_a, qa, Proi, tab_gen2, NullMove, qa1)
        End If

        ' c_pi is reused as the late-move threshold for nodes that already have a PV move: a move
        ' is reduced only past c_pi \ NPV. With Adepth 4 and Pro 30, c_pi = 5 + 120 \ 10 = 17, so
        ' reductions start at move 18 after one PV move and at move 9 after two.
        c_pi = C5 + Adepth * Pro \ C10
        ' Threshold for nodes without a PV move; for example, Adepth 4 and B_F_G 2 give 3.
        Depth_compl = (Adepth + B_F_G) >> 1

        'this loop search for all the move in the chess board
        For i = C1 To Pro
            Generation.take_Next_Move(i, Pro, depth, liste_d, liste_point, liste_a)

            c_d = liste_d(i) : c_a = liste_point(i)
            Piece_pr = fils(c_a) : Piece_pf = fils(c_d)

            'verify if enpassant is possible
            If TotalNullMove = 0 AndAlso P_e_P(depth - C1) = c_a AndAlso Piece_pf = Pio * CQJC AndAlso Piece_pr = 0 Then
                ' En passant applies only outside null-move subtrees, when our own pawn moves onto
                ' the empty square that the previous ply's double step recorded.
                is_encore_dans_la_Pos = 1
            Else
                is_encore_dans_la_Pos = 0
            End If

            ' Groq is tested last, so it wins if both indexes equal i.
            Proi = 0
            If Proq(depth) = i Then Proi = 1
            If Groq(depth) = i Then Proi = 2

            Eval_Nulle = C1
            ' The hash must be computed before MakeMove because UpdateBoard reads the rook and the
            ' en-passant victim from fils. Inside a null-move subtree no hash is written.
            If TotalNullMove = 0 Then UpdateBoard(Board, depth, c_d, c_a, Piece_pf, Piece_pr, is_encore_dans_la_Pos, Proi, CQJC)

            If Piece_pr = 0 AndAlso TotalNullMove = 0 Then
                'Test if we should claim the repetition rule
                For num = C1 To min_bouc + (depth >> C1)
                    ' Compares this ply's hash with those 2, 4, … plies back, so the same side is
                    ' to move in each. For example, with min_bouc 2 at ply 4 it checks 4 earlier
                    ' positions; any match lifts Eval_Nulle to 2 or more.
                    If hist_bitboard(i_bouc - C1 + depth) = hist_bitboard(i_bouc - C1 + depth - C2 * num) Then Eval_Nulle += 1
                Next num
            End If

            'now we make the move on fils array
            TestPromo = 0 : MakeMove(c_d, c_a, Piece_pf, is_encore_dans_la_Pos, Proi, CQJC, depth, TestPromo)

            ' PV status passes to the child only for the stored best move of this ply on a PV
            ' path.
            If FPV AndAlso tab_best_move_to(depth) = c_a AndAlso tab_best_move_from(depth) = c_d Then Note_NPV = True Else Note_NPV = False

            tab_actuelle_variante_from(depth) = c_d : tab_actuelle_variante_to(depth) = c_a

            ' A repeated position is scored without a search: +1 if the best score so far is
            ' non-negative, else -1. Because best_score starts at -Infini, a repetition tried
            ' first scores -1.
            If Eval_Nulle >= C2 Then
                'previously we already pass on this position so without recalculating the score
                If best_score >= 0 Then
                    action = C1
                Else
                    action = -C1
                End If
            Else
                'verify if the move is tactical
                test = 0
                For qa = C1 To qa1(0)
                    If qa1(qa) = c_d Then test = C1 : Exit For
                Next qa

                ' Captures, promotions, en passant and castling give 1. This is added to the
                ' child's TacTic and also keeps the move from being reduced.
                TestGagneMat = If(Piece_pr = 0 And TestPromo = 0 And is_encore_dans_la_Pos = 0 And Proi = 0, 0, C1)
                'care if a pawm push to promote in fils(c_a) array... 
                If TestGagneMat = 0 AndAlso (Piece_pf * CQJC = Pio) Then
                    ' A quiet pawn move also counts when c_a + 11*CQJC or c_a + 9*CQJC holds an
                    ' opposing piece worth more than Pio. For example, an opposing Cav gives fils
                    ' * CQJC = -300, which is below -Pio.
                    If fils(c_a + CQJC * C11) * CQJC < -Pio OrElse fils(c_a + CQJC * C9) * CQJC < -Pio Then TestGagneMat = C1
                End If

                ' NPV > 0 means an earlier move here raised Alpha, so later moves are probed with
                ' the window (-Alpha-1, -Alpha).
                If NPV > 0 Then
                    'PVS and lmr
                    'test search SEE, not tactical move, not in checked, depth_max > 1 move to reach depth < depth_max - Reduced
                    If test = 0 AndAlso TacTic < (C3 * depth >> C2) AndAlso TestGagneMat = 0 AndAlso Not attack_adv = C1 AndAlso depth_max > C3 AndAlso depth > Total_Depth_reduced AndAlso TotalNullMove = 0 AndAlso i > c_pi \ NPV AndAlso Alpha > -Infini AndAlso Echecs(-CQJ) = 0 Then
                        Prof_Reduce = C2 : Total_Depth_reduced += Prof_Reduce
                        action = -Alpha_Beta(-CQJ, Adepth - C1 - Prof_Reduce, -Alpha - C1, -Alpha, TacTic + TestGagneMat, C1, Total_Depth_reduced, Note_NPV, NPV, NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth))
                        Total_Depth_reduced -= Prof_Reduce : Prof_Reduce = 0
                    Else
                        action = -Alpha_Beta(-CQJ, Adepth - C1, -Alpha - C1, -Alpha, TacTic + TestGagneMat, 0, Total_Depth_reduced, Note_NPV, NPV, NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth))
                    End If
                    ' A probe landing strictly inside (Alpha, Beta) is searched again at full
                    ' depth with the full window.
                    If action > Alpha AndAlso action < Beta Then
                        action = -Alpha_Beta(-CQJ, Adepth - C1, -Beta, -Alpha, TacTic + TestGagneMat, 0, Total_Depth_reduced, Note_NPV, NPV, NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth))
                    End If
                Else
                    'same, without NPV
                    If test = 0 AndAlso TacTic < (C3 * depth >> C2) AndAlso TestGagneMat = 0 AndAlso Not attack_adv = C1 AndAlso depth_max > C3 AndAlso depth > Total_Depth_reduced AndAlso TotalNullMove = 0 AndAlso i > Depth_compl AndAlso Alpha > -Infini AndAlso Echecs(-CQJ) = 0 Then
                        Prof_Reduce = C2 : Total_Depth_reduced += Prof_Reduce
                        action = -Alpha_Beta(-CQJ, Adepth - C1 - Prof_Reduce, -Beta, -Alpha, TacTic + TestGagneMat, C1, Total_Depth_reduced, Note_NPV, NPV, NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth))
                        Total_Depth_reduced -= Prof_Reduce : Prof_Reduce = 0
                        ' A reduced result that beats the best score so far is searched again
                        ' unreduced.
                        If action > best_score Then action = -Alpha_Beta(-CQJ, Adepth - C1, -Beta, -Alpha, TacTic + TestGagneMat, 0, Total_Depth_reduced, Note_NPV, NPV, NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth))
                    Else
                        action = -Alpha_Beta(-CQJ, Adepth - C1, -Beta, -Alpha, TacTic + TestGagneMat, 0, Total_Depth_reduced, Note_NPV, NPV, NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth))
                    End If
                End If
            End If

            ' The move is undone before any bookkeeping or Exit For, so fils and the king
            ' positions are correct for the next move and for the caller.
            UnMakeMove(c_d, c_a, Piece_pf, Piece_pr, is_encore_dans_la_Pos, Proi, CQJC, depth)

            'now set the move at the root if we are at the root depth
            If depth = C1 Then Think.CopyScore(i, liste_d, liste_point, action) : If i = Pro Then Think.Classe_Liste_Coups() : Think.Copy_Liste_Coups()

            If action > best_score Then best_score = action : Generation.HH_new(c_d, c_a, depth, action)

            If best_score > Alpha Then
                'score > Beta => Move non viable
                If best_score >= Beta Then
                    ' Inside a null-move subtree a cutoff just stops the loop, with no history
                    ' credit.
                    If TotalNullMove <> 0 Then Exit For
                    Generation.HH_new(c_d, c_a, depth, action)
                    ' A quiet cutoff move gets a bonus that grows with its list position; for
                    ' example, move 5 of 20 adds 5 * 1000 \ 20 = 250.
                    If Piece_pr = 0 Then Generation.HH_new(c_d, c_a, depth, action + (i * Dam) \ Pro)
                    Exit For
                End If
                ' Raising Alpha also raises NPV, which moves the remaining moves onto the
                ' zero-window path.
                NPV += 1 : Alpha = best_score
                'variation's table update...
                If TotalNullMove = 0 Then
                    ' Row depth takes this move, then copies the child's row up to the last ply
                    ' this search can reach.
                    tab_best_variante1_from(depth, depth) = c_d : tab_best_variante1_to(depth, depth) = c_a
                    For qa = depth + C1 To depth_max - TotalNullMove - Total_Depth_reduced - C1
                        tab_best_variante1_from(depth, qa) = tab_best_variante1_from(depth + C1, qa)
                        tab_best_variante1_to(depth, qa) = tab_best_variante1_to(depth + C1, qa)
                    Next qa
                End If
            End If
        Next i

        ' If every move let the child capture our king, the best score is -(Infini - (depth + 1)),
        ' e.g. -19996 at ply 3. Out of check this becomes 0; in check the mate score stands.
        Select Case best_score
            Case -(Infini - (depth + C1))
                If attack_adv = 0 Then best_score = 0
        End Select

        Return best_score
    End Function
    ''' <summary>
    ''' Search below the main tree that returns Beta on a cutoff and Alpha otherwise. The side to
    ''' move may stand pat on its rounded static score. In check a separate generator is used, and
    ''' the stand-pat score cannot cause a cutoff.
    ''' </summary>
    Function Quiescence(ByVal CQJ As Integer, ByVal Adepth As Integer, ByVal Alpha As Integer, ByVal Beta As Integer, _
                        ByVal Reduced As Integer, ByVal Total_Depth_reduced As Integer, ByVal TotalNullMove As Integer) As Integer

        Dim Score As Integer, i As Integer, c_d As Integer, c_a As Integer, Qui As Integer, depth As Integer
        Dim Piece_pr As Integer, Piece_pf As Integer, bool_useless As Boolean, CQJC As Integer
        Dim in_check As Integer, qa1(C8) As Integer
        Dim liste_a(32) As Integer, liste_d(32) As Integer, liste_piece(32) As Integer

        'test if king has been capture in previous move
        depth = depth_max - Total_Depth_reduced - Adepth - TotalNullMove
        If Echecs(-CQJ) <> 0 Then Return Infini - depth

        'Evaluation post NullMove
        Score = (Evaluation.New_eval(CQJ, Alpha, Beta, qa1) \ C5) * C5

        'we stop at max_d so the time control is not deregliated. or just treat the null move if already in check
        in_check = Echecs(CQJ)
        ' The evaluation is truncated toward zero to a multiple of 5, so 23 gives 20 and -23 gives
        ' -20. AndAlso binds tighter than OrElse, so this returns Beta on a stand-pat score at or
        ' above Beta when not in check, or always once the ply exceeds max_d.
        If in_check = 0 AndAlso Score >= Beta OrElse depth > max_d Then Return Beta
        ' Alpha is raised to the stand-pat score even when in check.
        If Score > Alpha Then Alpha = Score

        bool_useless = False : CQJC = CQJ * Comp

        ' Gen2_Q fills lists of 33 entries. In check the lists are first reallocated to 129
        ' entries for Gen2_Q_Check.
        If in_check = 0 Then
            Generation.Gen2_Q(CQJ, Qui, liste_d, liste_piece, liste_a)
        Else
            liste_a = New Integer(128) {} : liste_d = New Integer(128) {} : liste_piece = New Integer(128) {}
            Generation.Gen2_Q_Check(CQJ, Qui, liste_d, liste_piece, liste_a)
        End If

        For i = C1 To Qui
            Generation.take_Next_MoveQS(i, Qui, liste_d, liste_piece, liste_a)

            c_d = liste_d(i) : c_a = liste_piece(i)
            Piece_pr = fils(c_a) : Piece_pf = fils(c_d)

            'now we make the move fils array
            MakeMoveQS2(c_a, c_d, Piece_pf, CQJC)

            ' After a move has raised Alpha, later moves get a zero-window probe and a full-window
            ' search only when the probe lands strictly inside (Alpha, Beta).
            If bool_useless Then
                Score = -Quiescence(-CQJ, Adepth - C1, -Alpha - C1, -Alpha, Reduced, Total_Depth_reduced, TotalNullMove)
                If Score > Alpha AndAlso Score < Beta Then Score = -Quiescence(-CQJ, Adepth - C1, -Beta, -Alpha, Reduced, Total_Depth_reduced, TotalNullMove)
            Else
                Score = -Quiescence(-CQJ, Adepth - C1, -Beta, -Alpha, Reduced, Total_Depth_reduced, TotalNullMove)
            End If

            ' The move is undone before the cutoff return, so the caller gets fils and the king
            ' positions back unchanged.
            UnMakeMoveQS2(c_a, c_d, Piece_pf, Piece_pr)

            If Score > Alpha Then
                If Score >= Beta Then Return Beta
                bool_useless = True : Alpha = Score
            End If
        Next i
        Return Alpha
    End Function
    ''' <summary>
    ''' Builds this ply's hash from the parent hash Board by XOR of HashPos2 keys and stores it in
    ''' hist_bitboard(i_bouc - 1 + depth). Board is passed by value, so the result reaches the next
    ''' ply only through that slot, which Alpha_Beta passes down as the child's Board.
    ''' </summary>
    Sub UpdateBoard(ByVal Board As Long, ByVal depth As Integer, ByVal c_d As Integer, ByVal c_a As Integer, _
                      ByVal Pi_fr As Integer, ByVal Pi_to As Integer, ByVal Ep As Integer, _
                      ByVal Ro As Integer, ByVal Coul As Integer)

        If Pi_to = 0 Then
            ' Quiet move: the mover's key is XORed out at c_d and in at c_a, together with keys 65
            ' and 66, which every move applies.
            hist_bitboard(i_bouc - C1 + depth) = (Board Xor HashPos2(Table.trc(c_a) + C10 * Pi_fr) Xor HashPos2(Table.trc(c_d) + C10 * Pi_fr) Xor HashPos2(65) Xor HashPos2(66))
            If Ro = C1 Then
                ' The rook's key comes from fils(c_a + 1) or fils(c_a - 2), which still hold the
                ' rook because MakeMove has not run yet.
                hist_bitboard(i_bouc - C1 + depth) = (hist_bitboard(i_bouc - C1 + depth) Xor HashPos2(Table.trc(c_a + C1) + C10 * fils(c_a + C1)) Xor HashPos2(Table.trc(c_a - C1) + C10 * fils(c_a + C1)))
            ElseIf Ro = C2 Then
                hist_bitboard(i_bouc - C1 + depth) = (hist_bitboard(i_bouc - C1 + depth) Xor HashPos2(Table.trc(c_a - C2) + C10 * fils(c_a - C2)) Xor HashPos2(Table.trc(c_a + C1) + C10 * fils(c_a - C2)))
            End If
            ' En passant also XORs out the victim pawn, located as in MakeMove.
            If Ep = C1 Then hist_bitboard(i_bouc - C1 + depth) = (hist_bitboard(i_bouc - C1 + depth) Xor HashPos2(Table.trc(P_e_P(depth - C1) - C10 * Coul) + C10 * fils(P_e_P(depth - C1) - C10 * Coul)))
        Else
            ' Capture: the captured piece Pi_to is XORed out at c_a along with the mover's keys.
            ' XOR is its own inverse, so a key applied twice removes itself.
            hist_bitboard(i_bouc - C1 + depth) = (Board Xor HashPos2(Table.trc(c_a) + C10 * Pi_to) Xor HashPos2(Table.trc(c_d) + C10 * Pi_fr) Xor HashPos2(Table.trc(c_a) + C10 * Pi_fr) Xor HashPos2(65) Xor HashPos2(66))
        End If
        ' A pawn landing on either end rank gets two extra keys for c_a, indexed with Roi * Coul
        ' and Dam * Coul.
        If Math.Abs(Pi_fr) = Pio AndAlso (c_a <= Cmin + C7 OrElse c_a >= Cmax - C7) Then hist_bitboard(i_bouc - C1 + depth) = hist_bitboard(i_bouc - C1 + depth) Xor HashPos2(Table.trc(c_a) + Roi * Coul) Xor HashPos2(Table.trc(c_a) + Dam * Coul)
    End Sub
End Module
