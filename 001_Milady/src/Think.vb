''' <summary>
''' Keeps the board and game record in step with both sides' moves and runs the engine's timed
''' iterative-deepening search to choose and send its reply. Coup_Adverse applies an incoming move,
''' updates the position key and checks for a repetition draw, then sets Comp_Tour to 1; Think1 acts
''' only in that state, searches or takes a book move, plays it, and sets Comp_Tour back to -1. Each
''' iteration's best root move and score are recorded in Scd/Ld_fr/Ld_to from the root list
''' L1_fr/L1_to/Sc1, and those two latest entries set the next aspiration window and drive the
''' stop-or-extend time decisions. Castling rights, the en passant square and the per-ply keys in
''' hist_bitboard are shared between the two move-applying paths.
''' </summary>
Module Think
    ''' <summary>
    ''' Per-iteration results, indexed by depth_max - 1: the best root score and its from/to
    ''' squares, written by Copy_Liste_Coups and read by the window and stability logic of Think1.
    ''' Increase_depth can grow them past 16.
    ''' </summary>
    Dim Scd(16) As Short
    Dim Ld_fr(16) As Byte
    Dim Ld_to(16) As Byte

    ''' <summary>
    ''' Root move list with scores; entries run from index 1 and a zero from-square ends the list,
    ''' so at most 75 moves are held.
    ''' </summary>
    Dim L1_fr(75) As Byte
    Dim L1_to(75) As Byte
    Dim Sc1(75) As Short
    ''' <summary>
    ''' 1 when the opponent's last move equals ply 2 of the previous best line, which lets
    ''' Clear_Tables keep that line shifted by two plies.
    ''' </summary>
    Dim TestTabBestMove As Byte
    ''' <summary>
    ''' Mean of the last two iteration scores, used as the centre of the bands in Test_Stabilite and
    ''' Test_Instabilite.
    ''' </summary>
    Dim Score_Moyen As Integer

    ''' <summary>
    ''' Applies the opponent's move, given as text, to position and to the game record, and ends the
    ''' game on a threefold repetition.
    ''' </summary>
    Public Sub Coup_Adverse(ByVal Chaine_move As String)
        Dim fr, to_ As Integer
        Dim Comp_Move As Short

        ' Opponent pieces carry the sign opposite to Comp, so pawn tests below compare against 100
        ' * Comp_Move.
        Comp_Move = -1 * Comp

        Call Alpha2Num(Chaine_move, fr, to_)

        ' Because + binds tighter than Xor, each term is HashPos2 of the square code plus HashPos2
        ' of the piece, XORed into the previous ply's key: the mover leaves fr and appears on to_,
        ' a capture also removes the piece on to_, and entries 65 and 66 are XORed on every move.
        ' This must run before position changes, since it reads the pieces there.
        If position(to_) = 0 Then
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(fr)) + HashPos2(position(fr)) Xor HashPos2(trc(to_)) + HashPos2(position(fr)) Xor HashPos2(65) Xor HashPos2(66)
        Else
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(fr)) + HashPos2(position(fr)) Xor HashPos2(trc(to_)) + HashPos2(position(fr)) Xor HashPos2(trc(to_)) + HashPos2(position(to_)) Xor HashPos2(65) Xor HashPos2(66)
        End If
        WriteLine(1, "" & i_bouc & " " & hist_bitboard(i_bouc))
        ''MAJ position en cas de roque
        If TestPRoque(position, fr, to_, -1) Then
            ' TestPRoque needs the pre-move board and the castling flags before MajdejaPRoque
            ' changes them, so it runs first; on a short castle the rook goes from to_ + 1 to to_
            ' - 1, and both rights are spent.
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(to_ + 1)) + HashPos2(position(to_ + 1)) Xor HashPos2(trc(to_ - 1)) + HashPos2(position(to_ + 1))
            position(to_ - 1) = position(to_ + 1)
            position(to_ + 1) = 0
            deja_P_roque_adver = 1
            deja_G_roque_adver = 1
        End If

        ' On a long castle the rook goes from to_ - 2 to to_ + 1.
        If TestGRoque(position, fr, to_, -1) Then
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(to_ - 2)) + HashPos2(position(to_ - 2)) Xor HashPos2(trc(to_ + 1)) + HashPos2(position(to_ - 2))
            position(to_ + 1) = position(to_ - 2)
            position(to_ - 2) = 0
            deja_P_roque_adver = 1
            deja_G_roque_adver = 1
        End If

        ' P_e_P(0) holds the square a double-stepping pawn passed over; a pawn moving diagonally
        ' (9 or 11 squares) onto it while it is empty captures en passant, and the captured pawn
        ' sits 10 * Comp_Move beyond it.
        If P_e_P(0) <> 0 Then
            If fr = P_e_P(0) - Comp_Move * 9 AndAlso to_ = P_e_P(0) AndAlso position(fr) = 100 * Comp_Move AndAlso position(to_) = 0 Then
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(P_e_P(0) - 10 * Comp_Move)) + HashPos2(position(P_e_P(0) - 10 * Comp_Move))
                position(P_e_P(0) - 10 * Comp_Move) = 0
            End If
            If fr = P_e_P(0) - Comp_Move * 11 AndAlso to_ = P_e_P(0) AndAlso position(fr) = 100 * Comp_Move AndAlso position(to_) = 0 Then
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(P_e_P(0) - 10 * Comp_Move)) + HashPos2(position(P_e_P(0) - 10 * Comp_Move))
                position(P_e_P(0) - 10 * Comp_Move) = 0
            End If
        End If

        ' The current key is compared with those 2, 4, ... 24 plies back; Nb_Rep counts the
        ' current position plus each match, so two earlier matches declare the draw and restart
        ' the engine.
        If i_bouc > 24 Then
            Dim K, Nb_Rep As Byte
            Nb_Rep = 1
            For K = 1 To 12
                If hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 2 * K) Then Nb_Rep += 1 ''Comptage des répétitions tous les 2 coups
            Next
            If Nb_Rep >= 3 Then
                Call Ecriture_board("RESULT {1/2-1/2}")
                Call Initialisation_Milady()
                Exit Sub
            End If
        End If

        ' Ply 2 of the stored best line is the reply the last search expected from the opponent.
        If fr = tab_best_move_from(2) AndAlso to_ = tab_best_move_to(2) Then
            TestTabBestMove = 1
        Else
            TestTabBestMove = 0
        End If

        ' Called with the from-square while Comp_Tour is still the opponent's, so the opponent's
        ' castling flags are the ones cleared.
        Call MajdejaPRoque(fr)
        Call MajdejaGRoque(fr)

        position(to_) = position(fr)
        position(fr) = 0
        ' A pawn double step (20 squares) records the square it crossed; any other move clears the
        ' en passant square.
        If to_ = fr + Comp_Move * 20 AndAlso position(to_) = 100 * Comp_Move Then
            P_e_P(0) = (fr + Comp_Move * 10)
        Else
            P_e_P(0) = 0
        End If
        ' A promotion always becomes an opponent queen, -1000 * Comp.
        If TestPromotion_pere() Then position(to_) = -1000 * Comp

        history(i_bouc) = Num2Alpha(fr) + Num2Alpha(to_)

        ' Hands the turn to the engine; Think1 does nothing unless Comp_Tour is 1.
        Comp_Tour = 1

    End Sub

    ''' <summary>
    ''' Chooses the engine's move by book or by iterative deepening under a time budget, applies it
    ''' like Coup_Adverse does, sends it, and then checks for mate, repetition, resignation or a
    ''' draw offer.
    ''' </summary>
    Public Sub Think1()
        Dim Alpha, Beta As Integer
        Dim TempsPerMoveReel As Double
        Dim Coup_Txt As String
        Dim Last_ComptA As Integer
        Dim Elapsed_Time As Integer
        Dim Score_future As Short
        Dim i, j, r, i_fr, i_to As Byte
        Dim comp_move_ordi As Short
        Dim Nb_Rep As Byte

        If Comp_Tour = 1 Then ''milady réfléchi en file principale
            Dim TempsDepart As Integer
            Dim TempsFinMove As Integer

            TempsDepart = Calc_MilliSecondes()


            Num_coup = (i_bouc + 1) \ 2

            WriteLine(1, "**********************************************")
            WriteLine(1, "********coup : " & Num_coup & "***************")
            WriteLine(1, "**********************************************")

            If i_bouc > 24 Then
                min_bouc = 12
            Else
                min_bouc = ((i_bouc + 1) \ 2) - 1
            End If

            ' The ply limit of this move's searches, the book's among them.
            depth_term = 20
            ' The book is tried only for the first 15 moves; NewReadBook fills i_fr and i_to, and
            ' later moves skip it by forcing IsInBook to False. After a book move Score_future
            ' stays 0, so none of the end-of-game tests below can fire.
            If Num_coup < 16 Then
                Call NewReadBook(i_fr, i_to)
                j = 1
            Else
                IsInBook = False
            End If

            If IsInBook = False Then

                ' ComptA counts nodes over the whole search; Last_ComptA starts at 1 so the first
                ' branching estimate subtracts one node.
                ComptA = 0
                Last_ComptA = 1
                Alpha = -Infini
                Beta = Infini

                depth_max = 1

                Elapsed_Time = 0

                Dim Iteration As Byte
                Dim InstabiliteNull As Boolean = False
                Dim Last_Score As Short = 0

                ' Restarted here so book lookup time is not charged to the search.
                TempsDepart = Calc_MilliSecondes()

                ''Init
                Call Clear_Tables()

                ''retrouve la position des rois dans le tableau position
                Call Pos_Roi_Ini()

                ' B_F_G * Elapsed_Time predicts the time of the next iteration; the search deepens
                ' only while that stays under four times TimePerMove. Elapsed_Time is 0 on entry,
                ' so at least one iteration runs.
                Do While B_F_G * Elapsed_Time < TimePerMove * 4 AndAlso depth_max < depth_term

                    depth_max = depth_max + 1

                    ' Iteration is the depth handed to Alpha_Beta and the index under which
                    ' Copy_Liste_Coups stores this iteration's result.
                    Iteration = depth_max - 1

                    ' With depth_term 20 this fires at iteration 16, growing the tables and moving
                    ' the limit to 24.
                    If Iteration = depth_term - 4 Then
                        Call Increase_depth(depth_term)
                    End If

                    ' max_d is depth_max + 7 but never above depth_term - 1; for example depth_max
                    ' 15 with depth_term 20 gives 19.
                    If depth_max + 7 < depth_term - 1 Then
                        max_d = depth_max + 7
                    Else
                        max_d = depth_term - 1
                    End If

                    ' The search works on fils, so it is refreshed from position before every
                    ' search and re-search.
                    position.CopyTo(fils, 0)

                    Score_future = Alpha_Beta(Iteration, Alpha, Beta, 0)

                    ' Aspiration failure: a fail low re-searches in [score - 200, score + 50], a
                    ' fail high in [score - 50, score + 200]; after a fail low the fail-high test
                    ' cannot match, as the new Beta is above the score.
                    If Score_future <= Alpha OrElse Score_future >= Beta Then
                        WriteLine(1, "Reouverture de fenetre ALPHA-BETA")
                        If Score_future <= Alpha Then
                            WriteLine(1, "Fail_Low, Score " & Score_future & " Alpha depart " & Alpha)

                            Alpha = Score_future - 200
                            Beta = Score_future + 50
                        End If
                        If Score_future >= Beta Then
                            WriteLine(1, "Fail_High, Score " & Score_future & " Beta depart " & Beta)

                            Alpha = Score_future - 50
                            Beta = Score_future + 200
                        End If

                        position.CopyTo(fils, 0)
                        Score_future = Alpha_Beta(Iteration, Alpha, Beta, 0)


                        ' A second failure falls back to the full window, which cannot fail.
                        If Score_future <= Alpha OrElse Score_future >= Beta Then

                            WriteLine(1, "Reouverture de fenetre ALPHA-BETA")
                            If Score_future <= Alpha Then WriteLine(1, "Fail_Low, Score " & Score_future & " Alpha depart " & Alpha)
                            If Score_future >= Beta Then WriteLine(1, "Fail_High, Score " & Score_future & " Beta depart " & Beta)

                            Alpha = -Infini
                            Beta = Infini

                            position.CopyTo(fils, 0)
                            Score_future = Alpha_Beta(Iteration, Alpha, Beta, 0)
                        End If
                    End If

                    ' The next window spans the last two iteration scores widened by 75; for
                    ' example scores 30 and 50 give [-45, 125].
                    If depth_max > 2 Then
                        Score_Moyen = (Scd(depth_max - 1) + Scd(depth_max - 2)) \ 2
                        If Scd(depth_max - 1) > Scd(depth_max - 2) Then
                            Alpha = Scd(depth_max - 2) - 75
                            Beta = Scd(depth_max - 1) + 75
                        Else
                            Alpha = Scd(depth_max - 1) - 75
                            Beta = Scd(depth_max - 2) + 75
                        End If
                        ' Past ±19900 the window closes to one point outside the two scores.
                        If Scd(depth_max - 1) > 19900 OrElse Scd(depth_max - 1) < -19900 Then
                            Alpha = Math.Min(Scd(depth_max - 2), Scd(depth_max - 1)) - 1
                            Beta = Math.Max(Scd(depth_max - 2), Scd(depth_max - 1)) + 1
                        End If
                    Else
                        ' After the first iteration only one score exists, so the window is that
                        ' score ±320.
                        Alpha = Score_future - 320
                        Beta = Score_future + 320
                    End If


                    TempsFinMove = Calc_MilliSecondes()

                    ' Divided by 10 for the report and multiplied back below, so the time tests
                    ' see a value truncated to a multiple of 10.
                    Elapsed_Time = TempsFinMove - TempsDepart
                    Elapsed_Time = Elapsed_Time \ 10

                    Coup_Txt = ""

                    ' Effective branching factor is this iteration's new nodes raised to
                    ' 1/(depth_max-1). For example, 8000 nodes at depth_max 4 gives 20. CInt
                    ' rounds it; at depth_max 2 it is the node count itself.
                    TempsPerMoveReel = (ComptA - Last_ComptA) ^ (1 / (depth_max - 1))

                    B_F_G = CInt(TempsPerMoveReel)

                    ' The new best line is row 1 of tab_best_variante1; the previous one is saved
                    ' in old_best_move first.
                    For i = 1 To depth_max - 1
                        old_best_move_from(i) = tab_best_move_from(i)
                        old_best_move_to(i) = tab_best_move_to(i)

                        tab_best_move_from(i) = tab_best_variante1_from(1, i)
                        tab_best_move_to(i) = tab_best_variante1_to(1, i)

                        i_fr = tab_best_move_from(i)
                        i_to = tab_best_move_to(i)
                        Coup_Txt = Coup_Txt & " " & Num2Alpha(i_fr) & Num2Alpha(i_to)

                    Next
                    ' Report line in the order: iteration, score, time / 10, nodes, best line.
                    Call Ecriture_board(Iteration & " " & Score_future & " " & Elapsed_Time & " " & ComptA & " " & Coup_Txt)

                    WriteLine(1, "depth " & Iteration & " score " & Score_future & " temps " & Elapsed_Time & " nbnod " & ComptA & " B_F :" & TempsPerMoveReel & " : " & Coup_Txt & " : Alpha futur " & Alpha & " , Beta futur " & Beta)

                    Elapsed_Time *= 10


                    Last_ComptA = ComptA

                    ' From depth_max 7 on, two equal scores beyond ±19900 in a row end the search
                    ' at once.
                    If depth_max > 6 Then
                        If Scd(depth_max - 1) = Scd(depth_max - 2) Then
                            If Scd(depth_max - 1) < -19900 OrElse Scd(depth_max - 1) > 19900 Then
                                WriteLine(1, "Coupure_Stabilité")

                                Exit Do
                            End If
                        End If
                    End If
                    ' Gestion Instabilité
                    '----------------------------------------
                    If B_F_G * Elapsed_Time < 18 * TimePerMove AndAlso B_F_G * Elapsed_Time > (4 * TimePerMove) Then
                        ' Only when the next iteration is predicted to exceed the four-times limit
                        ' but stay under eighteen times does an unstable result double
                        ' TimePerMove, which lets the loop continue; InstabiliteNull allows this
                        ' once per move.
                        If Test_Instabilite() AndAlso InstabiliteNull = False Then
                            WriteLine(1, "Instabilité")
                            TimePerMove *= 2
                            InstabiliteNull = True
                        End If
                    Else
                        ' Otherwise, once the prediction passes 1.5 times TimePerMove, a stable
                        ' result from depth_max 6 on, with the score not more than 33 below
                        ' Last_Score, stops the search early.
                        If 2 * B_F_G * Elapsed_Time > 3 * TimePerMove Then
                            If Test_Stabilite() Then
                                If depth_max > 5 Then
                                    If Score_future >= (Last_Score - 33) Then
                                        WriteLine(1, "Coupure_Stabilité")
                                        Exit Do
                                    End If
                                End If
                            End If
                        End If
                    End If
                Loop

                ' The move played is ply 1 of the last completed iteration's best line.
                j = 1
                i_fr = tab_best_move_from(j)
                i_to = tab_best_move_to(j)
                Last_Score = Score_future

            End If

            comp_move_ordi = 1 * Comp

            ' Same key update as in Coup_Adverse, made before the board changes.
            If position(i_to) = 0 Then ''on joue le coup trouvé
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(i_to)) + HashPos2(position(i_fr)) Xor HashPos2(trc(i_fr)) + HashPos2(position(i_fr)) Xor HashPos2(65) Xor HashPos2(66)
            Else
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(i_to)) + HashPos2(position(i_to)) Xor HashPos2(trc(i_fr)) + HashPos2(position(i_fr)) Xor HashPos2(trc(i_to)) + HashPos2(position(i_fr)) Xor HashPos2(65) Xor HashPos2(66)
            End If

            WriteLine(1, "" & i_bouc & " " & hist_bitboard(i_bouc))
            ''MAJ position en cas de roque

            If TestPRoque(position, i_fr, i_to, 1) Then
                ' Castling is tested with TQuiJoue 1 before the move is applied and before
                ' MajdejaPRoque, moving the rook and spending both of the engine's rights.
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(i_to + 1)) + HashPos2(position(i_to + 1)) Xor HashPos2(trc(i_to - 1)) + HashPos2(position(i_to + 1))
                position(i_to - 1) = position(i_to + 1)
                position(i_to + 1) = 0
                deja_Proq = 1
                deja_Groq = 1
            End If


            If TestGRoque(position, i_fr, i_to, 1) Then
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(i_to - 2)) + HashPos2(position(i_to - 2)) Xor HashPos2(trc(i_to + 1)) + HashPos2(position(i_to - 2))
                position(i_to + 1) = position(i_to - 2)
                position(i_to - 2) = 0
                deja_Proq = 1
                deja_Groq = 1
            End If

            ' En passant against the opponent's last double step, which Coup_Adverse recorded in
            ' P_e_P(0).
            If P_e_P(0) <> 0 Then
                If i_fr = P_e_P(0) - comp_move_ordi * 9 AndAlso i_to = P_e_P(0) AndAlso position(i_fr) = 100 * comp_move_ordi AndAlso position(i_to) = 0 Then
                    hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(P_e_P(0) - 10 * comp_move_ordi)) + HashPos2(position(P_e_P(0) - 10 * comp_move_ordi))
                    position(P_e_P(0) - 10 * comp_move_ordi) = 0
                End If
                If i_fr = P_e_P(0) - comp_move_ordi * 11 AndAlso i_to = P_e_P(0) AndAlso position(i_fr) = 100 * comp_move_ordi AndAlso position(i_to) = 0 Then
                    hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(P_e_P(0) - 10 * comp_move_ordi)) + HashPos2(position(P_e_P(0) - 10 * comp_move_ordi))
                    position(P_e_P(0) - 10 * comp_move_ordi) = 0
                End If
            End If

            ''TestDraw BNC
            ''============================================================================
            Nb_Rep = 1
            ' Compares with every earlier position with the same side to move: for i_bouc 9 the
            ' loop tests plies 7, 5, 3 and 1. The result is only acted on after the move is sent.
            For r = 1 To (i_bouc + 1) \ 2 - 1
                If hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 2 * r) Then Nb_Rep += 1
            Next

            ''Mise à jour du board
            ''================================================
            position(i_to) = position(i_fr) ''Déplacement sur le board
            ' The promotion test below reads the board after the move is applied.
            position(i_fr) = 0 ''destruction départ du board

            ' Promotions are always to a queen, and the sent move text gets a trailing q.
            If TestPromotion_pere() Then
                position(i_to) = Comp * 1000 ''on promotionne en reine
                Call Ecriture_board("move " & Num2Alpha(i_fr) & Num2Alpha(i_to) & "q")
                WriteLine(1, "move " & Num2Alpha(i_fr) & Num2Alpha(i_to) & "q")
            Else
                Call Ecriture_board("move " & Num2Alpha(i_fr) & Num2Alpha(i_to))
                WriteLine(1, "move " & Num2Alpha(i_fr) & Num2Alpha(i_to))
            End If

            ''Test fin de partie
            If Score_future = 19997 Then
                ' 19997 is the score tested as a won game; the result text follows Comp, 1-0 when
                ' Comp is 1 and 0-1 otherwise.
                If Comp = 1 Then
                    Call Ecriture_board("RESULT {1-0}")
                Else
                    Call Ecriture_board("RESULT {0-1}")
                End If
                Call Initialisation_Milady()
                Exit Sub
            End If

            If Nb_Rep >= 3 Then
                Call Ecriture_board("RESULT {1/2-1/2}")
                Call Initialisation_Milady()
                Exit Sub
            End If

            ' Resigns below -5000 at any time, or below -900 after move 30; a draw offer below -50
            ' after move 20 is sent again on every move while it holds.
            If Score_future < -5000 OrElse (Score_future < -900 AndAlso Num_coup > 30) Then
                Call Ecriture_board("resign")
                WriteLine(1, "resign")
                Call Initialisation_Milady()
                Exit Sub
            End If

            If Score_future < -50 AndAlso Num_coup > 20 Then
                Call Ecriture_board("offer draw")
                WriteLine(1, "offer draw")
            End If

            ' Records the square crossed by the engine's own pawn double step for the opponent's
            ' next move.
            If i_to = i_fr + comp_move_ordi * 20 AndAlso position(i_to) = 100 * comp_move_ordi Then ''mise à jour prise en passant
                P_e_P(0) = (i_fr + comp_move_ordi * 10)
            Else
                P_e_P(0) = 0
            End If

            ' Comp_Tour is still 1 here, so the engine's own castling flags are updated.
            Call MajdejaPRoque(i_fr)
            Call MajdejaGRoque(i_fr)

            history(i_bouc) = Num2Alpha(i_fr) + Num2Alpha(i_to)
            ' Returns the turn to Coup_Adverse.
            Comp_Tour = -1
        End If

    End Sub


    ''' <summary>
    ''' True when the last two iteration scores both lie strictly within 25 of Score_Moyen and
    ''' either give the same best move or the latest score is over 25 higher. Example: 40 then 80
    ''' gives mean 60, both within the band, and 80 &gt; 65, so it is stable even if the move
    ''' changed.
    ''' </summary>
    Private Function Test_Stabilite() As Boolean
        Dim i As Byte
        Dim TestScoreg, TestCoupg, Stab As Boolean
        Stab = False
        WriteLine(1, "Test_Stabilité  " & Scd(depth_max - 2) & ": " & Num2Alpha(Ld_fr(depth_max - 2)) & Num2Alpha(Ld_to(depth_max - 2)) & " " & Scd(depth_max - 1) & ": " & Num2Alpha(Ld_fr(depth_max - 1)) & Num2Alpha(Ld_to(depth_max - 1)))
        For i = depth_max - 2 To depth_max - 1
            If Scd(i) > (Score_Moyen - 25) AndAlso Scd(i) < (Score_Moyen + 25) Then
                TestScoreg = True
            Else
                TestScoreg = False
                Exit For
            End If
        Next
        If TestScoreg = True Then
            If Ld_fr(depth_max - 2) = Ld_fr(depth_max - 1) Then
                If Ld_to(depth_max - 2) = Ld_to(depth_max - 1) Then
                    TestCoupg = True
                Else
                    TestCoupg = False
                End If
            Else
                TestCoupg = False
            End If
        End If

        If (TestScoreg = True) AndAlso (TestCoupg = True) Then
            Stab = True
        ElseIf (TestScoreg = True) AndAlso (Scd(depth_max - 1) > (Scd(depth_max - 2) + 25)) Then
            Stab = True
        End If

        WriteLine(1, "Stab = " & Stab)
        Test_Stabilite = Stab
    End Function

    ''' <summary>
    ''' True when either of the last two scores lies more than 50 from Score_Moyen, unless the
    ''' latest is over 50 higher and the best move is unchanged. Example: 0 then 150 gives mean 75;
    ''' both are 75 away, but a same-move rise of 150 cancels the instability.
    ''' </summary>
    Private Function Test_Instabilite() As Boolean
        Dim i As Byte
        Dim Instab As Boolean
        Dim TestScoreGg, TestCoupGg As Boolean
        Instab = False
        WriteLine(1, "Test_Instabilité  " & Scd(depth_max - 2) & ": " & Num2Alpha(Ld_fr(depth_max - 2)) & Num2Alpha(Ld_to(depth_max - 2)) & " " & Scd(depth_max - 1) & ": " & Num2Alpha(Ld_fr(depth_max - 1)) & Num2Alpha(Ld_to(depth_max - 1)))
        For i = depth_max - 2 To depth_max - 1
            If Scd(i) < (Score_Moyen - 50) OrElse Scd(i) > (Score_Moyen + 50) Then
                Instab = True
                Exit For
            End If
        Next
        If Instab = True Then
            If Scd(depth_max - 1) > (Scd(depth_max - 2) + 50) Then
                TestScoreGg = True
            End If
            If Ld_fr(depth_max - 2) = Ld_fr(depth_max - 1) Then
                If Ld_to(depth_max - 2) = Ld_to(depth_max - 1) Then
                    TestCoupGg = True
                Else
                    TestCoupGg = False
                End If
            Else
                TestCoupGg = False
            End If
            If TestScoreGg = True Then
                If TestCoupGg = True Then
                    Instab = False
                End If
            End If
        End If

        WriteLine(1, "Instab = " & Instab)
        Test_Instabilite = Instab
    End Function

    ''' <summary>
    ''' Grows the search tables to index d (the current depth_term) and raises depth_term by 4, so
    ''' the next growth comes four iterations later.
    ''' </summary>
    Public Sub Increase_depth(ByVal d As Byte)

        ReDim Preserve Scd(0 To d)
        ReDim Preserve Ld_fr(0 To d)
        ReDim Preserve Ld_to(0 To d)

        ReDim Preserve P_e_P(0 To d)

        ReDim Preserve Groq(0 To d)
        ReDim Preserve Proq(0 To d)
        ReDim Preserve tab_actuelle_variante_from(0 To d)
        ReDim Preserve tab_actuelle_variante_to(0 To d)

        ReDim Preserve tab_best_move_from(0 To d)
        ReDim Preserve old_best_move_from(0 To d)

        ReDim Preserve tab_best_move_to(0 To d)
        ReDim Preserve old_best_move_to(0 To d)

        ' ReDim without Preserve: the best-line table is emptied as well as enlarged.
        ReDim tab_best_variante1_from(d, d)
        ReDim tab_best_variante1_to(d, d)

        ReDim Preserve CQJ(0 To d + 4)
        ReDim Preserve mi_depth(0 To d)
        Dim j As Byte
        ' CQJ is +1 for odd j and -1 for even j; for example j 21 gives (-1)^22 = 1.
        For j = d + 1 To d + 4
            CQJ(j) = (-1) ^ (j + 1) ''utile pour inverser comme on veut, le sens d'une série de calculs suivant pair ou impair
        Next

        ' Only the four newest entries get mi_depth = j \ 2; for example j 19 gives 9.
        For j = d - 3 To d
            mi_depth(j) = CByte(j \ 2) ''utile pour détecter le joueur, MAX ou MIN
        Next

        Call Increase_HH(d)

        depth_term += 4

    End Sub

    ''' <summary>
    ''' Stores the head of the root list, the first move and its score, as the result of iteration
    ''' depth_max - 1.
    ''' </summary>
    Public Sub Copy_Liste_Coups()
        Ld_fr(depth_max - 1) = L1_fr(1)
        Ld_to(depth_max - 1) = L1_to(1)
        Scd(depth_max - 1) = Sc1(1)
    End Sub

    ''' <summary>
    ''' Copies entry num1 of the two move lists and its score into the root list; CShort throws
    ''' OverflowException when Cvalue is outside the Short range.
    ''' </summary>
    Public Sub CopyScore(ByVal num1 As Integer, ByVal Liste1() As Byte, ByVal Liste2() As Byte, ByVal Cvalue As Integer)

        L1_fr(num1) = Liste1(num1)
        L1_to(num1) = Liste2(num1)
        Sc1(num1) = CShort(Cvalue)
    End Sub

    ''' <summary>
    ''' Sorts the root list by descending score with a bubble sort; strict &gt; keeps equal scores
    ''' in their order. An empty list, with L1_fr(1) zero, makes no swaps.
    ''' </summary>
    Public Sub Classe_Liste_Coups()

        Dim h As Short
        Dim tmp As Byte
        Dim t_clas, i, Permute As Byte

        i = 1
        Do
            If L1_fr(i) = 0 Then Exit Do
            i += 1
        Loop While i <= 75

        ' If no zero ends the list, the scan stops with i 76 and all 75 entries are sorted.
        t_clas = i - 1
        Do
            Permute = 0
            For i = 1 To t_clas - 1
                If Sc1(i + 1) > Sc1(i) Then ''Inversion score et coup
                    h = Sc1(i)
                    Sc1(i) = Sc1(i + 1)
                    Sc1(i + 1) = h

                    tmp = L1_fr(i)
                    L1_fr(i) = L1_fr(i + 1)
                    L1_fr(i + 1) = tmp

                    tmp = L1_to(i)
                    L1_to(i) = L1_to(i + 1)
                    L1_to(i + 1) = tmp

                    Permute = 1
                    ''Gere Rangement Listes Pv,Pg
                    If Proq(1) = i Then
                        ' Proq(1) and Groq(1) hold list indexes of the castling moves, so they
                        ' follow their entries; for example Proq(1) 3 becomes 4 when entries 3 and
                        ' 4 swap.
                        Proq(1) = i + 1
                    ElseIf Proq(1) = i + 1 Then
                        Proq(1) = i
                    End If
                    If Groq(1) = i Then
                        Groq(1) = i + 1
                    ElseIf Groq(1) = i + 1 Then
                        Groq(1) = i
                    End If
                End If
            Next
        Loop While Permute = 1
    End Sub

    ''' <summary>
    ''' Scans squares 22 to 99 for the two kings: a piece times Comp equal to 10000 is the engine's
    ''' king, and -10000 the opponent's.
    ''' </summary>
    Public Sub Pos_Roi_Ini()

        Dim i As Byte
        For i = 22 To 99

            If position(i) * Comp = 10000 Then ''Roi_ordi
                Position_Roi_Ordi = i
            End If
            If position(i) * Comp = -10000 Then ''Roi_adver
                Position_Roi_Adver = i
            End If
        Next

    End Sub

    ''' <summary>
    ''' Spends long-castling rights when a move leaves the king's home square or the long rook's
    ''' square. For the engine with Comp 1 these are 26 (both rights) and 22; for the opponent the
    ''' sign of 35 flips, giving 96 and 92.
    ''' </summary>
    Public Sub MajdejaGRoque(ByVal c_dep As Integer)

        If Comp_Tour = 1 Then
            If c_dep = (61 - Comp * Comp_Tour * 35) Then
                deja_Groq = 1
                deja_Proq = 1
            End If
            If c_dep = (57 - Comp * Comp_Tour * 35) Then
                deja_Groq = 1
            End If
        Else
            If c_dep = (61 - Comp * Comp_Tour * 35) Then
                deja_G_roque_adver = 1
                deja_P_roque_adver = 1
            End If
            If c_dep = (57 - Comp * Comp_Tour * 35) Then
                deja_G_roque_adver = 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as MajdejaGRoque for short castling; the rook square is 64 - Comp * Comp_Tour * 35, for
    ''' example 29 for the engine with Comp 1.
    ''' </summary>
    Public Sub MajdejaPRoque(ByVal c_dep As Integer)
        If Comp_Tour = 1 Then
            If c_dep = (61 - Comp * Comp_Tour * 35) Then ''Déroquage
                deja_Groq = 1
                deja_Proq = 1
            End If
            If c_dep = (64 - Comp * Comp_Tour * 35) Then
                deja_Proq = 1
            End If
        Else
            If c_dep = (61 - Comp * Comp_Tour * 35) Then ''Déroquage
                deja_G_roque_adver = 1
                deja_P_roque_adver = 1
            End If
            If c_dep = (64 - Comp * Comp_Tour * 35) Then
                deja_P_roque_adver = 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recognises a long castle for the side TQuiJoue (1 engine, else opponent) on the board given,
    ''' before the move is applied: rights not yet spent, the king moving two squares toward the
    ''' rook, the three squares between them empty, and that side's rook in the corner.
    ''' </summary>
    Public Function TestGRoque(ByVal posfils() As Short, ByVal c_dep As Integer, ByVal c_arr As Integer, ByVal TQuiJoue As Integer) As Boolean

        If TQuiJoue = 1 Then
            If deja_Groq = 1 Then
                Return False
            End If
            ' With Comp 1: king 26 to 24, squares 23, 24 and 25 empty, rook on 22.
            If c_dep = (61 - Comp * TQuiJoue * 35) AndAlso c_arr = (59 - Comp * TQuiJoue * 35) AndAlso (posfils(c_dep)) * Comp = 10000 AndAlso posfils(c_arr - 1) = 0 AndAlso posfils(c_arr) = 0 AndAlso posfils(c_arr + 1) = 0 AndAlso (posfils(c_arr - 2) * Comp) = 500 Then
                Return True
            End If
        Else
            If deja_G_roque_adver = 1 Then
                Return False
            End If
            If c_dep = (61 - Comp * TQuiJoue * 35) AndAlso c_arr = (59 - Comp * TQuiJoue * 35) AndAlso posfils(c_dep) * Comp = -10000 AndAlso posfils(c_arr - 1) = 0 AndAlso posfils(c_arr) = 0 AndAlso posfils(c_arr + 1) = 0 AndAlso posfils(c_arr - 2) * Comp = -500 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Recognises a short castle on the pre-move board: rights unspent, the king moving two
    ''' squares, both squares passed empty, and the rook just beyond the target.
    ''' </summary>
    Public Function TestPRoque(ByVal posfils() As Short, ByVal c_dep As Integer, ByVal c_arr As Integer, ByVal TQuiJoue As Integer) As Boolean

        If TQuiJoue = 1 Then
            If deja_Proq = 1 Then
                Return False
            End If

            ' With Comp 1: king 26 to 28, squares 27 and 28 empty, rook on 29.
            If c_dep = (61 - Comp * TQuiJoue * 35) AndAlso c_arr = (63 - Comp * TQuiJoue * 35) AndAlso posfils(c_dep) * Comp = 10000 AndAlso posfils(c_arr) = 0 AndAlso (posfils(c_arr - 1)) = 0 AndAlso posfils(c_arr + 1) * Comp = 500 Then
                Return True
            End If
        Else
            If deja_P_roque_adver = 1 Then Return False
            If c_dep = (61 - Comp * TQuiJoue * 35) AndAlso c_arr = (63 - Comp * TQuiJoue * 35) AndAlso posfils(c_dep) * Comp = -10000 AndAlso posfils(c_arr) = 0 AndAlso posfils(c_arr - 1) = 0 AndAlso posfils(c_arr + 1) * Comp = -500 Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Copies the root list back into the caller's arrays, including the zero that ends it, and
    ''' returns the move count in num1; a full list gives 75. The caller's arrays need indexes up to
    ''' 75.
    ''' </summary>
    Public Sub Restore_Liste_Tactique(ByRef num1 As Byte, ByRef Liste1() As Byte, ByRef Liste2() As Byte, ByRef Liste3() As Integer)
        Dim i As Byte
        i = 1
        Do
            Liste1(i) = L1_fr(i)
            Liste2(i) = L1_to(i)
            Liste3(i) = Sc1(i)
            If Liste1(i) = 0 Then Exit Do
            i += 1
        Loop While i <= 75

        num1 = CByte(i - 1)

    End Sub

    ''' <summary>
    ''' Resets the per-move search tables before a new search.
    ''' </summary>
    Public Sub Clear_Tables()

        Dim i, j As Byte ''remet les tableaux à 0
        ' 76 and 17 entries cover indexes 0 to 75 and 0 to 16 of the declared sizes.
        Array.Clear(L1_fr, 0, 76)
        Array.Clear(L1_to, 0, 76)
        Array.Clear(Sc1, 0, 76)
        Array.Clear(Proq, 0, 17)
        Array.Clear(Groq, 0, 17)
        Array.Clear(tab_actuelle_variante_from, 0, 17)
        Array.Clear(tab_actuelle_variante_to, 0, 17)
        Array.Clear(Ld_fr, 0, 17)
        Array.Clear(Ld_to, 0, 17)
        Array.Clear(Scd, 0, 17)
        For i = 1 To 16
            For j = 1 To 16
                tab_best_variante1_from(i, j) = 0
                tab_best_variante1_to(i, j) = 0
            Next
        Next

        ' Once a best line exists, the history tables are cleared as well, and the best line is
        ' kept only if the opponent played the expected reply.
        If tab_best_move_from(1) <> 0 Then
            If TestTabBestMove = 1 Then ''Version ancien Tab_best décalé UP
                ' Shifting by two plies drops the engine's and the opponent's played moves, so the
                ' old ply 3 becomes ply 1.
                For i = 1 To 14
                    tab_best_move_from(i) = tab_best_move_from(i + 2)
                    tab_best_move_to(i) = tab_best_move_to(i + 2)
                Next
            Else
                Array.Clear(tab_best_move_from, 0, 17)
                Array.Clear(tab_best_move_to, 0, 17)
            End If
            Clear_HH()
        End If

    End Sub

End Module
