''' <summary>
''' Handles both sides' turns on a 10-column mailbox board where white squares run from 22 to 29 and
''' black from 92 to 99, and piece values are signed by colour. Coup_Adverse applies the opponent's
''' move and Think1 searches for and plays the engine's reply. Each keeps the Zobrist-style history
''' in hist_bitboard, castling rights, the en passant square P_e_P(0), promotions and
''' threefold-repetition checks in step. Coup_Adverse sets Comp_Tour to 1 and records in
''' TestTabBestMove whether the opponent played the predicted reply; Think1 then calls Clear_Tables
''' to shift or drop the stored principal variation, runs iterative deepening, and hands the turn
''' back with Comp_Tour = -1. The remaining routines keep the root move list and the per-iteration
''' scores that the stop tests read.
''' </summary>
Module Think
    ''' <summary>
    ''' Scd, Ld_fr and Ld_to hold the root score and best move of each completed iteration, indexed
    ''' by search depth. L1_fr, L1_to and Sc1 form the root move list with slots 1 to 75, where the
    ''' first zero in L1_fr marks its end. All of these, Score_Moyen included, are Integer.
    ''' </summary>
    Dim Scd(16), Ld_fr(16), Ld_to(16), Score_Moyen, L1_fr(75), L1_to(75), Sc1(75) As Integer

    ''' <summary>
    ''' Set to 1 by Coup_Adverse when the opponent's move matches the second ply of the engine's
    ''' stored best line. Clear_Tables reads it to decide whether that line can be reused.
    ''' </summary>
    Private TestTabBestMove As Integer

    ''' <summary>
    ''' Alpha2Num turns the move text into two square numbers. Every step reads the board before the
    ''' move is applied at the end, so the hash and rule updates must stay ahead of the position
    ''' changes.
    ''' </summary>
    Sub Coup_Adverse(Chaine_move As String)

        Dim Start_Move, End_Move, Com, test_bouc As Integer
        ' With Com = -1, test_bouc becomes -Comp, the opponent's sign. A value of +1 stands for
        ' white, since the castling squares 22 and 29 are tested under test_bouc = 1.
        Com = -1
        test_bouc = Com * Comp
        Alpha2Num(Chaine_move, Start_Move, End_Move)
        ' Keys are indexed by piece value * 10 + trc(square). A quiet move XORs the moving piece
        ' out of its start square and into its end square; a capture also XORs the captured piece
        ' out. Keys 65 and 66 are toggled on every ply.
        If position(End_Move) = 0 Then
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor _
                        HashPos2(position(Start_Move) * 10 + trc(Start_Move)) Xor _
                        HashPos2(position(Start_Move) * 10 + trc(End_Move)) Xor _
                        HashPos2(65) Xor HashPos2(66)
        Else
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor _
                        HashPos2(position(Start_Move) * 10 + trc(Start_Move)) Xor _
                        HashPos2(position(Start_Move) * 10 + trc(End_Move)) Xor _
                        HashPos2(position(End_Move) * 10 + trc(End_Move)) Xor _
                        HashPos2(65) Xor HashPos2(66)
        End If
        ' Traitement des cases de départ d'où un coup est fait (Roi et Tours )
        ' Modification des variables de stockage des cases de départ des Tours et Roi

        If position(Start_Move) * Comp = -500 Then
            ' A rook leaving a corner square removes castling on that side: 22 or 29 for white, 92
            ' or 99 for black.
            If test_bouc = 1 Then
                If Start_Move = 22 Then
                    White_Can_LeftCastle = 0
                End If
                If Start_Move = 29 Then
                    White_Can_RightCastle = 0
                End If
            Else
                If Start_Move = 92 Then
                    Black_Can_LeftCastle = 0
                End If
                If Start_Move = 99 Then
                    Black_Can_RightCastle = 0
                End If
            End If
        End If
        ' Déplacement du Roi entraine la perte du Roque
        If position(Start_Move) * Comp = -10000 Then
            ' Any king move removes both castling rights for its side.
            If test_bouc = 1 Then
                White_Can_LeftCastle = 0
                White_Can_RightCastle = 0
            Else
                Black_Can_LeftCastle = 0
                Black_Can_RightCastle = 0
            End If
            ' Déplacement du Roi - Détection du Roque et modification de la Tour associée

            ' Cas du Grand Roque avec la case finale du Roi = Case initiale + 2



            If End_Move = Start_Move + 2 Then

                ' A king step of +2 counts as castling only when the cp test holds, the crossed
                ' square is empty and the own rook stands just past the destination. For example,
                ' king 26 to 28 moves the rook from 29 to 27. Both hash keys for the rook are
                ' updated before the rook is moved.
                If (position(End_Move) + cp(End_Move)) = 1 Then ' si le Roi est proqué pas de roque
                    If (position(End_Move - 1) = 0) Then ' case en plus pour eviter erreur d'acces array
                        If (position(End_Move + 1) * Comp = -500) Then
                            ' The deja_ flags let each side's rook shift happen only once per
                            ' game.
                            If (Comp = -1 And deja_Proque_Blanc = 0) Or (Comp = 1 And deja_Proque_Noir = 0) Then
                                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                    HashPos2(position(End_Move + 1) * 10 + trc(End_Move + 1)) Xor _
                                    HashPos2(trc(End_Move - 1) + position(End_Move + 1) * 10)

                                position(End_Move - 1) = position(End_Move + 1)
                                position(End_Move + 1) = 0
                                If Comp = -1 Then
                                    deja_Proque_Blanc = 1
                                Else
                                    deja_Proque_Noir = 1
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' case finale du Roi = case initiale - 2
            If End_Move = Start_Move - 2 Then
                ' For a king step of -2, the destination must also have two empty squares toward
                ' the rook. For example, king 26 to 24 requires 25 and 23 to be empty, and the
                ' rook moves from 22 to 25.
                If (position(End_Move) + cp(End_Move)) = 1 Then
                    If (position(End_Move + 1) = 0) Then
                        If (position(End_Move - 1) = 0) Then
                            If (position(End_Move - 2) * Comp = -500) Then
                                If (Comp = -1 And deja_Groque_Blanc = 0) Or (Comp = 1 And deja_Groque_Noir = 0) Then
                                    hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                    HashPos2(position(End_Move - 2) * 10 + trc(End_Move - 2)) Xor _
                                    HashPos2(trc(End_Move + 1) + 10 * position(End_Move - 2))

                                    position(End_Move + 1) = position(End_Move - 2)
                                    position(End_Move - 2) = 0
                                    If Comp = -1 Then
                                        deja_Groque_Blanc = 1
                                    Else
                                        deja_Groque_Noir = 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' P_e_P(0) is the square a pawn skipped on the previous ply. Example: black plays 84 to
        ' 64, so P_e_P(0) is 74. A white pawn on 63 (74 - 11) or 65 (74 - 9) that moves to the
        ' empty square 74 removes the pawn on 64 (74 - 10), both from the board and from the hash.
        If P_e_P(0) <> 0 Then ' un pion a bougé de 2 la veille
            If (Start_Move = P_e_P(0) - test_bouc * 9) And (End_Move = P_e_P(0)) Then 'le pion capturé se trouvait bien à gauche
                If (position(Start_Move) = test_bouc * 100) Then
                    'il est fait le pion capturé = P_E_P
                    If (position(End_Move) = 0) Then 'le pion prenant se rend case libre derriere le P_E_P
                        'Mise a jour bitboard, pion pris disparait
                        hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                       HashPos2(trc(P_e_P(0) - 10 * test_bouc) + 10 * position(P_e_P(0) - 10 * test_bouc))

                        position(P_e_P(0) - 10 * test_bouc) = 0
                    End If
                End If
            End If
            If (Start_Move = (P_e_P(0) - test_bouc * 11)) And (End_Move = P_e_P(0)) Then 'le pion capturé se trouvait bien à droite
                If (position(Start_Move) = test_bouc * 100) Then
                    'il est fait le pion capturé = P_E_P
                    If (position(End_Move) = 0) Then 'le pion prenant se rend case libre derriere le P_E_P
                        'Mise a jour bitboard, pion pris disparait
                        hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                       HashPos2(trc(P_e_P(0) - 10 * test_bouc) + 10 * position(P_e_P(0) - 10 * test_bouc))

                        position(P_e_P(0) - 10 * test_bouc) = 0
                    End If
                End If
            End If
        End If ' fin P_e_P
        ' Fin mise a jour du stockage des cases de départ des Roi et Tours
        ' Mise en place du prochain coup et affichage de la position

        WriteLine(1, i_bouc & " " & Chaine_move & " " & hist_bitboard(i_bouc))
        ' After ply 24, the new hash is compared with the 12 earlier positions that had the same
        ' side to move (i_bouc - 2 through i_bouc - 24). Two matches plus the current position
        ' announce a draw and reset the game, before the move is placed on the board.
        If i_bouc > 24 Then

            Dim Nb_rep1, j1 As Integer
            Nb_rep1 = 1
            For j1 = 1 To 12
                If hist_bitboard(i_bouc) = hist_bitboard(i_bouc - (2 * j1)) Then Nb_rep1 += 1
            Next j1
            If Nb_rep1 >= 3 Then
                Ecriture_board("1/2-1/2 {Draw by 3 reps}")
                Initialisation_Milady()
                Exit Sub
            End If
        End If

        ' Index 2 of the best line is the reply the engine expected from the opponent.
        If (Start_Move = tab_best_move_from(2) And End_Move = tab_best_move_to(2)) Then

            TestTabBestMove = 1
        Else
            TestTabBestMove = 0

        End If
        ' The move is applied only now, after all the hash and rule updates above have read the
        ' old board.
        position(End_Move) = position(Start_Move)
        position(Start_Move) = 0
        ' A pawn advancing two ranks (start + 20 * side) records the skipped square, for example
        ' 84 to 64 gives 74. Any other move clears P_e_P(0), so an en passant chance lasts one ply
        ' only.
        If End_Move = (Start_Move + (test_bouc * 20)) Then
            If position(End_Move) = test_bouc * 100 Then
                P_e_P(0) = Start_Move + (test_bouc * 10)
            Else
                P_e_P(0) = 0
            End If
        Else
            P_e_P(0) = 0
        End If

        ' Cas où le pion jouant arrive sur l'avant-dernière ligne du plateau
        If (TestPromotion_pere()) Then
            position(End_Move) = (-1000 * Comp)
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                HashPos2((test_bouc * 1000 * 10) + trc(End_Move)) Xor _
                                HashPos2((test_bouc * 100 * 10) + trc(End_Move))
        End If
        ' Stores the move text for this ply and passes the turn to the engine.
        history(i_bouc) = Num2Alpha(Start_Move) & Num2Alpha(End_Move)
        Comp_Tour = 1
    End Sub

    ''' <summary>
    ''' Does nothing unless Comp_Tour is 1. It takes the move from the opening book when possible;
    ''' otherwise it runs iterative deepening until the time or stability tests stop it. It then
    ''' applies the chosen move with the same bookkeeping as Coup_Adverse, announces it, and hands
    ''' the turn back.
    ''' </summary>
    Sub Think1()
        ' max_d is set this many plies beyond each iteration's nominal depth.
        Dim Prof_Min As Integer = 9
        If Comp_Tour = 1 Then

            Dim Prof_init_IDS, Start_Move, End_Move, Prof, j As Integer
            Dim Time, Time1 As Long
            Dim BF As Double
            Dim IterNew, Coup_lg, Score_max, Score_min, Score_AB As Integer
            Dim Result_new As String
            Dim test_fin_debug As Boolean
            Dim time2, Bouc_rep As Integer
            Dim Num_coup_prov As Integer

            Dim Com, test_bouc As Integer

            ' Full move number from the ply counter, for example i_bouc 5 gives (5 + 1) \ 2 = 3.
            Num_coup = (i_bouc + 1) \ 2

            WriteLine(1, "**********************************************")
            WriteLine(1, "********coup : " & Num_coup & "***************")

            WriteLine(1, "**********************************************")
            ' min_bouc is capped at 12 once the game passes ply 24, matching the 12-position
            ' window used for repetition.
            If (i_bouc > 24) Then
                min_bouc = 12
            Else
                min_bouc = Num_coup - 1
            End If
            ' NewReadBook fills Start_Move and End_Move and sets IsInBook; a book move skips the
            ' whole search.
            NewReadBook(Start_Move, End_Move)
            Bouc_rep = 1

            If (IsInBook = False) Then
                ComptA = 0
                IterNew = 1
                Score_min = -Infini
                Score_max = Infini
                ' depth_term is the depth at which the tables are grown. depth_max starts at 1 and
                ' is raised before each iteration, so the first search uses Prof = 1.
                depth_term = 20

                depth_max = 1

                Prof_init_IDS = 1
                B_F_G = 1
                test_fin_debug = False

                time2 = 0
                ' Elapsed time is measured as differences of this scaled value and compared with
                ' multiples of TimePerMove.
                Time = DateTime.Now.ToBinary \ 100000

                ' Clear_Tables must run before the search so the previous best line is shifted or
                ' dropped according to TestTabBestMove.
                Clear_Tables()
                'MAJ Roi position variable globale
                Pos_Roi_Ini()
                'MAJ tables des coups blancs et noirs controlant les 64 cases jeu
                MAJ_cases_controlees()
                ' Quiescence reads the copy in fils; its result is only logged as the root value.
                position.CopyTo(fils, 0) ' copie plateau en lecture
                Score_AB = Quiescence(1, 1, -Infini, Infini, 0, 0, 0)
                WriteLine(1, "Root_value: " & Score_AB)
                Console.WriteLine("Root_value: " & Score_AB)

                ' Lance IDS

                Do While (B_F_G * Prof_init_IDS < 4 * TimePerMove) And depth_max < depth_term
                    ' The loop goes on while B_F_G times the scaled time of the last iteration, a
                    ' projection of the next one, stays below 4 * TimePerMove. Both start at 1, so
                    ' the first test always passes.
                    depth_max += 1
                    Prof = depth_max - 1
                    max_d = depth_max + Prof_Min
                    ' With depth_term 20 and Prof_Min 9, this triggers at Prof 10: the tables are
                    ' resized to 20 and depth_term becomes 24, so the next trigger is at Prof 14.
                    If Prof = (depth_term - (Prof_Min + 1)) Then
                        Increase_depth(depth_term)
                    End If

                    ' Lancement Alpha Beta

                    Coup_lg = Alpha_Beta(1, Prof, Score_min, Score_max, 0, 0, 0, True, 0, 0, 0, hist_bitboard(i_bouc - 1))
                    ' Average of the last two iteration scores, using integer division.
                    ' Test_Stabilite and Test_Instabilite measure against it.
                    Score_Moyen = (Scd(depth_max - 1) + Scd(depth_max - 2)) \ 2
                    Time1 = DateTime.Now.ToBinary \ 100000
                    ' Total time since the search began, not the time of this iteration alone.
                    Prof_init_IDS = CInt(Time1 - Time)

                    Result_new = ""


                    ' Effective branching factor from this iteration's nodes (ComptA grows across
                    ' iterations; IterNew holds the previous total). Example: 10000 new nodes at
                    ' depth_max 5 gives 10000^(1/4) = 10. It is capped at 10.
                    BF = Math.Pow(ComptA - IterNew, 1 / (depth_max - 1))
                    B_F_G = CInt(BF)

                    If B_F_G > 10 Then
                        B_F_G = 10
                    End If

                    ' Mise a jour coup_ram après niveau 1


                    For j = 1 To depth_max - 1
                        ' Saves the previous best line and takes the new one from row 1 of the
                        ' variation table, building its text at the same time.
                        old_best_move_from(j) = tab_best_move_from(j)
                        old_best_move_to(j) = tab_best_move_to(j)
                        tab_best_move_from(j) = tab_best_variante1_from(1, j)
                        tab_best_move_to(j) = tab_best_variante1_to(1, j)
                        Start_Move = tab_best_move_from(j)
                        End_Move = tab_best_move_to(j)
                        Result_new = Result_new & " " & Num2Alpha(Start_Move) & Num2Alpha(End_Move)
                    Next


                    ' The output line carries depth, score, elapsed time, node count and the best
                    ' line.
                    Ecriture_board(Prof & " " & Coup_lg & " " & Prof_init_IDS & " " & ComptA & " " & Result_new)
                    WriteLine(1, "depth " & Prof & " score " & Coup_lg & " temps " & Prof_init_IDS & " nbnod " & ComptA & " B_F :" & BF & " : " & Result_new)
                    ' The time is scaled by 10 before the loop test compares it with TimePerMove.
                    Prof_init_IDS = CInt(Prof_init_IDS * 10)
                    IterNew = ComptA

                    'Test Pour sortie ID
                    If depth_max > 6 Then



                        ' Two equal scores in a row beyond ±19900 (the mate range used by the
                        ' search) end the deepening.
                        If (Scd(depth_max - 1) = Scd(depth_max - 2)) Then
                            If (Scd(depth_max - 1) < -19900) Or (Scd(depth_max - 1) > 19900) Then
                                WriteLine(1, "Coupure_Stabilité")
                                Exit Do
                            End If
                        End If

                        ' When the projection falls between 4 and 18 times TimePerMove and the
                        ' last two iterations disagree, TimePerMove is doubled. test_fin_debug
                        ' limits this to once per call.
                        If ((B_F_G * Prof_init_IDS) < (18 * TimePerMove)) And ((B_F_G * Prof_init_IDS) > (4 * TimePerMove)) Then
                            If Test_Instabilite() = True Then
                                If test_fin_debug = False Then
                                    WriteLine(1, "Instabilité")

                                    TimePerMove *= 2
                                    test_fin_debug = True
                                End If
                            End If
                        Else
                            ' time2 is a local reset to 0 at each call, so during the loop this
                            ' requires Coup_lg >= -33.
                            If ((2 * B_F_G * Prof_init_IDS) > (3 * TimePerMove)) Then

                                If Test_Stabilite() = True Then
                                    If depth_max > 6 Then
                                        If Coup_lg >= (time2 - 33) Then 'forcage sur valeur entre les 2 précédentes
                                            WriteLine(1, "Coupure_Stabilité")
                                            Exit Do
                                        End If
                                    End If

                                End If

                            End If


                        End If
                    End If


                Loop 'depth_max >= Prof_min IDS

                Bouc_rep = 1
                ' The engine plays the first move of the best line.
                Start_Move = tab_best_move_from(Bouc_rep)
                End_Move = tab_best_move_to(Bouc_rep)

                time2 = Coup_lg

            End If 'fin theory / depth_max et TimePermove
            Com = 1

            ' Com = 1 makes test_bouc the engine's own sign.
            test_bouc = Com * Comp

            ' Same hash update as for the opponent's move, read from the board before the move.
            If position(End_Move) = 0 Then
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor _
                            HashPos2(trc(End_Move) + 10 * position(Start_Move)) Xor _
                            HashPos2(trc(Start_Move) + 10 * position(Start_Move)) Xor _
                            HashPos2(65) Xor HashPos2(66)
            Else
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor _
                            HashPos2(trc(End_Move) + 10 * position(End_Move)) Xor _
                            HashPos2(trc(Start_Move) + 10 * position(Start_Move)) Xor _
                            HashPos2(trc(End_Move) + 10 * position(Start_Move)) Xor _
                            HashPos2(65) Xor HashPos2(66)
            End If
            ' Traitement des cases de départ d'où un coup est fait (Roi et Tours )
            ' Modification des variables de stockage des cases de départ des Tours et Roi

            If position(Start_Move) * Comp = 500 Then
                ' Rook and king moves drop castling rights here too, with positive signs for the
                ' engine's own pieces.
                If test_bouc = 1 Then
                    If Start_Move = 22 Then
                        White_Can_LeftCastle = 0
                    End If
                    If Start_Move = 29 Then
                        White_Can_RightCastle = 0
                    End If
                Else
                    If Start_Move = 92 Then
                        Black_Can_LeftCastle = 0
                    End If
                    If Start_Move = 99 Then
                        Black_Can_RightCastle = 0
                    End If
                End If
            End If
            ' Déplacement du Roi entraine la perte du Roque
            If position(Start_Move) * Comp = 10000 Then
                If test_bouc = 1 Then
                    White_Can_LeftCastle = 0
                    White_Can_RightCastle = 0
                Else
                    Black_Can_LeftCastle = 0
                    Black_Can_RightCastle = 0
                End If
                ' Déplacement du Roi - Détection du Roque et modification de la Tour associée

                ' Cas du Grand Roque avec la case finale du Roi = Case initiale + 2

                If End_Move = Start_Move + 2 AndAlso (position(End_Move) + cp(End_Move)) = 1 _
                             AndAlso position(End_Move - 1) = 0 Then
                    ' The castling rook shift mirrors Coup_Adverse; the deja_ flag chosen depends
                    ' on the engine's colour (Comp).
                    If position(End_Move + 1) * Comp = 500 Then
                        If (Comp = 1 And deja_Proque_Blanc = 0) Or (Comp = -1 And deja_Proque_Noir = 0) Then

                            hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                HashPos2(trc(End_Move + 1) + 10 * position(End_Move + 1)) Xor _
                                HashPos2(trc(End_Move - 1) + 10 * position(End_Move + 1))

                            position(End_Move - 1) = position(End_Move + 1)
                            position(End_Move + 1) = 0
                            If Comp = 1 Then
                                deja_Proque_Blanc = 1
                            Else
                                deja_Proque_Noir = 1
                            End If
                        End If
                    End If
                End If

                ' case finale du Roi = case initiale - 2

                If End_Move = Start_Move - 2 Then
                    If (position(End_Move) + cp(End_Move)) = 1 Then
                        If (position(End_Move + 1) = 0) Then
                            If (position(End_Move - 1) = 0) Then
                                If position(End_Move - 2) * Comp = 500 Then
                                    If (Comp = 1 And deja_Groque_Blanc = 0) Or (Comp = -1 And deja_Groque_Noir = 0) Then
                                        hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                        HashPos2(trc(End_Move - 2) + 10 * position(End_Move - 2)) Xor _
                                        HashPos2(trc(End_Move + 1) + 10 * position(End_Move - 2))

                                        position(End_Move + 1) = position(End_Move - 2)
                                        position(End_Move - 2) = 0
                                        If Comp = 1 Then
                                            deja_Groque_Blanc = 1
                                        Else
                                            deja_Groque_Noir = 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' En passant removal works as in Coup_Adverse, with test_bouc now set to the engine's
            ' sign.
            If P_e_P(0) <> 0 Then ' un pion a bougé de 2 la veille
                If (Start_Move = (P_e_P(0) - test_bouc * 9)) And (End_Move = P_e_P(0)) Then 'le pion capturé se trouvait bien à gauche
                    If (position(Start_Move) = (test_bouc * 100)) Then
                        ' il est fait le pion capturé = P_E_P
                        If (position(End_Move) = 0) Then 'le pion prenant se rend case libre derriere le P_E_P
                            'Mise a jour bitboard, pion pris disparait
                            hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                           HashPos2(trc(P_e_P(0) - 10 * test_bouc) + 10 * position(P_e_P(0) - 10 * test_bouc))

                            position(P_e_P(0) - 10 * test_bouc) = 0
                        End If


                    End If
                End If
                If (Start_Move = (P_e_P(0) - test_bouc * 11)) And (End_Move = P_e_P(0)) Then 'le pion capturé se trouvait bien à droite
                    If (position(Start_Move) = (test_bouc * 100)) Then
                        'il est fait le pion capturé = P_E_P
                        If (position(End_Move) = 0) Then 'le pion prenant se rend case libre derriere le P_E_P
                            'Mise a jour bitboard, pion pris disparait

                            hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                           HashPos2(trc(P_e_P(0) - 10 * test_bouc) + 10 * position(P_e_P(0) - 10 * test_bouc))

                            position(P_e_P(0) - 10 * test_bouc) = 0
                        End If


                    End If
                End If
            End If ' fin P_e_P
            ' Fin mise a jour du stockage des cases de départ des Roi et Tours
            ' Mise en place du prochain coup et affichage de la position

            WriteLine(1, i_bouc & " " & hist_bitboard(i_bouc))
            ' Counts earlier same-side positions with an equal hash, from i_bouc - 2 back to
            ' i_bouc - 2 * (Num_coup - 1). That index stays at 1 or above for both odd and even
            ' ply counts.
            Num_coup_prov = 1
            For j = 1 To Num_coup - 1
                If hist_bitboard(i_bouc) = hist_bitboard(i_bouc - (2 * j)) Then Num_coup_prov += 1
            Next j
            position(End_Move) = position(Start_Move)
            position(Start_Move) = 0

            ' Promotion is again always to a queen, and the announced move gets a "q" suffix.
            If (TestPromotion_pere()) Then

                position(End_Move) = Comp * 1000
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                    HashPos2(test_bouc * 1000 * 10 + trc(End_Move)) Xor _
                                    HashPos2(test_bouc * 100 * 10 + trc(End_Move))
                Ecriture_board("move " & Num2Alpha(Start_Move) & Num2Alpha(End_Move) & "q")
                WriteLine(1, "move " & Num2Alpha(Start_Move) & Num2Alpha(End_Move) & "q")

            Else
                Ecriture_board("move " & Num2Alpha(Start_Move) & Num2Alpha(End_Move))
                WriteLine(1, "move " & Num2Alpha(Start_Move) & Num2Alpha(End_Move))

            End If

            ' 19997 is the winning score the search returns; reaching it ends and resets the game.
            ' This exit and the draw and resign exits below skip updating P_e_P, history and
            ' Comp_Tour.
            If Coup_lg = 19997 Then
                If Comp = 1 Then
                    Ecriture_board("1-0 {White wins}")
                Else
                    Ecriture_board("0-1 {Black wins}")
                End If
                Initialisation_Milady()
                Exit Sub
            End If
            If Num_coup_prov >= 3 Then
                Ecriture_board("1/2-1/2 {Draw by 3 reps}")
                Initialisation_Milady()
                Exit Sub
            End If

            ' The engine resigns at below -5000, or at below -900 after move 30, once its move is
            ' already announced.
            If (Coup_lg < -5000) Or (Coup_lg < -900 And Num_coup > 30) Then
                Ecriture_board("resign")
                WriteLine(1, "resign")

                Initialisation_Milady()
                Exit Sub
            End If
            ' A draw offer does not end the turn; play continues normally.
            If (Coup_lg < -50 And Num_coup > 20) Then
                Ecriture_board("offer draw")
                WriteLine(1, "offer draw")
            End If
            ' Sets or clears the en passant square exactly as for the opponent.
            If End_Move = Start_Move + (test_bouc * 20) Then
                If position(End_Move) = test_bouc * 100 Then
                    P_e_P(0) = Start_Move + (test_bouc * 10)
                Else
                    P_e_P(0) = 0
                End If
            Else
                P_e_P(0) = 0
            End If
            ' Stores the move text and gives the turn back to the opponent.
            history(i_bouc) = Num2Alpha(Start_Move) & Num2Alpha(End_Move)
            Comp_Tour = -1

        End If

    End Sub
    ''' <summary>
    ''' Stable means both of the last two iteration scores lie strictly within 25 of their mean, and
    ''' either the best move is the same or the score rose by more than 25. Example: scores 30 and
    ''' 60 give a mean of 45; both lie within 20 to 70, and 60 &gt; 55, so the result is true even
    ''' if the moves differ.
    ''' </summary>
    Private Function Test_Stabilite() As Boolean
        Dim j As Integer
        Dim Beta_Cond, Fl_Cond As Boolean
        Dim Resultat As Boolean = False

        WriteLine(1, "Test_Stabilité  " & Scd(depth_max - 2) & ": " & Num2Alpha(Ld_fr(depth_max - 2)) & Num2Alpha(Ld_to(depth_max - 2)) & " " & Scd(depth_max - 1) & ": " & Num2Alpha(Ld_fr(depth_max - 1)) & Num2Alpha(Ld_to(depth_max - 1)))


        ' Covers the two last iteration indexes, depth_max - 2 and depth_max - 1.
        For j = depth_max - 1 - 1 To depth_max - 1
            If (Scd(j) > (Score_Moyen - 25) And Scd(j) < (Score_Moyen + 25)) Then
                Beta_Cond = True
            Else
                Beta_Cond = False
                Exit For
            End If
        Next
        If Beta_Cond = True Then
            ' Fl_Cond is only set when the scores are close; otherwise it stays False.
            If Ld_fr(depth_max - 2) = Ld_fr(depth_max - 1) Then
                If Ld_to(depth_max - 2) = Ld_to(depth_max - 1) Then
                    Fl_Cond = True
                Else
                    Fl_Cond = False
                End If
            Else
                Fl_Cond = False
            End If
        End If
        If Beta_Cond = True And Fl_Cond <> False Then
            Resultat = True
        ElseIf Beta_Cond = True And Scd(depth_max - 1) > (Scd(depth_max - 2) + 25) Then
            Resultat = True
        End If
        WriteLine(1, "Stab = " & Resultat)
        Return Resultat
    End Function

    ''' <summary>
    ''' Unstable means either of the last two scores lies more than 50 from their mean. The verdict
    ''' is withdrawn when the latest score rose by more than 50 with the same best move. Example:
    ''' scores 0 and 120 give a mean of 60, and 0 &lt; 10 marks them unstable; the same move at 120
    ''' would cancel that.
    ''' </summary>
    Private Function Test_Instabilite() As Boolean
        Dim j As Integer
        Dim Beta_Cond As Boolean = False
        Dim Sc_Cond, Fl_Cond As Boolean

        WriteLine(1, "Test_Instabilité  " & Scd(depth_max - 2) & ": " & Num2Alpha(Ld_fr(depth_max - 2)) & Num2Alpha(Ld_to(depth_max - 2)) & " " & Scd(depth_max - 1) & ": " & Num2Alpha(Ld_fr(depth_max - 1)) & Num2Alpha(Ld_to(depth_max - 1)))


        ' Stops at the first score outside the band; one is enough.
        For j = depth_max - 1 - 1 To depth_max - 1
            If (Scd(j) < (Score_Moyen - 50) Or Scd(j) > (Score_Moyen + 50)) Then
                Beta_Cond = True
                Exit For
            End If
        Next

        ' A clear gain with an unchanged best move is not treated as instability.
        If (Beta_Cond = True) Then
            If Scd(depth_max - 1) > (Scd(depth_max - 2) + 50) Then
                Sc_Cond = True
            End If
            If Ld_fr(depth_max - 2) = Ld_fr(depth_max - 1) Then
                If Ld_to(depth_max - 2) = Ld_to(depth_max - 1) Then
                    Fl_Cond = True
                Else
                    Fl_Cond = False
                End If
            Else
                Fl_Cond = False
            End If
            If Sc_Cond = True Then
                If Fl_Cond = True Then
                    Beta_Cond = False
                End If
            End If
        End If

        WriteLine(1, "Instab = " & Beta_Cond)
        Return Beta_Cond
    End Function

    ''' <summary>
    ''' One-dimensional tables keep their contents through ReDim Preserve. The two-dimensional
    ''' variation tables are reallocated without it and so start empty. depth_term is then raised by
    ''' 4 to set the next growth point.
    ''' </summary>
    Sub Increase_depth(d As Integer)
        ReDim Preserve Scd(d)
        ReDim Preserve Ld_fr(d)
        ReDim Preserve Ld_to(d)
        ReDim Preserve P_e_P(d)
        ReDim Preserve Groq(d)
        ReDim Preserve Proq(d)
        ReDim Preserve tab_actuelle_variante_from(d)
        ReDim Preserve tab_actuelle_variante_to(d)
        ReDim Preserve tab_best_move_from(d)
        ReDim Preserve old_best_move_from(d)
        ReDim Preserve tab_best_move_to(d)
        ReDim Preserve old_best_move_to(d)

        ' Preserve cannot change both dimensions of these tables, so their contents are dropped.
        ReDim tab_best_variante1_from(d, d)
        ReDim tab_best_variante1_to(d, d)
        Increase_HH(d)

        depth_term += 4

    End Sub

    ''' <summary>
    ''' Records the top entry of the root list (slot 1, which is the best once sorted) as this
    ''' iteration's move and score, at index depth_max - 1.
    ''' </summary>
    Sub Copy_Liste_Coups()
        Ld_fr(depth_max - 1) = L1_fr(1)
        Ld_to(depth_max - 1) = L1_to(1)
        Scd(depth_max - 1) = Sc1(1)
    End Sub

    ' Copie des Coups non null move d'un niveau pour la variante

    Sub CopyScore(ByVal num1 As Integer, ByVal Liste1() As Integer, ByVal Liste2() As Integer, ByVal Cvalue As Integer)
        ' Writes root move num1 and its score Cvalue into slot num1 of the root list.
        L1_fr(num1) = Liste1(num1)
        L1_to(num1) = Liste2(num1)
        Sc1(num1) = Cvalue
    End Sub

    ''' <summary>
    ''' Sorts the root list by score, highest first, using a bubble sort that swaps only on a
    ''' strictly higher score, so equal scores keep their order.
    ''' </summary>
    Sub Classe_Liste_Coups()

        Dim i, Temp As Integer

        ' Counts the entries up to the first zero; a full list leaves i at 76, so num_i_b is 75.
        For i = 1 To 75
            If L1_fr(i) = 0 Then Exit For
        Next

        Dim num_i_b As Integer = i - 1
        Dim Tab_Chang As Integer
        ' Classement de la liste par ordre décroissant du score et inversion des coups d'entrée des tables
        Do
            ' Passes repeat until one makes no swap.
            Tab_Chang = 0
            For i = 1 To num_i_b - 1
                If Sc1(i + 1) > Sc1(i) Then
                    Temp = Sc1(i)
                    Sc1(i) = Sc1(i + 1)
                    Sc1(i + 1) = Temp

                    Temp = L1_fr(i)
                    L1_fr(i) = L1_fr(i + 1)
                    L1_fr(i + 1) = Temp

                    Temp = L1_to(i)
                    L1_to(i) = L1_to(i + 1)
                    L1_to(i + 1) = Temp

                    Tab_Chang = 1

                    ' Proq(1) and Groq(1) hold the list positions of the castling moves and follow
                    ' them through every swap.
                    If Proq(1) = i Then
                        Proq(1) = i + 1
                    ElseIf Proq(1) = (i + 1) Then
                        Proq(1) = i
                    End If
                    If Groq(1) = i Then
                        Groq(1) = i + 1
                    ElseIf Groq(1) = (i + 1) Then
                        Groq(1) = i
                    End If
                End If
            Next
        Loop While Tab_Chang = 1
    End Sub

    ''' <summary>
    ''' Scans the whole board and records each king's square by the sign of its value; the last
    ''' match wins. If no king is found, the old value stays.
    ''' </summary>
    Sub Pos_Roi_Ini()
        Dim g As Integer
        For g = 22 To 99
            If position(g) * Comp = 10000 Then Position_Roi_Ordi = g
            If position(g) * Comp = -10000 Then Position_Roi_Adver = g
        Next
    End Sub

    ''' <summary>
    ''' Copies the root list back into the caller's arrays, including the zero terminator, and
    ''' returns the entry count in num1. The arrays need indexes up to 75, and a full list gives
    ''' num1 = 75.
    ''' </summary>
    Sub Restore_Liste_Tactique(ByRef num1 As Integer, ByRef Liste1() As Integer, _
              ByRef Liste2() As Integer, ByRef Liste3() As Integer)
        Dim j As Integer
        For j = 1 To 75
            Liste1(j) = L1_fr(j)
            Liste2(j) = L1_to(j)
            Liste3(j) = Sc1(j)
            If Liste1(j) = 0 Then Exit For
        Next
        num1 = j - 1
    End Sub

    ''' <summary>
    ''' Resets the root list, castling indexes, current and recorded lines, and the 16 by 16
    ''' variation table before a new search.
    ''' </summary>
    Sub Clear_Tables()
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
        Dim j1, j2 As Integer
        For j1 = 1 To 16
            For j2 = 1 To 16
                tab_best_variante1_from(j1, j2) = 0
                tab_best_variante1_to(j1, j2) = 0
            Next j2
        Next j1
        ' Acts only when a previous search left a best line behind.
        If tab_best_move_from(1) <> 0 Then 'niveaux auparavant traités ?
            ' UNDO = uniquement 2 dernieres cases car seulement 2 demi-coup d'ecart
            If TestTabBestMove = 1 Then

                ' Two plies have been played since the last search, so each entry moves down two
                ' places. Entry 3 becomes the first move to try, and indexes up to 16 are read.
                For j1 = 1 To 14
                    tab_best_move_from(j1) = tab_best_move_from(j1 + 2)
                    tab_best_move_to(j1) = tab_best_move_to(j1 + 2)
                Next j1
            Else
                Array.Clear(tab_best_move_from, 0, 17)
                Array.Clear(tab_best_move_to, 0, 17)

            End If
            Clear_HH()
        End If
    End Sub
End Module
