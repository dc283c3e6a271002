''' <summary>
''' Holds the shared board state of a chess search and the routines that change and search it. fils
''' is the working board. MakeMove and UnMakeMove, and the lighter QS2 pair used by Quiescence,
''' apply and undo one move on it while keeping the two king squares and the per-depth en-passant
''' square P_e_P current, so each make must be undone by its matching unmake in reverse order.
''' Alpha_Beta runs a principal variation search and hands its leaves to Quiescence. Both first call
''' Echecs to reject a move that left the mover's king attacked, and both refresh the attack counts
''' with MAJ_cases_controlees before generating moves. Every per-ply table is indexed by the
''' relative depth mdepth = depth_max - Adepth.
''' </summary>
Module Module2

    ''' <summary>
    ''' Typed wrapper over DictionaryBase with Int32 keys and Long values. Forcing the key type
    ''' matters because the underlying Hashtable compares boxed keys, and a boxed Int32 5 never
    ''' equals a boxed Long 5, so a lookup with the wrong numeric type would miss.
    ''' </summary>
    Public Class IntLongHashtable
        Inherits System.Collections.DictionaryBase
        Default Public Property Item(ByVal key As Int32) As Long
            Get
                ' A missing key makes the inner Hashtable return Nothing, and CType(Nothing, Long)
                ' yields 0, so unknown keys read as 0 rather than throwing.
                Return CType(Dictionary(key), Long)
            End Get
            Set(ByVal Value As Long)
                ' Assigning through the indexer adds the key if it is absent and overwrites it if
                ' present, unlike Add.
                Dictionary(key) = Value
            End Set
        End Property
        Public Sub Add(ByVal key As Int32, ByVal value As Long)
            ' Hashtable.Add throws ArgumentException when the key already exists, so callers must
            ' use the indexer to replace a value.
            Dictionary.Add(key, value)
        End Sub
        Public Function Contains(ByVal key As Int32) As Boolean
            Return Dictionary.Contains(key)
        End Function
    End Class
    ''' <summary>
    ''' Mirror of IntLongHashtable with Long keys and Int32 values; a missing key likewise reads as
    ''' 0 through CType(Nothing, Int32).
    ''' </summary>
    Public Class LongIntHashtable
        Inherits System.Collections.DictionaryBase
        Default Public Property Item(ByVal key As Long) As Int32
            Get
                Return CType(Dictionary(key), Int32)
            End Get
            Set(ByVal Value As Int32)
                Dictionary(key) = Value
            End Set
        End Property
        Public Sub Add(ByVal key As Long, ByVal value As Int32)
            Dictionary.Add(key, value)
        End Sub
        Public Function Contains(ByVal key As Long) As Boolean
            Return Dictionary.Contains(key)
        End Function
    End Class
    ' Les valeurs ci-dessous pour éviter les erreurs en cas de modifications des
    ' pièces sur l'échiquier. Ainsi plus besoin de se tromper sur les valeurs numériques. 
    Public Const Pio As Int32 = 100
    Public Const Cav As Int32 = 310
    Public Const Fou As Int32 = 320
    Public Const Tou As Int32 = 500
    Public Const Dam As Int32 = 1000
    Public Const Roi As Int32 = 10000
    ' -------------------------------------------------------------------
    ' Paramètres ajustables du pgm
    ' -------------------------------------------------------------------
    Public position(128) As Int32
    ''' <summary>
    ''' Working board searched and mutated by every make/unmake routine. Squares are read from Cmin
    ''' to Cmax with a step of C10 per rank, for example 22 to 29 and 92 to 99 for the edge ranks. A
    ''' piece code times Comp is positive for the computer's pieces (Roi marks Position_Roi_Ordi)
    ''' and negative for the opponent's.
    ''' </summary>
    Public fils(128) As Int32
    Public developpement(128) As Int32
    Public cc(128) As Int32
    ''' <summary>
    ''' Square mask: sliding walks continue only while cp is 1 and the square is empty, and attack
    ''' counts add cp(target), so a square whose cp is 0 gains nothing.
    ''' </summary>
    Public cp(128) As Int32
    ''' <summary>
    ''' Attack counts per square rebuilt by MAJ_cases_controlees: ccc for pieces whose code times
    ''' Comp is positive, and cca (next line) for the negative ones.
    ''' </summary>
    Public ccc(128) As Int32
    Public cca(128) As Int32
    ''' <summary>
    ''' Direction offsets. Indices 3 to 6 are walked for bishops, 7 to 10 for rooks, 3 to 10 for
    ''' queens and kings, 13 to 20 for knights, and 3 to 4 (times Comp) for pawn captures.
    ''' </summary>
    Public Dep(20) As Int32

    Public Const Futility_margin As Int32 = 500
    Public Const Razoring_margin As Int32 = 1000
    Public Const Score_Positionnel_Max As Int32 = 100
    ''' <summary>
    ''' Side to move at each relative depth. Echecs treats 1 as the computer's side, and the search
    ''' multiplies it by Comp to get the piece sign Coul.
    ''' </summary>
    Public CQJ(20) As Int32
    Public Const R As Int32 = 2
    ''' <summary>
    ''' En-passant target per relative depth. MakeMove writes slot depth, and the next ply reads
    ''' slot depth - 1 to recognise an en-passant capture.
    ''' </summary>
    Public P_e_P(16) As Int32

    Public Const depth_term As Int32 = 20
    ''' <summary>
    ''' Bounds of the playable squares; every scan in this module runs from Cmin to Cmax.
    ''' </summary>
    Public Const Cmin As Int32 = 22
    Public Const Cmax As Int32 = 99
    Public Const C10 As Int32 = 10
    Public Const C20 As Int32 = 20
    Public Const C9 As Int32 = 9
    Public Const C11 As Int32 = 11
    Public Const C1 As Int32 = 1
    Public Const C21 As Int32 = 21
    Public Const C19 As Int32 = 19
    Public Const C8 As Int32 = 8
    Public Const C12 As Int32 = 12
    Public Const C2 As Int32 = 2

    ''' <summary>
    ''' Triangular principal-variation table: row d holds the best line found from depth d onward,
    ''' and each improvement at depth d copies row d + 1 into it.
    ''' </summary>
    Public tab_best_variante1_from(16, 16) As Int32
    Public tab_best_variante1_to(16, 16) As Int32
    Public tab_actuelle_variante_from(16) As Int32
    Public tab_actuelle_variante_to(16) As Int32
    Public tab_best_move_from(16) As Int32
    Public old_best_move_from(16) As Int32
    Public tab_best_move_to(16) As Int32
    Public old_best_move_to(16) As Int32
    Public Num_coup As Int32
    Public i_bouc As Int32
    Public history(300) As String
    ''' <summary>
    ''' Hash of each position, indexed from i_bouc - 1 + mdepth during search; the repetition test
    ''' compares entries two plies apart.
    ''' </summary>
    Public hist_bitboard(300) As Int64
    ''' <summary>
    ''' Random keys looked up by board square (through Table.trc), by signed piece code and by the
    ''' fixed keys 65 and 66 when hist_bitboard is updated.
    ''' </summary>
    Public HashPos2 As New IntLongHashtable
    Public Mybook2 As New LongIntHashtable
    Public string_case(128) As String
    ''' <summary>
    ''' Castling flags per relative depth and per move index; Alpha_Beta reads Proq + 2 * Groq as
    ''' the Ro argument of MakeMove.
    ''' </summary>
    Public Groq(16, 80) As Int32
    Public Proq(16, 80) As Int32
    Public mi_depth(16) As Int32
    Public Comp As Int32
    Public Comp_Tour As Int32
    Public Couleur, B_F_G As Int32
    Public depth_max As Int32
    Public IsInBook As Boolean
    Public Const Infini As Int32 = 20000
    ' profondeur de récursion max atteinte
    Public max_d As Int32
    Public ComptA As Int32  ' pour compter le nb de noeuds parcourus
    ''' <summary>
    ''' Once set to 1, these flags make TestGRoque and TestPRoque refuse castling on that side for
    ''' the rest of the game; MajdejaGRoque and MajdejaPRoque set them.
    ''' </summary>
    Public deja_Groq, deja_G_roque_adver, G_roque_adver, deja_Proq, deja_P_roque_adver, P_roque_adver As Int32
    Public TimePerMove As Int32
    ''' <summary>
    ''' King squares kept in step with fils by the make/unmake routines so that Echecs can start its
    ''' scans without searching the board.
    ''' </summary>
    Public Position_Roi_Adver As Int32
    Public Position_Roi_Ordi As Int32
    Public Bitboard_ini As Int64

    ''' <summary>
    ''' Applies a search move to fils. Ro 1 or 2 also moves the castling rook, Ep 1 also removes the
    ''' pawn taken en passant, and the en-passant square for the next ply is stored in P_e_P(depth).
    ''' </summary>
    Public Sub MakeMove _
        (ByVal c_d As Int32, ByVal c_a As Int32, ByVal Piece_d As Int32, ByVal Ep As Int32, _
        ByVal Ro As Int32, ByVal Coul As Int32, ByVal depth As Int32)

        ' Comp turns the moving piece's code into a side test: +Roi is the computer's king and
        ' -Roi the opponent's, each updating its own tracked square.
        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_a
            If Ro = 1 Then 'petit roque
                ' Kingside: the king has landed on c_a, so the rook at c_a + 1 jumps to c_a - 1;
                ' with the king going 61 to 63, the rook goes 64 to 62.
                fils(c_a - 1) = fils(c_a + 1)
                fils(c_a + 1) = 0
            ElseIf Ro = 2 Then 'grand roque
                ' Queenside: the rook at c_a - 2 jumps to c_a + 1; with the king going 61 to 59,
                ' the rook goes 57 to 60.
                fils(c_a + 1) = fils(c_a - 2)
                fils(c_a - 2) = 0
            End If
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_a
            If Ro = 1 Then 'petit roque
                fils(c_a - 1) = fils(c_a + 1)
                fils(c_a + 1) = 0
            ElseIf Ro = 2 Then 'grand roque
                fils(c_a + 1) = fils(c_a - 2)
                fils(c_a - 2) = 0
            End If
        End If

        ' The captured pawn stands one rank behind the target square from the capturer's view. If
        ' the opponent (Coul -1) pushed 82 to 62, P_e_P is 72, and a Coul 1 capture onto 72 clears
        ' fils(72 - 10) = 62.
        If Ep = 1 Then fils(P_e_P(depth - 1) - C10 * Coul) = 0

        fils(c_a) = Piece_d
        fils(c_d) = 0

        ' TestPromotion scans both edge ranks for a pawn, so any pawn standing there turns the
        ' piece just placed on c_a into a queen of colour Coul; UnMakeMove restores Piece_d, which
        ' brings back the pawn.
        If TestPromotion(fils) = True Then fils(c_a) = Coul * Dam

        ' A pawn advancing two ranks (c_a - c_d = 20 * Coul) records the square it passed, for
        ' example 32 to 52 gives 42; every other move clears the slot so a stale target cannot
        ' leak to the next ply.
        If c_a - c_d = C20 * Coul AndAlso Piece_d = Pio * Coul Then
            P_e_P(depth) = c_d + C10 * Coul
        Else
            P_e_P(depth) = 0
        End If
    End Sub
    ''' <summary>
    ''' Quiescence variant of MakeMove: no castling, no en passant and no P_e_P update, but it still
    ''' tracks king squares and promotes. Its first argument is the arrival square.
    ''' </summary>
    Public Sub MakeMoveQS2 _
    (ByVal c_a As Int32, ByVal c_d As Int32, ByVal Piece_d As Int32, ByVal Coul As Int32)

        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_a
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_a
        End If

        fils(c_a) = Piece_d
        fils(c_d) = 0

        If TestPromotion(fils) = True Then fils(c_a) = Coul * Dam
    End Sub
    ''' <summary>
    ''' Restores fils exactly as before MakeMove with the same arguments. Piece_a is the former
    ''' content of c_a (0 for a quiet move), and the king square is reset to c_d.
    ''' </summary>
    Public Sub UnMakeMove _
    (ByVal c_d As Int32, ByVal c_a As Int32, ByVal Piece_d As Int32, ByVal Piece_a As Int32, _
    ByVal Ep As Int32, ByVal Ro As Int32, ByVal Coul As Int32, ByVal depth As Int32)

        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_d
            If Ro = 1 Then 'petit roque
                ' The king started on c_d and went to c_d + 2, so the rook is moved from c_d + 1
                ' back to c_d + 3; for 61 that means 62 back to 64.
                fils(c_d + 3) = fils(c_d + 1)
                fils(c_d + 1) = 0
            ElseIf Ro = 2 Then 'grand roque
                ' The queenside rook returns from c_d - 1 to c_d - 4; for 61 that means 60 back to
                ' 57.
                fils(c_d - 4) = fils(c_d - 1)
                fils(c_d - 1) = 0
            End If
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_d
            If Ro = 1 Then 'petit roque
                fils(c_d + 3) = fils(c_d + 1)
                fils(c_d + 1) = 0
            ElseIf Ro = 2 Then 'grand roque
                fils(c_d - 4) = fils(c_d - 1)
                fils(c_d - 1) = 0
            End If
        End If

        ' Puts back the opponent's pawn (sign -Coul) on the same square that MakeMove cleared,
        ' using the unchanged P_e_P(depth - 1).
        If Ep = 1 Then fils(P_e_P(depth - 1) - C10 * Coul) = -Coul * Pio

        ' Writing c_a before c_d matters only when the two are equal; otherwise it restores the
        ' captured piece (or 0) and the mover's original code, which reverses any promotion.
        fils(c_a) = Piece_a
        fils(c_d) = Piece_d
    End Sub
    ''' <summary>
    ''' Reverses MakeMoveQS2, taking the arrival square first, and moves the tracked king back to
    ''' c_d.
    ''' </summary>
    Public Sub UnMakeMoveQS2 _
    (ByVal c_a As Int32, ByVal c_d As Int32, ByVal Piece_d As Int32, ByVal Piece_a As Int32)

        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_d
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_d
        End If

        fils(c_a) = Piece_a
        fils(c_d) = Piece_d
    End Sub
    ''' <summary>
    ''' Rebuilds ccc and cca from scratch by walking every occupied square in Cmin to Cmax and
    ''' adding one count for each square its piece attacks or defends. Alpha_Beta and Quiescence
    ''' call it before generating moves so that the counts match the current fils.
    ''' </summary>
    Sub MAJ_cases_controlees()
        Dim i, Index, P_dep As Int32
        Dim t_Pieces As Int32

        ' Only the Cmin to Cmax slice is cleared (78 entries), because only those squares are ever
        ' counted.
        Array.Clear(ccc, Cmin, Cmax - Cmin + 1)
        Array.Clear(cca, Cmin, Cmax - Cmin + 1)
        For i = Cmin To Cmax
            If cp(i) = 1 Then
                If fils(i) Then

                    Dim i_dep, i_arr As Int32
                    P_dep = fils(i)
                    t_Pieces = P_dep * Comp
                    ' -------------------------------------------------------
                    ' Génératrice des cases controlées par "Couleur"
                    ' -------------------------------------------------------
                    Select Case t_Pieces
                        Case 100
                            ' A pawn's two capture directions are Dep(3) and Dep(4) flipped by
                            ' Comp, so the computer's pawns attack toward one side and the
                            ' opponent's (next branch, with minus) toward the other.
                            For Index = 3 To 4
                                i_arr = i + Comp * Dep(Index)
                                ccc(i_arr) = ccc(i_arr) + cp(i_arr)
                            Next
                        Case Cav
                            For Index = 13 To 20
                                i_arr = i + Dep(Index)
                                ccc(i_arr) = ccc(i_arr) + cp(i_arr)
                            Next
                        Case Fou

                            For Index = 3 To 6
                                i_arr = i + Dep(Index)
                                ' Walks the ray over empty squares, counting each one; it stops at
                                ' the first piece or at a square whose cp is not 1.
                                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                                    ccc(i_arr) = ccc(i_arr) + cp(i_arr)
                                    i_arr += Dep(Index)
                                End While

                                ' The blocker is counted only if it is a board square. A friendly
                                ' queen behind it, shown as +1000 via Comp, lets the count
                                ' continue through it along the same line.
                                If cp(i_arr) = 1 Then
                                    ccc(i_arr) = ccc(i_arr) + cp(i_arr)
                                    If fils(i_arr) * Comp = 1000 Then
                                        ' Continues past the queen in the same direction; it then
                                        ' walks back from the queen toward the bishop, counting
                                        ' the squares between again and finally the bishop's own
                                        ' square.
                                        i_dep = i_arr + Dep(Index)
                                        While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                            ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                            i_dep += Dep(Index)
                                        End While
                                        ccc(i_dep) = ccc(i_dep) + cp(i_dep)

                                        i_dep = i_arr - Dep(Index)
                                        While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                            ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                            i_dep -= Dep(Index)
                                        End While
                                        ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                    End If
                                End If
                            Next
                        Case Tou

                            For Index = 7 To 10
                                i_arr = i + Dep(Index)
                                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                                    ccc(i_arr) = ccc(i_arr) + cp(i_arr)
                                    i_arr += Dep(Index)
                                End While

                                ' Unlike the bishop branch, this branch counts the stopping square
                                ' without checking cp first, since adding cp(i_arr) adds nothing
                                ' where cp is 0.
                                ccc(i_arr) = ccc(i_arr) + cp(i_arr)
                                ' Behind a friendly queen (1000) or a friendly rook (500, checked
                                ' below), the rook's line is extended in both directions exactly
                                ' as in the bishop branch.
                                If fils(i_arr) * Comp = 1000 Then
                                    i_dep = i_arr + Dep(Index)
                                    While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                        ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                        i_dep += Dep(Index)
                                    End While
                                    ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                    i_dep = i_arr - Dep(Index)
                                    While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                        ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                        i_dep -= Dep(Index)
                                    End While
                                    ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                End If

                                If fils(i_arr) * Comp = 500 Then
                                    i_dep = i_arr + Dep(Index)
                                    While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                        ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                        i_dep += Dep(Index)
                                    End While
                                    ccc(i_dep) = ccc(i_dep) + cp(i_dep)

                                    i_dep = i_arr - Dep(Index)
                                    While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                        ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                        i_dep -= Dep(Index)
                                    End While
                                    ccc(i_dep) = ccc(i_dep) + cp(i_dep)
                                End If
                            Next
                        Case Dam

                            For Index = 3 To 10
                                ' Queens get no x-ray extension; each of the eight rays counts
                                ' empties and then the first stopping square.
                                i_arr = i + Dep(Index)
                                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                                    ccc(i_arr) = ccc(i_arr) + cp(i_arr)
                                    i_arr += Dep(Index)
                                End While
                                ccc(i_arr) = ccc(i_arr) + cp(i_arr)
                            Next
                        Case Roi

                            For Index = 3 To 10
                                i_arr = i + Dep(Index)
                                ccc(i_arr) = ccc(i_arr) + cp(i_arr)
                            Next
                            ' --------------------------------------------
                            ' génération des cases controlées par "l'adversaire"
                            ' --------------------------------------------
                        Case -Pio

                            For Index = 3 To 4
                                ' The opponent's pawns attack in the direction opposite to the
                                ' computer's pawns, hence the minus before Comp.
                                i_arr = i - Comp * Dep(Index)
                                cca(i_arr) = cca(i_arr) + cp(i_arr)
                            Next
                        Case -Cav

                            For Index = 13 To 20
                                i_arr = i + Dep(Index)
                                cca(i_arr) = cca(i_arr) + cp(i_arr)
                            Next
                        Case -Fou

                            For Index = 3 To 6
                                i_arr = i + Dep(Index)
                                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                                    cca(i_arr) = cca(i_arr) + cp(i_arr)
                                    i_arr += Dep(Index)
                                End While
                                If cp(i_arr) = 1 Then
                                    cca(i_arr) = cca(i_arr) + cp(i_arr)
                                    If fils(i_arr) * Comp = -1000 Then
                                        i_dep = i_arr + Dep(Index)
                                        While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                            cca(i_dep) = cca(i_dep) + cp(i_dep)
                                            i_dep += Dep(Index)
                                        End While
                                        cca(i_dep) = cca(i_dep) + cp(i_dep)
                                        i_dep = i_arr - Dep(Index)
                                        While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                            cca(i_dep) = cca(i_dep) + cp(i_dep)
                                            i_dep -= Dep(Index)
                                        End While
                                        cca(i_dep) = cca(i_dep) + cp(i_dep)
                                    End If
                                End If
                            Next
                        Case -Tou

                            For Index = 7 To 10
                                i_arr = i + Dep(Index)
                                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                                    cca(i_arr) = cca(i_arr) + cp(i_arr)
                                    i_arr += Dep(Index)
                                End While
                                cca(i_arr) = cca(i_arr) + cp(i_arr)
                                If fils(i_arr) * Comp = -1000 Then
                                    i_dep = i_arr + Dep(Index)
                                    While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                        cca(i_dep) = cca(i_dep) + cp(i_dep)
                                        i_dep += Dep(Index)
                                    End While
                                    cca(i_dep) = cca(i_dep) + cp(i_dep)
                                    i_dep = i_arr - Dep(Index)
                                    While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                        cca(i_dep) = cca(i_dep) + cp(i_dep)
                                        i_dep -= Dep(Index)
                                    End While
                                    cca(i_dep) = cca(i_dep) + cp(i_dep)
                                End If
                                If fils(i_arr) * Comp = -500 Then
                                    i_dep = i_arr + Dep(Index)
                                    While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                        cca(i_dep) = cca(i_dep) + cp(i_dep)
                                        i_dep += Dep(Index)
                                    End While
                                    cca(i_dep) = cca(i_dep) + cp(i_dep)
                                    i_dep = i_arr - Dep(Index)
                                    While fils(i_dep) = 0 AndAlso cp(i_dep) = 1
                                        cca(i_dep) = cca(i_dep) + cp(i_dep)
                                        i_dep -= Dep(Index)
                                    End While
                                    cca(i_dep) = cca(i_dep) + cp(i_dep)
                                End If
                            Next
                        Case -Dam

                            For Index = 3 To 10
                                i_arr = i + Dep(Index)
                                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                                    cca(i_arr) = cca(i_arr) + cp(i_arr)
                                    i_arr += Dep(Index)
                                End While
                                cca(i_arr) = cca(i_arr) + cp(i_arr)
                            Next
                        Case -Roi

                            For Index = 3 To 10
                                i_arr = i + Dep(Index)
                                cca(i_arr) = cca(i_arr) + cp(i_arr)
                            Next
                    End Select
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns True as soon as any -Pio stands on 22..29 or any +Pio stands on 92..99, so the
    ''' answer concerns the whole board and not just the square moved to.
    ''' </summary>
    Public Function TestPromotion(ByVal posfils() As Int32) As Boolean
        Dim i As Int32
        Dim Prom As Boolean = False
        ' ------ Test de promotion du pion noir

        For i = Cmin To 29

            If posfils(i) = -Pio Then Return True 'pour arreter qd on a trouvé une promotion
        Next

        For i = 92 To Cmax
            If posfils(i) = Pio Then Return True 'pour arreter qd on a trouvé une promotion
        Next

        Return Prom

    End Function
    ''' <summary>
    ''' Allows queenside castling for side TQuiJoue only while its flag is clear, the king is on its
    ''' start square, it arrives two files toward the rook, the three squares between king and rook
    ''' are empty and the rook is in place. With Comp * TQuiJoue = 1: king 26 to 24, empty 23 to 25,
    ''' rook 22; with -1: king 96 to 94, rook 92.
    ''' </summary>
    Public Function TestGRoque(ByVal posfils() As Int32, ByVal c_dep As Int32, _
              ByVal c_arr As Int32, ByVal TQuiJoue As Int32) As Boolean

        ' fonction de test du grand roque      


        Dim Res As Boolean = False
        ' The value 1 means the computer; any other value takes the opponent branch, which expects
        ' the negated king and rook codes.
        If TQuiJoue = 1 Then
            ' si roi ou tour sont déjà intervenus -> retourner false. Cette var. est mise à jour au fur et à mesure
            ' de l'exécution du programme
            If deja_Groq = 1 Then Return False
            ' c_dep est toujours "e1" (61). c_arr peut etre "c1" ou "g1"
            'Ro=2 ( c_arr = "c1" pour un grand roque)
            If c_dep = (61 - Comp * TQuiJoue * 35) AndAlso c_arr = (59 - Comp * TQuiJoue * 35) AndAlso _
                        posfils(c_dep) * Comp = Roi AndAlso posfils(c_arr - 1) = 0 AndAlso _
                        posfils(c_arr) = 0 AndAlso posfils(c_arr + 1) = 0 AndAlso posfils(c_arr - 2) * Comp = Tou Then
                Res = True
            End If
        Else
            ' roque adverse
            If deja_G_roque_adver = 1 Then Return False
            ' Nested form of the same test as the branch above, with -Roi and -Tou because the
            ' opponent's pieces are negative once multiplied by Comp.
            If c_dep = (61 - Comp * TQuiJoue * 35) Then
                If c_arr = (59 - Comp * TQuiJoue * 35) Then
                    If posfils(c_dep) * Comp = -Roi Then
                        If posfils(c_arr - 1) = 0 Then
                            If posfils(c_arr) = 0 Then
                                If posfils(c_arr + 1) = 0 Then
                                    If posfils(c_arr - 2) * Comp = -Tou Then
                                        Res = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return Res

    End Function
    ''' <summary>
    ''' Records that a castling right is lost when a piece leaves the king or queenside rook start
    ''' square for the side Comp_Tour: a king move sets both flags, while the square 57 - Comp *
    ''' Comp_Tour * 35 sets only the queenside flag.
    ''' </summary>
    Public Sub MajdejaGRoque(ByVal posfils() As Int32, ByVal c_dep As Int32, ByVal c_arr As Int32)


        If Comp_Tour = 1 Then
            ' 61 - Comp * Comp_Tour * 35 is 26 or 96, the same king square that TestGRoque
            ' demands.
            If c_dep = (61 - Comp * Comp_Tour * 35) Then deja_Groq = 1 : deja_Proq = 1
            If c_dep = (57 - Comp * Comp_Tour * 35) Then deja_Groq = 1
        Else
            If c_dep = (61 - Comp * Comp_Tour * 35) Then deja_G_roque_adver = 1 : deja_P_roque_adver = 1
            If c_dep = (57 - Comp * Comp_Tour * 35) Then deja_G_roque_adver = 1
        End If

    End Sub
    ''' <summary>
    ''' Kingside counterpart of MajdejaGRoque: a king move clears both rights, and a move from the
    ''' kingside rook square 64 - Comp * Comp_Tour * 35 (29 or 99) clears only the kingside one.
    ''' </summary>
    Public Sub MajdejaPRoque(ByVal posfils() As Int32, ByVal c_dep As Int32, ByVal c_arr As Int32)

        If Comp_Tour = 1 Then
            If c_dep = (61 - Comp * Comp_Tour * 35) Then deja_Groq = 1 : deja_Proq = 1
            If c_dep = (64 - Comp * Comp_Tour * 35) Then deja_Proq = 1
        Else
            If c_dep = (61 - Comp * Comp_Tour * 35) Then deja_G_roque_adver = 1 : deja_P_roque_adver = 1
            If c_dep = (64 - Comp * Comp_Tour * 35) Then deja_P_roque_adver = 1
        End If

    End Sub
    ''' <summary>
    ''' Kingside castling test: king on its start square going two files right, the two squares
    ''' between empty and the rook on c_arr + 1. With Comp * TQuiJoue = 1 that is king 26 to 28,
    ''' empty 27 and 28, rook 29.
    ''' </summary>
    Public Function TestPRoque(ByVal posfils() As Int32, ByVal c_dep As Int32, _
              ByVal c_arr As Int32, ByVal TQuiJoue As Int32) As Boolean

        ' fonction de test du petit roque      

        Dim Res As Boolean = False
        If TQuiJoue = 1 Then
            ' si roi ou tour sont déjà intervenus -> retourner false. Cette var. est mise à jour au fur et à mesure
            ' de l'exécution du programme
            If deja_Proq = 1 Then Return False
            ' c_dep est toujours "e1" (61). c_arr peut etre "c1" ou "g1"
            'Ro=1 ( c_arr = "g1" pour un petit roque)
            If c_dep = (61 - Comp * TQuiJoue * 35) AndAlso c_arr = (63 - Comp * TQuiJoue * 35) AndAlso _
                        posfils(c_dep) * Comp = Roi AndAlso _
                        posfils(c_arr) = 0 AndAlso posfils(c_arr - 1) = 0 AndAlso _
                        posfils(c_arr + 1) * Comp = Tou Then
                Res = True
            End If
        Else
            ' roque adverse
            If deja_P_roque_adver = 1 Then Return False
            If c_dep = (61 - Comp * TQuiJoue * 35) Then
                If c_arr = (63 - Comp * TQuiJoue * 35) Then
                    If posfils(c_dep) * Comp = -Roi Then
                        If posfils(c_arr) = 0 Then
                            If posfils(c_arr - 1) = 0 Then
                                If posfils(c_arr + 1) * Comp = -Tou Then
                                    Res = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return Res

    End Function
    ''' <summary>
    ''' Returns 1 if the king of the side CQJ(mdepth) is attacked in fils, otherwise 0. It scans
    ''' outward from the tracked king square, so the king squares must be current.
    ''' </summary>
    Public Function Echecs(ByVal mdepth As Int32) As Int32
        Dim Index, i_arr As Int32
        Dim coul_mdepth As Int32
        Dim Res As Int32
        coul_mdepth = CQJ(mdepth)

        Res = 0
        If coul_mdepth = 1 Then 'Couleur ordinateur
            '---------------- Fou, Tour, Dame -------------------
            For Index = 3 To 6
                ' Each pass checks one diagonal (Dep(Index)) for an enemy bishop or queen and one
                ' orthogonal line (Dep(Index + 4), indices 7 to 10) for an enemy rook or queen,
                ' beyond any run of empty squares.
                i_arr = Position_Roi_Ordi + Dep(Index)
                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                    i_arr += Dep(Index)
                End While
                If Comp * fils(i_arr) = -Fou OrElse Comp * fils(i_arr) = -Dam Then Return 1
                i_arr = Position_Roi_Ordi + Dep(Index + 4)
                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                    i_arr += Dep(Index + 4)
                End While
                If Comp * fils(i_arr) = -Tou OrElse Comp * fils(i_arr) = -Dam Then Return 1
            Next
            '---------------- Cav, Roi -------------------
            For Index = 3 To C10
                ' Dep(Index + 10) covers knight offsets 13 to 20, and Dep(Index) covers the eight
                ' neighbours where an enemy king would attack.
                If Comp * fils(Position_Roi_Ordi + Dep(Index + C10)) = -Cav Then Return 1
                If Comp * fils(Position_Roi_Ordi + Dep(Index)) = -Roi Then Return 1
            Next
            '---------------- Pio -------------------
            For Index = 3 To 4
                ' An enemy pawn attacks from the squares the computer's pawns themselves capture
                ' toward, so the same Comp-scaled pawn offsets are reused from the king.
                If Comp * fils(Position_Roi_Ordi + Dep(Index) * Comp) = -Pio Then Return 1
            Next
        Else
            'coul_mdepth = 2 (couleur adverse) 
            '---------------- Fou, Tour, Dame -------------------
            For Index = 3 To 6
                i_arr = Position_Roi_Adver + Dep(Index)
                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                    i_arr += Dep(Index)
                End While
                If Comp * fils(i_arr) = Fou OrElse Comp * fils(i_arr) = Dam Then Return 1

                i_arr = Position_Roi_Adver + Dep(Index + 4)
                While fils(i_arr) = 0 AndAlso cp(i_arr) = 1
                    i_arr += Dep(Index + 4)
                End While
                If Comp * fils(i_arr) = Tou OrElse Comp * fils(i_arr) = Dam Then Return 1
            Next
            '---------------- Cav, Roi -------------------
            For Index = 3 To C10
                If Comp * fils(Position_Roi_Adver + Dep(Index + C10)) = Cav Then Return 1
                If Comp * fils(Position_Roi_Adver + Dep(Index)) = Roi Then Return 1
            Next
            '---------------- Pio -------------------
            For Index = 3 To 4
                ' For the opponent's king the pawn offsets are negated, and the attacker's code
                ' times Comp must be +Pio.
                If Comp * fils(Position_Roi_Adver - Dep(Index) * Comp) = Pio Then Return 1
            Next
        End If
        Return Res 'Pas d'échec sur Roi
    End Function

    ''' <summary>
    ''' Returns the score from the side to move at mdepth. Each move is made, searched with the
    ''' negated window, undone, checked for repetition, then used to raise alpha or cut at beta.
    ''' Killer data are fed through Generation.HH_new, and the principal variation is stored in
    ''' tab_best_variante1.
    ''' </summary>
    Public Function Alpha_Beta(ByVal Adepth As Int32, ByVal Alpha As Int32, ByVal Beta As Int32) As Int32


        ' *************************************************************************************
        '   Fonction récursive : Principal Variation Search (PVS)
        ' *************************************************************************************
        '		Optimisation minimax avec le principe : 
        '	si à un coup fils correspond une meilleure variante VP, alors pour les autres coups
        ' 	fils on va explorer la nouvelle variante VA avec une fenetre nulle (Alpha, Alpha + 1).
        '	Si VA est moins bonne que VP (VA <= alpha), il n'y a pas lieu de rechercher plus loin.
        '	Par contre si VA est meilleure que VP (VA > alpha et inferieur a Beta) 
        ' 	on recherche la valeur vraie de celle ci avec la fenetre habituelle (alpha, Beta)
        ' alpha est réajusté chaque fois que VP est meilleur que VA.
        '*************************************************************************************
        Dim coul_mdepth As Int32
        Dim best_valy, c_arr, c_dep, Y1 As Int32
        Dim t_piece_dep, T_piece_arr, mdepth, ep, Index2, Coul As Int32
        Dim case_dep(80), case_arr(80), Filsy(80) As Int32
        Dim NB_NOIR As Int32
        Dim i_bouc_th As Int32
        Dim Rocks As Int32
        Dim Rcapture As Boolean = False
        Dim Echec_Roi As Int32
        Dim Repet As Int32
        Dim Value As Int32

        mdepth = depth_max - Adepth  ' profondeur relative  mdepth=(0,1,2...)
        ' If the previous mover left its own king attacked, this node scores Infini - mdepth for
        ' the side to move. The parent negates that, so at mdepth 3 the illegal move scores -19997
        ' there.
        If Echecs(mdepth - 1) = 1 Then Return Infini - mdepth ' l'adversaire a-il mis mon roi en echecs
        ComptA += 1
        ' Early Horizon Cutoff
        If Adepth = 0 OrElse mdepth = 17 Then
            ' Quiescence receives the same Adepth, so mdepth is unchanged there. Stopping at 17
            ' keeps mdepth within the 0..16 range of P_e_P, Groq, Proq and mi_depth.
            Return Quiescence(Adepth, Alpha, Beta)
        End If

        coul_mdepth = CQJ(mdepth)
        best_valy = -Infini
        ' Records whether the side to move is in check now, which decides at the end whether
        ' having no legal move is mate or stalemate.
        Echec_Roi = Echecs(mdepth)
        Coul = coul_mdepth * Comp        'coul=-1 si la couleur est noir(adverse)
        ' At the first ply of searches deeper than 2, moves come from the list Module3 keeps,
        ' which is filled at the end of this loop; every other node generates its own moves.
        If depth_max > 2 AndAlso mdepth = 1 Then
            Module3.Restore_Liste_Tactique(NB_NOIR, case_dep, case_arr)
        Else
            MAJ_cases_controlees()
            Generation.Gen2(mdepth, coul_mdepth, NB_NOIR, case_dep, case_arr, Filsy)
        End If

        For Index2 = 1 To NB_NOIR
            Generation.take_Next_Move(Index2, NB_NOIR, mdepth, case_dep, case_arr, Filsy)
            c_dep = case_dep(Index2)
            c_arr = case_arr(Index2)
            T_piece_arr = fils(c_arr)
            t_piece_dep = fils(c_dep)
            ' En passant is recognised when a pawn of colour Coul moves onto the square stored by
            ' the previous ply and that square is empty.
            If P_e_P(mdepth - 1) = c_arr AndAlso t_piece_dep = Pio * Coul AndAlso T_piece_arr = 0 Then
                ep = 1
            Else
                ep = 0
            End If
            ' A set Proq flag gives Ro 1 (kingside) and a set Groq flag gives Ro 2 (queenside),
            ' matching MakeMove and UnMakeMove.
            Rocks = Proq(mdepth, Index2) + 2 * Groq(mdepth, Index2)
            MakeMove(c_dep, c_arr, t_piece_dep, ep, Rocks, Coul, mdepth)
            ' ----------------------------------------------------------------------------
            If mdepth < 5 Then
                If T_piece_arr = 0 Then
                    ' Incremental hash from the previous ply's entry. Because + binds tighter than
                    ' Xor, each term is the sum of a square key and a piece key. A capture also
                    ' folds in the captured piece on c_arr, and the keys 65 and 66 are added on
                    ' every move.
                    hist_bitboard(i_bouc - 1 + mdepth) = hist_bitboard(i_bouc - 2 + mdepth) _
                             Xor HashPos2(Table.trc(c_dep)) + HashPos2(t_piece_dep) _
                             Xor HashPos2(Table.trc(c_arr)) + HashPos2(t_piece_dep) _
                             Xor HashPos2(65) Xor HashPos2(66)
                Else
                    hist_bitboard(i_bouc - 1 + mdepth) = hist_bitboard(i_bouc - 2 + mdepth) _
                             Xor HashPos2(Table.trc(c_arr)) + HashPos2(T_piece_arr) _
                             Xor HashPos2(Table.trc(c_dep)) + HashPos2(t_piece_dep) _
                             Xor HashPos2(Table.trc(c_arr)) + HashPos2(t_piece_dep) _
                             Xor HashPos2(65) Xor HashPos2(66)
                End If
            End If
            'CONTINUATION TABLE
            tab_actuelle_variante_from(mdepth) = c_dep
            tab_actuelle_variante_to(mdepth) = c_arr

            If Rcapture Then
                ' Once a move has raised alpha, later moves first get a null window (-Alpha - 1,
                ' -Alpha); only a score strictly between Alpha and Beta pays for a second search
                ' with the full window.
                Value = -Alpha_Beta(Adepth - 1, -Alpha - 1, -Alpha)
                If Value > Alpha AndAlso Value < Beta Then
                    Value = -Alpha_Beta(Adepth - 1, -Beta, -Alpha)
                End If
            Else
                ' Until alpha has been raised in this node, every move is searched with the full
                ' window.
                Value = -Alpha_Beta(Adepth - 1, -Beta, -Alpha)
            End If
            UnMakeMove(c_dep, c_arr, t_piece_dep, T_piece_arr, ep, Rocks, Coul, mdepth)
            ' ------------- Test des positions répétées 3 fois
            ' si match nul on attribue une valeur de 0
            If i_bouc > 24 AndAlso mdepth < 5 AndAlso T_piece_arr = 0 Then
                ' Counts how often the hash after this quiet move matched the positions 2, 4, and
                ' so on plies back, up to 12 + mi_depth(mdepth) steps; exactly 3 occurrences score
                ' as a draw unless the value is already below -2000.
                Repet = 1
                For i_bouc_th = 1 To (C12 + mi_depth(mdepth))
                    ' Test du bouclage des répétitions
                    If hist_bitboard(i_bouc - 1 + mdepth) = hist_bitboard(i_bouc - 1 + mdepth - 2 * i_bouc_th) Then Repet += 1
                Next
                ' Valeur répétée < -2000 donc pas de soucis
                If Repet = 3 AndAlso Value > -2000 Then Value = 0
            End If

            If mdepth = 1 Then
                ' At the first ply each move's score is passed to Module3, and after the last move
                ' the list is sorted and copied, which supplies the move order restored by the
                ' branch above.
                Module3.CopyScore(Index2, case_dep, case_arr, Value)
                If Index2 = NB_NOIR Then
                    Module3.Classe_Liste_Coups()
                    Module3.Copy_Liste_Coups()
                End If

            End If
            ' HH_new is called for each new best move and again on a beta cutoff; a cutoff by a
            ' quiet move gets a further call with Value + Cav.
            If Value > best_valy Then
                best_valy = Value
                Generation.HH_new(c_dep, c_arr, mdepth, Value)
            End If


            ' If we found a move better than our alpha value, then update alpha
            ' with this new lower bound
            If best_valy > Alpha Then

                If best_valy >= Beta Then
                    ' on remonte la valeur, mais on optimise l'HH
                    Generation.HH_new(c_dep, c_arr, mdepth, Value)
                    If T_piece_arr = 0 Then Generation.HH_new(c_dep, c_arr, mdepth, (Value + Cav))

                    Exit For
                Else
                    Rcapture = True
                    Alpha = best_valy
                    tab_best_variante1_from(mdepth, mdepth) = c_dep
                    tab_best_variante1_to(mdepth, mdepth) = c_arr

                    ' Copies the child's line from the next row into this row, so row mdepth reads
                    ' this move followed by the child's best continuation.
                    For Y1 = (mdepth + 1) To (depth_max - 1)
                        tab_best_variante1_from(mdepth, Y1) = tab_best_variante1_from(mdepth + 1, Y1)
                        tab_best_variante1_to(mdepth, Y1) = tab_best_variante1_to(mdepth + 1, Y1)

                    Next
                End If
            End If

        Next 'loop : the next move

        ' If every move was illegal, each scored -(Infini - (mdepth + 1)). Without check that is
        ' stalemate and scores 0, whereas in check it remains a mate score.
        Alpha_Beta = best_valy
        ' aucun coup légal sans être en échec : pat
        If Alpha_Beta = -(Infini - (mdepth + 1)) AndAlso Echec_Roi = 0 Then Alpha_Beta = 0

    End Function
    ''' <summary>
    ''' Capture search below the horizon: the stand-pat score from Evaluation.Eval_simp is a lower
    ''' bound, and only the moves Gen2_Q produces are tried, with the same null-window refinement as
    ''' Alpha_Beta.
    ''' </summary>
    Public Function Quiescence(ByVal Adepth As Int32, ByVal Alpha As Int32, ByVal Beta As Int32) As Int32

        Dim mdepth As Int32
        Dim coul_mdepth As Int32
        Dim NB_COUPS As Int32
        Dim c_arr, c_dep As Int32
        Dim t_piece_dep, T_piece_arr As Int32
        Dim Rcapture2 As Boolean
        Dim In2, Note_Stand_Pat As Int32
        mdepth = depth_max - Adepth  ' profondeur relative  mdepth=(0,1,2...)

        ' The same illegality test as in Alpha_Beta, so a capture that exposes the mover's king is
        ' refuted here.
        If Echecs(mdepth - 1) = 1 Then Return Infini - mdepth 'l'adversaire a-il mis mon roi en echecs

        coul_mdepth = CQJ(mdepth)

        Note_Stand_Pat = Evaluation.Eval_simp(mdepth, coul_mdepth, Alpha, Beta)
        ' A stand-pat score at or above Beta fails high at once, and past depth max_d the static
        ' score is returned with no further captures.
        If (Note_Stand_Pat >= Beta OrElse mdepth > max_d) Then Return Note_Stand_Pat

        If Note_Stand_Pat > Alpha Then Alpha = Note_Stand_Pat

        MAJ_cases_controlees()

        Rcapture2 = False

        Dim k_dep(17), k_arr(17), k_val(17) As Int32
        Dim coul_In2 As Int32

        coul_In2 = coul_mdepth * Comp        'coul=-1 si la couleur est noir(adverse)

        Generation.Gen2_Q(mdepth, coul_mdepth, NB_COUPS, k_arr, k_dep, k_val)

        For In2 = 1 To NB_COUPS
            Generation.take_Next_MoveQS(In2, NB_COUPS, mdepth, k_arr, k_dep, k_val)
            ' c_dep is read from k_arr and c_arr from k_dep, in the order those arrays were passed
            ' to Gen2_Q and take_Next_MoveQS, and the QS2 routines take the arrival square first.
            c_dep = k_arr(In2)
            c_arr = k_dep(In2)
            T_piece_arr = fils(c_arr)
            t_piece_dep = fils(c_dep)
            MakeMoveQS2(c_arr, c_dep, t_piece_dep, coul_In2)

            ' ----------------------------------------------------------------------------
            If Rcapture2 Then
                Note_Stand_Pat = -Quiescence(Adepth - 1, -Alpha - 1, -Alpha)
                If Note_Stand_Pat > Alpha AndAlso Note_Stand_Pat < Beta Then
                    Note_Stand_Pat = -Quiescence(Adepth - 1, -Beta, -Alpha)
                End If
            Else
                Note_Stand_Pat = -Quiescence(Adepth - 1, -Beta, -Alpha)
            End If
            UnMakeMoveQS2(c_arr, c_dep, t_piece_dep, T_piece_arr)
            ' TEST BETA CUTOFF
            If Note_Stand_Pat > Alpha Then
                ' Returns at the first beta cutoff; otherwise a better score raises alpha and
                ' switches the remaining captures to null-window searches.
                If Note_Stand_Pat >= Beta Then Return Note_Stand_Pat
                Rcapture2 = True : Alpha = Note_Stand_Pat
            End If

        Next

        ' Without a cutoff, Alpha holds the best of the stand-pat score and the captures searched.
        Quiescence = Alpha

    End Function

End Module
