''' <summary>
''' Generates and orders chess moves on a mailbox board whose playing squares run from 22 (a1) to 99
''' (h8), where cp is 1 on board squares and fils holds signed piece values, positive for white.
''' Gen2 builds the full list for depth d and scores each move in Ord. The score draws on
''' piece-square tables, capture balance against the attack counts cca and ccc, a history average,
''' and bonuses tied to the current best line and the previous one. take_Next_Move then brings the
''' highest remaining score forward one index at a time. Gen2_Q builds a filtered list of captures
''' for quiescence, and take_Next_MoveQS picks from it the same way. HHs and HHn are shared by
''' HH_new, Gen2, Clear_HH and Increase_HH; Increase_HH must grow their depth dimension before a
''' deeper depth is indexed.
''' </summary>
Module Generation
    ''' <summary>
    ''' Summed ordering score per from-square, to-square and depth, both squares mapped by trc to
    ''' 1..64.
    ''' </summary>
    Private HHs(64, 64, 16) As Integer
    ''' <summary>
    ''' Count of HH_new updates per entry; while it is zero Gen2 adds no history bonus for that
    ''' move.
    ''' </summary>
    Private HHn(64, 64, 16) As Integer

    ''' <summary>
    ''' Fills T_fr, T_to and Ord from index 1 to N with the moves of the side to move at depth d;
    ''' nothing here tests whether the mover's own king is left in check. Most entries of Ord are
    ''' only added to, so Ord must already hold zeros at 1..N. Proq(d) and Groq(d) end as the list
    ''' index of the matching castling move, or 0.
    ''' </summary>
    Sub Gen2(ByVal d As Byte, ByRef N As Byte, ByRef T_fr() As Byte, ByRef T_to() As Byte, ByRef Ord() As Integer)
        Dim b, c, e, f As Byte
        Dim a As Integer
        Proq(d) = 0
        Groq(d) = 0
        N = 0
        Dim C_Q_J As Short = CQJ(d)
        ' C_Q_J of 1 selects the engine's side, and Comp is the engine's color, so Comp_Tour is +1
        ' when white moves and -1 when black moves; multiplying fils by it makes the mover's
        ' pieces positive.
        Dim Comp_Tour As Short = Comp * C_Q_J
        'Debutants
        Dim i, j, k, l, q As Byte
        For i = 22 To 99
            If cp(i) = 1 Then
                Dim fils1 As Short = fils(i) * Comp_Tour
                If fils1 > 0 Then
                    Select Case fils1
                        Case Pio
                            'Pr Avancée Initiale
                            j = i + Dep(1) * Comp_Tour
                            ' The sum is 1 for an empty board square (cp 1, fils 0), which a
                            ' single push needs.
                            If cp(j) + fils(j) = 1 Then
                                N += 1
                                T_fr(N) = i
                                T_to(N) = j
                                ' Pushes deep into the far half get a flat 50. For white, (j - 57)
                                ' >= 15 means j >= 72, from a6 onward. For black it means j <= 42,
                                ' so a push to 42 scores but one to 43 gives -14 and does not.
                                If (j - 57) * Comp_Tour >= 15 Then Ord(N) = 50
                            End If
                            'Pr Avancée Doublée
                            If i + 25 * Comp_Tour >= 57 AndAlso i + 25 * Comp_Tour <= 64 Then
                                ' The test above passes only from the starting rank: for white, i
                                ' + 25 falls in 57..64 for i = 32..39 (a2..h2); for black, i - 25
                                ' does so for i = 82..89 (a7..h7). The square passed over must
                                ' also be empty.
                                j = i + Dep(2) * Comp_Tour
                                If cp(j) + fils(j) = 1 Then
                                    If fils(i + Dep(1) * Comp_Tour) = 0 Then
                                        N += 1
                                        T_fr(N) = i
                                        T_to(N) = j
                                    End If
                                End If
                            End If
                            ' Dep(3) and Dep(4) are scaled by Comp_Tour so each side captures
                            ' diagonally forward; cp*fils*Comp_Tour is negative only for an enemy
                            ' piece on the board.
                            For q = 3 To 4
                                j = i + Dep(q) * Comp_Tour
                                If cp(j) * fils(j) * Comp_Tour < 0 Then
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                End If
                                ' P_e_P(d - 1) holds the square passed over by a double step on
                                ' the previous ply, so stepping diagonally onto it is the en
                                ' passant capture; the square is empty, so the scoring below
                                ' treats it as a non-capture.
                                If j = P_e_P(d - 1) Then
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                End If
                            Next
                        Case Cav
                            ' Knight offsets Dep(13)..Dep(20) are used unscaled; a target is kept
                            ' when it is on the board and holds no piece of the mover
                            ' (fils*Comp_Tour <= 0).
                            For q = 13 To 20
                                j = i + Dep(q)
                                If cp(j) = 1 AndAlso fils(j) * Comp_Tour <= 0 Then
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                End If
                            Next
                        Case Fou
                            For q = 3 To 6
                                j = i + Dep(q)
                                ' The ray adds one move per empty board square, then one capture
                                ' if the first blocker is an enemy; an own piece or the border
                                ' ends the ray with nothing more.
                                While fils(j) + cp(j) = 1
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                    j += Dep(q)
                                End While
                                If cp(j) * fils(j) * Comp_Tour < 0 Then
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                End If
                            Next
                        Case Tou
                            ' Same ray walk over Dep(7)..Dep(10).
                            For q = 7 To 10
                                j = i + Dep(q)
                                While fils(j) + cp(j) = 1
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                    j += Dep(q)
                                End While
                                If cp(j) * fils(j) * Comp_Tour < 0 Then
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                End If
                            Next
                        Case Dam
                            'Deplacements
                            For q = 3 To 10
                                j = i + Dep(q)
                                While fils(j) + cp(j) = 1
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                    j += Dep(q)
                                End While
                                If cp(j) * fils(j) * Comp_Tour < 0 Then
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                End If
                            Next
                        Case Roi
                            ' The eight directions of the queen, one step each.
                            For q = 3 To 10
                                j = i + Dep(q)
                                If cp(j) = 1 AndAlso fils(j) * Comp_Tour <= 0 Then
                                    N += 1
                                    T_fr(N) = i
                                    T_to(N) = j
                                End If
                            Next
                            j = i + Dep(11)
                            ' Castling toward i + Dep(11) needs that square and both of its
                            ' neighbours empty and a piece worth 500 of the mover's color at j -
                            ' 2.
                            If fils(j) + cp(j) = 1 AndAlso fils(j + 1) = 0 AndAlso fils(j - 1) = 0 AndAlso fils(j - 2) * Comp_Tour = 500 Then
                                If C_Q_J = 1 Then
                                    ' The engine's side checks deja_Groq and requires zero in cca
                                    ' on the king's square and the next two toward the target.
                                    ' Groq(d) records the list index, and the fixed 70 puts the
                                    ' move early.
                                    If deja_Groq = 0 AndAlso cca(i) = 0 AndAlso cca(i - 1) = 0 AndAlso cca(i - 2) = 0 Then
                                        N += 1
                                        T_fr(N) = i
                                        T_to(N) = j
                                        Groq(d) = N
                                        Ord(N) = 70
                                    End If
                                Else
                                    ' The opponent's side uses its own flag deja_G_roque_adver and
                                    ' the ccc counts instead.
                                    If deja_G_roque_adver = 0 AndAlso ccc(i) = 0 AndAlso ccc(i - 1) = 0 AndAlso ccc(i - 2) = 0 Then
                                        N += 1
                                        T_fr(N) = i
                                        T_to(N) = j
                                        Groq(d) = N
                                        Ord(N) = 70
                                    End If
                                End If
                            End If
                            j = i + Dep(12)
                            ' Castling toward i + Dep(12) needs j - 1 empty and the 500 piece at j
                            ' + 1; its 80 ranks it above the other castle.
                            If fils(j) + cp(j) = 1 AndAlso fils(j - 1) = 0 AndAlso fils(j + 1) * Comp_Tour = 500 Then
                                If C_Q_J = 1 Then
                                    If deja_Proq = 0 AndAlso cca(i) = 0 AndAlso cca(i + 1) = 0 AndAlso cca(i + 2) = 0 Then
                                        N += 1
                                        T_fr(N) = i
                                        T_to(N) = j
                                        Proq(d) = N
                                        Ord(N) = 80
                                    End If
                                Else
                                    If deja_P_roque_adver = 0 AndAlso ccc(i) = 0 AndAlso ccc(i + 1) = 0 AndAlso ccc(i + 2) = 0 Then
                                        N += 1
                                        T_fr(N) = i
                                        T_to(N) = j
                                        Proq(d) = N
                                        Ord(N) = 80
                                    End If
                                End If
                            End If
                    End Select
                End If
            End If
        Next
        ' Adds the table value at the target minus that at the origin, using the _b tables when
        ' white moves and the _n tables when black moves. Negating fils in the black branch lets
        ' the same Case labels match.
        If Comp_Tour = 1 Then
            For i = 1 To N
                Dim x As Short = fils(T_fr(i))
                Select Case x
                    Case Pio
                        Ord(i) += Pio_b(T_to(i)) - Pio_b(T_fr(i))
                    Case Cav
                        Ord(i) += Cav_b(T_to(i)) - Cav_b(T_fr(i))
                    Case Fou
                        Ord(i) += Fou_b(T_to(i)) - Fou_b(T_fr(i))
                    Case Tou
                        Ord(i) += Tou_b(T_to(i)) - Tou_b(T_fr(i))
                    Case Dam
                        Ord(i) += Dam_b(T_to(i)) - Dam_b(T_fr(i))
                    Case Roi
                        Ord(i) += Roi_b(T_to(i)) - Roi_b(T_fr(i))
                End Select
            Next
        Else
            For i = 1 To N
                Dim x As Short = -fils(T_fr(i))
                Select Case x
                    Case Pio
                        Ord(i) += Pio_n(T_to(i)) - Pio_n(T_fr(i))
                    Case Cav
                        Ord(i) += Cav_n(T_to(i)) - Cav_n(T_fr(i))
                    Case Fou
                        Ord(i) += Fou_n(T_to(i)) - Fou_n(T_fr(i))
                    Case Tou
                        Ord(i) += Tou_n(T_to(i)) - Tou_n(T_fr(i))
                    Case Dam
                        Ord(i) += Dam_n(T_to(i)) - Dam_n(T_fr(i))
                    Case Roi
                        Ord(i) += Roi_n(T_to(i)) - Roi_n(T_fr(i))
                End Select
            Next
        End If

        For i = 1 To N
            b = T_fr(i)
            e = T_to(i)
            Dim Avant As Short = fils(b) * Comp_Tour
            Dim Apres As Short = -fils(e) * Comp_Tour
            ' Avant is the mover's value and Apres the captured value, both positive for a
            ' capture. A target worth 10000 gets no capture score, and Apres of 0 marks a
            ' non-capture, handled further down.
            If Apres <> 10000 AndAlso Apres <> 0 Then
                ' A capture by a piece worth at most the target plus 10 earns the full target
                ' value on a square the other side does not cover (cca for the engine, ccc for the
                ' opponent). Otherwise it earns the balance plus 30: 300 taking 500 on a covered
                ' square adds 230.
                If Avant <= Apres + 320 - 310 Then
                    If C_Q_J = 1 Then
                        If cca(e) = 0 Then
                            Ord(i) += Apres
                        Else
                            Ord(i) += Apres - Avant + 30
                        End If
                    Else
                        If ccc(e) = 0 Then
                            Ord(i) += Apres
                        Else
                            Ord(i) += Apres - Avant + 30
                        End If
                    End If
                Else
                    ' A capture by a piece worth more than that keeps the full value on an
                    ' uncovered square. It gets a flat 30 when the mover's count there is larger
                    ' than the other side's, and otherwise adds the loss: 500 taking 100 with
                    ' counts 2 and 2 adds -400.
                    If C_Q_J = 1 Then
                        If cca(e) = 0 Then
                            Ord(i) += Apres
                        ElseIf cca(e) <= ccc(e) - 1 Then
                            Ord(i) += 30
                        Else
                            Ord(i) += Apres - Avant
                        End If
                    Else
                        If ccc(e) = 0 Then
                            Ord(i) += Apres
                        ElseIf ccc(e) <= cca(e) - 1 Then
                            Ord(i) += 30
                        Else
                            Ord(i) += Apres - Avant
                        End If
                    End If
                End If


            ElseIf Apres = 0 Then
                ' Non-captures, castling and en passant included, gain the piece value when
                ' leaving a covered square for an uncovered one, or 100 when the destination count
                ' is smaller than the mover's own. They lose the piece value when leaving an
                ' uncovered square for a covered one.
                If C_Q_J = 1 Then
                    If cca(b) <> 0 Then
                        If cca(e) = 0 Then 'Une Piece attaquee peut changer un pion mal defendu
                            Ord(i) += Avant
                        ElseIf cca(e) <= ccc(e) - 1 Then
                            Ord(i) += 100
                        End If
                    End If
                    If cca(b) = 0 Then
                        If cca(e) <> 0 Then
                            Ord(i) -= Avant
                        End If
                    End If
                Else
                    If ccc(b) <> 0 Then
                        If ccc(e) = 0 Then 'Une Piece attaquee peut changer un pion mal defendu
                            Ord(i) += Avant
                        ElseIf ccc(e) <= cca(e) - 1 Then
                            Ord(i) += 100
                        End If
                    End If
                    If ccc(b) = 0 Then
                        If ccc(e) <> 0 Then
                            Ord(i) -= Avant
                        End If
                    End If
                End If


            End If
        Next


        'Tri FIN
        Dim Beta1, Beta2 As Integer
        Beta1 = 100
        ' Beta1 doubles for each leading ply where the current line matches tab_best_move. After
        ' the decrement, k counts those plies, because a For variable ends one past its limit.
        ' Example: d = 4 with all three earlier plies matching gives Beta1 = 800 and k = 3; a
        ' mismatch at ply 2 gives Beta1 = 200 and k = 1.
        For k = 1 To d - 1
            If tab_actuelle_variante_from(k) <> tab_best_move_from(k) OrElse tab_actuelle_variante_to(k) <> tab_best_move_to(k) Then Exit For
            Beta1 *= 2
        Next
        k -= 1
        Beta2 = 100
        ' Same count against old_best_move, giving Beta2 and l.
        For l = 1 To d - 1
            If tab_actuelle_variante_from(l) <> old_best_move_from(l) OrElse tab_actuelle_variante_to(l) <> old_best_move_to(l) Then Exit For
            Beta2 *= 2
        Next
        l -= 1
        ' The best moves stored at this depth in both lines, compared with each generated move
        ' below.
        b = tab_best_move_from(d) : e = tab_best_move_to(d)
        c = old_best_move_from(d) : f = old_best_move_to(d)
        For i = 1 To N
            Dim hfrom, hto As Short
            hfrom = trc(T_fr(i))
            hto = trc(T_to(i))
            ' History bonus: integer average of the scores HH_new summed for this move at depth d.
            a = HHn(hfrom, hto, d)
            'Historique
            If a > 0 Then Ord(i) += HHs(hfrom, hto, d) \ a
            'KILLER 1
            Dim beta12 As Integer = Beta1
            ' Every move gets Beta1 - 100, so only the match changes the order. When the whole
            ' line agrees, the stored best move gets Beta1 * d instead: with d = 3 and k = 2,
            ' Beta1 = 400, that move adds 1100 and the rest add 300.
            If k = d - 1 AndAlso T_fr(i) = b AndAlso T_to(i) = e Then beta12 = Beta1 * d
            Ord(i) += beta12 - 100
            'KILLER 2
            Dim beta22 As Integer = Beta2
            ' Same bonus from the previous best line.
            If l = d - 1 AndAlso T_fr(i) = c AndAlso T_to(i) = f Then beta22 = Beta2 * d
            Ord(i) += beta22 - 100
        Next

    End Sub

    ''' <summary>
    ''' One step of selection sort: the highest Ord among ii..N is swapped into ii. Calling it with
    ''' ii = 1, 2, ... yields moves best first without sorting the whole list first. The strict
    ''' comparison keeps the lower index on ties.
    ''' </summary>
    Sub take_Next_Move(ByVal ii As Byte, ByVal N As Byte, ByVal d As Byte, ByRef T_fr() As Byte, ByRef T_to() As Byte, ByRef Ord() As Integer)
        Dim tmp As Integer
        Dim jmax As Byte = ii
        For ji As Byte = ii To N - 1
            If Ord(ji + 1) > Ord(jmax) Then jmax = ji + 1
        Next
        tmp = Ord(ii) : Ord(ii) = Ord(jmax) : Ord(jmax) = tmp
        Dim tmp1 As Byte
        tmp1 = T_fr(ii) : T_fr(ii) = T_fr(jmax) : T_fr(jmax) = tmp1
        tmp1 = T_to(ii) : T_to(ii) = T_to(jmax) : T_to(jmax) = tmp1
        ' Without this swap, Proq(d) and Groq(d) would point at a different move once their entry
        ' is moved.
        If Proq(d) = ii Then
            Proq(d) = jmax
        ElseIf Proq(d) = jmax Then
            Proq(d) = ii
        End If
        If Groq(d) = ii Then
            Groq(d) = jmax
        ElseIf Groq(d) = jmax Then
            Groq(d) = ii
        End If
    End Sub
    ''' <summary>
    ''' Same selection step for the quiescence list, with Short scores and no castling indices to
    ''' carry along.
    ''' </summary>
    Sub take_Next_MoveQS(ByVal ii As Byte, ByVal N As Byte, ByRef T_fr() As Byte, ByRef T_to() As Byte, ByRef Ord() As Short)
        Dim tmp As Short
        Dim jmax As Byte = ii
        For ji As Byte = ii To N - 1
            If Ord(ji + 1) > Ord(jmax) Then jmax = ji + 1
        Next
        tmp = Ord(ii) : Ord(ii) = Ord(jmax) : Ord(jmax) = tmp
        Dim tmp1 As Byte
        tmp1 = T_fr(ii) : T_fr(ii) = T_fr(jmax) : T_fr(jmax) = tmp1
        tmp1 = T_to(ii) : T_to(ii) = T_to(jmax) : T_to(jmax) = tmp1
    End Sub

    ''' <summary>
    ''' Collects captures for the side C_Q_J into local lists, then copies to B_fr, B_to and Tri
    ''' (indices 1 to NbPr) those the counts do not mark as losing. No pushes, promotions, en
    ''' passant or castling are produced here.
    ''' </summary>
    Sub Gen2_Q(ByVal C_Q_J As Short, ByRef NbPr As Byte, ByRef B_fr() As Byte, ByRef B_to() As Byte, ByRef Tri() As Short, ByVal GAlpha As Integer, ByVal GVal As Integer)
        Dim cl, ci As Byte
        Dim C_Q_Jt As Short
        Dim cly, k, N As Byte
        ' Room for 32 captures (indices 1 to 32), as many as the lists Quiescence hands in hold.
        Dim T_fr(32) As Byte
        Dim T_to(32) As Byte
        NbPr = 0
        ' Mover's color sign, as Comp_Tour in Gen2; only the pawn offsets are scaled by it.
        C_Q_Jt = Comp * C_Q_J
        For cly = 22 To 99
            If cp(cly) = 1 Then
                Dim c_prise As Short = fils(cly) * C_Q_Jt
                If c_prise > 0 Then
                    Select Case c_prise
                        Case Pio
                            'Pr prise Pion
                            ci = cly + Dep(3) * C_Q_Jt
                            If cp(ci) * fils(ci) * C_Q_Jt < 0 Then
                                N += 1
                                T_fr(N) = cly
                                T_to(N) = ci
                            End If
                            ci = cly + Dep(4) * C_Q_Jt
                            If cp(ci) * fils(ci) * C_Q_Jt < 0 Then
                                N += 1
                                T_fr(N) = cly
                                T_to(N) = ci
                            End If
                        Case Cav
                            For k = 13 To 20
                                ci = cly + Dep(k)
                                If cp(ci) * fils(ci) * C_Q_Jt < 0 Then
                                    N += 1
                                    T_fr(N) = cly
                                    T_to(N) = ci
                                End If
                            Next
                        Case Fou
                            For k = 3 To 6
                                ci = cly + Dep(k)
                                ' Empty squares are passed over without adding moves; only the
                                ' first blocker can be taken.
                                While fils(ci) + cp(ci) = 1
                                    ci += Dep(k)
                                End While
                                If cp(ci) * fils(ci) * C_Q_Jt < 0 Then
                                    N += 1
                                    T_fr(N) = cly
                                    T_to(N) = ci
                                End If
                            Next
                        Case Tou
                            For k = 7 To 10
                                ci = cly + Dep(k)
                                While fils(ci) + cp(ci) = 1
                                    ci += Dep(k)
                                End While
                                If cp(ci) * fils(ci) * C_Q_Jt < 0 Then
                                    N += 1
                                    T_fr(N) = cly
                                    T_to(N) = ci
                                End If
                            Next
                        Case Dam
                            For k = 3 To 10
                                ci = cly + Dep(k)
                                While fils(ci) + cp(ci) = 1
                                    ci += Dep(k)
                                End While
                                If cp(ci) * fils(ci) * C_Q_Jt < 0 Then
                                    N += 1
                                    T_fr(N) = cly
                                    T_to(N) = ci
                                End If
                            Next
                        Case Roi
                            For k = 3 To 10
                                ci = cly + Dep(k)
                                ' King captures are single steps.
                                If cp(ci) * fils(ci) * C_Q_Jt < 0 Then
                                    N += 1
                                    T_fr(N) = cly
                                    T_to(N) = ci
                                End If
                            Next
                    End Select
                End If
            End If
        Next
        For cly = 1 To N
            ci = T_fr(cly)
            cl = T_to(cly)
            Dim Avant As Short = fils(ci) * C_Q_Jt
            Dim Apres As Short = -fils(cl) * C_Q_Jt
            ' A mover worth at most the target plus 10 is kept, scored Apres on a square the other
            ' side does not cover and Apres - Avant + 30 otherwise. A mover worth 10000 is dropped
            ' whenever the square is covered.
            If Avant <= Apres + 320 - 310 Then
                If C_Q_J = 1 Then
                    If cca(cl) = 0 Then
                        NbPr += 1
                        B_fr(NbPr) = ci
                        B_to(NbPr) = cl
                        Tri(NbPr) = Apres
                    ElseIf Avant <> 10000 Then
                        NbPr += 1
                        B_fr(NbPr) = ci
                        B_to(NbPr) = cl
                        Tri(NbPr) = Apres - Avant + 30
                    End If
                Else
                    If ccc(cl) = 0 Then
                        NbPr += 1
                        B_fr(NbPr) = ci
                        B_to(NbPr) = cl
                        Tri(NbPr) = Apres
                    ElseIf Avant <> 10000 Then
                        NbPr += 1
                        B_fr(NbPr) = ci
                        B_to(NbPr) = cl
                        Tri(NbPr) = Apres - Avant + 30
                    End If
                End If
            Else
                ' Otherwise the capture stays only on an uncovered square, scored Apres, or where
                ' the mover's count exceeds the other's, scored 30. For example, 500 taking 100
                ' with counts 1 and 1 is dropped.
                If C_Q_J = 1 Then
                    If cca(cl) = 0 Then
                        NbPr += 1
                        B_fr(NbPr) = ci
                        B_to(NbPr) = cl
                        Tri(NbPr) = Apres
                    ElseIf Avant <> 10000 Then
                        If cca(cl) <= ccc(cl) - 1 Then
                            NbPr += 1
                            B_fr(NbPr) = ci
                            B_to(NbPr) = cl
                            Tri(NbPr) = 30
                        End If
                    End If
                Else
                    If ccc(cl) = 0 Then
                        NbPr += 1
                        B_fr(NbPr) = ci
                        B_to(NbPr) = cl
                        Tri(NbPr) = Apres
                    ElseIf Avant <> 10000 Then
                        If ccc(cl) <= cca(cl) - 1 Then
                            NbPr += 1
                            B_fr(NbPr) = ci
                            B_to(NbPr) = cl
                            Tri(NbPr) = 30
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Zeroes indices 1..64 for both squares and 1 up to the current depth bound; index 0 of each
    ''' dimension is left as it was.
    ''' </summary>
    Sub Clear_HH()
        For i As Byte = 1 To 64
            For j As Byte = 1 To 64
                For k As Byte = 1 To UBound(HHs, 3)
                    HHs(i, j, k) = 0
                    HHn(i, j, k) = 0
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Adds Score to the running sum for this move at depth Hdepth, clamps it near the Integer
    ''' limits, then adds 10 * depth_max and raises the count that Gen2 divides by. The clamp leaves
    ''' 20001 below Integer.MaxValue, so 10 * depth_max stays in range while depth_max is at most
    ''' 2000. Hdepth must be within the current depth bound.
    ''' </summary>
    Sub HH_new(ByVal c1 As Integer, ByVal c2 As Integer, ByVal Hdepth As Integer, ByVal Score As Integer)
        Dim from_square, to_square As Byte
        Dim v As Integer
        from_square = trc(c1) : to_square = trc(c2)
        v = HHs(from_square, to_square, Hdepth) + Score
        If v > 2147463646 Then
            v = 2147463646
        ElseIf v < -2147463646 Then
            v = -2147463646
        End If
        HHs(from_square, to_square, Hdepth) = v + 10 * depth_max
        HHn(from_square, to_square, Hdepth) += 1

    End Sub
    Sub Increase_HH(ByVal d As Byte)
        ' ReDim Preserve may change only the last dimension, which is depth here; existing entries
        ' keep their values, and a smaller d drops the deeper ones.
        ReDim Preserve HHs(64, 64, d), HHn(64, 64, d)
    End Sub

End Module
