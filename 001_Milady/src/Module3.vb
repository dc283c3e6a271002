Module Module3

    Dim Scd(19, 75) As Integer      ' Score de la liste tactique de coup 
    Dim Ld_fr(19, 75) As Integer    ' case de départ de la liste tactique de coup 
    Dim Ld_to(19, 75) As Integer    ' case d'arrivéée de la liste tactique de coup 
    Dim L1_fr(75) As Integer        ' liste tactique case de départ
    Dim L1_to(75) As Integer        ' liste tactique case d"arrivée 
    Dim Sc1(75) As Integer          ' liste tactique score
    Dim TestTabBestMove As Integer  ' Test Si prise en compte de la principale variante précédente 
    Dim Score_Moyen As Integer      ' score moyen des 2 derniers coups
    Dim Delta_Score_Stab As Integer ' Delta score pour avoir un "niveau de palier"
    Dim Delta_Score_Instab As Integer ' Delta score pour avoir un "niveau d'instabilité
    Dim Delta_Score As Integer
    Dim Score_Precedent As Integer  ' Score précédent

    Sub Coup_Adverse(ByVal Chaine_move As String)
    ' Saisie du coup adverse Xboard
    ' Mise à jour des positions  et Bitboard
        Dim Num_from As Integer, Num_to As Integer
        Dim signe_e_p As Integer
        Dim i As Integer
        signe_e_p = -1
        '  hist_bitboard (i_bouc) est la position numéro "i_bouc"
        '  hist_bitboard (i_bouc -1) est la position precedente à la position  hist_bitboard (i_bouc)
        Fonctions.Alpha2Num(Chaine_move, Num_from, Num_to)
        ' modification du Bitboard sign du hash du adverse avant modif de position()
        If position(Num_to) = vide Then
            ' Operator + binds tighter than Xor, so each HashPos2 pair is summed first and the sum
            ' is XORed in. The hash must be built here, before position() changes, because it
            ' reads the pieces still standing on Num_from and Num_to.
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(Num_from)) + HashPos2(position(Num_from)) Xor      ' suppression du hash de la case From 
            HashPos2(trc(Num_to)) + HashPos2(position(Num_from)) Xor        ' Ajout du hash de la case From vers la Case To 
            HashPos2(65) Xor                      ' Modification du hash du trait du au Pado (toodad)
            HashPos2(66)                              ' Modification du hash du Pado 
        Else
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(Num_from)) + HashPos2(position(Num_from)) Xor        ' suppression du hash de la case From 
            HashPos2(trc(Num_to)) + HashPos2(position(Num_from)) Xor         ' Ajout du hash de la case From vers la Case To 
            HashPos2(trc(Num_to)) + HashPos2(position(Num_to)) Xor         ' Suppression du hash de la case To 
            HashPos2(65) Xor                      ' Modification du hash du trait du au Pado (toodad)
            HashPos2(66)                              ' Modification du hash du Pado 
        End If
        ' Logs go to file number 1, which must already be open.
        WriteLine(1, CStr(i_bouc) & " " & CStr(hist_bitboard(i_bouc)))                                       ' Sauvegarde du trait, P_E _P (pri En passant) et Roque dans le bitboard
        P_roque_adver = 0
        G_roque_adver = 0
        ' The castling tests run on the board before the king moves. The rook is placed beside the
        ' king's target: for short castling, from Num_to+1 to Num_to-1.
        If TestPRoque(position, Num_from, Num_to, -1) Then                                         ' Test Petit roque adver 
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(Num_to + 1)) + HashPos2(position(Num_to + 1)) Xor    ' suppression du hash de la case (+3)From 
            HashPos2(trc(Num_to - 1)) + HashPos2(position(Num_to + 1))                             ' Ajout du hash de la case From1=case(+3)+1 vers la Case TO1 = case TO -1 
            position(Num_to - 1) = position(Num_to + 1)                                     ' Petit Roque adver 
            position(Num_to + 1) = vide                                                 ' suppression de la tour en case to1
            P_roque_adver = 1
            deja_P_roque_adver = 1
            deja_G_roque_adver = 1
        End If
        If TestGRoque(position, Num_from, Num_to, -1) Then                                          ' Test Grot roque adver 
            hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(Num_to - 2)) + HashPos2(position(Num_to - 2)) Xor     ' suppression du hash de la case (-4)From 
            HashPos2(trc(Num_to + 1)) + HashPos2(position(Num_to - 2))                              ' Ajout du hash de la case From1=case(-4) vers la Case TO1 = case TO -2 
            position(Num_to + 1) = position(Num_to - 2)                                                    ' Grand Roque 
            position(Num_to - 2) = vide                                                 ' suppression de la tour en case to1
            G_roque_adver = 1
            deja_P_roque_adver = 1
            deja_G_roque_adver = 1
        End If
        ' Only after 24 plies are there 12 earlier same-side positions (2 to 24 plies back) to
        ' compare. The current position counts as one, so 3 means two earlier matches.
        If i_bouc > 24 Then
            Dim comp_r_rep As Integer
            comp_r_rep = 1                          ' comptage des répétitions de position 
            For i = 1 To 12
                If hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 2 * i) Then comp_r_rep = comp_r_rep + 1
            Next
            If comp_r_rep = 3 Then
                Ecriture_board("draw")
            End If
        End If
        If P_e_P(0) Then                                        ' traitement prise sur place 
            ' An opponent pawn (-100*Comp) moving 9 or 11 squares onto the en-passant square
            ' captures the pawn one rank (10 squares) behind it. That pawn must be removed before
            ' the move overwrites the squares.
            If Num_from = P_e_P(0) - signe_e_p * 9 * Comp And Num_to = P_e_P(0) And position(Num_from) = signe_e_p * 100 * Comp Then position(P_e_P(0) - 10 * Comp * signe_e_p) = vide
            If Num_from = P_e_P(0) - signe_e_p * 11 * Comp And Num_to = P_e_P(0) And position(Num_from) = signe_e_p * 100 * Comp Then position(P_e_P(0) - 10 * Comp * signe_e_p) = vide
        End If
        ' Entry 2 of the previous principal variation is the reply the engine expected. A match
        ' lets Think reuse that variation shifted by two plies.
        If Num_from = tab_best_move_from(2) And Num_to = tab_best_move_to(2) Then           ' Test Si prise en compte de la principale variante précédente 
            TestTabBestMove = 1
        Else
            TestTabBestMove = 0
        End If
        ' In this routine these run while the moving piece is still on Num_from.
        MajdejaPRoque(position, Num_from, Num_to)
        MajdejaGRoque(position, Num_from, Num_to)
        position(Num_to) = position(Num_from)                                   ' Joue le coup adverse
        position(Num_from) = vide
        ' Test pour le prochain coup 
        If Num_to - Num_from = signe_e_p * 20 * Comp And position(Num_to) = signe_e_p * 100 * Comp Then P_e_P(0) = Num_from + signe_e_p * 10 * Comp Else P_e_P(0) = 0
        ' Opponent promotions always become a queen, -1000*Comp.
        If TestPromotion(position) = True Then position(Num_to) = -1000 * Comp
        history(i_bouc) = Num2Alpha(Num_from) & Num2Alpha(Num_to)                                   'affichage du coup dans la variable history
        ' comp_tour = 1 lets Think search; Think sets it back to -1 after moving.
        comp_tour = 1
    End Sub
    Sub Think()
    ' choix du coup de la machine 
        Dim Delta As Double, Chaine2 As String
        Dim gd1 As Integer, ValA As Integer, ValB As Integer, Valeur1 As Integer, Valeur3 As Integer
        Dim ValeurR As Integer, profondeur As Integer, indice As Integer
        Dim i As Integer, j As Integer
        '  recherche de best move en ttl 
        If comp_tour = 1 Then                                                   ' recherche le best move 
            Dim instabilite As Boolean
            Dim f_temps As Integer, t_w_s As Integer, t_relatif As Integer
            f_temps = Calc_MilliSecondes()    ' Capture du temps de départ en milliseconde
            ' The move number comes from the ply count; i_bouc 7 gives move 4.
            Num_coup = (i_bouc + 1) \ 2
            WriteLine(1, "**********************************************")
            WriteLine(1, "********coup : " & CStr(Num_coup) & "***************")
            WriteLine(1, "**********************************************")
            ' The book is consulted only during the first 15 moves. A book hit skips the search
            ' and plays the squares in Valeur1/Valeur3, with ValeurR still 0.
            If Num_coup < 16 Then
                NewReadBook(Valeur1, Valeur3)
                indice = 1
            Else
                IsInBook = False
            End If
            If Not IsInBook Then
                ComptA = 0
                gd1 = 1
                ValA = -20000
                ValB = 20000
                depth_max = 1
                t_relatif = 0
                instabilite = False
                Score_Precedent = 0
                Delta_Score_Stab = 25
                Delta_Score_Instab = 50
                f_temps = Calc_MilliSecondes()    ' Capture du temps de départ en milliseconde 
                Array.Clear(L1_fr, 0, 75)
                Array.Clear(L1_to, 0, 75)
                Array.Clear(Sc1, 0, 75)
                For i = 1 To 16
                    tab_actuelle_variante_from(i) = vide
                    tab_actuelle_variante_to(i) = vide
                    For j = 1 To 16
                        Ld_fr(i, j) = vide
                        Ld_to(i, j) = vide
                        Scd(i, j) = 0
                        tab_best_variante1_from(i, j) = vide
                        tab_best_variante1_to(i, j) = vide
                    Next
                Next
                ' Castling flags for up to 16 plies are cleared before each search.
                For i = 1 To 16                                 ' remise à zero des doublés 
                    For j = 1 To 78
                        Proq(i, j) = 0
                        Groq(i, j) = 0
                    Next
                Next
                ' Shifting by two drops the engine's previous move and the opponent's reply.
                ' Entries 15 and 16 keep their old values.
                If tab_best_move_from(1) Then                             ' recopie de l'arbre précédent (Hash en ligne 
                    If TestTabBestMove = 1 Then                             ' recopie le tableau si coup joué possibe 
                        For i = 1 To 14
                            tab_best_move_from(i) = tab_best_move_from(i + 2)
                            tab_best_move_to(i) = tab_best_move_to(i + 2)
                        Next
                    Else                                                    ' RAZ si coup joué impossible 
                        For i = 1 To 16
                            tab_best_move_from(i) = vide
                            tab_best_move_to(i) = vide
                        Next
                    End If
                    Clear_HH()
                End If
                Pos_Roi_Ini()
                ' The loop predicts the next iteration's cost as branching factor times elapsed
                ' time. With B_F_G 6 and 500 ms spent, 3000 ms is compared with four times
                ' TimePerMove. depth_max reaches at most 20, so profondeur is at most 19.
                While B_F_G * t_relatif < 4 * TimePerMove And depth_max < 20                                   '  booooooocle depth
                    depth_max = depth_max + 1
                    profondeur = depth_max - 1
                    If depth_max + 7 < 19 Then
                        max_d = depth_max + 7
                    Else
                        max_d = 19
                    End If
                    position.CopyTo(fils, 0)
                    ValeurR = Alpha_Beta(profondeur, ValA, ValB)
                    ' The first failure reopens the window 200 wide on the failing side and 50 on
                    ' the other; a fail low at 120 gives -80..170. A second failure falls back to
                    ' the full -20000..20000 window.
                    If ValeurR <= ValA Or ValeurR >= ValB Then
                        WriteLine(1, "Reouverture de fenetre ALPHA-BETA")
                        If ValeurR <= ValA Then
                            WriteLine(1, "Fail_Low, Score " & CStr(ValeurR) & " Alpha depart " & CStr(ValA))
                            ValA = ValeurR - 200
                            ValB = ValeurR + 50
                        End If
                        If ValeurR >= ValB Then
                            WriteLine(1, "Fail_High, Score " & CStr(ValeurR) & " Beta depart " & CStr(ValB))
                            ValA = ValeurR - 50
                            ValB = ValeurR + 200
                        End If
                        position.CopyTo(fils, 0)
                        ValeurR = Alpha_Beta(profondeur, ValA, ValB)
                        If ValeurR <= ValA Or ValeurR >= ValB Then
                            WriteLine(1, "Reouverture de fenetre ALPHA-BETA")
                            If ValeurR <= ValA Then
                                WriteLine(1, "Fail_Low, Score " & CStr(ValeurR) & " Alpha depart " & CStr(ValA))
                            End If
                            If ValeurR >= ValB Then
                                WriteLine(1, "Fail_High, Score " & CStr(ValeurR) & " Beta depart " & CStr(ValB))
                            End If
                            ValA = -20000
                            ValB = 20000
                            position.CopyTo(fils, 0)
                            ValeurR = Alpha_Beta(profondeur, ValA, ValB)
                        End If
                    End If
                    If depth_max > 2 Then
                        ' Scd(depth_max - 1, 1) holds the best score of the iteration just
                        ' finished. The next window spans the last two scores, widened 100 below
                        ' and 50 above, so 30 and 60 give -70..110.
                        Score_Moyen = (Scd(depth_max - 1, 1) + Scd(depth_max - 2, 1)) \ 2
                        If Scd(depth_max - 1, 1) > Scd(depth_max - 2, 1) Then
                            ValA = Scd(depth_max - 2, 1) - 100
                            ValB = Scd(depth_max - 1, 1) + 50
                        Else
                            ValA = Scd(depth_max - 1, 1) - 100
                            ValB = Scd(depth_max - 2, 1) + 50
                        End If
                        ' Beyond ±19900 the window shrinks to one point outside each of the last
                        ' two scores.
                        If Scd(depth_max - 1, 1) > 19900 Or Scd(depth_max - 1, 1) < -19900 Then
                            ValA = Math.Min(Scd(depth_max - 2, 1), Scd(depth_max - 1, 1)) - 1
                            ValB = Math.Max(Scd(depth_max - 2, 1), Scd(depth_max - 1, 1)) + 1
                        End If
                    Else
                        ' After the first iteration the window is ±320 around its score.
                        ValA = ValeurR - 320
                        ValB = ValeurR + 320
                    End If
                    t_w_s = Calc_MilliSecondes()
                    t_relatif = t_w_s - f_temps
                    t_relatif = t_relatif \ 10       '  t_relatif en centiemes de seconde 
                    Chaine2 = ""
                    ' gd1 holds ComptA from the previous iteration (1 at the start), so Delta
                    ' counts only the nodes of the iteration just done.
                    Delta = ComptA - gd1                ' delta = nbre de noeuds de la dernière itération
                    ' The branching factor is the (depth_max - 1)th root of this iteration's node
                    ' count. For example, 8000 nodes at depth_max 4 give 8000^(1/3) = 20. At
                    ' depth_max 2 the exponent is 1, so B_F_G is the raw node count.
                    Delta = Delta ^ (1.0 / (depth_max - 1))    ' BF=delta puissance (1/(depth -1)) racine (degreprofondeur -1) de delta
                    B_F_G = CInt(Delta)                                 ' B_F_G     est facteur de branchement 
                    For i = 1 To depth_max - 1  ' on remonte le principal variante en cours de construction 
                        old_best_move_from(i) = tab_best_move_from(i)
                        old_best_move_to(i) = tab_best_move_to(i)
                        tab_best_move_from(i) = tab_best_variante1_from(1, i)
                        tab_best_move_to(i) = tab_best_variante1_to(1, i)
                        Valeur1 = tab_best_move_from(i)
                        Valeur3 = tab_best_move_to(i)
                        Chaine2 = Chaine2 & " " & Num2Alpha(Valeur1) & Num2Alpha(Valeur3)
                    Next
                    Ecriture_board(CStr(profondeur) & " " & CStr(ValeurR) & " " & CStr(t_relatif) & " " & CStr(ComptA) & " " & Chaine2)
                    WriteLine(1, "depth " & CStr(profondeur) & " score " & CStr(ValeurR) & " temps " & CStr(t_relatif) & " nbnod " & CStr(ComptA) & " B_F :" & CStr(Delta) & " : " & Chaine2 & " : " & "Alpha futur " & CStr(ValA) & " , Beta futur " & CStr(ValB))
                    ' t_relatif was truncated to centiseconds, so from here on it is a multiple of
                    ' 10 ms.
                    t_relatif = t_relatif * 10        '  convertir en milliemes de seconde 
                    gd1 = ComptA
                    ' From depth_max 7 on, the same score beyond ±19900 on two iterations ends the
                    ' search.
                    If depth_max > 6 Then
                        If (Scd(depth_max - 1, 1) = Scd(depth_max - 2, 1)) Then
                            If Scd(depth_max - 1, 1) < -19900 Or Scd(depth_max - 1, 1) > 19900 Then
                                WriteLine(1, "Coupure_Stabilité")
                                Exit While
                            End If
                        End If
                    End If
                    ' test si instabilité
                    If B_F_G * t_relatif < 18 * TimePerMove And B_F_G * t_relatif > 4 * TimePerMove Then
                        If Test_Instabilite() Then
                            If instabilite = False Then
                                WriteLine(1, "Instabilité")
                                TimePerMove = TimePerMove * 2
                                instabilite = True
                            End If
                        End If
                    Else
                        ' Outside that band, once the predicted cost exceeds 1.5 times
                        ' TimePerMove, a stable result from depth_max 6 on ends the search early.
                        If 2 * B_F_G * t_relatif > 3 * TimePerMove Then
                            If Test_Stabilite() Then
                                If depth_max > 5 Then
                                    ' Score_Precedent is reset to 0 before the loop, so this test
                                    ' asks for a score of at least -33.
                                    If ValeurR >= (Score_Precedent - 33) Then
                                        WriteLine(1, "Coupure_Stabilité")
                                        Exit While
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' fin test
                End While              '  fin boucle depth
                indice = 1
                Valeur1 = tab_best_move_from(indice)
                Valeur3 = tab_best_move_to(indice)
                Score_Precedent = ValeurR
                ' The engine resigns below -5000, or below -900 after move 30. It is then reset
                ' and no move is sent.
                If ValeurR < -5000 Or (ValeurR < -900 And Num_coup > 30) Then
                    Ecriture_board("resign")
                    WriteLine(1, "resign")
                    Initialisation_Milady()                  ' initialisation de Milady pour la prochaine partie 
                    Exit Sub
                End If
                ' A draw offer below -50 after move 20 still plays the move.
                If ValeurR < -50 And Num_coup > 20 Then
                    Ecriture_board("offer draw")
                    WriteLine(1, "offer draw")
                End If
            End If                          ' Fin du If Pas IsInBook 

            Dim signe_bestmove As Integer, compteurN As Integer
            signe_bestmove = 1
 
            ' modification du Bitboard sign du hash du adverse avant modif de position()
            If position(Valeur3) = vide Then
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(Valeur3)) + HashPos2(position(Valeur1)) Xor      ' suppression du hash de la case From 
                HashPos2(trc(Valeur1)) + HashPos2(position(Valeur1)) Xor        ' Ajout du hash de la case From vers la Case To 
                HashPos2(65) Xor                      ' Modification du hash du trait du au Pado (toodad)
                HashPos2(66)                              '  modification du hash du pado 
            Else
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 1) Xor HashPos2(trc(Valeur3)) + HashPos2(position(Valeur3)) Xor      ' suppression du hash de la case From 
                HashPos2(trc(Valeur1)) + HashPos2(position(Valeur1)) Xor       ' Ajout du hash de la case From vers la Case To 
                HashPos2(trc(Valeur3)) + HashPos2(position(Valeur1)) Xor       ' Suppression du hash de la case To
                HashPos2(65) Xor                      ' Modification du hash du trait du au Pado (toodad)
                HashPos2(66)                              ' modification du hash du pado 
            End If
            WriteLine(1, CStr(i_bouc) & " " & CStr(hist_bitboard(i_bouc)))                                       ' Sauvegarde du trait, P_E _P (pri En passant) et Roque dans le bitboard
            ' Castling is detected before the king leaves Valeur1, and the rook's hash is updated
            ' before it moves.
            If TestPRoque(position, Valeur1, Valeur3, 1) Then                                       ' Test Petit roque machine 
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(Valeur3 + 1)) + HashPos2(position(Valeur3 + 1)) Xor  ' suppression du hash de la case (+4)From 
                HashPos2(trc(Valeur3 - 1)) + HashPos2(position(Valeur3 + 1))  ' Ajout du hash de la case From1=case(+4)+1 vers la Case TO1 = case TO -1 
                position(Valeur3 - 1) = position(Valeur3 + 1)                                 ' Petit Roque de la machine 
                position(Valeur3 + 1) = vide                                                  '  supression de la tour dépassée 
                deja_Proq = 1
                deja_Groq = 1
            End If
            If TestGRoque(position, Valeur1, Valeur3, 1) Then                                       ' Test Grot roque machine 
                hist_bitboard(i_bouc) = hist_bitboard(i_bouc) Xor HashPos2(trc(Valeur3 - 2)) + HashPos2(position(Valeur3 - 2)) Xor  ' suppression du hash de la case (-4)From 
                HashPos2(trc(Valeur3 + 1)) + HashPos2(position(Valeur3 - 2))  ' Ajout du hash de la case From1=case(-4) vers la Case TO1 = case TO -1 
                position(Valeur3 + 1) = position(Valeur3 - 2)                                 '  Grand Roque de la machine 
                position(Valeur3 - 2) = vide                                                  '  supression de la tour dépassée 
                deja_Proq = 1
                deja_Groq = 1
            End If
            ' Below 25 plies compteurN stays 0, so no draw result is sent.
            If i_bouc > 24 Then
                compteurN = 1
                For i = 1 To 12
                    If hist_bitboard(i_bouc) = hist_bitboard(i_bouc - 2 * i) Then compteurN = compteurN + 1
                Next
            End If
            If P_e_P(0) Then                                        ' traitement prise sur place 
                If Valeur1 = P_e_P(0) - signe_bestmove * 9 * Comp And Valeur3 = P_e_P(0) And position(Valeur1) = signe_bestmove * 100 * Comp Then position(P_e_P(0) - 10 * Comp * signe_bestmove) = vide
                If Valeur1 = P_e_P(0) - signe_bestmove * 11 * Comp And Valeur3 = P_e_P(0) And position(Valeur1) = signe_bestmove * 100 * Comp Then position(P_e_P(0) - 10 * Comp * signe_bestmove) = vide
            End If
            position(Valeur3) = position(Valeur1)                                       ' joue pour la machine
            position(Valeur1) = vide
            ' The engine always promotes to a queen and adds q to the move sent.
            If TestPromotion(position) Then                       ' test de promotion
                position(Valeur3) = Comp * 1000
                Ecriture_board("move " & Num2Alpha(Valeur1) & Num2Alpha(Valeur3) & "q")
                WriteLine(1, "move " & Num2Alpha(Valeur1) & Num2Alpha(Valeur3) & "q")
            Else
                Ecriture_board("move " & Num2Alpha(Valeur1) & Num2Alpha(Valeur3))
                WriteLine(1, "move " & Num2Alpha(Valeur1) & Num2Alpha(Valeur3))
            End If
            ' A score of exactly 19997 sends a win for the engine's side after the move and resets
            ' the engine.
            If ValeurR = 19997 Then
                If Comp = 1 Then
                    Ecriture_board("RESULT {1-0}")
                Else
                    Ecriture_board("RESULT {0-1}")
                End If
                Initialisation_Milady()                                                         ' initialisation de Milady pour la prochaine partie 
                Exit Sub
            End If
            If compteurN = 3 Then
                Ecriture_board("RESULT {1/2-1/2}")
            End If
            If Valeur3 - Valeur1 = signe_bestmove * 20 * Comp And position(Valeur3) = signe_bestmove * 100 * Comp Then P_e_P(0) = Valeur1 + signe_bestmove * 10 * Comp Else P_e_P(0) = 0 ' Vérification de la prise en passant 
            MajdejaPRoque(position, Valeur1, Valeur3)
            MajdejaGRoque(position, Valeur1, Valeur3)
            history(i_bouc) = Num2Alpha(Valeur1) & Num2Alpha(Valeur3)                       '  affichage du coup dans la variable history
            comp_tour = -1
        End If
    End Sub
    Function Test_Stabilite() As Boolean
    ' Test si la position est stable d'une itération à l'autre 
    ' ValeurR de l'itération précédente 
    ' Score_Moyen (somme des 2 dernieres valeurs)
    ' Ecart entre Score_Moyen et les Valeurs précédentes 
    ' Si dernieres variante différente
    ' Si stable alors 
        Dim ii As Integer
        ' stab1 and stab2 start False, so stab2 stays False when stab1 fails.
        Dim stab1, stab2 As Boolean
        Test_Stabilite = False
        WriteLine(1, "Test_Stabilité  " & CStr(Scd(depth_max - 2, 1)) & ": " _
                & Num2Alpha(Ld_fr(depth_max - 2, 1)) & Num2Alpha(Ld_to(depth_max - 2, 1)) _
                & " " & CStr(Scd(depth_max - 1, 1)) & ": " _
                & Num2Alpha(Ld_fr(depth_max - 1, 1)) & Num2Alpha(Ld_to(depth_max - 1, 1)))

        For ii = depth_max - 2 To depth_max - 1                                                                    ' Test score identique sur les 2 dernières itérations de l'ALpha_Beta
            ' Both of the last two scores must lie strictly within 25 of Score_Moyen. Scores of 40
            ' and 60 (mean 50) pass; 20 and 80 fail.
            If Scd(ii, 1) > Score_Moyen - Delta_Score_Stab And Scd(ii, 1) < Score_Moyen + Delta_Score_Stab Then
                stab1 = True
            Else
                stab1 = False
                Exit For
            End If
        Next
        If stab1 Then                       ' si stb1 = true le test suivant identifie la meme variante sur les 2 dernieres itération de l'Alpha bÄta fin valeur       
            If Ld_fr(depth_max - 2, 1) = Ld_fr(depth_max - 1, 1) Then
                If Ld_to(depth_max - 2, 1) = Ld_to(depth_max - 1, 1) Then
                    stab2 = True
                Else
                    stab2 = False
                End If
            Else
                stab2 = False
            End If
        End If

        If stab1 And stab2 Then
            Test_Stabilite = True
        Else
            ' Stable scores with a changed best move still count when the score rose by more than
            ' 25, for example 30 then 60.
            If stab1 Then
                If Scd(depth_max - 1, 1) > Scd(depth_max - 2, 1) + Delta_Score_Stab Then Test_Stabilite = True
            End If
        End If
        WriteLine(1, "Stab = " & CStr(Test_Stabilite))
    End Function
    Function Test_Instabilite() As Boolean
    ' Test si la position est instable d'une itération à l'autre 
    ' dernieres variante différentes 
    ' dernieres valeurs différentes 
        Dim ii As Integer
        Dim instab1 As Boolean, instab2, chute, mroque As Boolean
        Test_Instabilite = False
        WriteLine(1, "Test_Instabilité  " & CStr(Scd(depth_max - 2, 1)) & ": " _
                & Num2Alpha(Ld_fr(depth_max - 2, 1)) & Num2Alpha(Ld_to(depth_max - 2, 1)) _
                & " " & CStr(Scd(depth_max - 1, 1)) & ": " _
                & Num2Alpha(Ld_fr(depth_max - 1, 1)) & Num2Alpha(Ld_to(depth_max - 1, 1)))

        For ii = depth_max - 2 To depth_max - 1                                                                    ' Test score identique sur les 2 dernières itérations de l'ALpha_Beta
            ' Either score lying more than 50 from the mean marks instability; 0 and 120 (mean 60)
            ' qualify.
            If Scd(ii, 1) < Score_Moyen - Delta_Score_Instab Or Scd(ii, 1) > Score_Moyen + Delta_Score_Instab Then
                instab1 = True
                Exit For
            End If
        Next
        If instab1 Then
            If Scd(depth_max - 1, 1) > Scd(depth_max - 2, 1) + Delta_Score_Instab Then chute = True
            If Ld_fr(depth_max - 2, 1) = Ld_fr(depth_max - 1, 1) Then
                If Ld_to(depth_max - 2, 1) = Ld_to(depth_max - 1, 1) Then
                    mroque = True
                Else
                    mroque = False
                End If
            Else
                mroque = False
            End If

            ' A rise of more than 50 with an unchanged best move is not treated as instability.
            If chute Then
                If mroque Then instab1 = False
            End If
        End If
        WriteLine(1, "Instab = " & CStr(instab1))
        Test_Instabilite = instab1
    End Function

    '        ///  gestion des listes tactique 
    Sub Copy_Liste_Coups()
    ' passage de la dernière liste tactique à la liste tactique 
        Dim num1 As Integer
        Dim ii As Integer
        ' The list ends at the first vide entry. num1 becomes the count: 75 if none is vide, 0 if
        ' the first one is.
        For num1 = 1 To 75
            If L1_fr(num1) = vide Then
                Exit For
            End If
        Next
        num1 = num1 - 1
        For ii = 1 To num1
            ' Row depth_max - 1 is the iteration just searched, the row Test_Stabilite and
            ' Test_Instabilite read.
            Ld_fr(depth_max - 1, ii) = L1_fr(ii)
            Ld_to(depth_max - 1, ii) = L1_to(ii)
            Scd(depth_max - 1, ii) = Sc1(ii)
        Next
    End Sub
    Sub CopyScore(num1 As Integer, Liste1() As Integer, Liste2() As Integer, Cvalue As Integer)
    ' sauvegarde de la liste tactique 
        L1_fr(num1) = Liste1(num1)
        L1_to(num1) = Liste2(num1)
        Sc1(num1) = Cvalue
    End Sub
    Sub Restore_Liste_Tactique(ByRef num1 As Integer, ByRef Liste1() As Integer, ByRef Liste2() As Integer)
    ' passage de la dernière liste tactique à la liste tactique 
        Dim ii As Integer
        ' Copying stops at the first 0 entry, which is copied too. num1 gets the count before it,
        ' or 75 if there is no 0.
        For ii = 1 To 75
            Liste1(ii) = L1_fr(ii)
            Liste2(ii) = L1_to(ii)
            If Liste1(ii) = 0 Then Exit For
        Next
        num1 = ii - 1
    End Sub
    Sub Classe_Liste_Coups()
    ' classe liste des coups par score décroissant 
    ' 1ere version sans gestion de Move_Liste_From 
        Dim num1 As Integer, temp1 As Integer
        Dim h As Integer, j As Integer
        For num1 = 1 To 75
            If L1_fr(num1) = vide Then Exit For
        Next
        num1 = num1 - 1
        ' This is a bubble sort by descending score. The strict > keeps equal scores in order, and
        ' passes repeat until one makes no swap.
        Do
            temp1 = 0
            For h = 1 To num1 - 1                                                       ' mise à jour du meilleur coup
                If Sc1(h + 1) > Sc1(h) Then
                    j = Sc1(h)                                                                          ' permutation score identique.
                    Sc1(h) = Sc1(h + 1)
                    Sc1(h + 1) = j
                    j = L1_fr(h)                                                                         ' Permutation listes coups 
                    L1_fr(h) = L1_fr(h + 1)
                    L1_fr(h + 1) = j
                    j = L1_to(h)
                    L1_to(h) = L1_to(h + 1)
                    L1_to(h + 1) = j
                    temp1 = 1
                    ' Proq and Groq row 1 are swapped along with the moves so each castling flag
                    ' stays with its move.
                    j = Proq(1, h)                                                                ' permutation grand et petit roqué 
                    Proq(1, h) = Proq(1, h + 1)
                    Proq(1, h + 1) = j
                    j = Groq(1, h)
                    Groq(1, h) = Groq(1, h + 1)
                    Groq(1, h + 1) = j
                End If
            Next
        Loop Until temp1 = 0
    End Sub
    Sub Pos_Roi_Ini()
        ' Localisation des Roi 
        Dim i As Integer
        ' Squares 22 to 99 span the board. A king is ±10000, with the sign set by Comp for the
        ' engine's side.
        For i = 22 To 99
            If position(i) * Comp = 10000 Then Position_Roi_Ordi = i
            If position(i) * Comp = -10000 Then Position_Roi_Adver = i
        Next
    End Sub
End Module
