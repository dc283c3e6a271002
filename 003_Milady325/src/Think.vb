''' <summary>
''' Keeps the board state in step with the game and picks the engine's moves. Coup_Adverse applies
''' the opponent's move string to position, the incremental hash history, castling and en passant
''' state, checks for threefold repetition, and then sets Comp_Tour to 1. Think1 runs only in that
''' state: it takes a book move or runs iterative deepening over Alpha_Beta, plays the chosen move
''' the same way and sets Comp_Tour back to -1. During each search, CopyScore, Classe_Liste_Coups
''' and Copy_Liste_Coups fill and sort the root move list and record one best move and score per
''' iteration in Scd, Ld_fr and Ld_to, which Test_Stabilite and Test_Instabilite read to decide when
''' to stop. Clear_Tables runs before each search, and Increase_depth grows every ply-indexed array
''' when the depth ceiling rises.
''' </summary>
Public Module Think
    ''' <summary>
    ''' Set to 1 by Coup_Adverse when the opponent played the reply predicted at ply 2 of the last
    ''' principal variation; Clear_Tables then shifts that variation by two plies instead of
    ''' clearing it.
    ''' </summary>
    Private TestTabBestMove As Integer
    ''' <summary>
    ''' Mean of the best scores of the two latest completed iterations, the centre of the bands used
    ''' by Test_Stabilite and Test_Instabilite.
    ''' </summary>
    Private Score_Moyen As Integer

    ''' <summary>
    ''' One slot per Think1 iteration, at index depth_max - 1: the best root score and the from and
    ''' to squares of its move, written by Copy_Liste_Coups.
    ''' </summary>
    Private Scd(32) As Integer
    Private Ld_fr(32) As Integer
    Private Ld_to(32) As Integer

    ''' <summary>
    ''' Root move list from slot 1 up to 75, ended by the first slot whose from square is 0: move
    ''' squares, score and the number of nodes its subtree took.
    ''' </summary>
    Private L1_fr(75) As Integer
    Private L1_to(75) As Integer
    Private Sc1(75) As Integer
    Private Compt1(75) As Integer
    ''' <summary>
    ''' Value of the node counter ComptA at the previous CopyScore call, so that each root move's
    ''' node count is a difference.
    ''' </summary>
    Private ComptA0 As Integer = 0

    Public Sub Coup_Adverse(ByVal Chaine_move As String)

        Dim k As Integer
        Dim case_from1 As Integer
        Dim case_to1 As Integer

        k = -1
        Dim Ordi As Integer

        ' Ordi is -Comp, the opponent's sign; piece values in position carry the side's sign, so
        ' position(x) * Comp < 0 marks an opponent piece.
        Ordi = k * Comp

        Alpha2Num(Chaine_move, case_from1, case_to1)

        ' The hash for ply i_bouc is built from ply i_bouc - 1 by XOR: the mover's key,
        ' HashPos2(value * 10 + trc(square)), is removed at the from square and added at the to
        ' square, and keys 65 and 66 are XORed on every move. A capture also removes the captured
        ' piece's key. This must run before position changes, since it reads the pre-move pieces.
        If position(case_to1) = 0 Then
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(position(case_from1) * 10 + trc(case_from1)) _
      Xor HashPos2(position(case_from1) * 10 + trc(case_to1)) Xor HashPos2(65) _
      Xor HashPos2(66)
        Else
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(position(case_from1) * 10 + trc(case_from1)) _
             Xor HashPos2(position(case_from1) * 10 + trc(case_to1)) Xor _
             HashPos2(position(case_to1) * 10 + trc(case_to1)) Xor HashPos2(65) _
                     Xor HashPos2(66)
        End If

        ' Moving the opponent's 500 piece off a corner square (22 or 29 when Ordi is 1, 92 or 99
        ' otherwise) cancels castling on that side only.
        If (position(case_from1) * Comp = -500) Then
            If Ordi = 1 Then
                If case_from1 = 22 Then
                    White_Can_LeftCastle = 0
                End If
                If case_from1 = 29 Then
                    White_Can_RightCastle = 0
                End If
            Else
                If case_from1 = 92 Then
                    Black_Can_LeftCastle = 0
                End If

                If case_from1 = 99 Then
                    Black_Can_RightCastle = 0
                End If
            End If
        End If

        ' Any move of the opponent's 10000 piece cancels both castling rights; a move of exactly
        ' two squares with an empty path and a 500 piece beyond the target is then also treated as
        ' castling.
        If (position(case_from1) * Comp = -10000) Then
            If Ordi = 1 Then
                White_Can_LeftCastle = 0
                White_Can_RightCastle = 0
            Else
                Black_Can_LeftCastle = 0
                Black_Can_RightCastle = 0
            End If

            ' Short side: the piece at to+1 jumps to to-1 and its hash key moves with it. Example:
            ' king 26 to 28 sends the piece on 29 to 27.
            If case_to1 = case_from1 + 2 And position(case_to1) = 0 And position(case_to1 - 1) = 0 _
                    And position(case_to1 + 1) * Comp = -500 Then
                ' The deja flags let each side do this once; with Comp = -1 the opponent's flags
                ' are the _Blanc ones.
                If (Comp = -1 And deja_Proque_Blanc = 0) Or (Comp = 1 And deja_Proque_Noir = 0) Then
                    hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(position(case_to1 + 1) * 10 + trc(case_to1 + 1)) _
                                 Xor HashPos2(trc(case_to1 - 1) + position(case_to1 + 1) * 10)
                    position(case_to1 - 1) = position(case_to1 + 1)
                    position(case_to1 + 1) = 0
                    If Comp = -1 Then
                        deja_Proque_Blanc = 1
                    Else
                        deja_Proque_Noir = 1
                    End If
                End If
            End If

            ' Long side needs three empty squares; the piece at to-2 goes to to+1. Example: king
            ' 26 to 24 sends the piece on 22 to 25.
            If case_to1 = case_from1 - 2 And position(case_to1) = 0 And position(case_to1 + 1) = 0 _
                    And position(case_to1 - 1) = 0 And position(case_to1 - 2) * Comp = -500 Then
                If (Comp = -1 And deja_Groque_Blanc = 0) Or (Comp = 1 And deja_Groque_Noir = 0) Then
                    hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(position(case_to1 - 2) * 10 + trc(case_to1 - 2)) _
                              Xor HashPos2(trc(case_to1 + 1) + 10 * position(case_to1 - 2))
                    position(case_to1 + 1) = position(case_to1 - 2)
                    position(case_to1 - 2) = 0
                    If Comp = -1 Then
                        deja_Groque_Blanc = 1
                    Else
                        deja_Groque_Noir = 1
                    End If
                End If
            End If
        End If

        'EN PASSANT            
        If P_e_P(0) <> 0 Then
            ' P_e_P(0) holds the square skipped by the last double pawn push. A pawn (value Ordi *
            ' 100) reaching it on an empty square from 9 or 11 squares behind captures the pawn at
            ' P_e_P(0) - 10 * Ordi, whose key and square are cleared. Example: Ordi -1 and
            ' P_e_P(0) 36 means a pawn from 45 or 47, removing the pawn on 46.
            If (case_from1 = P_e_P(0) - (Ordi) * 9 And case_to1 = P_e_P(0) And _
                position(case_from1) = (Ordi) * 100 And position(case_to1) = 0) Then
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                              HashPos2(trc(P_e_P(0) - 10 * Ordi) + 10 * position(P_e_P(0) - _
                                                                            10 * Ordi))
                position(P_e_P(0) - 10 * Ordi) = 0
            End If
            If (case_from1 = P_e_P(0) - (Ordi) * 11 And case_to1 = P_e_P(0) And _
                position(case_from1) = (Ordi) * 100 And position(case_to1) = 0) Then
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                              HashPos2(trc(P_e_P(0) - 10 * Ordi) + 10 * position(P_e_P(0) - _
                                                                            10 * Ordi))
                position(P_e_P(0) - 10 * Ordi) = 0
            End If
        End If

        ' Log record in file 1 with ply, move text and new hash value.
        WriteLine(1, CStr(i_bouc) & " " & Chaine_move & " " & hist_bitboard(i_bouc))

        Dim i, Compt As Integer
        ' Checked only after ply 24: the new hash is compared with those 2, 4, ..., 24 plies back
        ' (same side to move), with the current one counted as 1, so two earlier matches declare a
        ' draw and reset the engine.
        If i_bouc > 24 Then
            Compt = 1
            For i = 1 To 12
                If (hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 2 * i)) Then
                    Compt += 1
                End If
            Next

            If Compt >= 3 Then
                Ecriture_board("1/2-1/2 {Draw by 3 reps}")
                Initialisation_Milady()
                Exit Sub
            End If

        End If

        ' Compares the move with ply 2 of the stored principal variation, the reply Think1
        ' expected.
        If case_from1 = tab_best_move_from(2) And case_to1 = tab_best_move_to(2) Then
            TestTabBestMove = 1
        Else
            TestTabBestMove = 0
        End If

        ' The board changes only now, because hashing, castling and en passant above all read the
        ' pre-move squares.
        position(case_to1) = position(case_from1)
        position(case_from1) = 0

        ' A pawn advancing 20 (two ranks) sets the en passant square to the one it skipped; any
        ' other move clears it. Example: Ordi -1 from 87 to 67 gives 77.
        If case_to1 = case_from1 + (Ordi) * 20 And position(case_to1) = (Ordi) * 100 Then
            P_e_P(0) = case_from1 + (Ordi) * 10
        Else
            P_e_P(0) = 0
        End If

        ' On promotion the pawn becomes the opponent's 1000 piece, and its hash key at case_to1 is
        ' swapped from the 100 key to the 1000 key.
        If TestPromotion_pere() Then
            position(case_to1) = -1000 * Comp
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                   HashPos2(Ordi * 1000 * 10 + trc(case_to1)) Xor _
                   HashPos2(Ordi * 100 * 10 + trc(case_to1))
        End If

        history(i_bouc) = Num2Alpha(case_from1) & Num2Alpha(case_to1)
        ' Comp_Tour = 1 hands the turn to Think1.
        Comp_Tour = 1

    End Sub

#Region "tacticnut"

    ''' <summary>
    ''' Acts only when Comp_Tour is 1, takes the move from the book or from iterative deepening,
    ''' applies it to board and hash, sends it through Ecriture_board and may end the game by mate,
    ''' repetition or resignation.
    ''' </summary>
    Sub Think1()
        Dim Min_Score As Integer
        Dim B_F As Double

        Dim mo1, mov1, Score1 As Integer
        ' The root score of the engine's previous move, for the stability cutoff.
        Static Score_old As Integer
        Dim Tim2, i_best_from, i_best_to, i As Integer

        Dim Max_Score As Integer
        Dim Ordi As Integer
        Dim OK As Boolean
        Dim Long1 As Long
        Dim Chaine1 As String
        Dim Compt As Integer
        Dim Noeuds_Coup As Integer

        ' Extra plies beyond depth_max given to max_d for each iteration.
        Dim depth_alpha As Integer = 9

        If Comp_Tour = 1 Then
            Num_coup = (i_bouc + 1) \ 2

            WriteLine(1, "**********************************************")
            WriteLine(1, "********coup : " & Num_coup & "***************")
            WriteLine(1, "**********************************************")

            If i_bouc > 24 Then
                min_bouc = 12
            Else
                min_bouc = Num_coup - 1
            End If

            ' NewReadBook fills i_best_from, i_best_to and IsInBook; when a book move is used
            ' Score1 keeps its default 0, so the score-based mate, resign and draw-offer checks
            ' below do not fire.
            NewReadBook(i_best_from, i_best_to)

            Noeuds_Coup = 1

            If IsInBook = False Then

                ' Search state reset: node counter, mo1 as the previous iteration's node total, a
                ' full window, depth_term 32 as the ceiling, and B_F_G 1 so the first time
                ' estimate is just the elapsed time.
                ComptA = 0
                mo1 = 1
                Min_Score = -Infini 'le meilleur pour Comp
                Max_Score = Infini
                depth_term = 32
                depth_max = 1
                Tim2 = 1
                B_F_G = 1
                OK = False

                ' Start time in units of Date.ToBinary divided by 100000; Tim2 below is measured
                ' the same way.
                Tim1_dep = Date.Now.ToBinary \ 100000
                Clear_Tables()
                Pos_Roi_Ini()
                MAJ_cases_controlees()
                position.CopyTo(fils, 0)
                ' The quiescence score of the root is the starting Root_Value before any
                ' full-width iteration.
                Score1 = Quiescence(1, 1, -Infini, Infini, 0, 0, False)
                Root_Value = Score1

                WriteLine(1, vbLf)
                WriteLine(1, "Root_value: " & Score1)
                WriteLine(1, vbLf)
                Console.WriteLine("Root_value: " & Score1)

                ' Predicts the next iteration's cost as branching factor times elapsed time
                ' (scaled by 10 below) and stops once it reaches 4 * TimePerMove or depth_term is
                ' hit. Example: B_F_G 4 and scaled time 300 give 1200, so with TimePerMove 300 the
                ' loop ends.
                Do While (B_F_G * Tim2 < 4 * TimePerMove) AndAlso (depth_max < depth_term)
                    depth_max += 1
                    max_d = depth_max + depth_alpha
                    ' With depth_term 32 and depth_alpha 9 this fires at depth_max 23, when max_d
                    ' first reaches 32. The arrays are sized to the new depth_term, 4 more, and
                    ' then depth_term grows by 4, so the loop bound moves ahead.
                    If depth_max - 1 = depth_term - depth_alpha - 1 Then Increase_depth(depth_term + 4)
                    Score1 = Alpha_Beta(1, 1, Min_Score, Max_Score, 0, 0, 0, 0, hist_bitboard(i_bouc - 1), 0)

                    Root_Value = Score1

                    ' Scd(depth_max - 1) and Scd(depth_max - 2) are the slots Copy_Liste_Coups
                    ' fills for this iteration and the previous one.
                    Score_Moyen = (Scd(depth_max - 1) + Scd(depth_max - 2)) \ 2

                    Long1 = Date.Now.ToBinary \ 100000
                    Tim2 = CInt(Long1 - Tim1_dep)

                    Chaine1 = ""
                    ' Effective branching factor: this iteration's nodes only (ComptA minus the
                    ' previous total) to the power 1/(depth_max - 1). Example: 10000 nodes at
                    ' depth_max 5 give 10000^(1/4) = 10. CInt rounds it and it is capped at 10.
                    B_F = (ComptA - mo1) ^ (1.0 / (depth_max - 1))
                    B_F_G = CInt(B_F)
                    If B_F_G > 10 Then B_F_G = 10

                    ' The first variation row becomes the principal variation in tab_best_move,
                    ' keeping the previous one in old_best_move; Chaine1 collects it for the log.
                    For mov1 = 1 To depth_term
                        old_best_move_from(mov1) = tab_best_move_from(mov1)
                        old_best_move_to(mov1) = tab_best_move_to(mov1)

                        tab_best_move_from(mov1) = tab_best_variante1_from(1, mov1)
                        tab_best_move_to(mov1) = tab_best_variante1_to(1, mov1)
                        i_best_from = tab_best_move_from(mov1)
                        i_best_to = tab_best_move_to(mov1)
                        Chaine1 = Chaine1 & " " & Num2Alpha(i_best_from) & Num2Alpha(i_best_to)

                    Next
                    If Debug Then
                        WriteLine(1, vbLf)
                        WriteLine(1, "-------------------------------------------------------------------------")
                        WriteLine(1, "--------- depth " & depth_max - 1 & " ------------------------------------------------------")
                        WriteLine(1, "-------------------------------------------------------------------------")
                        WriteLine(1, " Score " & Score1 & " temps " & Tim2 & " nbnod " & ComptA & " B_F :" & B_F & " : " & Chaine1)
                        WriteLine(1, " Moyenne coups en Quiescence : " & (NbcQuies \ (NbNbcQuies + 1)))
                        If AllowHash Then WriteLine(1, " Hash table hits : success " & SuccessHitHash & " no success : " & NonHitHash)

                        WriteTreeSize()
                    End If

                    ' Time is scaled by 10 before both the cutoff tests and the next loop test,
                    ' which compare it with multiples of TimePerMove.
                    Tim2 = Tim2 * 10

                    mo1 = ComptA

                    ' The variation table is emptied so the next iteration writes a fresh
                    ' principal variation.
                    Clear_TabBestMoves()

                    ' Cutoffs apply from depth_max 7. A score beyond ±19900 counts as a forced
                    ' mate and ends the search. When the predicted cost lies between 4 and 18
                    ' times TimePerMove, an unstable result doubles TimePerMove, at most once per
                    ' call through OK, so a loop test that would now fail can pass again.
                    If depth_max > 6 Then
                        If Scd(depth_max - 1) < (-19900) OrElse Scd(depth_max - 1) > 19900 Then
                            WriteLine(1, "Mat trouvé : stop ")
                            Exit Do
                        ElseIf ((B_F_G * Tim2) < 18 * TimePerMove) AndAlso ((B_F_G * Tim2) > 4 * TimePerMove) Then
                            If Test_Instabilite() Then
                                If OK = False Then
                                    WriteLine(1, "Instabilité")
                                    TimePerMove *= 2
                                    OK = True
                                End If
                            End If
                        ElseIf ((2 * B_F_G * Tim2) > 3 * TimePerMove) AndAlso Test_Stabilite() AndAlso depth_max > 6 _
                            AndAlso Score1 >= Score_old - 33 Then
                            WriteLine(1, "Coupure_Stabilité")
                            Exit Do
                        End If
                    End If
                Loop

                Noeuds_Coup = 1
                'choix du meilleur coup
                i_best_from = tab_best_move_from(Noeuds_Coup)
                i_best_to = tab_best_move_to(Noeuds_Coup)
                Score_old = Score1

            End If

            'ecriture du coup
            mo1 = 1
            ' Ordi equals Comp here, the engine's own side.
            Ordi = mo1 * Comp
            ' Same incremental hash and castling logic as Coup_Adverse, with the engine's piece
            ' signs (500 and 10000 instead of -500 and -10000).
            If position(i_best_to) = 0 Then
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(i_best_to) + 10 * position(i_best_from)) _
         Xor HashPos2(trc(i_best_from) + 10 * position(i_best_from)) Xor HashPos2(65) _
         Xor HashPos2(66)
            Else
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(i_best_to) + 10 * position(i_best_to)) _
             Xor HashPos2(trc(i_best_from) + 10 * position(i_best_from)) Xor _
             HashPos2(trc(i_best_to) + 10 * position(i_best_from)) Xor HashPos2(65) _
                           Xor HashPos2(66)
            End If

            If position(i_best_from) * Comp = 500 Then
                If Ordi = 1 Then
                    If i_best_from = 22 Then
                        White_Can_LeftCastle = 0
                    End If
                    If i_best_from = 29 Then
                        White_Can_RightCastle = 0
                    End If
                Else
                    If i_best_from = 92 Then
                        Black_Can_LeftCastle = 0
                    End If

                    If i_best_from = 99 Then
                        Black_Can_RightCastle = 0
                    End If
                End If
            End If

            If (position(i_best_from) * Comp = 10000) Then
                If Ordi = 1 Then
                    White_Can_LeftCastle = 0
                    White_Can_RightCastle = 0
                Else
                    Black_Can_LeftCastle = 0
                    Black_Can_RightCastle = 0
                End If

                If i_best_to = i_best_from + 2 And position(i_best_to) = 0 And position(i_best_to - 1) = 0 _
                        And position(i_best_to + 1) * Comp = 500 Then
                    If (Comp = 1 And deja_Proque_Blanc = 0) Or (Comp = -1 And deja_Proque_Noir = 0) Then
                        hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(i_best_to + 1) + 10 _
                        * position(i_best_to + 1)) Xor HashPos2(trc(i_best_to - 1) + 10 * position(i_best_to + 1))
                        position(i_best_to - 1) = position(i_best_to + 1)
                        position(i_best_to + 1) = 0
                        If Comp = 1 Then
                            deja_Proque_Blanc = 1
                        Else
                            deja_Proque_Noir = 1
                        End If
                    End If
                End If
                If i_best_to = i_best_from - 2 And position(i_best_to) = 0 And position(i_best_to + 1) = 0 _
                        And position(i_best_to - 1) = 0 And position(i_best_to - 2) * Comp = 500 Then
                    If (Comp = 1 And deja_Groque_Blanc = 0) Or (Comp = -1 And deja_Groque_Noir = 0) Then
                        hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(i_best_to - 2) + 10 * _
                        position(i_best_to - 2)) Xor HashPos2(trc(i_best_to + 1) + 10 * position(i_best_to - 2))
                        position(i_best_to + 1) = position(i_best_to - 2)
                        position(i_best_to - 2) = 0
                        If Comp = 1 Then
                            deja_Groque_Blanc = 1
                        Else
                            deja_Groque_Noir = 1
                        End If
                    End If
                End If

            End If


            'EN PASSANT            
            If P_e_P(0) <> 0 Then
                If (i_best_from = P_e_P(0) - (Ordi) * 9 And i_best_to = P_e_P(0) And _
                    position(i_best_from) = (Ordi) * 100 And position(i_best_to) = 0) Then
                    hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                                  HashPos2(trc(P_e_P(0) - 10 * Ordi) + 10 * position(P_e_P(0) - _
                                                                                10 * Ordi))
                    position(P_e_P(0) - 10 * Ordi) = 0
                End If
                If (i_best_from = P_e_P(0) - (Ordi) * 11 And i_best_to = P_e_P(0) And _
                    position(i_best_from) = (Ordi) * 100 And position(i_best_to) = 0) Then
                    hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                                  HashPos2(trc(P_e_P(0) - 10 * Ordi) + 10 * position(P_e_P(0) - _
                                                                                10 * Ordi))
                    position(P_e_P(0) - 10 * Ordi) = 0
                End If
            End If

            WriteLine(1, CStr(i_bouc) & " " & hist_bitboard(i_bouc))

            ' Counts all earlier positions with the same side to move: i runs to Num_coup - 1, so
            ' the oldest index reached is 1 for odd i_bouc and 2 for even. Example: i_bouc 9 gives
            ' Num_coup 5 and compares plies 7, 5, 3 and 1. The draw is declared only after the
            ' move is sent.
            Compt = 1
            For i = 1 To Num_coup - 1
                If (hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 2 * i)) Then
                    Compt += 1
                End If
            Next

            position(i_best_to) = position(i_best_from)
            position(i_best_from) = 0
            ' A promoted pawn becomes the engine's 1000 piece, and the move text gets the suffix
            ' q.
            If TestPromotion_pere() Then
                position(i_best_to) = (Comp) * 1000
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                 HashPos2(Ordi * 1000 * 10 + trc(i_best_to))
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor _
                                               HashPos2(Ordi * 100 * 10 + trc(i_best_to))

                Ecriture_board("move " & Num2Alpha(i_best_from) & Num2Alpha(i_best_to) & "q")
                WriteLine(1, "move " & Num2Alpha(i_best_from) & Num2Alpha(i_best_to) & "q")
            Else
                Ecriture_board("move " & Num2Alpha(i_best_from) & Num2Alpha(i_best_to))
                WriteLine(1, "move " & Num2Alpha(i_best_from) & Num2Alpha(i_best_to))
            End If

            ' 19997 is the mate score tested here; the result string depends on Comp.
            If Score1 = 19997 Then
                If Comp = 1 Then
                    Ecriture_board("1-0 {White wins}")
                Else
                    Ecriture_board("0-1 {Black wins}")
                End If
                Initialisation_Milady()
                Exit Sub
            End If

            If Compt >= 3 Then
                Ecriture_board("1/2-1/2 {Draw by 3 reps}")
                Initialisation_Milady()
                Exit Sub
            End If

            ' Resign below -5000 at any time or below -900 after move 30; below -50 after move 20
            ' a draw is offered while play goes on.
            If Score1 < -5000 Then
                Ecriture_board("resign")
                WriteLine(1, "resign")

                Initialisation_Milady()
                Exit Sub
            ElseIf Score1 < -900 And Num_coup > 30 Then
                Ecriture_board("resign")
                WriteLine(1, "resign")

                Initialisation_Milady()
                Exit Sub
            ElseIf Score1 < -50 And Num_coup > 20 Then
                Ecriture_board("offer draw")
                WriteLine(1, "offer draw")
            End If

            ' Sets the en passant square for the opponent's reply. Example: Ordi 1 from 35 to 55
            ' gives 45.
            If i_best_to = i_best_from + (Ordi) * 20 And position(i_best_to) = (Ordi) * 100 Then
                P_e_P(0) = i_best_from + (Ordi) * 10
            Else
                P_e_P(0) = 0
            End If

            history(i_bouc) = Num2Alpha(i_best_from) & Num2Alpha(i_best_to)

            ' Comp_Tour = -1 waits for Coup_Adverse.
            Comp_Tour = -1

        End If
    End Sub

    ''' <summary>
    ''' Stable when both of the last two iteration scores lie strictly within 25 of Score_Moyen and
    ''' either the best move did not change or the newer score is more than 25 above the older.
    ''' Example: 100 then 130 give mean 115, both within 25, and 130 &gt; 125, so stable even with a
    ''' new move.
    ''' </summary>
    Private Function Test_Stabilite() As Boolean
        'on veut savoir si la position est stable
        Dim Stability As Boolean = False
        Dim i As Integer

        WriteLine(1, "Test_Stabilité  " & Scd(depth_max - 2) & ": " & Num2Alpha(Ld_fr(depth_max - 2)) & Num2Alpha(Ld_to(depth_max - 2)) & " " & Scd(depth_max - 1) & ": " & Num2Alpha(Ld_fr(depth_max - 1)) & Num2Alpha(Ld_to(depth_max - 1)))

        Dim Bound As Boolean
        Dim OKcoup As Boolean
        ' Two scores within 25 of their mean differ by less than about 50.
        For i = depth_max - 1 - 1 To depth_max - 1
            If Scd(i) > Score_Moyen - 25 AndAlso Scd(i) < Score_Moyen + 25 Then
                Bound = True
            Else
                Bound = False
                Exit For
            End If
        Next
        If Bound = True Then
            If Ld_fr(depth_max - 2) = Ld_fr(depth_max - 1) Then
                If Ld_to(depth_max - 2) = Ld_to(depth_max - 1) Then
                    OKcoup = True
                Else
                    OKcoup = False
                End If
            Else
                OKcoup = False
            End If
        End If

        If Bound = True AndAlso OKcoup <> False Then
            Stability = True
        ElseIf Bound = True AndAlso Scd(depth_max - 1) > Scd(depth_max - 2) + 25 Then
            Stability = True
        End If

        WriteLine(1, "Stab = " & Stability)

        Return Stability
    End Function

    ''' <summary>
    ''' Unstable when either of the last two scores is more than 50 from Score_Moyen, which happens
    ''' when they differ by more than 100. A rising score with an unchanged best move cancels it.
    ''' Example: 0 then 120 give mean 60, both off by 60, but the same move makes the result false.
    ''' </summary>
    Private Function Test_Instabilite() As Boolean
        Dim Instability As Boolean = False
        Dim i As Integer
        Dim UP As Boolean
        Dim OKcoup As Boolean
        WriteLine(1, "Test_Instabilité  " & Scd(depth_max - 2) & ": " & Num2Alpha(Ld_fr(depth_max - 2)) & Num2Alpha(Ld_to(depth_max - 2)) & " " & Scd(depth_max - 1) & ": " & Num2Alpha(Ld_fr(depth_max - 1)) & Num2Alpha(Ld_to(depth_max - 1)))

        For i = depth_max - 1 - 1 To depth_max - 1
            If Scd(i) < Score_Moyen - 50 OrElse Scd(i) > Score_Moyen + 50 Then
                Instability = True
                Exit For
            End If
        Next
        If Instability = True Then
            ' Once unstable the scores differ by more than 100, so this holds whenever the newer
            ' one is the higher.
            If Scd(depth_max - 1) > Scd(depth_max - 2) + 50 Then
                UP = True
            End If
            If Ld_fr(depth_max - 2) = Ld_fr(depth_max - 1) Then
                If Ld_to(depth_max - 2) = Ld_to(depth_max - 1) Then
                    OKcoup = True
                Else
                    OKcoup = False
                End If
            Else
                OKcoup = False
            End If
            'si le score monte et le meilleur coup est le même qu'avant alors on arrete même s'il y a instabilité
            If UP = True Then
                If OKcoup = True Then
                    Instability = False
                End If
            End If
        End If
        WriteLine(1, "Instab = " & Instability)
        Return Instability
    End Function

    ''' <summary>
    ''' Grows every ply-indexed array to upper bound d, keeping contents with Preserve, and raises
    ''' depth_term by 4, so callers pass depth_term + 4 to keep both equal. The variation tables are
    ''' re-created empty, which loses nothing Think1 still needs, since it empties them after
    ''' copying each iteration's line. Preserve on the killer tables may only change their last
    ''' dimension, the ply.
    ''' </summary>
    Public Sub Increase_depth(ByVal d As Integer)
        ReDim Preserve Scd(d)
        ReDim Preserve Ld_fr(d)
        ReDim Preserve Ld_to(d)

        ReDim Preserve P_e_P(d)
        ReDim Preserve tab_actuelle_variante_from(d)
        ReDim Preserve tab_actuelle_variante_to(d)

        ReDim Preserve tab_best_move_from(d)
        ReDim Preserve old_best_move_from(d)
        ReDim Preserve tab_best_move_to(d)
        ReDim Preserve old_best_move_to(d)

        ReDim tab_best_variante1_from(d, d)
        ReDim tab_best_variante1_to(d, d)
        ' Null-move flags and killers are read up to depth_term as well.
        ReDim Preserve Null_depth(d)
        ReDim Preserve tab_killer_from(C4, d)
        ReDim Preserve tab_killer_to(C4, d)


        Call Increase_HH(d)

        depth_term += 4

    End Sub

    ''' <summary>
    ''' Records root slot 1 as this iteration's best move and score; it reads the top entry, so the
    ''' list is expected to be sorted by Classe_Liste_Coups first.
    ''' </summary>
    Public Sub Copy_Liste_Coups()

        Ld_fr(depth_max - 1) = L1_fr(1)
        Ld_to(depth_max - 1) = L1_to(1)
        Scd(depth_max - 1) = Sc1(1)

    End Sub

    ''' <summary>
    ''' Stores the move at index num2 of the caller's from and to lists into root slot num1 with
    ''' score Cvalue, and charges to it all nodes counted since the previous call. Example: ComptA0
    ''' 1200 and ComptA 5000 give 3800. Calls belong right after each root move's search, in order,
    ''' starting from the reset in Clear_Tables.
    ''' </summary>
    Public Sub CopyScore( _
    ByVal num1 As Integer, ByVal num2 As Integer, ByVal Liste1() As Integer, _
    ByVal Liste2() As Integer, ByVal Cvalue As Integer)

        L1_fr(num1) = Liste1(num2)
        L1_to(num1) = Liste2(num2)
        Sc1(num1) = Cvalue

        Compt1(num1) = ComptA - ComptA0

        ComptA0 = ComptA

    End Sub

    Public Sub Classe_Liste_Coups()

        Dim i, Temp1, Last1 As Integer
        Dim Swap As Boolean

        ' The list length is the slot before the first empty one, or 75 if none is empty.
        For i = 1 To 75
            If L1_fr(i) = 0 Then
                Exit For
            End If
        Next i
        Last1 = i - 1

        ' Bubble sort of all four parallel arrays by score, highest first, repeated until a pass
        ' makes no swap.
        Do

            Swap = False
            For i = 1 To Last1 - 1
                If (Sc1(i + 1) > Sc1(i)) Then
                    Temp1 = Sc1(i)
                    Sc1(i) = Sc1(i + 1)
                    Sc1(i + 1) = Temp1
                    Temp1 = Compt1(i)
                    Compt1(i) = Compt1(i + 1)
                    Compt1(i + 1) = Temp1
                    Temp1 = L1_fr(i)
                    L1_fr(i) = L1_fr(i + 1)
                    L1_fr(i + 1) = Temp1
                    Temp1 = L1_to(i)
                    L1_to(i) = L1_to(i + 1)
                    L1_to(i + 1) = Temp1
                    Swap = True
                End If

            Next i

        Loop Until Swap = False


        ' A second pass from slot 2 keeps the best move in place and moves a move ahead of its
        ' predecessor whenever its subtree took more than 1.1 times as many nodes. Example: 1200
        ' nodes behind 1000 swap, since 1200 > 1100. With fewer than three moves it does nothing.
        Do
            Swap = False
            For i = 2 To Last1 - 1
                If Compt1(i + 1) > (Compt1(i) * 1.1) Then

                    Temp1 = Sc1(i)
                    Sc1(i) = Sc1(i + 1)
                    Sc1(i + 1) = Temp1

                    Temp1 = Compt1(i)
                    Compt1(i) = Compt1(i + 1)
                    Compt1(i + 1) = Temp1

                    Temp1 = L1_fr(i)
                    L1_fr(i) = L1_fr(i + 1)
                    L1_fr(i + 1) = Temp1

                    Temp1 = L1_to(i)
                    L1_to(i) = L1_to(i + 1)
                    L1_to(i + 1) = Temp1
                    Swap = True
                End If

            Next i

        Loop Until Swap = False

    End Sub

    ''' <summary>
    ''' Logs the total node count and, for each root move, its score, subtree size and WriteHH
    ''' value.
    ''' </summary>
    Public Sub WriteTreeSize()
        Dim i, Last1 As Integer

        For i = 1 To 75
            If L1_fr(i) = 0 Then Exit For
        Next i
        Last1 = i - 1
        WriteLine(1, " Nb total noeuds examinés : " & ComptA)

        For i = 1 To Last1

            WriteLine(1, Num2Alpha(L1_fr(i)) & Num2Alpha(L1_to(i)) & " :  score : " & Sc1(i) & _
               " SizeOfSubTree : " & Compt1(i) & " Score Historique: " & WriteHH(L1_fr(i), L1_to(i)))

        Next i

    End Sub

    ''' <summary>
    ''' Scans the playing squares 22 to 99 for the 10000 pieces and stores the engine's and the
    ''' opponent's king squares by their sign against Comp.
    ''' </summary>
    Public Sub Pos_Roi_Ini()
        Dim i As Integer
        For i = 22 To 99
            If position(i) * Comp = 10000 Then
                Position_Roi_Ordi = i
            End If
            If position(i) * Comp = -10000 Then
                Position_Roi_Adver = i
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Copies the root list into the caller's arrays, which must reach index 75, including the
    ''' zero-from entry that ends it; num1 returns the move count. Example: 20 when slot 21 is
    ''' empty.
    ''' </summary>
    Public Sub Restore_Liste_Tactique(ByRef num1 As Integer, ByVal Liste1() As Integer, _
                  ByVal Liste2() As Integer, ByVal Liste3() As Integer)

        Dim i As Integer

        For i = 1 To 75
            Liste1(i) = L1_fr(i)
            Liste2(i) = L1_to(i)
            Liste3(i) = Sc1(i)
            If Liste1(i) = 0 Then Exit For
        Next i
        num1 = i - 1
    End Sub

    ''' <summary>
    ''' Resets the root list, per-iteration records and variation tables before each search.
    ''' </summary>
    Public Sub Clear_Tables()

        ComptA0 = 0

        Array.Clear(Compt1, 0, 76)
        Array.Clear(L1_fr, 0, 76)
        Array.Clear(L1_to, 0, 76)
        Array.Clear(Sc1, 0, 76)
        Array.Clear(tab_actuelle_variante_from, 0, 31)
        Array.Clear(tab_actuelle_variante_to, 0, 31)

        Array.Clear(Ld_fr, 0, 31)
        Array.Clear(Ld_to, 0, 31)
        Array.Clear(Scd, 0, 31)
        Dim i_move, i_plie As Integer

        For i_move = 1 To 32
            For i_plie = 1 To 32
                tab_best_variante1_from(i_move, i_plie) = 0
                tab_best_variante1_to(i_move, i_plie) = 0
            Next i_plie
        Next i_move

        ' When a principal variation exists: if the opponent played its predicted reply, plies 3
        ' to 32 move down to 1 to 30 as the starting line for the new search; otherwise it is
        ' dropped. Clear_HH runs only in this case.
        If tab_best_move_from(1) <> 0 Then
            If TestTabBestMove = 1 Then
                For i_move = 1 To 30
                    tab_best_move_from(i_move) = tab_best_move_from(i_move + 2)
                    tab_best_move_to(i_move) = tab_best_move_to(i_move + 2)
                Next
            Else
                Array.Clear(tab_best_move_from, 0, 31)
                Array.Clear(tab_best_move_to, 0, 31)
            End If

            Clear_HH()
        End If
    End Sub
    ''' <summary>
    ''' Zeroes rows and columns 1 to 32 of both variation tables.
    ''' </summary>
    Private Sub Clear_TabBestMoves()
        Dim i_move, i_plie As Integer

        For i_move = 1 To 32
            For i_plie = 1 To 32
                tab_best_variante1_from(i_move, i_plie) = 0
                tab_best_variante1_to(i_move, i_plie) = 0
            Next i_plie
        Next i_move
    End Sub

#End Region


End Module
