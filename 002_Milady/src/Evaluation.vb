''' <summary>
''' Scores a position held in the global array fils (squares 22 to 99) for the side whose values
''' times Comp are positive, then multiplies by QuiJoue for the side to move. MAJ_cases_controlees
''' fills the per-square reach counts ccc and cca. Eval_Securite_Roi and New_eval only read those
''' counts, so it has to run on the current position first. New_eval drives the rest: it calls
''' Eval_Material, then Eval_Phase, then Eval_Securite_Roi, feeding each call's ByRef results into
''' the next. It adds square-table, mobility, centre and Pio-structure terms, and leaves as soon as
''' the running score lies far enough outside Alpha..Beta. Eval_Simp is a separate plain sum of
''' fils.
''' </summary>
Module Evaluation

    ''' <summary>
    ''' Rebuilds ccc and cca, which count for each square how many pieces of each side reach it: ccc
    ''' for pieces whose fils*Comp is positive, cca for negative ones. A reached square receives
    ''' cp(x) rather than 1, so a square whose cp is 0 gains nothing. Sliding cases walk one Dep
    ''' direction while fils(x)+cp(x) equals 1, which holds for an empty square (fils 0) with cp 1.
    ''' They then also count the square that stopped them, so a blocking square of either side
    ''' counts as reached.
    ''' </summary>
    Public Sub MAJ_cases_controlees()

        ' Clearing 78 entries from index 22 covers 22 through 99, exactly the squares the loop
        ' below visits. Every update after this is +=, so without the clear the counts would pile
        ' up from one call to the next.
        Array.Clear(ccc, 22, 78)
        Array.Clear(cca, 22, 78)

        For i = 22 To 99

            ' The product is non-zero only for a square that has both a value and a non-zero cp.
            ' Multiplying fils by Comp folds the side in: the positive cases feed ccc (the Comp
            ' side) and the negative cases feed cca.
            If cp(i) * fils(i) <> 0 Then

                Dim x As Integer
                Dim temp As Integer = fils(i) * Comp

                Select Case temp

                    Case Pio
                        ' temp = Pio means fils has the sign of Comp, so Comp*Dep(j) equals
                        ' sign(fils)*Dep(j). A positive-valued square therefore always steps by
                        ' +Dep(3) and +Dep(4), and a negative one by -Dep, whichever side Comp is.
                        ' The -Pio case below keeps the same rule by using -Comp.
                        For j = 3 To 4
                            x = i + Comp * Dep(j)
                            ccc(x) += cp(x)
                        Next
                    Case Cav
                        ' Single steps over the eight offsets Dep(13) to Dep(20), with no blocking
                        ' test. The same offsets are used without a sign flip for both sides.
                        For j = 13 To 20
                            x = i + Dep(j)
                            ccc(x) += cp(x)
                        Next
                    Case Fou
                        For j = 3 To 6
                            x = i + Dep(j)
                            ' The walk continues over empty squares and also through a square
                            ' whose fils*Comp is 1000 with cp 1, since 1000+1 = 1001. Squares
                            ' beyond a same-side 1000 value therefore keep being counted. Example
                            ' with Comp = 1: fils(x) = 1000 and cp(x) = 1 give 1001, so x moves
                            ' on. fils(x) = -1000 gives -999 on both tests, so the walk stops
                            ' there.
                            Do While fils(x) + cp(x) = 1 OrElse fils(x) * Comp + cp(x) = 1001
                                ccc(x) += cp(x)
                                x += Dep(j)
                            Loop
                            ' At this point x is the first square that is neither empty nor
                            ' see-through, and it is counted too, whoever owns it. When cp(x) is 0
                            ' the addition changes nothing, so a walk ending on such a square
                            ' leaves no trace.
                            ccc(x) += cp(x)
                        Next
                    Case Tou
                        For j = 7 To 10
                            x = i + Dep(j)
                            ' Tou walks Dep(7) to Dep(10). Here the see-through values are 500 and
                            ' 1000 times Comp, giving sums 501 and 1001.
                            Do While fils(x) + cp(x) = 1 OrElse (fils(x) * Comp + cp(x) = 501 OrElse fils(x) * Comp + cp(x) = 1001)
                                ccc(x) += cp(x)
                                x += Dep(j)
                            Loop
                            ccc(x) += cp(x)
                        Next
                    Case Dam
                        For j = 3 To 6
                            x = i + Dep(j)
                            ' Both direction sets are walked. On Dep(3) to Dep(6) the see-through
                            ' values are 1000 and 310 times Comp (sums 1001 and 311), so a 310
                            ' value is passed through here but not in the Fou case. On Dep(7) to
                            ' Dep(10) they are 500 and 1000, as for Tou.
                            Do While fils(x) + cp(x) = 1 OrElse (fils(x) * Comp + cp(x) = 1001 OrElse fils(x) * Comp + cp(x) = 311)
                                ccc(x) += cp(x)
                                x += Dep(j)
                            Loop
                            ccc(x) += cp(x)
                        Next
                        For j = 7 To 10
                            x = i + Dep(j)
                            Do While fils(x) + cp(x) = 1 OrElse (fils(x) * Comp + cp(x) = 501 OrElse fils(x) * Comp + cp(x) = 1001)
                                ccc(x) += cp(x)
                                x += Dep(j)
                            Loop
                            ccc(x) += cp(x)
                        Next

                    Case Roi
                        ' Eight single steps, Dep(3) to Dep(10), with no sliding and no blocking
                        ' test.
                        For j = 3 To 10
                            x = i + Dep(j)
                            ccc(x) += cp(x)
                        Next

                    Case -Pio
                        For j = 3 To 4
                            ' Mirror of the Pio case. Here fils has the sign of -Comp, so
                            ' -Comp*Dep(j) is again sign(fils)*Dep(j), and the reach goes to cca.
                            x = i - Comp * Dep(j)
                            cca(x) += cp(x)
                        Next
                    Case -Cav
                        For j = 13 To 20
                            x = i + Dep(j)
                            cca(x) += cp(x)
                        Next
                    Case -Fou
                        For j = 3 To 6
                            x = i + Dep(j)
                            ' The sums for the other side are shifted the same way: -999 is
                            ' fils*Comp = -1000 plus cp 1, and -499 and -309 stand likewise for
                            ' -500 and -310. The see-through rules therefore apply to that side's
                            ' own values exactly as they do for the Comp side.
                            Do While fils(x) + cp(x) = 1 OrElse fils(x) * Comp + cp(x) = -999
                                cca(x) += cp(x)
                                x += Dep(j)
                            Loop
                            cca(x) += cp(x)
                        Next
                    Case -Tou
                        For j = 7 To 10
                            x = i + Dep(j)
                            Do While fils(x) + cp(x) = 1 OrElse (fils(x) * Comp + cp(x) = -499 OrElse fils(x) * Comp + cp(x) = -999)
                                cca(x) += cp(x)
                                x += Dep(j)
                            Loop
                            cca(x) += cp(x)
                        Next
                    Case -Dam
                        For j = 3 To 6
                            x = i + Dep(j)
                            ' -309 comes from a -310 value plus cp 1, the counterpart of 311 in
                            ' the Dam case above.
                            Do While fils(x) + cp(x) = 1 OrElse (fils(x) * Comp + cp(x) = -999 OrElse fils(x) * Comp + cp(x) = -309)
                                cca(x) += cp(x)
                                x += Dep(j)
                            Loop
                            cca(x) += cp(x)
                        Next
                        For j = 7 To 10
                            x = i + Dep(j)
                            Do While fils(x) + cp(x) = 1 OrElse (fils(x) * Comp + cp(x) = -499 OrElse fils(x) * Comp + cp(x) = -999)
                                cca(x) += cp(x)
                                x += Dep(j)
                            Loop
                            cca(x) += cp(x)
                        Next

                    Case -Roi
                        ' cca collects the other side's reach. Eval_Securite_Roi tests cca(col) =
                        ' 0 to keep a Comp-side piece only when the other side does not reach its
                        ' square. New_eval uses cca for mobility and centre control.
                        For j = 3 To 10
                            x = i + Dep(j)
                            cca(x) += cp(x)
                        Next

                End Select

            End If

        Next

    End Sub

    ''' <summary>
    ''' Adds into its ByRef arguments instead of assigning them, so callers must pass zeros;
    ''' New_eval passes freshly declared locals. Positive-valued squares feed the Compu pair and
    ''' negative ones the Adver pair. Matos takes the 100-valued squares and Pieces all others. When
    ''' Comp is -1 both pairs are swapped at the end, so on return the Compu pair always describes
    ''' the side whose values times Comp are positive. Nb_Dames counts 1000-valued squares of both
    ''' signs and is not swapped.
    ''' </summary>
    Public Function Eval_Material(ByRef Nb_Dames As Integer, ByRef Pieces_Compu As Integer, ByRef Matos_Compu As Integer, ByRef Pieces_Adver As Integer, ByRef Matos_Adver As Integer) As Integer

        Dim temp As Integer

        For i = 22 To 99

            temp = fils(i)

            If temp > 0 Then

                ' CInt(True) is -1 (all bits set) and CInt(False) is 0, so temp And CInt(cond)
                ' yields temp when the condition holds and 0 otherwise, a branch-free choice
                ' between the two sums. Example: temp = 100 adds 100 to Matos_Compu, and 100 And 0
                ' = 0 to Pieces_Compu. temp = 500 does the reverse.
                Matos_Compu += temp And CInt(temp = 100)
                Pieces_Compu += temp And CInt(temp <> 100)
                ' Same trick with 1, so Nb_Dames rises by exactly 1 for a 1000 value and by 0 for
                ' anything else.
                Nb_Dames += 1 And CInt(temp = 1000)

            ElseIf temp < 0 Then

                ' Here the selected value is negative, so subtracting it adds its size: temp =
                ' -100 becomes Matos_Adver -= -100, a gain of 100. The -1000 test below adds to
                ' the same Nb_Dames as the positive branch.
                Matos_Adver -= temp And CInt(temp = -100)
                Pieces_Adver -= temp And CInt(temp <> -100)
                Nb_Dames += 1 And CInt(temp = -1000)

            End If

        Next

        ' Removes one 10000 from each side's piece sum, which assumes exactly one 10000-valued
        ' square per side; with none, that sum would end 10000 too low. After this, Pieces holds
        ' the side's non-100 material, and the following line turns Matos into the side's full
        ' total.
        Pieces_Compu -= 10000
        Matos_Compu += Pieces_Compu
        Pieces_Adver -= 10000
        ' Worked example: positive squares 10000, 500, 100, 100 and negative squares -10000, -300,
        ' -100. Pieces_Compu goes from 10500 to 500, and Matos_Compu becomes 200 + 500 = 700.
        ' Pieces_Adver goes from 10300 to 300, and Matos_Adver becomes 100 + 300 = 400.
        Matos_Adver += Pieces_Adver

        ' With Comp = -1 the Comp side owns the negative values, so the pairs trade places. In the
        ' example above the result becomes 400 - 700 = -300 instead of 300.
        If Comp = -1 Then
            temp = Pieces_Compu
            Pieces_Compu = Pieces_Adver
            Pieces_Adver = temp
            temp = Matos_Compu
            Matos_Compu = Matos_Adver
            Matos_Adver = temp
        End If

        Eval_Material = Matos_Compu - Matos_Adver

    End Function


    ''' <summary>
    ''' Returns 5 or 4 from the piece totals alone, otherwise 3 or 1 from development counts. It
    ''' returns 0 when neither rule applies (one count at most 1 while the other is at least 2),
    ''' because Eval_Phase is then never assigned. Outputs are ByRef and only ever raised or set to
    ''' 1, so callers pass zeros. Both Pieces arguments face the same thresholds, so which slot
    ''' holds which side does not change the result.
    ''' </summary>
    Public Function Eval_Phase(ByRef TestPosRoi1 As Integer, ByRef TestPosRoi2 As Integer, ByRef Devel1 As Integer, ByRef Devel2 As Integer, ByRef Pieces_Compu As Integer, ByRef Pieces_Adver As Integer, ByRef Nb_Dames As Integer) As Integer

        ' Until the swap at the end, flag and count 1 are the positive side's, 2 the negative
        ' side's, here as in the square tests below.
        If deja_Proque_Blanc = 1 OrElse deja_Groque_Blanc = 1 Then
            TestPosRoi1 = 1
        End If

        If deja_Proque_Noir = 1 OrElse deja_Groque_Noir = 1 Then
            TestPosRoi2 = 1
        End If

        ' TestPosRoi1 also becomes 1 when a 10000 value stands on square 28 with 29 empty, or on
        ' 29 itself. The same holds for 23 with 22 empty, or 24 with 22 empty and 23 not holding
        ' 500. In the 10*row+column+11 layout that New_eval's scans use, these are row 1 squares.
        ' The next block tests their row 8 counterparts with -10000 and -500.
        If (fils(28) = 10000 AndAlso fils(29) = 0) OrElse fils(29) = 10000 Then
            TestPosRoi1 = 1
        ElseIf (fils(23) = 10000 AndAlso fils(22) = 0) OrElse (fils(24) = 10000 AndAlso fils(22) = 0 AndAlso fils(23) <> 500) Then
            TestPosRoi1 = 1
        End If

        If (fils(98) = -10000 AndAlso fils(99) = 0) OrElse fils(99) = -10000 Then
            TestPosRoi2 = 1
        ElseIf (fils(93) = -10000 AndAlso fils(92) = 0) OrElse (fils(94) = -10000 AndAlso fils(93) <> -500 AndAlso fils(92) = 0) Then
            TestPosRoi2 = 1
        End If


        ' Both non-100 totals at most 620 gives 5. Both below 1610, or no 1000-valued square left
        ' anywhere, gives 4. Example: totals 600 and 900 fail the first test but pass the second,
        ' so the result is 4. These exits skip the counting below, so Devel1 and Devel2 stay 0 in
        ' phases 4 and 5.
        If Pieces_Compu <= 620 AndAlso Pieces_Adver <= 620 Then
            'Fin de partie
            Eval_Phase = 5
            Exit Function
        ElseIf (Pieces_Compu < 1610 AndAlso Pieces_Adver < 1610) OrElse Nb_Dames = 0 Then
            Eval_Phase = 4
            Exit Function
        End If


        ' Counting happens only when the two flags agree. That means both are 1, or both are 0
        ' with no 10000 value on any of the eight listed squares. Otherwise both counts stay 0 and
        ' the result is 3. Each count is the number of four listed squares still holding a given
        ' value: 310 or 300 for the positive side, -310 or -300 for the negative one. The count
        ' therefore falls as those squares change.
        If TestPosRoi1 = 1 AndAlso TestPosRoi2 = 1 Then
            If fils(24) = 310 Then
                Devel1 += 1
            End If
            If fils(23) = 300 Then
                Devel1 += 1
            End If
            If fils(28) = 300 Then
                Devel1 += 1
            End If
            If fils(27) = 310 Then
                Devel1 += 1
            End If
            If fils(93) = -300 Then
                Devel2 += 1
            End If
            If fils(98) = -300 Then
                Devel2 += 1
            End If
            If fils(97) = -310 Then
                Devel2 += 1
            End If
            If fils(94) = -310 Then
                Devel2 += 1
            End If
        ElseIf TestPosRoi1 = 0 AndAlso TestPosRoi2 = 0 AndAlso fils(28) <> 10000 AndAlso fils(29) <> 10000 AndAlso fils(23) <> 10000 AndAlso fils(24) <> 10000 AndAlso fils(98) <> -10000 AndAlso fils(99) <> -10000 AndAlso fils(93) <> -10000 AndAlso fils(94) <> -10000 Then
            ' Same four squares per side as the branch above; only the entry condition differs.
            If fils(24) = 310 Then
                Devel1 += 1
            End If
            If fils(23) = 300 Then
                Devel1 += 1
            End If
            If fils(28) = 300 Then
                Devel1 += 1
            End If
            If fils(27) = 310 Then
                Devel1 += 1
            End If
            If fils(93) = -300 Then
                Devel2 += 1
            End If
            If fils(98) = -300 Then
                Devel2 += 1
            End If
            If fils(97) = -310 Then
                Devel2 += 1
            End If
            If fils(94) = -310 Then
                Devel2 += 1
            End If
        End If


        ' The swap makes index 1 the Comp side's flag and count. This matches how
        ' Eval_Securite_Roi pairs TestPosRoi1 and Devel1 with its Ordi figures, and index 2 with
        ' the Adver ones.
        If Comp = -1 Then
            Dim temp As Integer
            temp = TestPosRoi1
            TestPosRoi1 = TestPosRoi2
            TestPosRoi2 = temp
            temp = Devel1
            Devel1 = Devel2
            Devel2 = temp
        End If

        ' Example: Devel1 = 0 and Devel2 = 1 gives 3; 3 and 2 gives 1. 1 and 2 matches neither
        ' branch, so the function returns 0. Phases 0 and 1 both pass the < 3 tests in
        ' Eval_Securite_Roi and the < 4 test in New_eval.
        If Devel1 <= 1 AndAlso Devel2 <= 1 Then
            Eval_Phase = 3
        ElseIf Devel1 >= 2 AndAlso Devel2 >= 2 Then
            Eval_Phase = 1
        End If

    End Function


    ''' <summary>
    ''' Returns Coeff_SecuriteRoi times a safety score plus Coeff_Developpement times a development
    ''' score, both positive in favour of the Comp side. One pass over the squares gathers, per
    ''' side, Attaque counts near the opposing Roi square, Defense counts near its own, and Pio
    ''' shield counts. Cav, Fou, Tou and Dam pieces are ignored when the opponent reaches their
    ''' square, according to ccc and cca. The counts are then combined into an imbalance term that
    ''' grows with its square. All distances are squared Euclidean distances on Ncol and Nlig
    ''' values.
    ''' </summary>
    Public Function Eval_Securite_Roi(ByVal Phase_Jeux As Integer, ByVal TestPosRoi1 As Integer, ByVal TestPosRoi2 As Integer, ByVal Devel1 As Integer, ByVal Devel2 As Integer, ByVal Col_Roi_Ordi As Integer, ByVal Col_Roi_Adver As Integer, ByVal Ran_Roi_Ordi As Integer, ByVal Ran_Roi_Adver As Integer) As Integer

        Dim Dir, dist, pos As Integer
        Dim Bonus_Dame_Adver As Integer = 0
        Dim Bonus_Dame As Integer = 0
        Dim Incr_Protect_Roi As Integer
        ' Desequilibre is reused for both sides at the end: first for the Adver Roi, then for the
        ' Ordi Roi.
        Dim Desequilibre As Integer
        Dim Attaque_Roi_Adver As Integer
        Dim Attaque_Roi As Integer
        Dim Defense_Roi_Adver As Integer
        Dim Bouclier_Roi_Adver As Integer
        Dim Defense_Roi As Integer
        Dim Bouclier_Roi As Integer
        Dim Roi_Adver_Expose As Integer
        Dim Ran_Expose_Adver As Integer
        Dim Roi_Expose As Integer
        Dim Ran_Expose As Integer
        ' Every local here starts at 0, as VB Integers do, and the += and -= updates below rely on
        ' that. The Roi_Expose flags and Ran_Expose values stay 0 unless a Roi case marks
        ' exposure.
        Dim Eval_Secu_Roi As Integer
        Dim piece As Integer

        ' Each square with cp 1 is visited once. The outer split on the sign of fils picks the
        ' geometry: positive values are treated as advancing toward higher rows, negative ones
        ' toward lower rows. The inner Select on fils*Comp picks whose counters change: positive
        ' cases feed the Ordi figures, negative cases the Adver ones. That is why each Select
        ' lists twelve cases, though for a given Comp only six can match in each branch.
        For col = 22 To 99
            If cp(col) = 1 Then  'pour tte case sur laquelle il y a une piece

                If fils(col) > 0 Then
                    piece = fils(col) * Comp
                    Select Case piece

                        Case Pio
                            If Ncol(col) = Col_Roi_Ordi OrElse Ncol(col) = Col_Roi_Ordi - 1 OrElse Ncol(col) = Col_Roi_Ordi + 1 Then
                                ' A Pio within one column of its own Roi loses 10 per row beyond
                                ' row 2; for example, row 4 costs 20 and row 2 costs nothing. It
                                ' joins the shield only when it stands above the Roi's row at
                                ' squared distance 2 or less, meaning one step straight or
                                ' diagonal.
                                Eval_Secu_Roi -= (Nlig(col) - 2) * 10
                                If Nlig(col) > Ran_Roi_Ordi Then
                                    dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                    If dist <= 2 Then
                                        Bouclier_Roi += 1
                                    End If
                                End If
                            End If
                            ' Attaque against the other Roi needs the Pio at or below that Roi's
                            ' row and at squared distance at most 4. That admits offsets (2,0) and
                            ' (1,1) but not (2,1), whose square is 5.
                            If Nlig(col) <= Ran_Roi_Adver Then
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 4 Then
                                    Attaque_Roi_Adver += 1
                                End If
                            End If
                            ' 34 to 36 are row 2, columns 3 to 5, in the 10*row+column+11 layout.
                            If col = 34 OrElse col = 35 OrElse col = 36 Then
                                Incr_Protect_Roi -= 10
                            End If

                        Case Cav
                            ' Counted only when cca(col) is 0, meaning no other-side piece reaches
                            ' this square. The squared limit of 13 from the other Roi takes in
                            ' offsets up to (3,2); the limit of 8 from its own Roi admits offsets
                            ' up to (2,2).
                            If cca(col) = 0 Then
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 13 Then
                                    Attaque_Roi_Adver += 1
                                End If
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 8 Then
                                    Defense_Roi += 1
                                End If
                            End If

                        Case Fou
                            ' Fixed-square terms. A Fou on 38 with a 100 value one row up on 48
                            ' earns 20. A Fou on 45 or 46 with a 100 value one row down (35 or 36)
                            ' costs 30.
                            If col = 38 AndAlso fils(48) = 100 Then
                                Incr_Protect_Roi += 20
                            End If
                            If col = 45 AndAlso fils(35) = 100 Then
                                Incr_Protect_Roi -= 30
                            End If
                            If col = 46 AndAlso fils(36) = 100 Then
                                Incr_Protect_Roi -= 30
                            End If
                            If cca(col) = 0 Then
                                ' Dir is a sign trick on Integer: a negative difference shifted
                                ' right by 15 gives -1, and 0 to 32767 gives 0. Doubling and
                                ' adding 1 then maps these to -1 or +1. Example: column difference
                                ' -3 gives -1, difference 3 or 0 gives +1, and the row sign is
                                ' scaled by 10. Dir is thus one diagonal step pointing toward the
                                ' other Roi's quadrant, with a zero difference treated as
                                ' positive. Only that one diagonal is walked.
                                Dir = (((Col_Roi_Adver - Ncol(col)) >> 15) << 1) + 1 + ((((Ran_Roi_Adver - Nlig(col)) >> 15) << 1) + 1) * 10
                                pos = col + Dir
                                ' dist is first measured at the first step. The loop refreshes it
                                ' on each empty square and leaves early once it is at most 5, i.e.
                                ' within offset (2,1). If the first step is already occupied, the
                                ' loop body never runs and dist keeps this first value.
                                dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                ' When the ray stopped on a non-empty square with cp 1 before
                                ' getting close, dist is measured again at that blocking square. A
                                ' blocker within squared distance 5 of the Roi therefore still
                                ' counts below. A blocker whose value has the sign opposite to
                                ' piece adds 10 to Incr_Protect_Roi.
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If fils(pos) * piece < 0 Then
                                        Incr_Protect_Roi += 10
                                    End If
                                End If
                                ' dist is at most 5 either because the walk stopped early or
                                ' because the blocker itself is that close. In both cases
                                ' Attaque_Roi_Adver rises by 1 and the safety score by 20.
                                If dist <= 5 Then
                                    Attaque_Roi_Adver += 1
                                    Eval_Secu_Roi += 20
                                End If
                                ' Defence is measured from the Fou's own square to its own Roi,
                                ' not along the ray.
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 8 Then
                                    Defense_Roi += 1
                                End If
                            End If

                        Case Tou
                            If cca(col) = 0 Then
                                ' Tou first tries one horizontal step of ±1 toward the other Roi's
                                ' column, a zero difference again counting as +1. Only when that
                                ' misses does it try the vertical step of ±10 toward the Roi's
                                ' row. Each try gets the same walk, blocker test and distance-5
                                ' test as the Fou.
                                Dir = (((Col_Roi_Adver - Ncol(col)) >> 15) << 1) + 1
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If fils(pos) * piece < 0 Then
                                        Incr_Protect_Roi += 10
                                    End If
                                End If
                                If dist <= 5 Then
                                    Attaque_Roi_Adver += 1
                                    Eval_Secu_Roi += 20
                                Else
                                    ' Vertical try, taken only when the horizontal one did not
                                    ' come within squared distance 5. The column part of Dir is
                                    ' dropped and the row sign is scaled by 10.
                                    Dir = ((((Ran_Roi_Adver - Nlig(col)) >> 15) << 1) + 1) * 10
                                    pos = col + Dir
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    Do While fils(pos) + cp(pos) = 1
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        If dist <= 5 Then
                                            Exit Do
                                        End If
                                        pos += Dir
                                    Loop
                                    If dist > 5 AndAlso cp(pos) = 1 Then
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        If fils(pos) * piece < 0 Then
                                            Incr_Protect_Roi += 10
                                        End If
                                    End If
                                    If dist <= 5 Then
                                        Attaque_Roi_Adver += 1
                                        Eval_Secu_Roi += 20
                                    End If
                                End If
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 8 Then
                                    Defense_Roi += 1
                                End If
                            End If

                        Case Dam
                            If cca(col) = 0 Then
                                ' Dam tries horizontal, then vertical, then diagonal, stopping at
                                ' the first direction that comes within squared distance 5. There
                                ' is no blocker bonus here. A successful try sets Bonus_Dame and
                                ' then looks backward along the same line for a supporting value.
                                Dir = (((Col_Roi_Adver - Ncol(col)) >> 15) << 1) + 1
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                End If
                                ' Bonus_Dame is set, not added, so several Dam pieces still give
                                ' 2. The backward walk from col - Dir finds the first non-empty
                                ' square behind the Dam. If Comp*fils there is 500 or 1000, a
                                ' value of the Dam's own side is lined up behind it, and
                                ' Attaque_Roi_Adver rises by 1.
                                If dist <= 5 Then
                                    Bonus_Dame = 2
                                    pos = col - Dir
                                    Do While fils(pos) + cp(pos) = 1
                                        pos -= Dir
                                    Loop
                                    If Comp * fils(pos) = 500 OrElse Comp * fils(pos) = 1000 Then
                                        Attaque_Roi_Adver += 1
                                    End If
                                Else
                                    Dir = ((((Ran_Roi_Adver - Nlig(col)) >> 15) << 1) + 1) * 10
                                    pos = col + Dir
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    Do While fils(pos) + cp(pos) = 1
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        If dist <= 5 Then
                                            Exit Do
                                        End If
                                        pos += Dir
                                    Loop
                                    If dist > 5 AndAlso cp(pos) = 1 Then
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    End If
                                    If dist <= 5 Then
                                        Bonus_Dame = 2
                                        pos = col - Dir
                                        Do While fils(pos) + cp(pos) = 1
                                            pos -= Dir
                                        Loop
                                        If Comp * fils(pos) = 500 OrElse Comp * fils(pos) = 1000 Then
                                            Attaque_Roi_Adver += 1
                                        End If
                                    Else
                                        ' Diagonal try, the last of three. Behind-the-Dam values
                                        ' that count here are 310 or 1000 instead of 500 or 1000.
                                        Dir = (((Col_Roi_Adver - Ncol(col)) >> 15) << 1) + 1 + ((((Ran_Roi_Adver - Nlig(col)) >> 15) << 1) + 1) * 10
                                        pos = col + Dir
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        Do While fils(pos) + cp(pos) = 1
                                            dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                            If dist <= 5 Then
                                                Exit Do
                                            End If
                                            pos += Dir
                                        Loop
                                        If dist > 5 AndAlso cp(pos) = 1 Then
                                            dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        End If
                                        If dist <= 5 Then
                                            Bonus_Dame = 2
                                            pos = col - Dir
                                            Do While fils(pos) + cp(pos) = 1
                                                pos -= Dir
                                            Loop
                                            If Comp * fils(pos) = 310 OrElse Comp * fils(pos) = 1000 Then
                                                Attaque_Roi_Adver += 1
                                            End If
                                        End If
                                    End If
                                End If
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 8 Then
                                    Defense_Roi += 1
                                End If
                            End If
                            ' In phases 0 and 1, a Dam off rows 1 and 2 costs 20 per Devel1; for
                            ' example, Devel1 = 3 gives -60.
                            If Phase_Jeux < 3 AndAlso Nlig(col) > 2 Then
                                Incr_Protect_Roi -= 20 * Devel1
                            End If

                        Case Roi
                            ' Except on square 26, a Roi whose square one row up (col+10) is empty
                            ' or negative-valued counts as exposed. That costs 20, sets
                            ' Roi_Expose, and records Ran_Expose = row - 1, which widens the
                            ' imbalance penalty at the end. Being off 26 with TestPosRoi1 still 0
                            ' costs a further 40.
                            If col <> 26 AndAlso fils(col + 10) <= 0 Then
                                Eval_Secu_Roi -= 20
                                Ran_Expose = Ran_Roi_Ordi - 1
                                Roi_Expose = 1
                            End If
                            If TestPosRoi1 = 0 AndAlso col <> 26 Then
                                Incr_Protect_Roi -= 40
                            End If

                        Case -Pio
                            ' Mirror of the Pio case for the other side's pieces. The row penalty
                            ' is added, the shield is credited to that side, the Attaque count
                            ' goes against the Ordi Roi, and the row-2 squares count the opposite
                            ' way.
                            If Ncol(col) = Col_Roi_Adver OrElse Ncol(col) = Col_Roi_Adver - 1 OrElse Ncol(col) = Col_Roi_Adver + 1 Then
                                Eval_Secu_Roi += (Nlig(col) - 2) * 10
                                If Nlig(col) > Ran_Roi_Adver Then
                                    dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                    If dist <= 2 Then
                                        Bouclier_Roi_Adver += 1
                                    End If
                                End If
                            End If
                            If Nlig(col) <= Ran_Roi_Ordi Then
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 4 Then
                                    Attaque_Roi += 1
                                End If
                            End If
                            If col = 34 OrElse col = 35 OrElse col = 36 Then
                                Incr_Protect_Roi += 10
                            End If

                        Case -Cav
                            ' Tested against ccc, the Comp side's reach, because this piece
                            ' belongs to the other side.
                            If ccc(col) = 0 Then
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 13 Then
                                    Attaque_Roi += 1
                                End If
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 8 Then
                                    Defense_Roi_Adver += 1
                                End If
                            End If

                        Case -Fou
                            ' Same fixed squares as in the Fou case, with the signs of the terms
                            ' reversed.
                            If col = 38 AndAlso fils(48) = 100 Then
                                Incr_Protect_Roi -= 20
                            End If
                            If col = 45 AndAlso fils(35) = 100 Then
                                Incr_Protect_Roi += 30
                            End If
                            If col = 46 AndAlso fils(36) = 100 Then
                                Incr_Protect_Roi += 30
                            End If
                            If ccc(col) = 0 Then
                                ' Aimed at the Ordi Roi square. Each close approach lowers the
                                ' safety score by 20, and a blocker with the opposite sign to
                                ' piece takes 10 from Incr_Protect_Roi.
                                Dir = (((Col_Roi_Ordi - Ncol(col)) >> 15) << 1) + 1 + ((((Ran_Roi_Ordi - Nlig(col)) >> 15) << 1) + 1) * 10
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If fils(pos) * piece < 0 Then
                                        Incr_Protect_Roi -= 10
                                    End If
                                End If
                                If dist <= 5 Then
                                    Attaque_Roi += 1
                                    Eval_Secu_Roi -= 20
                                End If
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 8 Then
                                    Defense_Roi_Adver += 1
                                End If
                            End If

                        Case -Tou
                            If ccc(col) = 0 Then
                                ' Same horizontal-then-vertical scheme as the Tou case, measured
                                ' against Col_Roi_Ordi and Ran_Roi_Ordi.
                                Dir = (((Col_Roi_Ordi - Ncol(col)) >> 15) << 1) + 1
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If fils(pos) * piece < 0 Then
                                        Incr_Protect_Roi -= 10
                                    End If
                                End If
                                If dist <= 5 Then
                                    Attaque_Roi += 1
                                    Eval_Secu_Roi -= 20
                                Else
                                    Dir = ((((Ran_Roi_Ordi - Nlig(col)) >> 15) << 1) + 1) * 10
                                    pos = col + Dir
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    Do While fils(pos) + cp(pos) = 1
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        If dist <= 5 Then
                                            Exit Do
                                        End If
                                        pos += Dir
                                    Loop
                                    If dist > 5 AndAlso cp(pos) = 1 Then
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        If fils(pos) * piece < 0 Then
                                            Incr_Protect_Roi -= 10
                                        End If
                                    End If
                                    If dist <= 5 Then
                                        Attaque_Roi += 1
                                        Eval_Secu_Roi -= 20
                                    End If
                                End If
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 8 Then
                                    Defense_Roi_Adver += 1
                                End If
                            End If

                        Case -Dam
                            If ccc(col) = 0 Then
                                ' Mirror of the Dam case. Bonus_Dame_Adver flags a close approach,
                                ' and the backward check accepts a Comp*fils of -500 or -1000.
                                ' Those are values of the same side as this piece.
                                Dir = (((Col_Roi_Ordi - Ncol(col)) >> 15) << 1) + 1
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                End If
                                If dist <= 5 Then
                                    Bonus_Dame_Adver = 2
                                    pos = col - Dir
                                    Do While fils(pos) + cp(pos) = 1
                                        pos -= Dir
                                    Loop
                                    If Comp * fils(pos) = -500 OrElse Comp * fils(pos) = -1000 Then
                                        Attaque_Roi += 1
                                    End If
                                Else
                                    Dir = ((((Ran_Roi_Ordi - Nlig(col)) >> 15) << 1) + 1) * 10
                                    pos = col + Dir
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    Do While fils(pos) + cp(pos) = 1
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        If dist <= 5 Then
                                            Exit Do
                                        End If
                                        pos += Dir
                                    Loop
                                    If dist > 5 AndAlso cp(pos) = 1 Then
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    End If
                                    If dist <= 5 Then
                                        Bonus_Dame_Adver = 2
                                        pos = col - Dir
                                        Do While fils(pos) + cp(pos) = 1
                                            pos -= Dir
                                        Loop
                                        If Comp * fils(pos) = -500 OrElse Comp * fils(pos) = -1000 Then
                                            Attaque_Roi += 1
                                        End If
                                    Else
                                        Dir = (((Col_Roi_Ordi - Ncol(col)) >> 15) << 1) + 1 + ((((Ran_Roi_Ordi - Nlig(col)) >> 15) << 1) + 1) * 10
                                        pos = col + Dir
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        Do While fils(pos) + cp(pos) = 1
                                            dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                            If dist <= 5 Then
                                                Exit Do
                                            End If
                                            pos += Dir
                                        Loop
                                        If dist > 5 AndAlso cp(pos) = 1 Then
                                            dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        End If
                                        If dist <= 5 Then
                                            Bonus_Dame_Adver = 2
                                            pos = col - Dir
                                            Do While fils(pos) + cp(pos) = 1
                                                pos -= Dir
                                            Loop
                                            If Comp * fils(pos) = -310 OrElse Comp * fils(pos) = -1000 Then
                                                Attaque_Roi += 1
                                            End If
                                        End If
                                    End If
                                End If
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 8 Then
                                    Defense_Roi_Adver += 1
                                End If
                            End If
                            ' Adds 20 per Devel2 for the other side's Dam standing off its first
                            ' two rows in phases 0 and 1.
                            If Phase_Jeux < 3 AndAlso Nlig(col) > 2 Then
                                Incr_Protect_Roi += 20 * Devel2
                            End If

                        Case -Roi
                            ' The other side's exposure uses the same test on the square one row
                            ' up and sets Ran_Expose_Adver = row - 1.
                            If col <> 26 AndAlso fils(col + 10) <= 0 Then
                                Eval_Secu_Roi += 20
                                Ran_Expose_Adver = Ran_Roi_Adver - 1
                                Roi_Adver_Expose = 1
                            End If
                            If TestPosRoi2 = 0 AndAlso col <> 26 Then
                                Incr_Protect_Roi += 40
                            End If

                    End Select

                ElseIf fils(col) < 0 Then
                    ' Negative values advance toward lower rows, so every row test in this branch
                    ' is mirrored. The Pio penalty uses 7 - Nlig, the shield needs a row below the
                    ' Roi, and Attaque needs a row at or above the other Roi. The fixed squares
                    ' move by row r to 9 - r: 34-36 become 84-86, 38/48 become 88/78, and 35/45
                    ' and 36/46 become 85/75 and 86/76.
                    piece = fils(col) * Comp
                    Select Case piece

                        Case Pio
                            If Ncol(col) = Col_Roi_Ordi OrElse Ncol(col) = Col_Roi_Ordi - 1 OrElse Ncol(col) = Col_Roi_Ordi + 1 Then
                                ' Example: a Pio on row 5 beside its Roi costs (7-5)*10 = 20,
                                ' while on row 7 it costs nothing.
                                Eval_Secu_Roi -= (7 - Nlig(col)) * 10
                                If Nlig(col) < Ran_Roi_Ordi Then
                                    dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                    If dist <= 2 Then
                                        Bouclier_Roi += 1
                                    End If
                                End If
                            End If
                            If Nlig(col) >= Ran_Roi_Adver Then
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 4 Then
                                    Attaque_Roi_Adver += 1
                                End If
                            End If
                            If col = 84 OrElse col = 85 OrElse col = 86 Then
                                Incr_Protect_Roi -= 10
                            End If

                        Case Cav
                            If cca(col) = 0 Then
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 13 Then
                                    Attaque_Roi_Adver += 1
                                End If
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 8 Then
                                    Defense_Roi += 1
                                End If
                            End If

                        Case Fou
                            If col = 88 AndAlso fils(78) = -100 Then
                                Incr_Protect_Roi += 20
                            End If
                            If col = 75 AndAlso fils(85) = -100 Then
                                Incr_Protect_Roi -= 30
                            End If
                            If col = 76 AndAlso fils(86) = -100 Then
                                Incr_Protect_Roi -= 30
                            End If
                            If cca(col) = 0 Then
                                ' Dir depends only on the relative column and row, so the diagonal
                                ' aim is computed exactly as in the positive-valued branch.
                                Dir = (((Col_Roi_Adver - Ncol(col)) >> 15) << 1) + 1 + ((((Ran_Roi_Adver - Nlig(col)) >> 15) << 1) + 1) * 10
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If fils(pos) * piece < 0 Then
                                        Incr_Protect_Roi += 10
                                    End If
                                End If
                                If dist <= 5 Then
                                    Attaque_Roi_Adver += 1
                                    Eval_Secu_Roi += 20
                                End If
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 8 Then
                                    Defense_Roi += 1
                                End If
                            End If

                        Case Tou
                            If cca(col) = 0 Then
                                Dir = (((Col_Roi_Adver - Ncol(col)) >> 15) << 1) + 1
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If fils(pos) * piece < 0 Then
                                        Incr_Protect_Roi += 10
                                    End If
                                End If
                                If dist <= 5 Then
                                    Attaque_Roi_Adver += 1
                                    Eval_Secu_Roi += 20
                                Else
                                    Dir = ((((Ran_Roi_Adver - Nlig(col)) >> 15) << 1) + 1) * 10
                                    pos = col + Dir
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    Do While fils(pos) + cp(pos) = 1
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        If dist <= 5 Then
                                            Exit Do
                                        End If
                                        pos += Dir
                                    Loop
                                    If dist > 5 AndAlso cp(pos) = 1 Then
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        If fils(pos) * piece < 0 Then
                                            Incr_Protect_Roi += 10
                                        End If
                                    End If
                                    If dist <= 5 Then
                                        Attaque_Roi_Adver += 1
                                        Eval_Secu_Roi += 20
                                    End If
                                End If
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 8 Then
                                    Defense_Roi += 1
                                End If
                            End If

                        Case Dam
                            If cca(col) = 0 Then
                                ' As in the positive-valued branch, success sets Bonus_Dame, and
                                ' the backward check looks for a Comp*fils of 500 or 1000. With
                                ' fils negative here, that means a value of the Dam's own side.
                                Dir = (((Col_Roi_Adver - Ncol(col)) >> 15) << 1) + 1
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                End If
                                If dist <= 5 Then
                                    Bonus_Dame = 2
                                    pos = col - Dir
                                    Do While fils(pos) + cp(pos) = 1
                                        pos -= Dir
                                    Loop
                                    If Comp * fils(pos) = 500 OrElse Comp * fils(pos) = 1000 Then
                                        Attaque_Roi_Adver += 1
                                    End If
                                Else
                                    Dir = ((((Ran_Roi_Adver - Nlig(col)) >> 15) << 1) + 1) * 10
                                    pos = col + Dir
                                    dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    Do While fils(pos) + cp(pos) = 1
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        If dist <= 5 Then
                                            Exit Do
                                        End If
                                        pos += Dir
                                    Loop
                                    If dist > 5 AndAlso cp(pos) = 1 Then
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                    End If
                                    If dist <= 5 Then
                                        Bonus_Dame = 2
                                        pos = col - Dir
                                        Do While fils(pos) + cp(pos) = 1
                                            pos -= Dir
                                        Loop
                                        If Comp * fils(pos) = 500 OrElse Comp * fils(pos) = 1000 Then
                                            Attaque_Roi_Adver += 1
                                        End If
                                    Else
                                        Dir = (((Col_Roi_Adver - Ncol(col)) >> 15) << 1) + 1 + ((((Ran_Roi_Adver - Nlig(col)) >> 15) << 1) + 1) * 10
                                        pos = col + Dir
                                        dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        Do While fils(pos) + cp(pos) = 1
                                            dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                            If dist <= 5 Then
                                                Exit Do
                                            End If
                                            pos += Dir
                                        Loop
                                        If dist > 5 AndAlso cp(pos) = 1 Then
                                            dist = (Ncol(pos) - Col_Roi_Adver) * (Ncol(pos) - Col_Roi_Adver) + (Nlig(pos) - Ran_Roi_Adver) * (Nlig(pos) - Ran_Roi_Adver)
                                        End If
                                        If dist <= 5 Then
                                            Bonus_Dame = 2
                                            pos = col - Dir
                                            Do While fils(pos) + cp(pos) = 1
                                                pos -= Dir
                                            Loop
                                            If Comp * fils(pos) = 310 OrElse Comp * fils(pos) = 1000 Then
                                                Attaque_Roi_Adver += 1
                                            End If
                                        End If
                                    End If
                                End If
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 8 Then
                                    Defense_Roi += 1
                                End If
                            End If
                            ' The Dam condition flips to rows below 7, the mirror of rows above 2.
                            If Phase_Jeux < 3 AndAlso Nlig(col) < 7 Then
                                Incr_Protect_Roi -= 20 * Devel1
                            End If

                        Case Roi
                            ' Except on square 96, exposure looks one row down (col-10) for an
                            ' empty or positive-valued square. Ran_Expose = 8 - row mirrors the
                            ' row - 1 used above, so a Roi on its own back row adds 0 either way.
                            If col <> 96 AndAlso fils(col - 10) >= 0 Then
                                Eval_Secu_Roi -= 20
                                Ran_Expose = 8 - Ran_Roi_Ordi
                                Roi_Expose = 1
                            End If
                            If TestPosRoi1 = 0 AndAlso col <> 96 Then
                                Incr_Protect_Roi -= 40
                            End If

                        Case -Pio
                            If Ncol(col) = Col_Roi_Adver OrElse Ncol(col) = Col_Roi_Adver - 1 OrElse Ncol(col) = Col_Roi_Adver + 1 Then
                                Eval_Secu_Roi += (7 - Nlig(col)) * 10
                                If Nlig(col) < Ran_Roi_Adver Then
                                    dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                    If dist <= 2 Then
                                        Bouclier_Roi_Adver += 1
                                    End If
                                End If
                            End If
                            If Nlig(col) >= Ran_Roi_Ordi Then
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 4 Then
                                    Attaque_Roi += 1
                                End If
                            End If
                            If col = 84 OrElse col = 85 OrElse col = 86 Then
                                Incr_Protect_Roi += 10
                            End If

                        Case -Cav
                            If ccc(col) = 0 Then
                                dist = (Ncol(col) - Col_Roi_Ordi) * (Ncol(col) - Col_Roi_Ordi) + (Nlig(col) - Ran_Roi_Ordi) * (Nlig(col) - Ran_Roi_Ordi)
                                If dist <= 13 Then
                                    Attaque_Roi += 1
                                End If
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 8 Then
                                    Defense_Roi_Adver += 1
                                End If
                            End If

                        Case -Fou
                            If col = 88 AndAlso fils(78) = -100 Then
                                Incr_Protect_Roi -= 20
                            End If
                            If col = 75 AndAlso fils(85) = -100 Then
                                Incr_Protect_Roi += 30
                            End If
                            If col = 76 AndAlso fils(86) = -100 Then
                                Incr_Protect_Roi += 30
                            End If
                            If ccc(col) = 0 Then
                                Dir = (((Col_Roi_Ordi - Ncol(col)) >> 15) << 1) + 1 + ((((Ran_Roi_Ordi - Nlig(col)) >> 15) << 1) + 1) * 10
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If fils(pos) * piece < 0 Then
                                        Incr_Protect_Roi -= 10
                                    End If
                                End If
                                If dist <= 5 Then
                                    Attaque_Roi += 1
                                    Eval_Secu_Roi -= 20
                                End If
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 8 Then
                                    Defense_Roi_Adver += 1
                                End If
                            End If

                        Case -Tou
                            If ccc(col) = 0 Then
                                Dir = (((Col_Roi_Ordi - Ncol(col)) >> 15) << 1) + 1
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If fils(pos) * piece < 0 Then
                                        Incr_Protect_Roi -= 10
                                    End If
                                End If
                                If dist <= 5 Then
                                    Attaque_Roi += 1
                                    Eval_Secu_Roi -= 20
                                Else
                                    ' Vertical try for the other side's Tou, aimed at
                                    ' Ran_Roi_Ordi.
                                    Dir = ((((Ran_Roi_Ordi - Nlig(col)) >> 15) << 1) + 1) * 10
                                    pos = col + Dir
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    Do While fils(pos) + cp(pos) = 1
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        If dist <= 5 Then
                                            Exit Do
                                        End If
                                        pos += Dir
                                    Loop
                                    If dist > 5 AndAlso cp(pos) = 1 Then
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        If fils(pos) * piece < 0 Then
                                            Incr_Protect_Roi -= 10
                                        End If
                                    End If
                                    If dist <= 5 Then
                                        Attaque_Roi += 1
                                        Eval_Secu_Roi -= 20
                                    End If
                                End If
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 8 Then
                                    Defense_Roi_Adver += 1
                                End If
                            End If

                        Case -Dam
                            If ccc(col) = 0 Then
                                Dir = (((Col_Roi_Ordi - Ncol(col)) >> 15) << 1) + 1
                                pos = col + Dir
                                dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                Do While fils(pos) + cp(pos) = 1
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    If dist <= 5 Then
                                        Exit Do
                                    End If
                                    pos += Dir
                                Loop
                                If dist > 5 AndAlso cp(pos) = 1 Then
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                End If
                                If dist <= 5 Then
                                    Bonus_Dame_Adver = 2
                                    pos = col - Dir
                                    Do While fils(pos) + cp(pos) = 1
                                        pos -= Dir
                                    Loop
                                    If Comp * fils(pos) = -500 OrElse Comp * fils(pos) = -1000 Then
                                        Attaque_Roi += 1
                                    End If
                                Else
                                    Dir = ((((Ran_Roi_Ordi - Nlig(col)) >> 15) << 1) + 1) * 10
                                    pos = col + Dir
                                    dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    Do While fils(pos) + cp(pos) = 1
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        If dist <= 5 Then
                                            Exit Do
                                        End If
                                        pos += Dir
                                    Loop
                                    If dist > 5 AndAlso cp(pos) = 1 Then
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                    End If
                                    If dist <= 5 Then
                                        Bonus_Dame_Adver = 2
                                        pos = col - Dir
                                        Do While fils(pos) + cp(pos) = 1
                                            pos -= Dir
                                        Loop
                                        If Comp * fils(pos) = -500 OrElse Comp * fils(pos) = -1000 Then
                                            Attaque_Roi += 1
                                        End If
                                    Else
                                        ' Diagonal try for the other side's Dam; the backward
                                        ' check looks for -310 or -1000 times Comp.
                                        Dir = (((Col_Roi_Ordi - Ncol(col)) >> 15) << 1) + 1 + ((((Ran_Roi_Ordi - Nlig(col)) >> 15) << 1) + 1) * 10
                                        pos = col + Dir
                                        dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        Do While fils(pos) + cp(pos) = 1
                                            dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                            If dist <= 5 Then
                                                Exit Do
                                            End If
                                            pos += Dir
                                        Loop
                                        If dist > 5 AndAlso cp(pos) = 1 Then
                                            dist = (Ncol(pos) - Col_Roi_Ordi) * (Ncol(pos) - Col_Roi_Ordi) + (Nlig(pos) - Ran_Roi_Ordi) * (Nlig(pos) - Ran_Roi_Ordi)
                                        End If
                                        If dist <= 5 Then
                                            Bonus_Dame_Adver = 2
                                            pos = col - Dir
                                            Do While fils(pos) + cp(pos) = 1
                                                pos -= Dir
                                            Loop
                                            If Comp * fils(pos) = -310 OrElse Comp * fils(pos) = -1000 Then
                                                Attaque_Roi += 1
                                            End If
                                        End If
                                    End If
                                End If
                                dist = (Ncol(col) - Col_Roi_Adver) * (Ncol(col) - Col_Roi_Adver) + (Nlig(col) - Ran_Roi_Adver) * (Nlig(col) - Ran_Roi_Adver)
                                If dist <= 8 Then
                                    Defense_Roi_Adver += 1
                                End If
                            End If
                            If Phase_Jeux < 3 AndAlso Nlig(col) < 7 Then
                                Incr_Protect_Roi += 20 * Devel2
                            End If

                        Case -Roi
                            If col <> 96 AndAlso fils(col - 10) >= 0 Then
                                Eval_Secu_Roi += 20
                                Ran_Expose_Adver = 8 - Ran_Roi_Adver
                                Roi_Adver_Expose = 1
                            End If
                            If TestPosRoi2 = 0 AndAlso col <> 96 Then
                                Incr_Protect_Roi += 40
                            End If

                    End Select

                End If
            End If
        Next col

        ' A shield of two or more Pio on an unexposed Roi adds 2 to its Defense count.
        If Bouclier_Roi > 1 AndAlso Roi_Expose = 0 Then
            Defense_Roi += 2
        End If

        If Bouclier_Roi_Adver > 1 AndAlso Roi_Adver_Expose = 0 Then
            Defense_Roi_Adver += 2
        End If

        ' When there is at least one Attaque, the Dam flag adds 2. Otherwise the flag alone
        ' contributes 2 >> 1 = 1, or 0 if no Dam came close.
        If Attaque_Roi_Adver > 0 Then
            Attaque_Roi_Adver += Bonus_Dame
        Else
            Attaque_Roi_Adver = Bonus_Dame >> 1
        End If

        ' Example: Attaque_Roi_Adver 2 plus Bonus_Dame 2 gives 4, exposure adds 1, and
        ' Defense_Roi_Adver is 1, so Desequilibre is 4. With Ran_Expose_Adver 3 the term is
        ' 4*(4+3)*20 = 560. The product grows with the square of Desequilibre, and a value of 0 or
        ' below adds nothing.
        Desequilibre = Attaque_Roi_Adver + Roi_Adver_Expose - Defense_Roi_Adver
        If Desequilibre >= 1 Then
            Eval_Secu_Roi += Desequilibre * (Desequilibre + Ran_Expose_Adver) * 20
        End If

        If Attaque_Roi > 0 Then
            Attaque_Roi += Bonus_Dame_Adver
        Else
            Attaque_Roi = Bonus_Dame_Adver >> 1
        End If

        ' Same rule against the Ordi Roi, subtracted from the safety score.
        Desequilibre = Attaque_Roi + Roi_Expose - Defense_Roi
        If Desequilibre >= 1 Then
            Eval_Secu_Roi -= Desequilibre * (Desequilibre + Ran_Expose) * 20
        End If

        ' The TestPosRoi flags come from Eval_Phase after its swap and are worth 40 each way.
        If TestPosRoi1 = 1 Then
            Eval_Secu_Roi += 40
        End If

        If TestPosRoi2 = 1 Then
            Eval_Secu_Roi -= 40
        End If

        ' Devel counts the listed squares still holding their values. A Comp side with more of
        ' them than the other side loses 20 per extra square here.
        Incr_Protect_Roi += 20 * (Devel2 - Devel1)

        ' Both coefficients are globals, so changing them rescales the safety and development
        ' parts independently.
        Return Coeff_SecuriteRoi * Eval_Secu_Roi + Coeff_Developpement * Incr_Protect_Roi

    End Function

    ''' <summary>
    ''' Returns a score for the side to move. Comp-relative terms are built and multiplied by
    ''' QuiJoue, which the code treats as 1 or -1. Work is staged from cheap to costly, with exits
    ''' at margins 300, 100 and 500 around Alpha..Beta, so positions clearly outside the window get
    ''' a rougher value. ccc and cca must already be current for the position. List_Passed_Pawns is
    ''' reset and filled only once the last margin test is passed; its entry 0 holds the count.
    ''' </summary>
    Public Function New_eval(ByVal QuiJoue As Integer, ByVal Alpha As Integer, ByVal Beta As Integer, ByRef List_Passed_Pawns() As Integer) As Integer

        ' score_pion collects the Tou row-2/row-7 terms and the Fou count bonus.
        Dim score_pion As Integer
        Dim Eval_pion_blanc_passé() As Integer
        Dim Eval_pion_Noir_passé() As Integer
        Dim source() As Integer
        Dim source_Adver() As Integer
        Dim nb_pions, nb_pions_Adver As Integer
        Dim cpb, cpn As Integer
        Dim Sens_Avance_pions As Integer
        Dim temp As Integer
        Dim pc As Integer
        Dim dist As Integer
        Dim col, ranger, i, ia, jx, nperson As Integer
        Dim col_Roi_Ordi, Col_Roi_Adver, Ran_Roi_Ordi, Ran_Roi_Adver As Integer
        Dim score_pion_double As Integer
        Dim score_pion_double_Adver As Integer
        Dim Score_Pions_Doubles As Integer
        Dim score_pion_n_personnalise As Integer
        Dim score_pion_blocage_fou As Integer
        Dim Paire_Fous As Integer
        Dim Position_Pieces As Integer
        Dim Mobilite As Integer
        Dim Comp_Con_Centre As Integer
        Dim Nb_Dames As Integer
        Dim Materiel_Noir As Integer
        Dim Materiel_Blanc As Integer
        Dim Pieces_Noires As Integer
        Dim Pieces_Blanches As Integer
        Dim Eval_Material1 As Integer
        Dim Valeur_Phase_Jeux As Integer
        Dim Evaluation_Securite_Roi As Integer
        Dim TestPosRoi1 As Integer
        Dim TestPosRoi2 As Integer
        Dim Devel1 As Integer
        Dim Devel2 As Integer
        Dim Score_sans_passe, Score_proxi_passe, Score_proxi_passe_Adver, Score_sans_passe_Adver As Integer
        Dim Score_Roi_Solitaire As Integer
        Dim temp_Adver As Integer


        '-----------------INITIALISATIONS------------------

        Eval_Material1 = Eval_Material(Nb_Dames, Pieces_Noires, Materiel_Noir, Pieces_Blanches, Materiel_Blanc) * QuiJoue
        ' Material alone, in the side-to-move's sign. Example: Alpha = 200 with a material score
        ' of -150 gives -150 + 300 = 150 <= 200, so -150 is returned without any other term. The
        ' Noir arguments fill Eval_Material's Compu slots. Pieces_Noires and Materiel_Noir
        ' therefore hold the Comp side's figures and the Blanc ones the other side's, whatever the
        ' names suggest.
        If Eval_Material1 + 300 <= Alpha OrElse Eval_Material1 - 300 >= Beta Then
            New_eval = Eval_Material1
            Exit Function
        End If

        ' Eval_Phase receives the Eval_Material outputs and fills TestPosRoi1/2 and Devel1/2,
        ' which Eval_Securite_Roi then consumes.
        Valeur_Phase_Jeux = Eval_Phase(TestPosRoi1, TestPosRoi2, Devel1, Devel2, Pieces_Noires, Pieces_Blanches, Nb_Dames)
        ' Position_Roi_Ordi and Position_Roi_Adver are global square indices, turned once into the
        ' column and row pairs that every distance test below uses.
        col_Roi_Ordi = Ncol(Position_Roi_Ordi)
        Ran_Roi_Ordi = Nlig(Position_Roi_Ordi)
        Col_Roi_Adver = Ncol(Position_Roi_Adver)
        Ran_Roi_Adver = Nlig(Position_Roi_Adver)

        ' Roi safety is added only in phases 0, 1 and 3. After it is added, the window margin
        ' shrinks to 100.
        If Valeur_Phase_Jeux < 4 Then
            Eval_Material1 = Eval_Material1 + (Eval_Securite_Roi(Valeur_Phase_Jeux, TestPosRoi1, TestPosRoi2, Devel1, Devel2, col_Roi_Ordi, Col_Roi_Adver, Ran_Roi_Ordi, Ran_Roi_Adver)) * QuiJoue
            If Eval_Material1 + 100 <= Alpha OrElse Eval_Material1 - 100 >= Beta Then
                New_eval = Eval_Material1
                Exit Function
            End If
        End If


        ' ReDim (8) gives indices 0 to 8. The column counters use 1 to 8, and the source lists
        ' fill from index 1. So at most eight Pio squares per side fit; a ninth would throw
        ' IndexOutOfRangeException.
        ReDim Eval_pion_blanc_passé(8)
        ReDim Eval_pion_Noir_passé(8)
        ReDim source(8)
        ReDim source_Adver(8)

        ' cpn = 9 and cpb = 8 mirror rows for the side advancing downward: 9 - r counts row r from
        ' the other end, and 8 - r is that minus one. Example: row 3 gives 6 and 5, the ranger and
        ' ranger-1 used for row 6 on the upward side.
        cpn = 9
        cpb = 8

        For col = 22 To 99
            If cp(col) = 1 Then

                ' Centre control weighs each square's ccc - cca by cc. Mobilite adds squares
                ' reached only by the Comp side and subtracts squares reached only by the other
                ' side. Example: ccc 2 with cca 0 adds 2 to Mobilite, while ccc 2 with cca 1 adds
                ' nothing.
                Comp_Con_Centre += (ccc(col) - cca(col)) * cc(col)
                If cca(col) = 0 Then
                    Mobilite += ccc(col)
                End If
                If ccc(col) = 0 Then
                    Mobilite -= cca(col)
                End If

                ' The sign of fils picks the square table (the _n tables for negative values, _b
                ' for positive), and the sign of fils*Comp picks add or subtract. Each side is
                ' therefore read from the table of its own sign. Pio and Cav also add cc for
                ' occupying a weighted square.
                If fils(col) < 0 Then

                    Select Case fils(col) * Comp

                        Case -Pio
                            Comp_Con_Centre -= cc(col)
                            ' Eval_pion_Noir_passé counts the other side's Pio per column and
                            ' Eval_pion_blanc_passé the Comp side's. source_Adver and source list
                            ' their squares from index 1.
                            Eval_pion_Noir_passé(Ncol(col)) += 1
                            nb_pions_Adver += 1
                            source_Adver(nb_pions_Adver) = col
                        Case -Cav
                            Comp_Con_Centre -= cc(col)
                            Position_Pieces -= Cav_n(col)
                        Case -Fou
                            Position_Pieces -= Fou_n(col)
                            ' Paire_Fous ends up as the difference in Fou counts; two against one
                            ' gives 1, which becomes +15 later.
                            Paire_Fous -= 1
                        Case -Tou
                            Position_Pieces -= Tou_n(col)
                            ' 32 to 39 is row 2. A Tou of either side there moves score_pion by
                            ' 15, and the positive-valued branch does the same for row 7 (82 to
                            ' 89).
                            If col > 31 AndAlso col < 40 Then
                                score_pion -= 15
                            End If
                        Case -Dam
                            Position_Pieces -= Dam_n(col)
                        Case -Roi
                            Position_Pieces -= Roi_n(col)
                        Case Pio
                            Comp_Con_Centre += cc(col)
                            Eval_pion_blanc_passé(Ncol(col)) += 1
                            nb_pions += 1
                            source(nb_pions) = col
                        Case Cav
                            Comp_Con_Centre += cc(col)
                            Position_Pieces += Cav_n(col)
                        Case Fou
                            Position_Pieces += Fou_n(col)
                            Paire_Fous += 1
                        Case Tou
                            Position_Pieces += Tou_n(col)
                            If col > 31 AndAlso col < 40 Then
                                score_pion += 15
                            End If
                        Case Dam
                            Position_Pieces += Dam_n(col)
                        Case Roi
                            Position_Pieces += Roi_n(col)

                    End Select

                ElseIf fils(col) > 0 Then

                    Select Case fils(col) * Comp

                        Case -Pio
                            Comp_Con_Centre -= cc(col)
                            Eval_pion_Noir_passé(Ncol(col)) += 1
                            nb_pions_Adver += 1
                            source_Adver(nb_pions_Adver) = col
                        Case -Cav
                            Position_Pieces -= Cav_b(col)
                            Comp_Con_Centre -= cc(col)
                        Case -Fou
                            Position_Pieces -= Fou_b(col)
                            Paire_Fous -= 1
                        Case -Tou
                            Position_Pieces -= Tou_b(col)
                            If col > 81 AndAlso col < 90 Then
                                score_pion -= 15
                            End If
                        Case -Dam
                            Position_Pieces -= Dam_b(col)
                        Case -Roi
                            Position_Pieces -= Roi_b(col)
                        Case Pio
                            Comp_Con_Centre += cc(col)
                            Eval_pion_blanc_passé(Ncol(col)) += 1
                            nb_pions += 1
                            source(nb_pions) = col
                        Case Cav
                            Comp_Con_Centre += cc(col)
                            Position_Pieces += Cav_b(col)
                        Case Fou
                            Position_Pieces += Fou_b(col)
                            Paire_Fous += 1
                        Case Tou
                            Position_Pieces += Tou_b(col)
                            If col > 81 AndAlso col < 90 Then
                                score_pion += 15
                            End If
                        Case Dam
                            Position_Pieces += Dam_b(col)
                        Case Roi
                            Position_Pieces += Roi_b(col)

                    End Select

                End If

            End If

        Next col

        '-------------------EVALUATION PIONS doubles-------------------
        For ia = 1 To nb_pions

            ' Each Comp Pio in a column holding n > 1 of them subtracts 10n, so a column of two
            ' costs 40 before the other terms. nperson is then set by scanning the same column
            ' ahead of it for an opposing 100 value, using square 10*row+11+column.
            col = source(ia)
            i = Ncol(col)
            ranger = Nlig(col)

            If Eval_pion_blanc_passé(i) > 1 Then
                score_pion_double -= 10 * Eval_pion_blanc_passé(i)

                ' With Comp = 1 the Comp side's values are positive and advance upward, so the
                ' scan runs rows ranger+1 to 7 for -100. With Comp = -1 it runs downward to row 2
                ' for 100.
                If Comp = 1 Then
                    nperson = 0
                    For jx = ranger + 1 To 7
                        If fils(jx * 10 + 11 + i) = -100 Then
                            nperson = 1
                            Exit For
                        End If
                    Next
                Else
                    nperson = 0
                    For jx = ranger - 1 To 2 Step -1
                        If fils(jx * 10 + 11 + i) = 100 Then
                            nperson = 1
                            Exit For
                        End If
                    Next
                End If

                ' With no opposing Pio ahead, the base penalty doubles to 20n per Pio. Otherwise a
                ' further 30n applies when neither neighbouring column holds any opposing Pio;
                ' only the right column is checked on column 1 and only the left on column 8.
                ' Example: two Pio with none ahead give 2*(-20-20) = -80.
                If Eval_pion_Noir_passé(i) = 0 OrElse nperson = 0 Then

                    score_pion_double -= 10 * Eval_pion_blanc_passé(i)

                ElseIf i > 1 Then
                    'cas non colonne1
                    If Eval_pion_Noir_passé(i - 1) = 0 Then
                        If i < 8 Then
                            'cas non colonne 8
                            If Eval_pion_Noir_passé(i + 1) = 0 Then
                                'Pont-levis incomplet
                                score_pion_double -= 30 * Eval_pion_blanc_passé(i)
                            End If
                        Else
                            'colonne 8
                            'Pont-levis incomplet
                            score_pion_double -= 30 * Eval_pion_blanc_passé(i)
                        End If
                    End If
                ElseIf Eval_pion_Noir_passé(i + 1) = 0 Then
                    'Pont-levis incomplet
                    score_pion_double -= 30 * Eval_pion_blanc_passé(i)
                End If
            End If
        Next

        ' Scaling by the Comp side's non-100 material shrinks the term as that material grows.
        ' Example: -80 with Pieces_Noires 3000 gives -80000 \ 4000 = -20, and with 0 it stays -80.
        ' Integer division truncates toward zero.
        Score_Pions_Doubles = (score_pion_double * 1000) \ (1000 + Pieces_Noires)

        ' Same analysis for the other side's Pio, accumulated with + so that it counts in the Comp
        ' side's favour.
        For ia = 1 To nb_pions_Adver

            col = source_Adver(ia)
            i = Ncol(col)
            ranger = Nlig(col)

            If Eval_pion_Noir_passé(i) > 1 Then
                score_pion_double_Adver += 10 * Eval_pion_Noir_passé(i)

                ' With Comp = -1 the other side holds the positive values, so its scan for a -100
                ' value runs upward through rows ranger+1 to 7.
                If Comp = -1 Then
                    nperson = 0
                    For jx = ranger + 1 To 7
                        If fils(jx * 10 + 11 + i) = -100 Then
                            nperson = 1
                            Exit For
                        End If
                    Next
                Else
                    nperson = 0
                    For jx = ranger - 1 To 2 Step -1
                        If fils(jx * 10 + 11 + i) = 100 Then
                            nperson = 1
                            Exit For
                        End If
                    Next
                End If

                If Eval_pion_blanc_passé(i) = 0 OrElse nperson = 0 Then

                    score_pion_double_Adver += 10 * Eval_pion_Noir_passé(i)

                ElseIf i > 1 Then
                    'cas non colonne1
                    If Eval_pion_blanc_passé(i - 1) = 0 Then
                        If i < 8 Then
                            'cas non colonne 8
                            If Eval_pion_blanc_passé(i + 1) = 0 Then
                                'Pont-levis incomplet
                                score_pion_double_Adver += 30 * Eval_pion_Noir_passé(i)
                            End If
                        Else
                            'colonne 8
                            'Pont-levis incomplet
                            score_pion_double_Adver += 30 * Eval_pion_Noir_passé(i)
                        End If
                    End If
                ElseIf Eval_pion_blanc_passé(i + 1) = 0 Then
                    'Pont-levis incomplet
                    score_pion_double_Adver += 30 * Eval_pion_Noir_passé(i)
                End If
            End If

        Next ia

        ' The other side's part is scaled by its own non-100 material, Pieces_Blanches.
        Score_Pions_Doubles += (score_pion_double_Adver * 1000) \ (1000 + Pieces_Blanches)
        score_pion += 15 * Paire_Fous
        ' Despite its name, Evaluation_Securite_Roi here holds the positional sum: Pio structure,
        ' square tables, mobility and centre control, turned to the side to move.
        Evaluation_Securite_Roi = (Score_Pions_Doubles + score_pion + Position_Pieces + Coeff_Mobilite * Mobilite + Coeff_ControleCentre * Comp_Con_Centre) * QuiJoue
        Eval_Material1 = Eval_Material1 + Evaluation_Securite_Roi

        ' Phases 0 to 3 return here. The passed-Pio and special-ending code below therefore runs
        ' only in phases 4 and 5, where no Roi safety was added.
        If Valeur_Phase_Jeux < 4 Then
            New_eval = Eval_Material1
            Exit Function
        End If

        ' Third and widest margin, 500, checked before the most costly part.
        If Eval_Material1 + 500 <= Alpha OrElse Eval_Material1 - 500 >= Beta Then
            New_eval = Eval_Material1
            Exit Function
        End If
        ' Entry 0 is the count and entries 1 onward are squares, so the caller's array needs room
        ' for every recorded Pio. Earlier exits leave the array as it was. Only the side to move's
        ' Pio are recorded: the Comp side's when QuiJoue is 1, the other side's when it is -1.
        List_Passed_Pawns(0) = 0


        '-----------------------------Evaluation SFP------------------------------
        If QuiJoue = 1 Then
            Sens_Avance_pions = -1
        Else
            Sens_Avance_pions = 0
        End If

        For ia = 1 To nb_pions

            col = source(ia)
            i = Ncol(col)
            ranger = Nlig(col)

            ' Same same-column scan as in the doubled-Pio section, run again for every Comp Pio
            ' this time.
            If Comp = 1 Then
                nperson = 0
                For jx = ranger + 1 To 7
                    If fils(jx * 10 + 11 + i) = -100 Then
                        nperson = 1
                        Exit For
                    End If
                Next
            Else
                nperson = 0
                For jx = ranger - 1 To 2 Step -1
                    If fils(jx * 10 + 11 + i) = 100 Then
                        nperson = 1
                        Exit For
                    End If
                Next
            End If

            ' A Pio goes on to scoring only when each of its column and the neighbouring columns
            ' either holds no opposing Pio or has none ahead of it. A neighbour that does block it
            ' ends the checks with nothing added.
            If Eval_pion_Noir_passé(i) = 0 OrElse nperson = 0 Then
                If i > 1 Then
                    If Comp = 1 Then
                        nperson = 0
                        For jx = ranger + 1 To 7
                            ' 10*row+10+i is column i-1. The right-hand check below uses +12+i for
                            ' column i+1.
                            If fils(jx * 10 + 10 + i) = -100 Then
                                nperson = 1
                                Exit For
                            End If
                        Next
                    Else
                        nperson = 0
                        For jx = ranger - 1 To 2 Step -1
                            If fils(jx * 10 + 10 + i) = 100 Then
                                nperson = 1
                                Exit For
                            End If
                        Next
                    End If

                    If Eval_pion_Noir_passé(i - 1) = 0 OrElse nperson = 0 Then

                        If i < 8 Then
                            If Comp = 1 Then
                                nperson = 0
                                For jx = ranger + 1 To 7
                                    If fils(jx * 10 + 12 + i) = -100 Then
                                        nperson = 1
                                        Exit For
                                    End If
                                Next
                            Else
                                nperson = 0
                                For jx = ranger - 1 To 2 Step -1
                                    If fils(jx * 10 + 12 + i) = 100 Then
                                        nperson = 1
                                        Exit For
                                    End If
                                Next
                            End If

                            If Eval_pion_Noir_passé(i + 1) = 0 OrElse nperson = 0 Then

                                ' pc becomes 1 if any negative value, not only a Pio, stands ahead
                                ' in the same column up to row 8. temp counts the unbroken run of
                                ' 500 or 1000 values directly behind the Pio.
                                If Comp = 1 Then
                                    'recherche  de pieces devant le pion d'appui
                                    pc = 0
                                    For jx = ranger + 1 To 8
                                        If fils(jx * 10 + 11 + i) < 0 Then
                                            pc = 1
                                            Exit For
                                        End If
                                    Next

                                    temp = 0
                                    For jx = ranger - 1 To 1 Step -1
                                        ' VB's AndAlso binds tighter than OrElse, so the loop
                                        ' leaves at a negative value or at anything that is
                                        ' neither 500 nor 1000, including an empty square.
                                        ' Example: a Pio on row 5 with 500 on row 4, 1000 on row 3
                                        ' and an empty row 2 gives temp = 2.
                                        If fils(jx * 10 + 11 + i) < 0 OrElse fils(jx * 10 + 11 + i) <> 500 AndAlso fils(jx * 10 + 11 + i) <> 1000 Then
                                            Exit For
                                        End If
                                        temp += 1
                                    Next jx

                                    If pc = 0 Then
                                        'pion passé
                                        If QuiJoue = 1 Then
                                            List_Passed_Pawns(0) += 1
                                            List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                        End If

                                        ' Example: a Pio on row 6 scores 6*6*6 = 216 when ccc plus
                                        ' temp on the square ahead at least matches cca there, and
                                        ' 5*5*5 = 125 otherwise. With pc = 1 it scores 6*6 = 36.
                                        If ccc(col + 10) + temp >= cca(col + 10) Then
                                            score_pion_n_personnalise += ranger * ranger * ranger
                                        Else
                                            score_pion_n_personnalise += (ranger - 1) * (ranger - 1) * (ranger - 1)
                                        End If
                                    Else
                                        'Pion attaqué
                                        score_pion_n_personnalise += ranger * ranger
                                    End If

                                    ' dist is the row count left to run, minus one when
                                    ' Sens_Avance_pions is -1. The Roi-distance term below is
                                    ' added whether or not pc was set.
                                    dist = cpn - ranger + Sens_Avance_pions

                                    ' Example: Pio on row 6, column 3, with QuiJoue 1, so dist =
                                    ' 9-6-1 = 2. An opposing Roi on column 7 is 4 columns away,
                                    ' more than 2, so the score gains 600. On column 4, row 7, the
                                    ' gap of 1 is not over 2 and 6-7+1 = 0 is not over 1, so the
                                    ' score gains 6*5 + 1*5 = 35.
                                    If Col_Roi_Adver > i Then
                                        If Col_Roi_Adver - i > dist Then
                                            score_pion_blocage_fou += ranger * 100
                                        ElseIf ranger - Ran_Roi_Adver - Sens_Avance_pions > 1 Then
                                            score_pion_blocage_fou += ranger * 100
                                        Else
                                            score_pion_blocage_fou += ranger * 5 + (Col_Roi_Adver - i) * 5
                                        End If
                                    ElseIf Col_Roi_Adver < i Then
                                        If i - Col_Roi_Adver > dist Then
                                            score_pion_blocage_fou += ranger * 100
                                        ElseIf ranger - Ran_Roi_Adver - Sens_Avance_pions > 1 Then
                                            score_pion_blocage_fou += ranger * 100
                                        Else
                                            score_pion_blocage_fou += ranger * 5 + (i - Col_Roi_Adver) * 5
                                        End If
                                    ElseIf ranger - Ran_Roi_Adver - Sens_Avance_pions > 1 Then
                                        score_pion_blocage_fou += ranger * 100
                                    Else
                                        score_pion_blocage_fou += ranger * 5
                                    End If
                                Else
                                    'recherche  de pieces devant le pion d'appui
                                    pc = 0
                                    ' Comp = -1 means the Comp side advances downward. pc looks
                                    ' below for positive values, temp counts -500 or -1000 values
                                    ' directly above, and rows are mirrored through cpn and cpb.
                                    For jx = ranger - 1 To 1 Step -1
                                        If fils(jx * 10 + 11 + i) > 0 Then
                                            pc = 1
                                            Exit For
                                        End If
                                    Next jx

                                    temp = 0
                                    For jx = ranger + 1 To 8
                                        If fils(jx * 10 + 11 + i) > 0 OrElse fils(jx * 10 + 11 + i) <> -500 AndAlso fils(jx * 10 + 11 + i) <> -1000 Then
                                            Exit For
                                        End If
                                        temp += 1
                                    Next jx

                                    If pc = 0 Then
                                        'pion passé
                                        If QuiJoue = 1 Then
                                            List_Passed_Pawns(0) += 1
                                            List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                        End If

                                        ' Example: row 3 moving down scores (9-3)^3 = 216 or
                                        ' (8-3)^3 = 125, the same as row 6 moving up.
                                        If ccc(col - 10) + temp >= cca(col - 10) Then
                                            score_pion_n_personnalise += (cpn - ranger) * (cpn - ranger) * (cpn - ranger)
                                        Else
                                            score_pion_n_personnalise += (cpb - ranger) * (cpb - ranger) * (cpb - ranger)
                                        End If
                                    Else
                                        'Pion attaqué
                                        score_pion_n_personnalise += (cpn - ranger) * (cpn - ranger)
                                    End If
                                    ' For the downward side dist is ranger + Sens_Avance_pions;
                                    ' for example, row 3 with QuiJoue 1 gives 2.
                                    dist = ranger + Sens_Avance_pions

                                    If Col_Roi_Adver > i Then
                                        If Col_Roi_Adver - i > dist Then
                                            score_pion_blocage_fou += (cpn - ranger) * 100
                                        ElseIf Ran_Roi_Adver - ranger - Sens_Avance_pions > 1 Then
                                            score_pion_blocage_fou += (cpn - ranger) * 100
                                        Else
                                            score_pion_blocage_fou += (cpn - ranger) * 5 + (Col_Roi_Adver - i) * 5
                                        End If
                                    ElseIf Col_Roi_Adver < i Then
                                        If i - Col_Roi_Adver > dist Then
                                            score_pion_blocage_fou += (cpn - ranger) * 100
                                        ElseIf Ran_Roi_Adver - ranger - Sens_Avance_pions > 1 Then
                                            score_pion_blocage_fou += (cpn - ranger) * 100
                                        Else
                                            score_pion_blocage_fou += (cpn - ranger) * 5 + (i - Col_Roi_Adver) * 5
                                        End If
                                    ElseIf Ran_Roi_Adver - ranger - Sens_Avance_pions > 1 Then
                                        score_pion_blocage_fou += (cpn - ranger) * 100
                                    Else
                                        score_pion_blocage_fou += (cpn - ranger) * 5
                                    End If

                                End If
                            End If

                        Else

                            ' Column 8: the opposing Roi cannot stand to the right, so only the
                            ' left and same-column cases remain.
                            If Comp = 1 Then
                                'recherche  de pieces devant le pion d'appui
                                pc = 0
                                For jx = ranger + 1 To 8
                                    If fils(jx * 10 + 11 + i) < 0 Then
                                        pc = 1
                                        Exit For
                                    End If
                                Next

                                temp = 0
                                For jx = ranger - 1 To 1 Step -1
                                    If fils(jx * 10 + 11 + i) < 0 OrElse fils(jx * 10 + 11 + i) <> 500 AndAlso fils(jx * 10 + 11 + i) <> 1000 Then
                                        Exit For
                                    End If
                                    temp += 1
                                Next jx

                                If pc = 0 Then
                                    'pion passé
                                    If QuiJoue = 1 Then
                                        List_Passed_Pawns(0) += 1
                                        List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                    End If

                                    If ccc(col + 10) + temp >= cca(col + 10) Then
                                        score_pion_n_personnalise += ranger * ranger * ranger
                                    Else
                                        score_pion_n_personnalise += (ranger - 1) * (ranger - 1) * (ranger - 1)
                                    End If
                                Else
                                    'Pion attaqué
                                    score_pion_n_personnalise += ranger * ranger
                                End If

                                dist = cpn - ranger + Sens_Avance_pions

                                If Col_Roi_Adver < i Then
                                    If i - Col_Roi_Adver > dist Then
                                        score_pion_blocage_fou += ranger * 100
                                    ElseIf ranger - Ran_Roi_Adver - Sens_Avance_pions > 1 Then
                                        score_pion_blocage_fou += ranger * 100
                                    Else
                                        score_pion_blocage_fou += ranger * 5 + (i - Col_Roi_Adver) * 5
                                    End If
                                ElseIf ranger - Ran_Roi_Adver - Sens_Avance_pions > 1 Then
                                    score_pion_blocage_fou += ranger * 100
                                Else
                                    score_pion_blocage_fou += ranger * 5
                                End If

                            Else

                                'recherche  de pieces devant le pion d'appui
                                pc = 0
                                For jx = ranger - 1 To 1 Step -1
                                    If fils(jx * 10 + 11 + i) > 0 Then
                                        pc = 1
                                        Exit For
                                    End If
                                Next jx

                                temp = 0
                                For jx = ranger + 1 To 8
                                    If fils(jx * 10 + 11 + i) > 0 OrElse fils(jx * 10 + 11 + i) <> -500 AndAlso fils(jx * 10 + 11 + i) <> -1000 Then
                                        Exit For
                                    End If
                                    temp += 1
                                Next jx

                                If pc = 0 Then
                                    'pion passé
                                    If QuiJoue = 1 Then
                                        List_Passed_Pawns(0) += 1
                                        List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                    End If

                                    If ccc(col - 10) + temp >= cca(col - 10) Then
                                        score_pion_n_personnalise += (cpn - ranger) * (cpn - ranger) * (cpn - ranger)
                                    Else
                                        score_pion_n_personnalise += (cpb - ranger) * (cpb - ranger) * (cpb - ranger)
                                    End If
                                Else
                                    'Pion attaqué
                                    score_pion_n_personnalise += (cpn - ranger) * (cpn - ranger)
                                End If

                                dist = ranger + Sens_Avance_pions

                                If Col_Roi_Adver < i Then
                                    If i - Col_Roi_Adver > dist Then
                                        score_pion_blocage_fou += (cpn - ranger) * 100
                                    ElseIf Ran_Roi_Adver - ranger - Sens_Avance_pions > 1 Then
                                        score_pion_blocage_fou += (cpn - ranger) * 100
                                    Else
                                        score_pion_blocage_fou += (cpn - ranger) * 5 + (i - Col_Roi_Adver) * 5
                                    End If
                                ElseIf Ran_Roi_Adver - ranger - Sens_Avance_pions > 1 Then
                                    score_pion_blocage_fou += (cpn - ranger) * 100
                                Else
                                    score_pion_blocage_fou += (cpn - ranger) * 5
                                End If
                            End If
                        End If

                    End If

                Else
                    'Colonne 1

                    If Comp = 1 Then
                        ' Column 1: only the right-hand column (+12+i) is checked, and the scoring
                        ' below has no left-side Roi case.
                        nperson = 0
                        For jx = ranger + 1 To 7
                            If fils(jx * 10 + 12 + i) = -100 Then
                                nperson = 1
                                Exit For
                            End If
                        Next
                    Else
                        nperson = 0
                        For jx = ranger - 1 To 2 Step -1
                            If fils(jx * 10 + 12 + i) = 100 Then
                                nperson = 1
                                Exit For
                            End If
                        Next
                    End If

                    If Eval_pion_Noir_passé(i + 1) = 0 OrElse nperson = 0 Then

                        If Comp = 1 Then
                            'recherche  de pieces devant le pion d'appui
                            pc = 0
                            For jx = ranger + 1 To 8
                                If fils(jx * 10 + 11 + i) < 0 Then
                                    pc = 1
                                    Exit For
                                End If
                            Next

                            temp = 0
                            For jx = ranger - 1 To 1 Step -1
                                If fils(jx * 10 + 11 + i) < 0 OrElse fils(jx * 10 + 11 + i) <> 500 AndAlso fils(jx * 10 + 11 + i) <> 1000 Then
                                    Exit For
                                End If
                                temp += 1
                            Next jx

                            If pc = 0 Then
                                'pion passé
                                If QuiJoue = 1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                End If

                                If ccc(col + 10) + temp >= cca(col + 10) Then
                                    score_pion_n_personnalise += ranger * ranger * ranger
                                Else
                                    score_pion_n_personnalise += (ranger - 1) * (ranger - 1) * (ranger - 1)
                                End If
                            Else
                                'Pion attaqué
                                score_pion_n_personnalise += ranger * ranger
                            End If

                            dist = cpn - ranger + Sens_Avance_pions

                            If Col_Roi_Adver > i Then
                                If Col_Roi_Adver - i > dist Then
                                    score_pion_blocage_fou += ranger * 100
                                ElseIf ranger - Ran_Roi_Adver - Sens_Avance_pions > 1 Then
                                    score_pion_blocage_fou += ranger * 100
                                Else
                                    score_pion_blocage_fou += ranger * 5 + (Col_Roi_Adver - i) * 5
                                End If
                            ElseIf ranger - Ran_Roi_Adver - Sens_Avance_pions > 1 Then
                                score_pion_blocage_fou += ranger * 100
                            Else
                                score_pion_blocage_fou += ranger * 5
                            End If

                        Else

                            'recherche  de pieces devant le pion d'appui
                            pc = 0
                            For jx = ranger - 1 To 1 Step -1
                                If fils(jx * 10 + 11 + i) > 0 Then
                                    pc = 1
                                    Exit For
                                End If
                            Next jx

                            temp = 0
                            For jx = ranger + 1 To 8
                                If fils(jx * 10 + 11 + i) > 0 OrElse fils(jx * 10 + 11 + i) <> -500 AndAlso fils(jx * 10 + 11 + i) <> -1000 Then
                                    Exit For
                                End If
                                temp += 1
                            Next jx

                            If pc = 0 Then
                                'pion passé
                                If QuiJoue = 1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                End If

                                If ccc(col - 10) + temp >= cca(col - 10) Then
                                    score_pion_n_personnalise += (cpn - ranger) * (cpn - ranger) * (cpn - ranger)
                                Else
                                    score_pion_n_personnalise += (cpb - ranger) * (cpb - ranger) * (cpb - ranger)
                                End If
                            Else
                                'Pion attaqué
                                score_pion_n_personnalise += (cpn - ranger) * (cpn - ranger)
                            End If

                            dist = ranger + Sens_Avance_pions

                            If Col_Roi_Adver > i Then
                                If Col_Roi_Adver - i > dist Then
                                    score_pion_blocage_fou += (cpn - ranger) * 100
                                ElseIf Ran_Roi_Adver - ranger - Sens_Avance_pions > 1 Then
                                    score_pion_blocage_fou += (cpn - ranger) * 100
                                Else
                                    score_pion_blocage_fou += (cpn - ranger) * 5 + (Col_Roi_Adver - i) * 5
                                End If
                            ElseIf Ran_Roi_Adver - ranger - Sens_Avance_pions > 1 Then
                                score_pion_blocage_fou += (cpn - ranger) * 100
                            Else
                                score_pion_blocage_fou += (cpn - ranger) * 5
                            End If
                        End If

                    End If
                End If
            End If

        Next ia

        ' Snapshot of the Comp side's totals. The other side's loop keeps subtracting into the
        ' same accumulators, and the difference is recovered afterwards.
        Score_sans_passe = score_pion_n_personnalise
        Score_proxi_passe = score_pion_blocage_fou

        '-----------------------------------Evaluation SFP Adversaire------------------------------------
        If QuiJoue = 1 Then
            ' The other side gets -1 when it is the side to move, the reverse of the Comp side's
            ' setting.
            Sens_Avance_pions = 0
        Else
            Sens_Avance_pions = -1
        End If


        For ia = 1 To nb_pions_Adver

            col = source_Adver(ia)
            i = Ncol(col)
            ranger = Nlig(col)

            ' Comp = -1 means the other side holds positive values and advances upward, so this
            ' scan looks up for a -100 value.
            If Comp = -1 Then
                nperson = 0
                For jx = ranger + 1 To 7
                    If fils(jx * 10 + 11 + i) = -100 Then
                        nperson = 1
                        Exit For
                    End If
                Next
            Else
                nperson = 0
                For jx = ranger - 1 To 2 Step -1
                    If fils(jx * 10 + 11 + i) = 100 Then
                        nperson = 1
                        Exit For
                    End If
                Next
            End If

            If Eval_pion_blanc_passé(i) = 0 OrElse nperson = 0 Then
                If i > 1 Then

                    If Comp = -1 Then
                        nperson = 0
                        For jx = ranger + 1 To 7
                            If fils(jx * 10 + 10 + i) = -100 Then
                                nperson = 1
                                Exit For
                            End If
                        Next
                    Else
                        nperson = 0
                        For jx = ranger - 1 To 2 Step -1
                            If fils(jx * 10 + 10 + i) = 100 Then
                                nperson = 1
                                Exit For
                            End If
                        Next
                    End If

                    ' Neighbour checks for the other side's Pio: a Comp Pio ahead in an adjacent
                    ' column stops scoring, as in the Comp side's loop.
                    If Eval_pion_blanc_passé(i - 1) = 0 OrElse nperson = 0 Then
                        If i < 8 Then

                            If Comp = -1 Then
                                nperson = 0
                                For jx = ranger + 1 To 7
                                    If fils(jx * 10 + 12 + i) = -100 Then
                                        nperson = 1
                                        Exit For
                                    End If
                                Next
                            Else
                                nperson = 0
                                For jx = ranger - 1 To 2 Step -1
                                    If fils(jx * 10 + 12 + i) = 100 Then
                                        nperson = 1
                                        Exit For
                                    End If
                                Next
                            End If

                            If Eval_pion_blanc_passé(i + 1) = 0 OrElse nperson = 0 Then
                                ' The upward scans are reused with the other side's control
                                ' compared first. cca plus temp against ccc decides the cube row.
                                If Comp = -1 Then
                                    'recherche  de pieces devant le pion d'appui
                                    pc = 0
                                    For jx = ranger + 1 To 8
                                        If fils(jx * 10 + 11 + i) < 0 Then
                                            pc = 1
                                            Exit For
                                        End If
                                    Next

                                    temp = 0
                                    For jx = ranger - 1 To 1 Step -1
                                        If fils(jx * 10 + 11 + i) < 0 OrElse fils(jx * 10 + 11 + i) <> 500 AndAlso fils(jx * 10 + 11 + i) <> 1000 Then
                                            Exit For
                                        End If
                                        temp += 1
                                    Next jx

                                    If pc = 0 Then
                                        'pion passé
                                        If QuiJoue = -1 Then
                                            List_Passed_Pawns(0) += 1
                                            List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                        End If

                                        ' Example: row 6 subtracts 216 when cca plus temp on the
                                        ' square ahead at least matches ccc, and 125 otherwise.
                                        If cca(col + 10) + temp >= ccc(col + 10) Then
                                            score_pion_n_personnalise -= ranger * ranger * ranger
                                        Else
                                            score_pion_n_personnalise -= (ranger - 1) * (ranger - 1) * (ranger - 1)
                                        End If
                                    Else
                                        'Pion attaqué
                                        score_pion_n_personnalise -= ranger * ranger
                                    End If

                                    dist = cpn - ranger + Sens_Avance_pions

                                    ' The distance test uses the Ordi Roi square, since it is the
                                    ' Comp side that must stop this Pio.
                                    If col_Roi_Ordi > i Then
                                        If col_Roi_Ordi - i > dist Then
                                            score_pion_blocage_fou -= ranger * 100
                                        ElseIf ranger - Ran_Roi_Ordi - Sens_Avance_pions > 1 Then
                                            score_pion_blocage_fou -= ranger * 100
                                        Else
                                            score_pion_blocage_fou -= ranger * 5 + (col_Roi_Ordi - i) * 5
                                        End If
                                    ElseIf col_Roi_Ordi < i Then
                                        If i - col_Roi_Ordi > dist Then
                                            score_pion_blocage_fou -= ranger * 100
                                        ElseIf ranger - Ran_Roi_Ordi - Sens_Avance_pions > 1 Then
                                            score_pion_blocage_fou -= ranger * 100
                                        Else
                                            score_pion_blocage_fou -= ranger * 5 + (i - col_Roi_Ordi) * 5
                                        End If
                                    ElseIf ranger - Ran_Roi_Ordi - Sens_Avance_pions > 1 Then
                                        score_pion_blocage_fou -= ranger * 100
                                    Else
                                        score_pion_blocage_fou -= ranger * 5
                                    End If
                                Else

                                    'recherche  de pieces devant le pion d'appui
                                    pc = 0
                                    For jx = ranger - 1 To 1 Step -1
                                        If fils(jx * 10 + 11 + i) > 0 Then
                                            pc = 1
                                            Exit For
                                        End If
                                    Next jx

                                    temp = 0
                                    For jx = ranger + 1 To 8
                                        If fils(jx * 10 + 11 + i) > 0 OrElse fils(jx * 10 + 11 + i) <> -500 AndAlso fils(jx * 10 + 11 + i) <> -1000 Then
                                            Exit For
                                        End If
                                        temp += 1
                                    Next jx

                                    If pc = 0 Then
                                        'pion passé
                                        If QuiJoue = -1 Then
                                            List_Passed_Pawns(0) += 1
                                            List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                        End If

                                        If cca(col - 10) + temp >= ccc(col - 10) Then
                                            score_pion_n_personnalise -= (cpn - ranger) * (cpn - ranger) * (cpn - ranger)
                                        Else
                                            score_pion_n_personnalise -= (cpb - ranger) * (cpb - ranger) * (cpb - ranger)
                                        End If
                                    Else
                                        'Pion attaqué
                                        score_pion_n_personnalise -= (cpn - ranger) * (cpn - ranger)
                                    End If
                                    dist = ranger + Sens_Avance_pions

                                    If col_Roi_Ordi > i Then
                                        If col_Roi_Ordi - i > dist Then
                                            score_pion_blocage_fou -= (cpn - ranger) * 100
                                        ElseIf Ran_Roi_Ordi - ranger - Sens_Avance_pions > 1 Then
                                            score_pion_blocage_fou -= (cpn - ranger) * 100
                                        Else
                                            score_pion_blocage_fou -= (cpn - ranger) * 5 + (col_Roi_Ordi - i) * 5
                                        End If
                                    ElseIf col_Roi_Ordi < i Then
                                        If i - col_Roi_Ordi > dist Then
                                            score_pion_blocage_fou -= (cpn - ranger) * 100
                                        ElseIf Ran_Roi_Ordi - ranger - Sens_Avance_pions > 1 Then
                                            score_pion_blocage_fou -= (cpn - ranger) * 100
                                        Else
                                            score_pion_blocage_fou -= (cpn - ranger) * 5 + (i - col_Roi_Ordi) * 5
                                        End If
                                    ElseIf Ran_Roi_Ordi - ranger - Sens_Avance_pions > 1 Then
                                        score_pion_blocage_fou -= (cpn - ranger) * 100
                                    Else
                                        score_pion_blocage_fou -= (cpn - ranger) * 5
                                    End If

                                End If

                            End If

                        Else

                            If Comp = -1 Then

                                'recherche  de pieces devant le pion d'appui
                                pc = 0
                                For jx = ranger + 1 To 8
                                    If fils(jx * 10 + 11 + i) < 0 Then
                                        pc = 1
                                        Exit For
                                    End If
                                Next

                                temp = 0
                                For jx = ranger - 1 To 1 Step -1
                                    If fils(jx * 10 + 11 + i) < 0 OrElse fils(jx * 10 + 11 + i) <> 500 AndAlso fils(jx * 10 + 11 + i) <> 1000 Then
                                        Exit For
                                    End If
                                    temp += 1
                                Next jx

                                If pc = 0 Then
                                    'pion passé
                                    If QuiJoue = -1 Then
                                        List_Passed_Pawns(0) += 1
                                        List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                    End If

                                    If cca(col + 10) + temp >= ccc(col + 10) Then
                                        score_pion_n_personnalise -= ranger * ranger * ranger
                                    Else
                                        score_pion_n_personnalise -= (ranger - 1) * (ranger - 1) * (ranger - 1)
                                    End If
                                Else
                                    'Pion attaqué
                                    score_pion_n_personnalise -= ranger * ranger
                                End If

                                dist = cpn - ranger + Sens_Avance_pions

                                ' Column 8 case for the other side: the Ordi Roi cannot stand to
                                ' the right.
                                If col_Roi_Ordi < i Then
                                    If i - col_Roi_Ordi > dist Then
                                        score_pion_blocage_fou -= ranger * 100
                                    ElseIf ranger - Ran_Roi_Ordi - Sens_Avance_pions > 1 Then
                                        score_pion_blocage_fou -= ranger * 100
                                    Else
                                        score_pion_blocage_fou -= ranger * 5 + (i - col_Roi_Ordi) * 5
                                    End If
                                ElseIf ranger - Ran_Roi_Ordi - Sens_Avance_pions > 1 Then
                                    score_pion_blocage_fou -= ranger * 100
                                Else
                                    score_pion_blocage_fou -= ranger * 5
                                End If

                            Else

                                'recherche  de pieces devant le pion d'appui
                                pc = 0
                                For jx = ranger - 1 To 1 Step -1
                                    If fils(jx * 10 + 11 + i) > 0 Then
                                        pc = 1
                                        Exit For
                                    End If
                                Next jx

                                temp = 0
                                For jx = ranger + 1 To 8
                                    If fils(jx * 10 + 11 + i) > 0 OrElse fils(jx * 10 + 11 + i) <> -500 AndAlso fils(jx * 10 + 11 + i) <> -1000 Then
                                        Exit For
                                    End If
                                    temp += 1
                                Next jx

                                If pc = 0 Then
                                    'pion passé
                                    If QuiJoue = -1 Then
                                        List_Passed_Pawns(0) += 1
                                        List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                    End If

                                    If cca(col - 10) + temp >= ccc(col - 10) Then
                                        score_pion_n_personnalise -= (cpn - ranger) * (cpn - ranger) * (cpn - ranger)
                                    Else
                                        score_pion_n_personnalise -= (cpb - ranger) * (cpb - ranger) * (cpb - ranger)
                                    End If
                                Else
                                    'Pion attaqué
                                    score_pion_n_personnalise -= (cpn - ranger) * (cpn - ranger)
                                End If

                                dist = ranger + Sens_Avance_pions

                                If col_Roi_Ordi < i Then
                                    If i - col_Roi_Ordi > dist Then
                                        score_pion_blocage_fou -= (cpn - ranger) * 100
                                    ElseIf Ran_Roi_Ordi - ranger - Sens_Avance_pions > 1 Then
                                        score_pion_blocage_fou -= (cpn - ranger) * 100
                                    Else
                                        score_pion_blocage_fou -= (cpn - ranger) * 5 + (i - col_Roi_Ordi) * 5
                                    End If
                                ElseIf Ran_Roi_Ordi - ranger - Sens_Avance_pions > 1 Then
                                    score_pion_blocage_fou -= (cpn - ranger) * 100
                                Else
                                    score_pion_blocage_fou -= (cpn - ranger) * 5
                                End If
                            End If
                        End If

                    End If
                Else
                    'Colonne1
                    If Comp = -1 Then
                        ' Column 1 case for the other side: only column i+1 is scanned.
                        nperson = 0
                        For jx = ranger + 1 To 7
                            If fils(jx * 10 + 12 + i) = -100 Then
                                nperson = 1
                                Exit For
                            End If
                        Next
                    Else
                        nperson = 0
                        For jx = ranger - 1 To 2 Step -1
                            If fils(jx * 10 + 12 + i) = 100 Then
                                nperson = 1
                                Exit For
                            End If
                        Next
                    End If

                    If Eval_pion_blanc_passé(i + 1) = 0 OrElse nperson = 0 Then
                        '-------------PIONS BLOQUES + PASSES-----------------------

                        If Comp = -1 Then
                            'recherche  de pieces devant le pion d'appui
                            pc = 0
                            For jx = ranger + 1 To 8
                                If fils(jx * 10 + 11 + i) < 0 Then
                                    pc = 1
                                    Exit For
                                End If
                            Next

                            temp = 0
                            For jx = ranger - 1 To 1 Step -1
                                If fils(jx * 10 + 11 + i) < 0 OrElse fils(jx * 10 + 11 + i) <> 500 AndAlso fils(jx * 10 + 11 + i) <> 1000 Then
                                    Exit For
                                End If
                                temp += 1
                            Next jx

                            If pc = 0 Then
                                'pion passé
                                If QuiJoue = -1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                End If

                                If cca(col + 10) + temp >= ccc(col + 10) Then
                                    score_pion_n_personnalise -= ranger * ranger * ranger
                                Else
                                    score_pion_n_personnalise -= (ranger - 1) * (ranger - 1) * (ranger - 1)
                                End If
                            Else
                                'Pion attaqué
                                score_pion_n_personnalise -= ranger * ranger
                            End If

                            dist = cpn - ranger + Sens_Avance_pions

                            If col_Roi_Ordi > i Then
                                If col_Roi_Ordi - i > dist Then
                                    score_pion_blocage_fou -= ranger * 100
                                ElseIf ranger - Ran_Roi_Ordi - Sens_Avance_pions > 1 Then
                                    score_pion_blocage_fou -= ranger * 100
                                Else
                                    score_pion_blocage_fou -= ranger * 5 + (col_Roi_Ordi - i) * 5
                                End If
                            ElseIf ranger - Ran_Roi_Ordi - Sens_Avance_pions > 1 Then
                                score_pion_blocage_fou -= ranger * 100
                            Else
                                score_pion_blocage_fou -= ranger * 5
                            End If

                        Else

                            'recherche  de pieces devant le pion d'appui
                            pc = 0
                            For jx = ranger - 1 To 1 Step -1
                                If fils(jx * 10 + 11 + i) > 0 Then
                                    pc = 1
                                    Exit For
                                End If
                            Next jx

                            temp = 0
                            For jx = ranger + 1 To 8
                                If fils(jx * 10 + 11 + i) > 0 OrElse fils(jx * 10 + 11 + i) <> -500 AndAlso fils(jx * 10 + 11 + i) <> -1000 Then
                                    Exit For
                                End If
                                temp += 1
                            Next jx

                            If pc = 0 Then
                                'pion passé
                                If QuiJoue = -1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = col
                                End If

                                If cca(col - 10) + temp >= ccc(col - 10) Then
                                    score_pion_n_personnalise -= (cpn - ranger) * (cpn - ranger) * (cpn - ranger)
                                Else
                                    score_pion_n_personnalise -= (cpb - ranger) * (cpb - ranger) * (cpb - ranger)
                                End If
                            Else
                                'Pion attaqué
                                score_pion_n_personnalise -= (cpn - ranger) * (cpn - ranger)
                            End If
                            dist = ranger + Sens_Avance_pions

                            If col_Roi_Ordi > i Then
                                If col_Roi_Ordi - i > dist Then
                                    score_pion_blocage_fou -= (cpn - ranger) * 100
                                ElseIf Ran_Roi_Ordi - ranger - Sens_Avance_pions > 1 Then
                                    score_pion_blocage_fou -= (cpn - ranger) * 100
                                Else
                                    score_pion_blocage_fou -= (cpn - ranger) * 5 + (col_Roi_Ordi - i) * 5
                                End If
                            ElseIf Ran_Roi_Ordi - ranger - Sens_Avance_pions > 1 Then
                                score_pion_blocage_fou -= (cpn - ranger) * 100
                            Else
                                score_pion_blocage_fou -= (cpn - ranger) * 5
                            End If

                        End If
                    End If

                End If

            End If

        Next ia


        ' Subtracting the running total from the snapshot gives what the other side's loop
        ' removed, as a positive number. Example: snapshot 600 and total 600 - 35 = 565 give 35.
        Score_proxi_passe_Adver = Score_proxi_passe - score_pion_blocage_fou

        ' Same recovery for the cube-and-square scores.
        Score_sans_passe_Adver = Score_sans_passe - score_pion_n_personnalise

        ' The other side's Roi-distance term is kept only when the Comp side has no non-100
        ' material. The Comp side's term is kept only when the other side has none.
        If Pieces_Noires > 0 Then
            Score_proxi_passe_Adver = 0
        End If

        If Pieces_Blanches > 0 Then
            Score_proxi_passe = 0
        End If

        ' The other side's cube score is scaled by 1000/(1000 + Pieces_Noires) and dropped when
        ' that side has no non-100 material. The Comp side's is treated the other way round.
        ' Example: 216 against 500 gives 216000 \ 1500 = 144.
        If Pieces_Blanches > 0 Then
            Score_sans_passe_Adver = (Score_sans_passe_Adver * 1000) \ (1000 + Pieces_Noires)
        Else
            Score_sans_passe_Adver = 0
        End If

        If Pieces_Noires > 0 Then
            Score_sans_passe = (Score_sans_passe * 1000) \ (1000 + Pieces_Blanches)
        Else
            Score_sans_passe = 0
        End If

        ' Small-material endings, tested in order; the first match returns. Materiel equal to
        ' Pieces means a side has no 100-valued squares.
        If Pieces_Noires <= 500 AndAlso Pieces_Blanches <= 500 Then
            If Pieces_Blanches = 0 Then
                ' Precedence makes this (M = 310 AndAlso P = 310) OrElse (M = 300 AndAlso P =
                ' 300): the Comp side has one such value and nothing else. With 100 values on the
                ' other side, Materiel_Noir is cut to 100 before the sum. With none, both totals
                ' are 0 and the result is 0.
                If Materiel_Noir = 310 AndAlso Pieces_Noires = 310 OrElse Materiel_Noir = 300 AndAlso Pieces_Noires = 300 Then

                    If Materiel_Blanc <> 0 Then
                        Materiel_Noir = 100
                        New_eval = (Materiel_Noir - Materiel_Blanc + Score_sans_passe - Score_sans_passe_Adver + Score_proxi_passe - Score_proxi_passe_Adver) * QuiJoue
                        Exit Function
                    Else
                        Materiel_Noir = 0
                        New_eval = (Materiel_Noir - Materiel_Blanc) * QuiJoue
                        Exit Function
                    End If
                End If
            End If

            ' The other side with exactly 500 and the Comp side with a lone 310 or 300 gives a
            ' fixed -50 for the Comp side, turned by QuiJoue.
            If Pieces_Blanches = 500 AndAlso Materiel_Blanc = 500 Then
                If Materiel_Noir = 310 AndAlso Pieces_Noires = 310 OrElse Materiel_Noir = 300 AndAlso Pieces_Noires = 300 Then
                    Materiel_Blanc = 50
                    Materiel_Noir = 0
                    New_eval = (Materiel_Noir - Materiel_Blanc) * QuiJoue
                    Exit Function
                End If
            End If

            ' Mirror of the first case, with the sides exchanged.
            If Pieces_Noires = 0 Then
                If Materiel_Blanc = 310 AndAlso Pieces_Blanches = 310 OrElse Materiel_Blanc = 300 AndAlso Pieces_Blanches = 300 Then
                    If Materiel_Noir <> 0 Then
                        Materiel_Blanc = 100
                        New_eval = (Materiel_Noir - Materiel_Blanc + Score_sans_passe - Score_sans_passe_Adver + Score_proxi_passe - Score_proxi_passe_Adver) * QuiJoue
                        Exit Function
                    Else
                        Materiel_Blanc = 0
                        New_eval = (Materiel_Noir - Materiel_Blanc) * QuiJoue
                        Exit Function
                    End If
                End If
            End If

            ' Mirror of the 500 case: a fixed +50 for the Comp side.
            If Pieces_Noires = 500 AndAlso Materiel_Noir = 500 Then
                If Materiel_Blanc = 310 AndAlso Pieces_Blanches = 310 OrElse Materiel_Blanc = 300 AndAlso Pieces_Blanches = 300 Then
                    Materiel_Blanc = 0
                    Materiel_Noir = 50
                    New_eval = (Materiel_Noir - Materiel_Blanc) * QuiJoue
                    Exit Function
                End If
            End If

            ' Neither side has anything beyond its 10000 square, so the result is 0.
            If Pieces_Blanches = 0 AndAlso Materiel_Blanc = 0 AndAlso Materiel_Noir = 0 AndAlso Pieces_Noires = 0 Then
                New_eval = 0
                Exit Function
            End If
        End If

        ' The other side has nothing but its 10000 square, and the Comp side has more than 310 in
        ' non-100 material.
        If Pieces_Blanches = 0 AndAlso Materiel_Blanc = 0 AndAlso Pieces_Noires > 310 Then

            For col = 22 To 99
                ' Only squares the Comp side does not reach count. Each other-side reach costs 1 +
                ' 5*cc(col).
                If cp(col) = 1 AndAlso ccc(col) = 0 Then
                    Score_Roi_Solitaire -= cca(col) * (1 + (5 * cc(col)))
                End If
            Next col

            If Pieces_Noires <= 1000 Then

                ' Closeness of the two Roi squares: two columns and one row apart give 1000 \ 5 =
                ' 200, and adjacent diagonally gives 500.
                Score_Roi_Solitaire += 1000 \ ((Ran_Roi_Adver - Ran_Roi_Ordi) * (Ran_Roi_Adver - Ran_Roi_Ordi) + (Col_Roi_Adver - col_Roi_Ordi) * (Col_Roi_Adver - col_Roi_Ordi))

                ' Edge term: 500 \ (9 - column) for columns 5 to 8, else 500 \ column. Column 1 or
                ' 8 gives 500, column 4 or 5 gives 125. Rows are treated the same way.
                ' score_pion_blocage_fou is free for reuse at this point.
                If Col_Roi_Adver > 4 Then
                    score_pion_blocage_fou = 500 \ (cpn - Col_Roi_Adver)
                Else
                    score_pion_blocage_fou = 500 \ Col_Roi_Adver
                End If

                If Ran_Roi_Adver > 4 Then
                    score_pion_blocage_fou += 500 \ (cpn - Ran_Roi_Adver)
                Else
                    score_pion_blocage_fou += 500 \ Ran_Roi_Adver
                End If

                Score_proxi_passe += score_pion_blocage_fou

            End If

            ' This result is rebuilt from material and the Pio terms only. The square tables,
            ' mobility and doubled-Pio parts gathered in Eval_Material1 are left out, and
            ' Score_Roi_Solitaire is weighted 3*Coeff_Mobilite.
            New_eval = (Materiel_Noir - Materiel_Blanc + Score_sans_passe - Score_sans_passe_Adver + Score_proxi_passe - Score_proxi_passe_Adver + 3 * Coeff_Mobilite * Score_Roi_Solitaire) * QuiJoue
            Exit Function
        End If

        ' Mirror for a Comp side with nothing left. temp_Adver rewards squares only the Comp side
        ' reaches, penalises closeness, and the edge term is measured on the Ordi Roi square.
        If Pieces_Noires = 0 AndAlso Materiel_Noir = 0 AndAlso Pieces_Blanches > 310 Then

            For col = 22 To 99
                If cp(col) = 1 AndAlso cca(col) = 0 Then
                    temp_Adver += ccc(col) * (1 + (5 * cc(col)))
                End If
            Next col

            If Pieces_Blanches <= 1000 Then

                ' Closeness is subtracted here because it counts against the Comp side.
                temp_Adver -= 1000 \ ((Ran_Roi_Adver - Ran_Roi_Ordi) * (Ran_Roi_Adver - Ran_Roi_Ordi) + (Col_Roi_Adver - col_Roi_Ordi) * (Col_Roi_Adver - col_Roi_Ordi))

                If col_Roi_Ordi > 4 Then
                    score_pion_blocage_fou = 500 \ (cpn - col_Roi_Ordi)
                Else
                    score_pion_blocage_fou = 500 \ col_Roi_Ordi
                End If

                If Ran_Roi_Ordi > 4 Then
                    score_pion_blocage_fou += 500 \ (cpn - Ran_Roi_Ordi)
                Else
                    score_pion_blocage_fou += 500 \ Ran_Roi_Ordi
                End If

                Score_proxi_passe_Adver += score_pion_blocage_fou
            End If

            New_eval = (Materiel_Noir - Materiel_Blanc + Score_sans_passe - Score_sans_passe_Adver + Score_proxi_passe - Score_proxi_passe_Adver + 3 * Coeff_Mobilite * temp_Adver) * QuiJoue
            Exit Function
        End If

        ' General case: the Pio-structure and passed-Pio terms are added to the running score,
        ' turned to the side to move.
        Eval_Material1 += (Score_Pions_Doubles + Score_sans_passe - Score_sans_passe_Adver + Score_proxi_passe - Score_proxi_passe_Adver) * QuiJoue

        Return Eval_Material1

    End Function


    ''' <summary>
    ''' Sums every fils value from 22 to 99 and turns the sum to the Comp side. With one 10000 per
    ''' side these cancel, leaving plain material difference; cp is not consulted.
    ''' </summary>
    Public Function Eval_Simp() As Integer

        Dim temp As Integer

        For col = 22 To 99
            temp += fils(col)
        Next

        Eval_Simp = temp * Comp

    End Function

End Module
