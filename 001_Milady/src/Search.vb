''' <summary>
''' Searches a chess position held in fils, a mailbox of squares with 10 to a rank, where each piece
''' is its signed value (pawn 100 up to king 10000), the sign gives its colour, and Comp gives the
''' computer's sign. Alpha_Beta walks plies by depth = depth_max - Adepth: it plays each generated
''' move with MakeMove, recurses with the window negated, and undoes the move with UnMakeMove.
''' Between sibling moves, fils, both king squares and the per-ply arrays indexed by depth must
''' therefore be back as they were. A move that leaves the mover's king attacked is caught one ply
''' later by Echecs and scored as a loss. At the horizon, Quiescence takes over with its own lighter
''' make/unmake pair, while Test_Tactic reads the TacTic bits each ply sets for captures and check
''' evasions to steer extensions and reductions.
''' </summary>
Module Search

    ''' <summary>
    ''' Colour sign of the computer's pieces: Piece_d * Comp = Roi marks the computer's king, and
    ''' Echecs branches on Comp = 1 versus any other value.
    ''' </summary>
    Public Comp As Short
    Public Comp_Tour As Short
    ''' <summary>
    ''' Counts Alpha_Beta nodes that pass the illegal-move test.
    ''' </summary>
    Public ComptA As Integer
    Public IsInBook As Boolean
    Public Num_coup As Byte
    Public i_bouc As Short
    Public min_bouc As Byte
    Public depth_max As Byte
    ''' <summary>
    ''' Quiescence returns its static score once depth exceeds max_d.
    ''' </summary>
    Public max_d As Byte
    ''' <summary>
    ''' Alpha_Beta reduces quiet moves whose list index exceeds B_F_G \ 2.
    ''' </summary>
    Public B_F_G As Integer
    ''' <summary>
    ''' Any ply reaching depth_term - 3 goes straight to Quiescence.
    ''' </summary>
    Public depth_term As Byte
    Public deja_Groq As Byte
    Public deja_G_roque_adver As Byte
    Public deja_Proq As Byte
    Public deja_P_roque_adver As Byte
    Public TimePerMove As Integer
    ''' <summary>
    ''' Both king squares are updated by every make and unmake routine in this module, so Echecs can
    ''' start its scans from them without searching the board.
    ''' </summary>
    Public Position_Roi_Adver As Short
    Public Position_Roi_Ordi As Short
    Public Bitboard_ini As Long

    ''' <summary>
    ''' Piece values double as piece codes in fils; positive pieces promote on squares 92 to 99 and
    ''' negative ones on 22 to 29.
    ''' </summary>
    Public Const Fou As Short = 320
    Public Const Cav As Short = 310
    Public Const Pio As Short = 100
    Public Const Tou As Short = 500
    Public Const Dam As Short = 1000
    Public Const Roi As Short = 10000
    Public Const Score_Positionnel_Max As Short = 100
    Public Const R As Byte = 2
    ''' <summary>
    ''' Mate and illegal-move scores are Infini minus the ply, so a nearer mate lies further from
    ''' zero.
    ''' </summary>
    Public Const Infini As Short = 20000
    ''' <summary>
    ''' These equal the outer bounds 22 and 99 that TestPromotion_fils writes out.
    ''' </summary>
    Public Const Cmin As Byte = 22
    Public Const Cmax As Byte = 99
    Public Const C10 As Byte = 10
    Public Const C20 As Byte = 20
    Public Const C9 As Byte = 9
    Public Const C11 As Byte = 11
    Public Const C1 As Byte = 1
    Public Const C50 As Byte = 50
    Public Const C21 As Byte = 21
    Public Const C19 As Byte = 19
    Public Const C8 As Byte = 8
    Public Const C12 As Byte = 12
    Public Const C2 As Byte = 2

    Public position(128) As Short
    ''' <summary>
    ''' Board used during search, indexed by square: 0 is empty, otherwise a signed piece value;
    ''' Echecs reads cp beside it to decide where rays may pass.
    ''' </summary>
    Public fils(128) As Short
    Public developpement(128) As Short
    Public cc(128) As Byte
    Public cp(128) As Byte
    Public ccc(128) As Short
    Public cca(128) As Short
    ''' <summary>
    ''' Per-ply side indicator: Echecs treats 1 as the computer's side and any other value as the
    ''' opponent's, and cp_roi * Comp turns it into the colour sign of the side to move.
    ''' </summary>
    Public CQJ(20) As Short
    ''' <summary>
    ''' Per ply, the square a pawn skipped with a double step made at that ply, or 0; the reply at
    ''' depth + 1 reads it as P_e_P(depth - 1).
    ''' </summary>
    Public P_e_P(16) As Byte
    ''' <summary>
    ''' Triangular principal-variation table: row d holds the best line found from ply d, rebuilt
    ''' from row d + 1 each time Alpha_Beta raises alpha at ply d.
    ''' </summary>
    Public tab_best_variante1_from(16, 16) As Byte
    Public tab_best_variante1_to(16, 16) As Byte
    Public tab_actuelle_variante_from(16) As Byte
    Public tab_actuelle_variante_to(16) As Byte
    Public tab_best_move_from(16) As Byte
    Public old_best_move_from(16) As Byte
    Public tab_best_move_to(16) As Byte
    Public old_best_move_to(16) As Byte
    ''' <summary>
    ''' Direction offsets: Echecs uses 3 to 6 with bishops, 7 to 10 with rooks, 3 to 10 as king
    ''' steps, 13 to 20 as knight jumps, and 3 and 4 as pawn-capture diagonals.
    ''' </summary>
    Public Dep(20) As Short
    Public history(300) As String
    ''' <summary>
    ''' Position keys by ply: search ply depth writes slot i_bouc - 1 + depth, and repetition checks
    ''' compare slots an even number of plies apart, which hold positions with the same side to
    ''' move.
    ''' </summary>
    Public hist_bitboard(300) As Long
    ''' <summary>
    ''' For each ply, the index in the move list of the long and short castling moves, compared with
    ''' the loop counter k in Alpha_Beta.
    ''' </summary>
    Public Groq(16) As Byte
    Public Proq(16) As Byte
    Public mi_depth(16) As Byte
    ''' <summary>
    ''' Keys for trc square indexes, for piece values and for entries 65 and 66, combined by Xor
    ''' into the position keys in hist_bitboard.
    ''' </summary>
    Public HashPos2 As New IntLongHashtable()
    Public Mybook2 As New LongIntHashtable()

    ''' <summary>
    ''' Plays a move on fils for ply depth: Coul is the mover's colour sign, Ep = 1 marks an en
    ''' passant capture, and Ro picks castling (1 short, 2 long).
    ''' </summary>
    Public Sub MakeMove(ByVal c_d As Byte, ByVal c_a As Byte, ByVal Piece_d As Short, ByVal Ep As Byte, ByVal Ro As Byte, ByVal Coul As Short, ByVal depth As Byte)

        fils(c_a) = Piece_d
        fils(c_d) = 0
        ' Cleared first, so only a double pawn step made now leaves an en passant square for the
        ' reply.
        P_e_P(depth) = 0

        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_a
            ' Castling also moves the rook: with Ro = 1, a king landing on 28 takes the rook from
            ' 29 to 27; with Ro = 2, a king landing on 24 takes it from 22 to 25.
            If Ro = 1 Then
                fils(c_a - 1) = fils(c_a + 1)
                fils(c_a + 1) = 0
            ElseIf Ro = 2 Then
                fils(c_a + 1) = fils(c_a - 2)
                fils(c_a - 2) = 0
            End If
            ' King moves return here, so none of the pawn handling below runs for them.
            Exit Sub
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_a
            If Ro = 1 Then
                fils(c_a - 1) = fils(c_a + 1)
                fils(c_a + 1) = 0
            ElseIf Ro = 2 Then
                fils(c_a + 1) = fils(c_a - 2)
                fils(c_a - 2) = 0
            End If
            Exit Sub
        End If

        If Piece_d = Coul * Pio Then
            If Ep = 1 Then      'la prise en passant
                ' The captured pawn stands one rank past the skipped square from the mover's side:
                ' if the opponent went 32 to 52, leaving 42, a capture with Coul = -1 clears 42 +
                ' 10 = 52.
                fils(P_e_P(depth - 1) - 10 * Coul) = 0
            ElseIf c_a = 20 * Coul + c_d Then
                P_e_P(depth) = c_d + 10 * Coul   'pour savoir si le pion avance de 2 cases
            ElseIf TestPromotion_fils(c_a) Then
                fils(c_a) = Coul * Dam
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lighter make used by Quiescence, taking c_a before c_d. It updates king squares and promotes
    ''' to a queen, but it has no case for castling or en passant and leaves P_e_P untouched.
    ''' </summary>
    Private Sub MakeMoveQS2(ByVal c_a As Byte, ByVal c_d As Byte, ByVal Piece_d As Short, ByVal Coul As Short)

        fils(c_a) = Piece_d
        fils(c_d) = 0


        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_a
            Exit Sub
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_a
            Exit Sub
        End If

        If Piece_d = Coul * Pio Then
            If TestPromotion_fils(c_a) Then
                fils(c_a) = Coul * Dam
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverses MakeMove when given the same arguments plus Piece_a, the piece that stood on c_a;
    ''' writing the pawn value Piece_d back to c_d also undoes a promotion.
    ''' </summary>
    Public Sub UnMakeMove(ByVal c_d As Byte, ByVal c_a As Byte, ByVal Piece_d As Short, ByVal Piece_a As Short, ByVal Ep As Byte, ByVal Ro As Byte, ByVal Coul As Short, ByVal depth As Byte)

        fils(c_a) = Piece_a
        fils(c_d) = Piece_d

        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_d
            If Ro = 1 Then
                ' The rook goes back from beside the king's start square to its corner: for a king
                ' back on 26, Ro = 1 moves 27 to 29 and Ro = 2 moves 25 to 22.
                fils(c_d + 3) = fils(c_d + 1)
                fils(c_d + 1) = 0
                Exit Sub
            ElseIf Ro = 2 Then
                fils(c_d - 4) = fils(c_d - 1)
                fils(c_d - 1) = 0
                Exit Sub
            End If
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_d
            If Ro = 1 Then
                fils(c_d + 3) = fils(c_d + 1)
                fils(c_d + 1) = 0
                Exit Sub
            ElseIf Ro = 2 Then
                fils(c_d - 4) = fils(c_d - 1)
                fils(c_d - 1) = 0
                Exit Sub
            End If
        End If

        ' Restores the opponent pawn taken en passant on the square MakeMove cleared; this relies
        ' on P_e_P(depth - 1) being unchanged since the make.
        If Ep = 1 Then
            fils(P_e_P(depth - 1) - 10 * Coul) = -Coul * Pio
        End If
    End Sub

    ''' <summary>
    ''' Reverses MakeMoveQS2 when given the same square order; putting Piece_d back on c_d undoes a
    ''' queen promotion.
    ''' </summary>
    Private Sub UnMakeMoveQS2(ByVal c_a As Byte, ByVal c_d As Byte, ByVal Piece_d As Short, ByVal Piece_a As Short)

        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_d
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_d
        End If

        fils(c_a) = Piece_a
        fils(c_d) = Piece_d
    End Sub

    ''' <summary>
    ''' True when a pawn stands on its last rank: a negative pawn on 22 to 29 or a positive pawn on
    ''' 92 to 99.
    ''' </summary>
    Private Function TestPromotion_fils(ByVal ii As Short) As Boolean
        If ii >= 22 AndAlso ii <= 29 AndAlso fils(ii) = -Pio Then Return True
        If ii >= 92 AndAlso ii <= 99 AndAlso fils(ii) = Pio Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns the square of a piece attacking the king of the side given by CQJ(mdepth), or 0 if
    ''' none is found. The four branches differ only in king square, attacker sign and pawn
    ''' direction, and each returns the first attacker it meets.
    ''' </summary>
    Public Function Echecs(ByVal mdepth As Byte) As Integer
        Dim ii As Short                             ' case examinee
        Dim a As Byte                               ' indice de direction
        Dim c As Short

        c = CQJ(mdepth)

        If c = 1 Then
            If Comp = 1 Then
                a = 3
                While a <= 6

                    ii = Position_Roi_Ordi + Dep(a)             'droite, gauche, bas, haut, HD, HG, BG, BD
                    ' A ray advances only while fils + cp equals 1; given the size of piece
                    ' values, that means an empty square whose cp entry is 1, and the first other
                    ' square is the one tested.
                    While fils(ii) + cp(ii) = 1
                        ii = ii + Dep(a)
                    End While
                    ' Pairing with bishop makes Dep(3) to Dep(6) the diagonal rays, while Dep(7)
                    ' to Dep(10) below pair with rook.
                    If fils(ii) = -Dam OrElse fils(ii) = -Fou Then
                        Return ii
                    End If

                    ii = Position_Roi_Ordi + Dep(a + 4)        'droite, gauche, bas, haut, HD, HG, BG, BD
                    While fils(ii) + cp(ii) = 1
                        ii = ii + Dep(a + 4)
                    End While
                    If fils(ii) = -Dam OrElse fils(ii) = -Tou Then
                        Return ii
                    End If

                    a = a + 1
                End While

                a = 3
                While a <= 10
                    ' Dep(13) to Dep(20) are knight jumps, and Dep(3) to Dep(10) taken as single
                    ' steps find an adjacent king.
                    If fils(Position_Roi_Ordi + Dep(a + 10)) = -Cav Then Return Position_Roi_Ordi + Dep(a + 10)
                    If fils(Position_Roi_Ordi + Dep(a)) = -Roi Then Return Position_Roi_Ordi + Dep(a)
                    a = a + 1
                End While

                ' Negative pawns advance toward the low squares, so one attacks this king from the
                ' king square + Dep(3) or + Dep(4).
                If fils(Position_Roi_Ordi + Dep(3)) = -Pio Then Return Position_Roi_Ordi + Dep(3)
                If fils(Position_Roi_Ordi + Dep(4)) = -Pio Then Return Position_Roi_Ordi + Dep(4)

            Else
                a = 3
                While a <= 6

                    ii = Position_Roi_Ordi + Dep(a)             'droite, gauche, bas, haut, HD, HG, BG, BD
                    While fils(ii) + cp(ii) = 1
                        ii = ii + Dep(a)
                    End While
                    If fils(ii) = Dam OrElse fils(ii) = Fou Then
                        Return ii
                    End If

                    ii = Position_Roi_Ordi + Dep(a + 4)        'droite, gauche, bas, haut, HD, HG, BG, BD
                    While fils(ii) + cp(ii) = 1
                        ii = ii + Dep(a + 4)
                    End While
                    If fils(ii) = Dam OrElse fils(ii) = Tou Then
                        Return ii
                    End If

                    a = a + 1
                End While

                a = 3
                While a <= 10
                    If fils(Position_Roi_Ordi + Dep(a + 10)) = Cav Then Return Position_Roi_Ordi + Dep(a + 10)
                    If fils(Position_Roi_Ordi + Dep(a)) = Roi Then Return Position_Roi_Ordi + Dep(a)
                    a = a + 1
                End While

                ' Positive pawns advance toward the high squares, so the attacking pawn stands at
                ' the king square - Dep(3) or - Dep(4).
                If fils(Position_Roi_Ordi - Dep(3)) = Pio Then Return Position_Roi_Ordi - Dep(3)
                If fils(Position_Roi_Ordi - Dep(4)) = Pio Then Return Position_Roi_Ordi - Dep(4)
            End If
        Else

            If Comp = 1 Then
                a = 3
                While a <= 6

                    ii = Position_Roi_Adver + Dep(a)             'droite, gauche, bas, haut, HD, HG, BG, BD
                    While fils(ii) + cp(ii) = 1
                        ii = ii + Dep(a)
                    End While
                    If fils(ii) = Dam OrElse fils(ii) = Fou Then
                        Return ii
                    End If

                    ii = Position_Roi_Adver + Dep(a + 4)        'droite, gauche, bas, haut, HD, HG, BG, BD
                    While fils(ii) + cp(ii) = 1
                        ii = ii + Dep(a + 4)
                    End While
                    If fils(ii) = Dam OrElse fils(ii) = Tou Then
                        Return ii
                    End If

                    a = a + 1
                End While

                a = 3
                While a <= 10
                    If fils(Position_Roi_Adver + Dep(a + 10)) = Cav Then Return Position_Roi_Adver + Dep(a + 10)
                    If fils(Position_Roi_Adver + Dep(a)) = Roi Then Return Position_Roi_Adver + Dep(a)
                    a = a + 1
                End While

                If fils(Position_Roi_Adver - Dep(3)) = Pio Then Return Position_Roi_Adver - Dep(3)
                If fils(Position_Roi_Adver - Dep(4)) = Pio Then Return Position_Roi_Adver - Dep(4)
            Else
                a = 3
                While a <= 6

                    ii = Position_Roi_Adver + Dep(a)             'droite, gauche, bas, haut, HD, HG, BG, BD
                    While fils(ii) + cp(ii) = 1
                        ii = ii + Dep(a)
                    End While
                    If fils(ii) = -Dam OrElse fils(ii) = -Fou Then
                        Return ii
                    End If

                    ii = Position_Roi_Adver + Dep(a + 4)        'droite, gauche, bas, haut, HD, HG, BG, BD
                    While fils(ii) + cp(ii) = 1
                        ii = ii + Dep(a + 4)
                    End While
                    If fils(ii) = -Dam OrElse fils(ii) = -Tou Then
                        Return ii
                    End If

                    a = a + 1
                End While

                a = 3
                While a <= 10
                    If fils(Position_Roi_Adver + Dep(a + 10)) = -Cav Then Return Position_Roi_Adver + Dep(a + 10)
                    If fils(Position_Roi_Adver + Dep(a)) = -Roi Then Return Position_Roi_Adver + Dep(a)
                    a = a + 1
                End While

                If fils(Position_Roi_Adver + Dep(3)) = -Pio Then Return Position_Roi_Adver + Dep(3)
                If fils(Position_Roi_Adver + Dep(4)) = -Pio Then Return Position_Roi_Adver + Dep(4)
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Negamax alpha-beta with principal-variation search, scoring for the side to move at ply
    ''' depth_max - Adepth. TacTic holds one bit per earlier ply, set when that ply's move was a
    ''' capture or was played out of check.
    ''' </summary>
    Public Function Alpha_Beta(ByVal Adepth As Short, ByVal Alpha As Integer, ByVal Beta As Integer, ByVal TacTic As Integer) As Short

        Dim cp_roi As Short
        Dim c_a, c_d As Byte
        Dim k, u As Byte
        Dim score As Short

        Dim legaux As Integer
        Dim alphabeta As Short
        Dim piece_d_coup As Short
        Dim piece_a_coup As Short

        Dim nbr_coups As Byte
        Dim liste_coups() As Integer
        Dim liste_from() As Byte
        Dim liste_to() As Byte
        Dim Is_Pawn_P_e_P As Byte
        Dim P_R As Byte                             'pour savoir si c'est le premier coup depuis la racine
        Dim depth As Byte
        Dim best_is_already_found As Boolean
        Dim Is_it_a_capture As Integer
        Dim Correction As Short

        ' depth counts plies from the root, 1 for the root moves, and indexes every per-ply array.
        depth = depth_max - Adepth

        legaux = Echecs(depth - 1)                  'permet de savoir s'il le coup précédent met en échecs
        ' The side that just moved left its own king attacked, so this node returns Infini - depth
        ' and the parent sees -(Infini - depth), below any real score; at depth 3 that is 19997.
        If legaux <> 0 Then Return Infini - depth
        ComptA += 1

        ' legal is nonzero when the side to move is in check; this keeps the node out of
        ' quiescence and marks every move here as tactical.
        Dim legal As Integer = Echecs(depth)
        Dim value As Integer = Test_Tactic(TacTic, depth)

        ' At the horizon a node enters quiescence only when not in check and with fewer than 3
        ' tactical plies in a row leading to it, while depth_term - 3 forces quiescence in any
        ' case.
        If ((Adepth <= 0) AndAlso legal = 0 AndAlso value < 3) OrElse depth = depth_term - 3 Then 'on vérifie si c'est terminal
            Return Quiescence(Adepth, Alpha, Beta)
        End If

        cp_roi = CQJ(depth)                                ' on prend la valeur de CQJ

        ReDim liste_coups(128)
        ReDim liste_from(128)
        ReDim liste_to(128)

        alphabeta = -Infini

        best_is_already_found = False

        ' Correction is the colour sign of the side to move, matching the sign of its pieces in
        ' fils.
        Correction = cp_roi * Comp

        ' In searches deeper than 2 plies, the root reuses the list stored by the previous root
        ' pass instead of generating moves.
        If depth_max > 2 AndAlso depth = 1 Then
            Restore_Liste_Tactique(nbr_coups, liste_from, liste_to, liste_coups)
        Else
            Evaluation.MAJ_cases_controlees()
            Gen2(depth, nbr_coups, liste_from, liste_to, liste_coups)
        End If

        For k = 1 To nbr_coups
            take_Next_Move(k, nbr_coups, depth, liste_from, liste_to, liste_coups)

            c_d = liste_from(k)
            c_a = liste_to(k)
            piece_a_coup = fils(c_a)
            piece_d_coup = fils(c_d)

            ' En passant applies only when the mover's pawn lands on the empty square the
            ' opponent's double step skipped.
            If P_e_P(depth - 1) = c_a AndAlso piece_d_coup = Correction * 100 AndAlso piece_a_coup = 0 Then
                Is_Pawn_P_e_P = 1    ' si on a un pion qui peut en passant
            Else
                Is_Pawn_P_e_P = 0
            End If

            ' P_R is reset for each move; Proq and Groq match castling by its position in the
            ' list.
            P_R = 0
            If Proq(depth) = k Then
                P_R = 1 ' si on a un roque petit
            End If
            If Groq(depth) = k Then
                P_R = 2 ' si on a un roque grand
            End If

            MakeMove(c_d, c_a, piece_d_coup, Is_Pawn_P_e_P, P_R, Correction, depth)

            ' A move made while in check counts as tactical like a capture, so its TacTic bit gets
            ' set.
            If piece_a_coup = 0 AndAlso legal = 0 Then
                Is_it_a_capture = 0
            Else
                Is_it_a_capture = 1
            End If

            Dim rep As Byte = 1 ' permet de savoir si on est en 3 fois la même position
            '-------------------------------

            If depth < 5 Then ' on ne teste les 3 répétitions qu'à partir d'une certaine profeur (Kia))
                ' Repetition keys are kept for the first four plies only; quiet moves update the
                ' key and then scan earlier positions with the same side to move.
                If piece_a_coup = 0 Then
                    ' Here + binds tighter than Xor, so each square key and piece key are added
                    ' before being Xored in; entries 65 and 66 are Xored on every move.
                    hist_bitboard(i_bouc - 1 + depth) = (hist_bitboard(i_bouc - 2 + depth) Xor (HashPos2(trc(c_d)) + HashPos2(piece_d_coup))) Xor (HashPos2(trc(c_a)) + HashPos2(piece_d_coup)) Xor HashPos2(65) Xor HashPos2(66)   ' pour faire en premier le test des X HashPos2(index[piece] + c_d)

                    ' Reaches back 2 * (min_bouc + mi_depth(depth)) plies; each equal earlier key
                    ' adds one to rep, which starts at 1 for the current position.
                    For u = 1 To min_bouc + mi_depth(depth)
                        If hist_bitboard(i_bouc - 1 + depth) = hist_bitboard(i_bouc - 1 + depth - 2 * u) Then ' cette ligne ne prend pas en compte en level 0
                            rep += 1
                        End If
                    Next u
                Else ' si c'est une capture
                    ' A capture removes the captured piece from c_a and moves the mover from c_d
                    ' to c_a in the key, with no repetition scan, so rep stays 1.
                    hist_bitboard(i_bouc - 1 + depth) = ((hist_bitboard(i_bouc - 2 + depth) Xor HashPos2(trc(c_a)) + HashPos2(piece_a_coup)) Xor (HashPos2(trc(c_d)) + HashPos2(piece_d_coup)) Xor (HashPos2(trc(c_a)) + HashPos2(piece_d_coup))) Xor HashPos2(65) Xor HashPos2(66)
                End If
            End If

            tab_actuelle_variante_from(depth) = c_d
            tab_actuelle_variante_to(depth) = c_a

            ' A third occurrence scores as a draw only once some move here already scored above
            ' -2000; alphabeta starts at -Infini, so the first move is always searched normally.
            If rep >= 3 AndAlso alphabeta > -2000 Then
                score = 0
            ElseIf best_is_already_found Then
                ' After a move has raised alpha, later moves get a null window first and a
                ' full-window re-search only when the score lands strictly between Alpha and Beta.
                score = -Alpha_Beta(Adepth - 1, -Alpha - 1, -Alpha, TacTic Xor (Is_it_a_capture * Mask(depth)))

                If score > Alpha AndAlso score < Beta Then
                    score = -Alpha_Beta(Adepth - 1, -Beta, -Alpha, TacTic Xor (Is_it_a_capture * Mask(depth)))
                End If

            ElseIf Adepth > 2 AndAlso Is_it_a_capture = 0 AndAlso value = 0 AndAlso k > B_F_G \ 2 AndAlso alphabeta > -Infini + depth + 1 AndAlso Echecs(depth - 1) = 0 Then
                ' Late quiet moves are searched two plies shallower when no tactical run is active
                ' and some earlier move beat the illegal-move score -Infini + depth + 1 (with
                ' B_F_G = 30, from move 16 on); a result above alphabeta triggers a full-depth
                ' re-search.
                score = -Alpha_Beta(Adepth - 1 - 2, -Beta, -Alpha, TacTic Xor (Is_it_a_capture * Mask(depth)))
                If score > alphabeta Then
                    score = -Alpha_Beta(Adepth - 1, -Beta, -Alpha, TacTic Xor (Is_it_a_capture * Mask(depth)))
                End If
            Else
                score = -Alpha_Beta(Adepth - 1, -Beta, -Alpha, TacTic Xor (Is_it_a_capture * Mask(depth)))
            End If

            ' Cette partie sert à remettre les pieces playés à leur place
            '------------------------------------------------------------
            UnMakeMove(c_d, c_a, piece_d_coup, piece_a_coup, Is_Pawn_P_e_P, P_R, Correction, depth)
            '------------------------------------------------------------


            '-------------------------------------------------------
            If depth = 1 Then
                ' A beta cutoff at the root leaves the loop before k reaches nbr_coups, which
                ' skips Classe_Liste_Coups and Copy_Liste_Coups.
                CopyScore(k, liste_from, liste_to, score)
                If k = nbr_coups Then
                    Classe_Liste_Coups()
                    Copy_Liste_Coups()
                End If
            End If
            '-------------------------------------------------------

            If score > alphabeta Then
                alphabeta = score
                ' HH_new gets every move that improves the best score; a cutoff move gets a second
                ' call, and a quiet cutoff a third with its score raised by 320.
                HH_new(c_d, c_a, depth, score)
            End If
            If alphabeta > Alpha Then
                If alphabeta >= Beta Then
                    HH_new(c_d, c_a, depth, score)
                    If piece_a_coup = 0 Then
                        HH_new(c_d, c_a, depth, score + 320)
                    End If
                    Exit For
                End If
                best_is_already_found = True

                Alpha = alphabeta
                ' This ply's move goes on the diagonal, and the child's line from row depth + 1 is
                ' copied after it.
                tab_best_variante1_from(depth, depth) = c_d
                tab_best_variante1_to(depth, depth) = c_a
                For u = depth + 1 To depth_max - 1
                    tab_best_variante1_from(depth, u) = tab_best_variante1_from(depth + 1, u)
                    tab_best_variante1_to(depth, u) = tab_best_variante1_to(depth + 1, u)
                Next u
            End If
        Next k

        score = alphabeta
        ' If every move was illegal, each child returned Infini - (depth + 1), so alphabeta is
        ' exactly its negation: out of check that is stalemate and scores 0, and in check it stays
        ' a mate score (-19997 at depth 2).
        If score = -(Infini - (depth + 1)) AndAlso legal = 0 Then Return 0
        Return score
    End Function

    ''' <summary>
    ''' Horizon search: the Eval_simp score stands for making no move, and only moves from Gen2_Q
    ''' are tried, played with the QS make/unmake pair. The value returned never falls below the
    ''' Alpha passed in.
    ''' </summary>
    Private Function Quiescence(ByVal Adepth As Short, ByVal Alpha As Integer, ByVal Beta As Integer) As Short
        Dim cp_roi As Short
        Dim legaux As Integer
        Dim alphabeta As Short
        Dim nbr_coups As Byte
        Dim liste_coups() As Short
        Dim liste_from() As Byte
        Dim liste_to() As Byte
        Dim Pc_c_d_coup As Short
        Dim Pc_c_a_coup As Short
        Dim c_a As Byte
        Dim c_d As Byte
        Dim i As Byte
        Dim best_is_already_found As Boolean
        Dim depth As Byte
        Dim coul As Short

        depth = depth_max - Adepth

        legaux = Echecs(depth - 1)                              'permet de savoir s'il le coup précédent met en échecs
        ' Same test as Alpha_Beta: the previous move left its own king attacked.
        If legaux <> 0 Then Return (Infini - depth)                   'tester si on est pas en échecs

        cp_roi = CQJ(depth)

        alphabeta = Eval_simp(cp_roi, Alpha, Beta)
        ' Stand-pat cutoff, or a stop once depth passes max_d whatever the score.
        If alphabeta >= Beta OrElse depth > max_d Then
            Return alphabeta
        End If
        If alphabeta > Alpha Then
            Alpha = alphabeta
        End If

        best_is_already_found = False

        ReDim liste_coups(32)
        ReDim liste_from(32)
        ReDim liste_to(32)

        coul = cp_roi * Comp
        Gen2_Q(cp_roi, nbr_coups, liste_from, liste_to, liste_coups, Alpha, alphabeta)

        For i = 1 To nbr_coups
            take_Next_MoveQS(i, nbr_coups, liste_from, liste_to, liste_coups)

            c_d = liste_from(i)
            c_a = liste_to(i)
            Pc_c_a_coup = fils(c_a)
            Pc_c_d_coup = fils(c_d)
            MakeMoveQS2(c_a, c_d, Pc_c_d_coup, coul)

            ' Same null-window scheme as Alpha_Beta once a move has raised Alpha.
            If best_is_already_found Then
                alphabeta = -Quiescence(Adepth - 1, -Alpha - 1, -Alpha)
                If alphabeta > Alpha AndAlso alphabeta < Beta Then
                    alphabeta = -Quiescence(Adepth - 1, -Beta, -Alpha)
                End If
            Else
                alphabeta = -Quiescence(Adepth - 1, -Beta, -Alpha)
            End If

            UnMakeMoveQS2(c_a, c_d, Pc_c_d_coup, Pc_c_a_coup)

            If alphabeta > Alpha Then
                ' A fail high returns the move's own score, which can exceed Beta.
                If alphabeta >= Beta Then Return alphabeta
                best_is_already_found = True
                Alpha = alphabeta
            End If
        Next i
        ' Alpha holds the best of the stand-pat score and the captures searched.
        Return Alpha
    End Function

    ''' <summary>
    ''' Typed wrapper over DictionaryBase from Integer keys to Long values: Add throws on a
    ''' duplicate key, the setter adds or overwrites, and the getter turns a missing key into 0
    ''' because the underlying Hashtable returns Nothing.
    ''' </summary>
    Public Class IntLongHashtable : Inherits DictionaryBase
        Public Sub Add(ByVal key As Integer, ByVal value As Long)
            Dictionary.Add(key, value)
        End Sub

        Public Default Property Item(ByVal key As Integer) As Long
            Get
                Return CType(Dictionary(key), Long)
            End Get
            Set(ByVal Value As Long)
                Dictionary(key) = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The same wrapper with Long keys and Integer values, plus Contains, so callers can tell a
    ''' stored 0 from a missing key.
    ''' </summary>
    Public Class LongIntHashtable : Inherits DictionaryBase

        Public Sub Add(ByVal key As Long, ByVal value As Integer)
            Dictionary.Add(key, value)
        End Sub

        Public Default Property Item(ByVal key As Long) As Integer
            Get
                Return CType(Dictionary(key), Integer)
            End Get
            Set(ByVal Value As Integer)
                Dictionary(key) = Value
            End Set
        End Property

        Public Function Contains(ByVal key As Long) As Boolean
            Return Dictionary.Contains(key)
        End Function

    End Class

    ''' <summary>
    ''' Counts set bits of Tactic picked by Mask(depth - i), from the last ply back, stopping at
    ''' the first clear one.
    ''' Alpha_Beta delays quiescence when the count is 3 or more and allows reductions only at 0.
    ''' </summary>
    Public Function Test_Tactic(ByVal Tactic As Integer, ByVal depth As Byte) As Integer
        Dim Bit As Integer
        Dim i As Integer
        Dim n1 As Integer

        n1 = 0
        ' At depth 1 the loop never runs and the count is 0.
        For i = 1 To depth - 1
            ' The shift by depth - i - 1 leaves 0 or 1 only when Mask(depth - i) is the single bit
            ' 2 ^ (depth - i - 1); at depth 4, with the bits for plies 3 and 2 set and ply 1
            ' clear, the result is 2.
            Bit = (Tactic And Mask(depth - i)) >> (depth - i - 1)
            If Bit = 1 Then n1 += 1 Else Exit For
        Next i
        Return n1
    End Function

End Module
