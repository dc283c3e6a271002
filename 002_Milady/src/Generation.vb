''' <summary>
''' Generates and orders chess moves on a mailbox board, where cp marks playable squares, fils holds
''' signed piece values and the sign Comp * CQJ picks the side to move. Gen2 builds a ply's full
''' move list, castling and en passant included, and scores each move into Ord from pawn lists,
''' piece-square tables, the control counts cca and ccc, the best lines so far and the history
''' tables. It also records the castle indices in Proq and Groq. take_Next_Move and take_Next_MoveQS
''' then bring the best remaining move to the front, one call at a time. Gen2_Q and Gen2_Q_Check
''' build filtered, capture-focused lists scored in Tri for a shorter search stage. HH_new feeds the
''' history tables that Gen2 reads, Clear_HH resets them and Increase_HH grows their depth
''' dimension, which must cover every depth passed to Gen2.
''' </summary>
Module Generation

    ' Sort ordering for moves.
    Private HHs(64, 64, 16) As Integer
    ''' <summary>
    ''' HHn pairs with HHs: HHn counts history samples per from index, to index and depth slot,
    ''' while HHs sums their scores, and Gen2 adds the integer mean HHs \ HHn to a move's order.
    ''' </summary>
    Private HHn(64, 64, 16) As Integer

    ''' <summary>
    ''' Fills T_fr, T_to and Ord at indices 1..N with pseudo-legal moves for the side Comp * CQJ at
    ''' ply d, then scores them in three passes: piece-square gain, capture and threat scoring from
    ''' cca and ccc, then best-line and history bonuses. N is reset here, but Nb_EnPrise, NbPrises
    ''' and Va_EnPrise are only added to, so the caller must zero them. Proq(d) and Groq(d) end as
    ''' the list index of the right or left castle, or 0 when none was generated.
    ''' </summary>
    Public Sub [Gen2](ByVal CQJ As Integer, ByVal d As Integer, ByRef N As Integer, ByRef T_fr() As Integer, ByRef T_to() As Integer, ByRef Ord() As Integer, ByRef Nb_EnPrise As Integer, ByRef NbPrises As Integer, ByRef Va_EnPrise As Integer, ByVal NullMove As Integer, ByVal LPP() As Integer)
        Dim ii, ind_fr, ind_to As Integer
        Dim j_ind, t_ind, de, a, p_ind, i_ind As Integer
        ' Refreshes the control tables first, because the castling tests and the capture and
        ' threat scoring below read cca and ccc for the current position.
        MAJ_cases_controlees()
        ' Castle indices default to 0, meaning this ply's list holds no castle; they are set only
        ' when a castle move is appended.
        Proq(d) = 0
        Groq(d) = 0
        ' Initialize number of moves.
        N = 0
        ' de is the mover's sign: own pieces give fils * de > 0 and opposing ones fils * de < 0,
        ' and the code treats de as either +1 or -1.
        de = Comp * CQJ
        ' Scans squares 22 to 99 in ascending order; cp(ii) = 1 marks a playable square, so border
        ' cells are skipped.
        For ii = 22 To 99
            ' Move from commented array points... we start our ranking at the back of the board
            If cp(ii) = 1 Then
                ' get the piece type and real color
                p_ind = fils(ii) * de
                ' Only the mover's pieces give a positive product, so empty squares (fils 0) and
                ' opposing pieces fall out here.
                If p_ind > 0 Then
                    Select Case p_ind
                        Case Pio
                            ' Dep(1) scaled by de is one step forward for this side; the target
                            ' must read as empty, cp + fils = 1.
                            ind_fr = ii + (Dep(1) * de)
                            'generate quiet pawn moves 1 square forward
                            If (cp(ind_fr) + fils(ind_fr)) = 1 Then
                                N += 1
                                T_fr(N) = ii
                                T_to(N) = ind_fr
                                ' A push gets a base order only when its origin square is listed
                                ' in LPP, where LPP(0) holds the count and entries 1..LPP(0) hold
                                ' squares.
                                For i_ind = 1 To LPP(0)
                                    If LPP(i_ind) = ii Then
                                        ' VB True is -1, so -(de = x) is 1 or 0: with de = 1 the
                                        ' score is 100 + 20 * Nlig(ii), with de = -1 it is 100 +
                                        ' 20 * (9 - Nlig(ind_fr)). Example: de = 1 and Nlig(ii) =
                                        ' 5 gives 100 + 100 = 200.
                                        Ord(N) = (100 + ((-(de = -1)) * (9 - Nlig(ind_fr)) * 20) + ((-(de = 1)) * (Nlig(ii)) * 20))
                                        Exit For
                                    End If
                                Next
                            End If
                            ' ii + 25 * de falls in 57..64 only for ii in 32..39 when de = 1, or
                            ' ii in 82..89 when de = -1, which limits double pushes to those rows.
                            ' Example: ii = 34 with de = 1 gives 59.
                            If ii + (25 * de) >= 57 And ii + (25 * de) <= 64 Then
                                ind_fr = ii + (Dep(2) * de)
                                'generate quiet pawn moves 2 squares forward
                                If (cp(ind_fr) + fils(ind_fr) = 1) And (fils(ii + (Dep(1) * de)) = 0) Then
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                End If
                            End If

                            ' Dep(3) and Dep(4) scaled by de are the two forward diagonals; each
                            ' target is tested both as a normal capture and against the en passant
                            ' square.
                            For i_ind = 3 To 4
                                ind_fr = ii + (Dep(i_ind) * de)
                                ' pawn capture
                                If (cp(ind_fr) * fils(ind_fr) * de) < 0 Then
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                    ' Pawn captures start from a base of 20; the victim's value is
                                    ' added in the capture pass below.
                                    Ord(N) = 20
                                End If
                                ' a pawn capturing while advancing 2 squares does not put itself in a En_passant capture, somehow, the code used to. Check has been made to avoid this for nullmove.
                                If ind_fr = P_e_P(d - 1) And NullMove = 0 Then
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                    Ord(N) = 10
                                End If
                            Next
                        Case Cav ' knight
                            ' Dep(13..20) are the knight jumps; a single test admits both an empty
                            ' target and an opposing piece, since fils * de <= 0 excludes only own
                            ' pieces.
                            For j_ind = 13 To 20
                                ind_fr = ii + (Dep(j_ind))
                                ' quiet moves
                                If (cp(ind_fr) = 1) And ((fils(ind_fr) * de) <= 0) Then
                                    ' capture
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                End If
                            Next
                        Case Fou ' bishop
                            ' Dep(3..6) are the diagonal rays: each ray appends every empty
                            ' square, then stops on the first non-empty square, which becomes a
                            ' capture only when it holds an opposing piece.
                            For j_ind = 3 To 6
                                ind_fr = ii + (Dep(j_ind))
                                ' unobstructed diagonal moves
                                While fils(ind_fr) + cp(ind_fr) = 1
                                    ' quiet
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                    ind_fr += Dep(j_ind)
                                End While
                                ' capture
                                If (cp(ind_fr) * fils(ind_fr) * de) < 0 Then
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                End If
                            Next
                        Case Tou ' rook
                            ' Dep(7..10) are the orthogonal rays, walked the same way as the
                            ' bishop rays.
                            For j_ind = 7 To 10
                                ind_fr = ii + (Dep(j_ind))
                                ' unobstructed orthogonal moves
                                While fils(ind_fr) + cp(ind_fr) = 1
                                    ' quiet
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                    ind_fr += Dep(j_ind)
                                End While
                                ' capture
                                If (cp(ind_fr) * fils(ind_fr) * de) < 0 Then
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                End If
                            Next
                        Case Dam ' queen
                            ' The queen walks all rays Dep(3..10), which joins the bishop and rook
                            ' ray sets.
                            For j_ind = 3 To 10
                                ind_fr = ii + (Dep(j_ind))
                                ' unobstructed moves
                                While fils(ind_fr) + cp(ind_fr) = 1
                                    ' quiet
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                    ind_fr += Dep(j_ind)
                                End While
                                ' capture
                                If (cp(ind_fr) * fils(ind_fr) * de) < 0 Then
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                End If
                            Next
                        Case Roi ' king
                            ' One step along each ray Dep(3..10) to an empty or opposing square;
                            ' whether the target is controlled is weighed later in the scoring
                            ' pass, not filtered here.
                            For j_ind = 3 To 10
                                ind_fr = ii + (Dep(j_ind))
                                ' unobstructed moves
                                If (cp(ind_fr) = 1) And ((fils(ind_fr) * de) <= 0) Then
                                    ' quiet
                                    N += 1
                                    T_fr(N) = ii
                                    T_to(N) = ind_fr
                                End If
                            Next
                            ' castling
                            ind_fr = ii + (Dep(11))
                            ' Left castle needs ind_fr = ii + Dep(11) empty, both its neighbours
                            ' empty, and the square two beyond it holding an own piece with fils *
                            ' de = 500.
                            If (fils(ind_fr) + cp(ind_fr) = 1) And fils(ind_fr + 1) = 0 And fils(ind_fr - 1) = 0 And fils(ind_fr - 2) * de = 500 Then
                                ' Left Castle
                                If CQJ = 1 Then
                                    ' Castle rights depend on Comp: for the CQJ = 1 side, Comp = 1
                                    ' reads the White flags and Comp = -1 reads the Black ones,
                                    ' and the Else branch mirrors this for the other side.
                                    If (((Comp = 1) And (White_Can_LeftCastle = 1)) Or ((Comp = -1) And (Black_Can_LeftCastle = 1))) Then
                                        ' the king can't castle out of or through check
                                        If (cca(ii) = 0) And (cca(ii - 1) = 0) And (cca(ii - 2) = 0) Then
                                            ' Groq(d) records where the left castle sits in the
                                            ' list, so take_Next_Move can keep following it
                                            ' through swaps.
                                            N += 1
                                            T_fr(N) = ii
                                            T_to(N) = ind_fr
                                            Groq(d) = N
                                            Ord(N) = 100
                                        End If
                                    End If
                                Else
                                    If (Comp = -1 And White_Can_LeftCastle = 1) Or (Comp = 1 And Black_Can_LeftCastle = 1) Then
                                        ' For the other side ccc replaces cca, so the two control
                                        ' tables swap roles with CQJ.
                                        If (ccc(ii) = 0) And (ccc(ii - 1) = 0) And (ccc(ii - 2) = 0) Then
                                            N += 1
                                            T_fr(N) = ii
                                            T_to(N) = ind_fr
                                            Groq(d) = N
                                            Ord(N) = 100
                                        End If
                                    End If
                                End If
                            End If
                            ' Right castle mirrors the left one with Dep(12): it needs the target
                            ' empty, the square behind it empty and the square past it holding the
                            ' own 500 piece, and it starts at order 150 and is recorded in
                            ' Proq(d).
                            ind_fr = ii + (Dep(12))
                            ' castling
                            If (fils(ind_fr) + cp(ind_fr) = 1) And fils(ind_fr - 1) = 0 And fils(ind_fr + 1) * de = 500 Then
                                ' Right Castle
                                If CQJ = 1 Then
                                    If (((Comp = 1) And (White_Can_RightCastle = 1)) Or ((Comp = -1) And (Black_Can_RightCastle = 1))) Then
                                        ' the king can't castle out of or through check
                                        If (cca(ii) = 0) And (cca(ii + 1) = 0) And (cca(ii + 2) = 0) Then
                                            N += 1
                                            T_fr(N) = ii
                                            T_to(N) = ind_fr
                                            Proq(d) = N
                                            Ord(N) = 150
                                        End If
                                    End If
                                Else
                                    If (Comp = -1 And White_Can_RightCastle = 1) Or (Comp = 1 And Black_Can_RightCastle = 1) Then
                                        If (ccc(ii) = 0) And (ccc(ii + 1) = 0) And (ccc(ii + 2) = 0) Then
                                            N += 1
                                            T_fr(N) = ii
                                            T_to(N) = ind_fr
                                            Proq(d) = N
                                            Ord(N) = 150
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                End If
            End If
        Next
        'Compute Move Order from the piece square tables.
        If de = 1 Then
            ' Adds the piece-square gain table(to) - table(fr), using the _b tables for de = 1.
            ' Example: Cav_b(to) = 12 with Cav_b(fr) = 4 adds 8.
            For ii = 1 To N
                p_ind = fils(T_fr(ii))
                Select Case p_ind
                    Case Pio
                        Ord(ii) += Pio_b(T_to(ii)) - Pio_b(T_fr(ii))
                    Case Cav
                        Ord(ii) += Cav_b(T_to(ii)) - Cav_b(T_fr(ii))
                    Case Fou
                        Ord(ii) += Fou_b(T_to(ii)) - Fou_b(T_fr(ii))
                    Case Tou
                        Ord(ii) += Tou_b(T_to(ii)) - Tou_b(T_fr(ii))
                    Case Dam
                        Ord(ii) += Dam_b(T_to(ii)) - Dam_b(T_fr(ii))
                    Case Roi
                        Ord(ii) += Roi_b(T_to(ii)) - Roi_b(T_fr(ii))
                End Select

            Next
        Else
            For ii = 1 To N
                ' For the other sign, fils is negated so the mover's pieces match the positive
                ' constants in Select Case, and the _n tables are used.
                p_ind = -fils(T_fr(ii))
                Select Case p_ind
                    Case Pio
                        Ord(ii) += Pio_n(T_to(ii)) - Pio_n(T_fr(ii))
                    Case Cav
                        Ord(ii) += Cav_n(T_to(ii)) - Cav_n(T_fr(ii))
                    Case Fou
                        Ord(ii) += Fou_n(T_to(ii)) - Fou_n(T_fr(ii))
                    Case Tou
                        Ord(ii) += Tou_n(T_to(ii)) - Tou_n(T_fr(ii))
                    Case Dam
                        Ord(ii) += Dam_n(T_to(ii)) - Dam_n(T_fr(ii))
                    Case Roi
                        Ord(ii) += Roi_n(T_to(ii)) - Roi_n(T_fr(ii))
                End Select
            Next
        End If
        ' Second pass: each move is scored from the victim value, the mover value and the control
        ' counts at its origin and target.
        For ii = 1 To N
            ind_fr = T_fr(ii)
            ind_to = T_to(ii)

            ' value of the taken piece (if capture)
            t_ind = (-fils(ind_to) * de)
            a = (fils(ind_fr) * de)
            ' capture
            If t_ind > 0 Then
                ' t_ind + 310 - 300 equals t_ind + 10, so this branch takes captures whose mover
                ' is worth at most 10 more than the victim. Example: a mover of 300 takes 500 on a
                ' target whose control table (cca for CQJ = 1, else ccc) is nonzero, so the order
                ' gains 30 + 500 - 300 = 230.
                If ((a <= (t_ind + 310 - 300))) Then
                    ' NbPrises counts these captures and the zero-control captures of the branch
                    ' below, but not that branch's captures onto controlled squares.
                    NbPrises += 1
                    If CQJ = 1 Then
                        If cca(ind_to) = 0 Then
                            Ord(ii) += t_ind
                        Else
                            Ord(ii) += (30 + t_ind - a)
                        End If
                    Else
                        If ccc(ind_to) = 0 Then
                            Ord(ii) += t_ind
                        Else
                            Ord(ii) += (30 + t_ind - a)
                        End If
                    End If
                Else
                    ' Here the mover is worth more than victim + 10, and a target with zero
                    ' control simply adds the victim's value.
                    If CQJ = 1 Then
                        If cca(ind_to) = 0 Then
                            Ord(ii) += t_ind
                            NbPrises += 1
                        Else
                            ' On a controlled target, a mover valued 10000 loses 100. Otherwise
                            ' the counts decide: fewer in cca than in ccc adds a flat 30, else
                            ' t_ind - a is added, which is negative. Example: a mover of 900 takes
                            ' 300 with cca 2 and ccc 1, so 2 <= 0 fails and -600 is added.
                            If (a <> 10000) Then
                                ' SEE
                                If (cca(ind_to)) <= (ccc(ind_to) - 1) Then
                                    Ord(ii) += 30
                                Else
                                    Ord(ii) += (t_ind - a)
                                End If
                            Else
                                Ord(ii) -= 100
                            End If
                        End If
                    Else
                        ' Mirror of the branch above for the other side, with cca and ccc swapped.
                        If ccc(ind_to) = 0 Then
                            Ord(ii) += t_ind
                            NbPrises += 1
                        Else
                            If (a <> 10000) Then
                                ' SEE
                                If (ccc(ind_to)) <= (cca(ind_to) - 1) Then
                                    Ord(ii) += 30
                                Else
                                    Ord(ii) += (t_ind - a)
                                End If
                            Else
                                Ord(ii) -= 100
                            End If
                        End If
                    End If
                End If
            Else
                ' quiet
                If CQJ = 1 Then
                    ' A quiet move by a piece whose origin is controlled counts in Nb_EnPrise, and
                    ' Va_EnPrise keeps the largest such mover value. Each quiet move of that piece
                    ' counts again, so Nb_EnPrise counts moves, not pieces.
                    If (cca(ind_fr) <> 0) Then
                        Nb_EnPrise += 1
                        If a > Va_EnPrise Then
                            Va_EnPrise = a
                        End If
                        ' Stepping to a square with zero control adds the mover's value. Moving
                        ' onto a square with fewer in cca than in ccc adds 100, and any other
                        ' controlled target adds nothing.
                        If cca(ind_to) = 0 Then
                            Ord(ii) += a
                        Else
                            If (cca(ind_to)) <= (ccc(ind_to) - 1) Then
                                Ord(ii) += 100
                            End If
                        End If
                    Else
                        ' A piece whose origin is not controlled loses its own value from the
                        ' order when it steps onto a controlled square.
                        If (cca(ind_to) <> 0) Then
                            Ord(ii) -= a
                        End If
                    End If
                Else
                    ' Mirror for the other side, with ccc as the control read at origin and
                    ' target.
                    If (ccc(ind_fr) <> 0) Then
                        Nb_EnPrise += 1
                        If a > Va_EnPrise Then
                            Va_EnPrise = a
                        End If
                        If ccc(ind_to) = 0 Then
                            Ord(ii) += a
                        Else
                            If (ccc(ind_to)) <= (cca(ind_to) - 1) Then
                                Ord(ii) += 100
                            End If
                        End If
                    Else
                        If (ccc(ind_to) <> 0) Then
                            Ord(ii) -= a
                        End If
                    End If
                End If
            End If
        Next
        'Compute Move Order for the PV and the history heuristic.
        Dim dpvm, dhm, ihm, ipvm, ia, ib, ic, id, s_dep As Integer
        ' dpvm starts at 100 and doubles for each leading ply 1..d-1 where tab_actuelle_variante
        ' matches tab_best_move. The loop leaves j_ind at the first mismatch, or at d when every
        ' ply matches, so j_ind - 1 is the matched length. Example: d = 4 with plies 1 and 2
        ' matching gives dpvm = 400 and j_ind = 2.
        dpvm = 100
        For j_ind = 1 To (d - 1)
            If tab_actuelle_variante_from(j_ind) <> tab_best_move_from(j_ind) OrElse tab_actuelle_variante_to(j_ind) <> tab_best_move_to(j_ind) Then Exit For
            dpvm *= 2
        Next
        ' With d = 1 the loop body never runs, so j_ind stays 1 and becomes 0 = d - 1, and the
        ' bonus test below can still succeed.
        j_ind -= 1
        ' dhm repeats the same count against old_best_move and leaves t_ind as its matched length;
        ' from here on t_ind no longer holds a victim value.
        dhm = 100
        For t_ind = 1 To (d - 1)
            If tab_actuelle_variante_from(t_ind) <> old_best_move_from(t_ind) OrElse tab_actuelle_variante_to(t_ind) <> old_best_move_to(t_ind) Then Exit For
            dhm *= 2
        Next
        t_ind -= 1
        ' ia, ib hold the best move and ic, id the old best move stored for this ply; each
        ' generated move is compared with them below.
        ia = tab_best_move_from(d)
        ib = tab_best_move_to(d)
        ic = old_best_move_from(d)
        id = old_best_move_to(d)
        For ii = 1 To N
            ' The history slot is indexed by trc of both squares and by d, so d must not exceed
            ' the third bound of HHs and HHn. When no sample exists (count 0) the mean is skipped,
            ' which also avoids a division by zero.
            s_dep = trc(T_fr(ii))
            ipvm = trc(T_to(ii))
            p_ind = HHn(s_dep, ipvm, d)
            If p_ind > 0 Then
                Ord(ii) += HHs(s_dep, ipvm, d) \ p_ind
            End If
            ' Every move gets dpvm - 100, so the bonus is the same for all moves unless the whole
            ' line up to d - 1 matched and this move equals the stored best move, which multiplies
            ' it by d. Example: d = 3 with both plies matching gives dpvm = 400, so the best move
            ' gets 400 * 3 - 100 = 1100 and the others 300.
            ihm = dpvm
            If j_ind = (d - 1) AndAlso T_fr(ii) = ia AndAlso T_to(ii) = ib Then ihm *= d
            Ord(ii) += (ihm - 100)
            ' The same scheme with dhm and the old best move adds a second bonus, independent of
            ' the first.
            ihm = dhm
            If t_ind = (d - 1) AndAlso T_fr(ii) = ic AndAlso T_to(ii) = id Then ihm *= d
            Ord(ii) += (ihm - 100)
        Next
    End Sub
    ''' <summary>
    ''' One step of selection sort: finds the highest Ord in ii..N and swaps that move into position
    ''' ii. Ties keep the earliest move, since only a strictly larger value moves jj. Called with ii
    ''' = 1, 2, ..., it hands out moves best first and sorts only as far as the search consumes
    ''' them. Example: Ord(ii..ii+2) = 5, 9, 9 picks ii + 1.
    ''' </summary>
    Public Sub take_Next_Move(ByVal ii As Integer, ByVal N As Integer, ByVal d As Integer, ByRef T_fr() As Integer, ByRef T_to() As Integer, ByRef Ord() As Integer)
        Dim jj, ind, S_o_r As Integer
        jj = ii
        ' ranking in completion if necessary
        For ind = ii To (N - 1)
            If Ord(ind + 1) > Ord(jj) Then
                jj = (ind + 1)
            End If
        Next
        ' swap fhe two moves
        S_o_r = Ord(ii)
        Ord(ii) = Ord(jj)
        Ord(jj) = S_o_r
        S_o_r = T_fr(ii)
        T_fr(ii) = T_fr(jj)
        T_fr(jj) = S_o_r
        S_o_r = T_to(ii)
        T_to(ii) = T_to(jj)
        T_to(jj) = S_o_r
        'Keep the index of the right castle in step with the swap
        If Proq(d) = ii Then
            ' Proq and Groq hold list positions, so a castle among the two swapped moves must have
            ' its recorded index follow it. When jj equals ii, both tests leave the index
            ' unchanged.
            Proq(d) = jj
        ElseIf Proq(d) = jj Then
            Proq(d) = ii
        End If
        'Keep the index of the left castle in step with the swap
        If Groq(d) = ii Then
            Groq(d) = jj
        ElseIf Groq(d) = jj Then
            Groq(d) = ii
        End If

    End Sub
    ''' <summary>
    ''' Same selection step as take_Next_Move, for lists that carry no castle index and so need no
    ''' Proq or Groq tracking.
    ''' </summary>
    Public Sub take_Next_MoveQS(ByVal ii As Integer, ByVal N As Integer, ByRef T_fr() As Integer, ByRef T_to() As Integer, ByRef Ord() As Integer)
        Dim jj, ind, S_o_r As Integer
        jj = ii
        ' ranking in completion if necessary
        For ind = ii To (N - 1)
            If Ord(ind + 1) > Ord(jj) Then
                jj = (ind + 1)
            End If
        Next
        ' swap fhe two moves
        S_o_r = Ord(ii)
        Ord(ii) = Ord(jj)
        Ord(jj) = S_o_r
        S_o_r = T_fr(ii)
        T_fr(ii) = T_fr(jj)
        T_fr(jj) = S_o_r
        S_o_r = T_to(ii)
        T_to(ii) = T_to(jj)
        T_to(jj) = S_o_r
    End Sub
    ''' <summary>
    ''' Builds a capture list for the side Comp * CQJ into B_fr, B_to and Tri at 1..NbPr, dropping
    ''' captures the value and control tests reject. Candidates are gathered before
    ''' MAJ_cases_controlees runs, so generation does not read cca or ccc, and only the filter does.
    ''' No pushes, en passant or castles are produced.
    ''' </summary>
    Public Sub [Gen2_Q](ByVal CQJ As Integer, ByRef NbPr As Integer, ByRef B_fr() As Integer, ByRef B_to() As Integer, ByRef Tri() As Integer)
        ' N_Ch starts at 0 as a VB local Integer; COUP_fr and COUP_to take candidates at indices
        ' 1..18.
        Dim k, l, m, j, C, ind_fr, ind_to, N_Ch, COUP_fr(18), COUP_to(18) As Integer
        ' Initialize number of moves.
        NbPr = 0
        C = Comp * CQJ
        For k = 22 To 99
            ' Move from commented array points... we start our ranking at the back of the board
            If cp(k) = 1 Then
                ' get the piece type and real color
                j = fils(k) * C
                If j > 0 Then
                    Select Case j
                        Case Pio ' pawn
                            ' Pawns try only the two forward diagonals, Dep(3) and Dep(4) scaled
                            ' by C.
                            ind_fr = k + (Dep(3) * C)
                            ' pawn capture
                            If (cp(ind_fr) * fils(ind_fr) * C) < 0 Then
                                N_Ch = N_Ch + 1
                                COUP_fr(N_Ch) = k
                                COUP_to(N_Ch) = ind_fr
                            End If
                            ind_fr = k + (Dep(4) * C)
                            ' pawn capture
                            If (cp(ind_fr) * fils(ind_fr) * C) < 0 Then
                                N_Ch = N_Ch + 1
                                COUP_fr(N_Ch) = k
                                COUP_to(N_Ch) = ind_fr
                            End If
                        Case Cav ' knight
                            For m = 13 To 20
                                ind_fr = k + (Dep(m))
                                ' capture
                                If (cp(ind_fr) * fils(ind_fr) * C) < 0 Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                        Case Fou ' bishop
                            ' Sliders walk past empty squares and test only the square where the
                            ' ray stops.
                            For m = 3 To 6
                                ind_fr = k + (Dep(m))
                                ' unobstructed diagonal moves
                                While (fils(ind_fr) + cp(ind_fr) = 1)
                                    ind_fr = ind_fr + (Dep(m))
                                End While
                                ' capture
                                If (cp(ind_fr) * fils(ind_fr) * C) < 0 Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                        Case Tou ' rook
                            For m = 7 To 10
                                ind_fr = k + (Dep(m))
                                ' unobstructed orthogonal moves
                                While (fils(ind_fr) + cp(ind_fr) = 1)
                                    ind_fr = ind_fr + (Dep(m))
                                End While
                                ' capture
                                If (cp(ind_fr) * fils(ind_fr) * C) < 0 Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                        Case Dam ' queen
                            For m = 3 To 10
                                ind_fr = k + (Dep(m))
                                ' unobstructed moves
                                While (fils(ind_fr) + cp(ind_fr) = 1)
                                    ind_fr = ind_fr + (Dep(m))
                                End While
                                ' capture
                                If (cp(ind_fr) * fils(ind_fr) * C) < 0 Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                        Case Roi ' king
                            ' The king tries each neighbouring square for a capture; control of
                            ' that square is weighed in the filter below.
                            For m = 3 To 10
                                ind_fr = k + (Dep(m))
                                ' capture
                                If (cp(ind_fr) * fils(ind_fr) * C) < 0 Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                    End Select
                End If
            End If
        Next
        ' The control tables are refreshed here, after generation and before the filter reads
        ' them.
        MAJ_cases_controlees()
        For m = 1 To N_Ch
            ' Take the moves in the order they were generated
            ind_fr = COUP_fr(m)
            ind_to = COUP_to(m)
            ' value of the piece if it moves
            j = (fils(ind_fr) * C)
            ' value of the taken piece (if capture)
            l = (-fils(ind_to) * C)
            ' prise
            If (j <= (l + 200)) Then
                ' Here the mover is at most 200 above the victim (j <= l + 200). A target with
                ' zero control keeps Tri = l, while a controlled target keeps 30 + l - j unless
                ' the mover is valued 10000, in which case it is dropped. Example: 300 takes 100
                ' on a controlled square, so Tri = -170.
                If CQJ = 1 Then
                    If cca(ind_to) = 0 Then
                        NbPr = NbPr + 1
                        B_fr(NbPr) = ind_fr
                        B_to(NbPr) = ind_to
                        Tri(NbPr) = l
                    Else
                        If (j <> 10000) Then
                            NbPr = NbPr + 1
                            B_fr(NbPr) = ind_fr
                            B_to(NbPr) = ind_to
                            Tri(NbPr) = (30 + l - j)
                        End If
                    End If
                Else
                    If ccc(ind_to) = 0 Then
                        NbPr = NbPr + 1
                        B_fr(NbPr) = ind_fr
                        B_to(NbPr) = ind_to
                        Tri(NbPr) = l
                    Else
                        If (j <> 10000) Then
                            NbPr = NbPr + 1
                            B_fr(NbPr) = ind_fr
                            B_to(NbPr) = ind_to
                            Tri(NbPr) = (30 + l - j)
                        End If
                    End If
                End If
            Else
                ' Here the mover is worth more than victim + 200. It is kept with Tri = l only
                ' when the target has zero control, or with Tri = 30 when the mover is not 10000
                ' and the opposing count is below the own count; anything else is dropped, so NbPr
                ' can end below N_Ch.
                If CQJ = 1 Then
                    If (cca(ind_to) = 0) Then
                        NbPr = NbPr + 1
                        B_fr(NbPr) = ind_fr
                        B_to(NbPr) = ind_to
                        Tri(NbPr) = l
                    Else
                        If (j <> 10000) AndAlso ((cca(ind_to)) <= (ccc(ind_to) - 1)) Then
                            NbPr = NbPr + 1
                            B_fr(NbPr) = ind_fr
                            B_to(NbPr) = ind_to
                            Tri(NbPr) = 30
                        End If
                    End If
                Else
                    If (ccc(ind_to) = 0) Then
                        NbPr = NbPr + 1
                        B_fr(NbPr) = ind_fr
                        B_to(NbPr) = ind_to
                        Tri(NbPr) = l
                    Else
                        If (j <> 10000) AndAlso ((ccc(ind_to)) <= (cca(ind_to) - 1)) Then
                            NbPr = NbPr + 1
                            B_fr(NbPr) = ind_fr
                            B_to(NbPr) = ind_to
                            Tri(NbPr) = 30
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Works like Gen2_Q, but candidates also include pawn pushes and quiet knight and king steps,
    ''' held in local buffers of 128 slots, and the same value and control filter scores them into
    ''' Tri. Sliders still add only captures: their ray walk stops on a non-empty square, so cp = 1
    ''' with fils * C &lt;= 0 there can only mean an opposing piece. No castles or en passant are
    ''' generated.
    ''' </summary>
    Public Sub [Gen2_Q_Check](ByVal CQJ As Integer, ByRef NbPr As Integer, ByRef B_fr() As Integer, ByRef B_to() As Integer, ByRef Tri() As Integer)
        Dim k, l, m, j, C, ind_fr, ind_to, N_Ch, COUP_fr(128), COUP_to(128) As Integer
        ' Initialize number of moves.
        NbPr = 0
        C = Comp * CQJ
        For k = 22 To 99
            ' Move from commented array points... we start our ranking at the back of the board
            If cp(k) = 1 Then
                ' get the piece type and real color
                j = fils(k) * C
                If j > 0 Then
                    Select Case j
                        Case Pio ' pawn
                            ind_fr = k + (Dep(1) * C)
                            'generate quiet pawn moves 1 square forward
                            If (cp(ind_fr) + fils(ind_fr) = 1) Then
                                N_Ch = N_Ch + 1
                                COUP_fr(N_Ch) = k
                                COUP_to(N_Ch) = ind_fr
                            End If
                            ' Same start-row test as in Gen2: k + 25 * C must fall within 57..64.
                            If k + (25 * C) >= 57 And k + (25 * C) <= 64 Then
                                ind_fr = k + (Dep(2) * C)
                                'generate quiet pawn moves 2 squares forward
                                If (cp(ind_fr) + fils(ind_fr) = 1) And (fils(k + (Dep(1) * C)) = 0) Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            End If

                            ind_fr = k + (Dep(3) * C)
                            ' pawn capture
                            If (cp(ind_fr) * fils(ind_fr) * C) < 0 Then
                                N_Ch = N_Ch + 1
                                COUP_fr(N_Ch) = k
                                COUP_to(N_Ch) = ind_fr
                            End If
                            ind_fr = k + (Dep(4) * C)
                            ' pawn capture
                            If (cp(ind_fr) * fils(ind_fr) * C) < 0 Then
                                N_Ch = N_Ch + 1
                                COUP_fr(N_Ch) = k
                                COUP_to(N_Ch) = ind_fr
                            End If
                        Case Cav ' knight
                            For m = 13 To 20
                                ind_fr = k + (Dep(m))
                                ' Non Check
                                If (cp(ind_fr) = 1) And ((fils(ind_fr) * C) <= 0) Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                        Case Fou ' bishop
                            For m = 3 To 6
                                ind_fr = k + (Dep(m))
                                ' unobstructed diagonal moves
                                While (fils(ind_fr) + cp(ind_fr) = 1)
                                    ind_fr = ind_fr + (Dep(m))
                                End While
                                ' Non Check
                                If (cp(ind_fr) = 1) AndAlso ((fils(ind_fr) * C) <= 0) Then
                                    ' Reaching this point means the ray ended on a nonzero,
                                    ' opposing fils, since the walk stops only on a non-empty
                                    ' square.
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                        Case Tou ' rook
                            For m = 7 To 10
                                ind_fr = k + (Dep(m))
                                ' unobstructed orthogonal moves
                                While (fils(ind_fr) + cp(ind_fr) = 1)
                                    ind_fr = ind_fr + (Dep(m))
                                End While
                                ' Non Check
                                If (cp(ind_fr) = 1) AndAlso ((fils(ind_fr) * C) <= 0) Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                        Case Dam ' queen
                            For m = 3 To 10
                                ind_fr = k + (Dep(m))
                                ' unobstructed moves
                                While (fils(ind_fr) + cp(ind_fr) = 1)
                                    ind_fr = ind_fr + (Dep(m))
                                End While
                                ' Non Check
                                If (cp(ind_fr) = 1) AndAlso ((fils(ind_fr) * C) <= 0) Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                        Case Roi ' king
                            For m = 3 To 10
                                ind_fr = k + (Dep(m))
                                ' Non Check
                                If (cp(ind_fr) = 1) AndAlso ((fils(ind_fr) * C) <= 0) Then
                                    N_Ch = N_Ch + 1
                                    COUP_fr(N_Ch) = k
                                    COUP_to(N_Ch) = ind_fr
                                End If
                            Next
                    End Select
                End If
            End If
        Next
        ' The control tables are refreshed after generation, before the filter below reads them.
        MAJ_cases_controlees()
        For m = 1 To N_Ch
            ' Take the moves in the order they were generated
            ind_fr = COUP_fr(m)
            ind_to = COUP_to(m)
            ' value of the piece if it moves
            j = (fils(ind_fr) * C)
            ' value of the taken piece (if capture)
            l = (-fils(ind_to) * C)
            ' prise
            If (j <= (l + 200)) Then
                ' For a quiet candidate the target's fils is 0, so l is 0 and j <= 200 alone
                ' decides which branch applies.
                If CQJ = 1 Then
                    If cca(ind_to) = 0 Then
                        NbPr = NbPr + 1
                        B_fr(NbPr) = ind_fr
                        B_to(NbPr) = ind_to
                        Tri(NbPr) = l
                    Else
                        If (j <> 10000) Then
                            NbPr = NbPr + 1
                            B_fr(NbPr) = ind_fr
                            B_to(NbPr) = ind_to
                            Tri(NbPr) = (30 + l - j)
                        End If
                    End If
                Else
                    If ccc(ind_to) = 0 Then
                        NbPr = NbPr + 1
                        B_fr(NbPr) = ind_fr
                        B_to(NbPr) = ind_to
                        Tri(NbPr) = l
                    Else
                        If (j <> 10000) Then
                            NbPr = NbPr + 1
                            B_fr(NbPr) = ind_fr
                            B_to(NbPr) = ind_to
                            Tri(NbPr) = (30 + l - j)
                        End If
                    End If
                End If
            Else
                If CQJ = 1 Then
                    If cca(ind_to) = 0 Then
                        NbPr = NbPr + 1
                        B_fr(NbPr) = ind_fr
                        B_to(NbPr) = ind_to
                        Tri(NbPr) = l
                    Else
                        ' Unlike Gen2_Q, a controlled target where the opposing count is not below
                        ' the own count is still kept; a mover valued 10000 onto any controlled
                        ' square is still dropped.
                        If (j <> 10000) Then
                            If cca(ind_to) <= (ccc(ind_to) - 1) Then
                                NbPr = NbPr + 1
                                B_fr(NbPr) = ind_fr
                                B_to(NbPr) = ind_to
                                Tri(NbPr) = 30
                            Else
                                NbPr = NbPr + 1
                                B_fr(NbPr) = ind_fr
                                B_to(NbPr) = ind_to
                            End If
                        End If
                    End If
                Else
                    ' Mirror of the branch above for the other side, with ccc and cca swapped.
                    If (ccc(ind_to) = 0) Then
                        NbPr = NbPr + 1
                        B_fr(NbPr) = ind_fr
                        B_to(NbPr) = ind_to
                        Tri(NbPr) = l
                    Else
                        If (j <> 10000) Then
                            If ccc(ind_to) <= (cca(ind_to) - 1) Then
                                NbPr = NbPr + 1
                                B_fr(NbPr) = ind_fr
                                B_to(NbPr) = ind_to
                                Tri(NbPr) = 30
                            Else
                                NbPr = NbPr + 1
                                B_fr(NbPr) = ind_fr
                                B_to(NbPr) = ind_to
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Both tables are cleared together, so each mean HHs \ HHn starts again from a zero count,
    ''' which Gen2 treats as no history bonus.
    ''' </summary>
    Public Sub Clear_HH()
        Dim k, d, t As Integer
        ' Indices 1..64 and every depth slot from 1, those added by Increase_HH too, are zeroed.
        ' Index 0 keeps its values.
        For d = 1 To 64
            For k = 1 To 64
                For t = 1 To UBound(HHs, 3)
                    HHs(d, k, t) = 0
                    HHn(d, k, t) = 0
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Records one history sample for a from/to square pair at depth Hdepth: HHs gains Score + 10 *
    ''' Search.depth_max and HHn gains 1, so the mean Gen2 reads carries that offset. Example: Score
    ''' 40 with depth_max 6 adds 100. Hdepth must lie within the third bound, which Increase_HH
    ''' grows.
    ''' </summary>
    Public Sub HH_new(ByVal c_d As Integer, ByVal c_a As Integer, ByVal Hdepth As Integer, ByVal Score As Integer)
        Dim d, a As Integer
        d = trc(c_d)
        a = trc(c_a)
        HHs(d, a, Hdepth) += (Score + (10 * Search.depth_max))
        HHn(d, a, Hdepth) += 1
    End Sub
    ''' <summary>
    ''' Resizes the depth dimension to 0..d. ReDim Preserve may change only the last dimension,
    ''' which is the one changed here, and it keeps existing entries, while a smaller d drops the
    ''' higher slots.
    ''' </summary>
    Public Sub Increase_HH(ByVal d As Integer)
        ReDim Preserve HHs(64, 64, d), HHn(64, 64, d)
    End Sub
End Module
