Module Tests

    Sub TestBT2630()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestBT2630.fen"

        ' File number 2 holds the suite and stays open until the loop ends. The log lines go to
        ' file number 1, which must already be open.
        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        ' An empty file runs no test. Each line is taken as one FEN position.
        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            ' The engine is reset before each position so that no state from the previous test
            ' carries over.
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, "")
            ' Assigned after initialisation on every pass, so this value is the one in force when
            ' Think1 runs.
            TimePerMove = 90000

            ' Ligne_console is reused for the banner, so Set_Position must read the FEN line
            ' before this point.
            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)
            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestLCT2()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestlCT2.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, "")
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)
            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestManual(ByVal Console_Line As String)

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim sauve_line As String

        FileOpen(2, Console_Line, OpenMode.Input)
        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)
            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestCombi()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String
        Dim sauve_line As String

        'Chargement du fichier de test
        fichier_test = "TestCombinaisons.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)
            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestFinales()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String
        Dim casei As Integer
        Dim sauve_line As String

        'Chargement du fichier de test
        fichier_test = "TestFinales.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)
            'Verif
            For casei = 22 To 99
                ' Logs every nonzero entry of position from index 22 to 99 as set by Set_Position,
                ' before the search changes anything.
                If position(casei) <> 0 Then
                    WriteLine(1, CStr(casei) & " " & CStr(position(casei)))
                End If
            Next
            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestPerft()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String
        Dim sauve_line As String

        'Chargement du fichier de test
        fichier_test = "TestPerft.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)
            'Lancement du test
            Think_Perft()
            ' The second pass swaps the arguments. At this point Ligne_console holds the banner
            ' text, not the FEN line.
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Set_Position(sauve_line, Ligne_console)
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)
            'Lancement du test
            Think_Perft()

        Loop

        FileClose(2)
    End Sub


    Sub TestNullMoves()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestNullMove.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Dim sauve_line As String
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)

            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestMats()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestMats.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Dim sauve_line As String
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)

            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestIQ()
        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestNewIQ.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, "")
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)
            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestFastMates()
        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestFastMates.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, "")
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)
            Think1()
        Loop

        FileClose(2)

    End Sub

    Sub TestTests()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestTests.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Dim sauve_line As String
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 90000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)

            Think1()

        Loop

        FileClose(2)
    End Sub

    Sub TestWAC()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestWAC.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Dim sauve_line As String
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 42000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)

            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestWCSAC()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestWCSAC.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Dim sauve_line As String
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 42000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)

            Think1()
        Loop

        FileClose(2)
    End Sub

    Sub TestECM()

        Dim Ligne_console As String
        Dim compte_test As Integer
        Dim fichier_test As String

        'Chargement du fichier de test
        fichier_test = "TestECM.fen"

        FileOpen(2, fichier_test, OpenMode.Input)

        compte_test = 0

        Do While Not EOF(2) 'Boucle de lecture des positions test
            compte_test += 1 'Increment numero de test
            Initialisation_Milady()
            'Configure la position du fen present dans le fichier texte
            Dim sauve_line As String
            Ligne_console = LineInput(2)
            Set_Position(Ligne_console, sauve_line)
            TimePerMove = 42000

            Ligne_console = "********** Test numero " & compte_test & " **********"
            Ecriture_board(Ligne_console)
            WriteLine(1, Ligne_console)

            Think1()
        Loop

        FileClose(2)
    End Sub

    '--------------------------------------------------------

    Private Sub Think_Perft()

        Dim Alpha As Integer
        Dim temps_cal As Double
        Dim nod_tot_init As Integer
        Dim ch_trav As String
        Dim Beta As Integer
        Dim best_move_from As Integer, best_move_to As Integer

        ' Nothing is searched or played unless Comp_Tour is 1.
        If Comp_Tour = 1 Then

            ' Integer division turns a ply count into a move number. Example: i_bouc = 5 gives
            ' move 3.
            Num_coup = ((i_bouc + 1) \ 2)

            Dim numero_branche As Integer
            Dim l_p_e_p As Integer
            Dim temps_t As Integer
            Dim dptA As Integer
            Dim i_jnb As Integer
            Dim j_jnb As Integer
            Dim j As Integer
            Dim score As Integer
            Dim time_act As Long, time_old As Long

            WriteLine(1, "**********************************************")
            WriteLine(1, "********coup : " & CStr(Num_coup) & "***************")
            WriteLine(1, "**********************************************")

            ' Forced to False so the iterative search always runs.
            IsInBook = False

            If Not IsInBook Then

                numero_branche = 1
                ' The window stays at (-20000, 20000) on every iteration. The "Alpha futur / Beta
                ' futur" log fields therefore always show these values.
                Alpha = -Infini
                Beta = Infini

                depth_term = 20
                depth_max = 1

                temps_t = 0

                ' ToBinary of a local time carries constant kind bits that cancel in the
                ' difference. Ticks are 100 ns, so dividing by 100000 gives units of 10 ms, and
                ' one second is 100 units.
                time_act = Now.ToBinary \ 100000

                ' Clears the per-ply tables for plies 1 to 16 so no line from the previous test
                ' position survives.
                For i_jnb = 1 To 16 Step 1
                    tab_actuelle_variante_from(i_jnb) = 0
                    tab_actuelle_variante_to(i_jnb) = 0
                    For j_jnb = 1 To 16 Step 1
                        tab_best_variante1_from(i_jnb, j_jnb) = 0
                        tab_best_variante1_to(i_jnb, j_jnb) = 0
                    Next
                Next
                For i_jnb = 1 To 16
                    tab_best_move_from(i_jnb) = 0
                    tab_best_move_to(i_jnb) = 0
                    Proq(i_jnb) = 0
                    Groq(i_jnb) = 0
                Next

                Clear_HH()

                Pos_Roi_Ini()

                ' The first pass always runs because nod_tot_init and temps_t start at 0. Later
                ' passes stop once branching factor times the scaled time reaches 4 * TimePerMove,
                ' or when depth_max reaches depth_term.
                Do While (nod_tot_init * temps_t < 4 * TimePerMove) And (depth_max < depth_term)

                    ComptA = 0
                    depth_max += 1
                    dptA = depth_max - 1

                    ' Caps max_d at depth_term - 1. Example: depth_max = 5 gives 12, and depth_max
                    ' = 15 gives 19.
                    If depth_max + 7 < depth_term - 1 Then
                        max_d = depth_max + 7
                    Else
                        max_d = depth_term - 1
                    End If


                    ' The search works on fils, so position stays unchanged until the chosen move
                    ' is played below.
                    position.CopyTo(fils, 0)
                    score = Alpha_Beta_Perft(1, dptA, Alpha, Beta, 0)

                    time_old = Now.ToBinary \ 100000
                    temps_t = time_old - time_act
                    ch_trav = ""

                    ' Estimates the branching factor as the Nth root of the new leaves, where N =
                    ' depth_max - 1. Example: ComptA = 420, numero_branche = 20, depth_max = 3
                    ' gives 400^(1/2) = 20. If ComptA equals numero_branche the result is 0. If it
                    ' is lower, Pow returns NaN and CInt raises an OverflowException.
                    temps_cal = (Math.Pow(CDbl(ComptA - numero_branche), 1 / (depth_max - 1)))
                    nod_tot_init = CInt(temps_cal)

                    ' Row 1 of the best-line table holds the line from the root. The logged text
                    ' joins its from/to squares for plies 1 to depth_max - 1.
                    For i_jnb = 1 To depth_max - 1 Step 1
                        old_best_move_from(i_jnb) = tab_best_move_from(i_jnb)
                        old_best_move_to(i_jnb) = tab_best_move_to(i_jnb)

                        tab_best_move_from(i_jnb) = tab_best_variante1_from(1, i_jnb)
                        tab_best_move_to(i_jnb) = tab_best_variante1_to(1, i_jnb)
                        best_move_from = tab_best_move_from(i_jnb)
                        best_move_to = tab_best_move_to(i_jnb)
                        ch_trav = ch_trav & " " & Num2Alpha(best_move_from) & Num2Alpha(best_move_to)
                    Next

                    Ecriture_board(dptA & " " & score & " " & temps_t & " " & ComptA & " " & ch_trav)
                    WriteLine(1, "depth " & dptA & " score " & score & " temps " & temps_t & " nbnod " & ComptA & " B_F :" & temps_cal & " : " & ch_trav & " : Alpha futur " & Alpha & " , Beta futur " & Beta)

                    ' Elapsed time is scaled by 10 after logging. The loop test uses the scaled
                    ' value, but the log shows the raw one.
                    temps_t = temps_t * 10

                    ' The next iteration's branching factor is measured against this leaf count.
                    numero_branche = ComptA
                Loop

                ' The move played is the first move of the last completed iteration's line.
                j = 1
                best_move_from = tab_best_move_from(j)
                best_move_to = tab_best_move_to(j)

            End If

            'Castling
            If (position(best_move_from) * Comp = 10000) AndAlso ((best_move_to = (best_move_from + 2))) _
             AndAlso ((position(best_move_to) + cp(best_move_to)) = 1) _
             AndAlso (position(best_move_to - 1) = 0) AndAlso position(best_move_to + 1) * Comp = 500 Then
                ' The rook is moved here, before the king move below clears
                ' position(best_move_from) that the tests read. Each side's flag lets this happen
                ' only once.
                If (Comp = 1 AndAlso deja_Proque_Blanc = 0) OrElse (Comp = -1 AndAlso deja_Proque_Noir = 0) Then
                    position(best_move_to - 1) = position(best_move_to + 1)
                    position(best_move_to + 1) = 0
                    If Comp = 1 Then
                        deja_Proque_Blanc = 1
                    Else
                        deja_Proque_Noir = 1
                    End If
                End If
            End If

            'Grand Roque
            If (position(best_move_from) * Comp = 10000) AndAlso ((best_move_to = (best_move_from - 2))) _
          AndAlso ((position(best_move_to) + cp(best_move_to)) = 1) _
          AndAlso (position(best_move_to + 1) = 0) _
          AndAlso (position(best_move_to - 1) = 0) _
          AndAlso position(best_move_to - 2) * Comp = 500 Then
                If (Comp = 1 AndAlso deja_Groque_Blanc = 0) OrElse (Comp = -1 AndAlso deja_Groque_Noir = 0) Then
                    position(best_move_to + 1) = position(best_move_to - 2)
                    position(best_move_to - 2) = 0
                    If Comp = 1 Then
                        deja_Groque_Blanc = 1
                    Else
                        deja_Groque_Noir = 1
                    End If
                End If
            End If
            '-----------------------------------------------
            ' Prise En Passant

            l_p_e_p = 1
            ' The captured pawn sits one rank behind the target square, 10 indices away in the
            ' direction set by Comp. It is removed before the pawn itself moves.
            If P_e_P(0) <> 0 Then
                If (best_move_from = (P_e_P(0) - l_p_e_p * 9 * Comp)) AndAlso ((best_move_to = P_e_P(0)) AndAlso (position(best_move_from) = l_p_e_p * 100 * Comp)) Then
                    position(P_e_P(0) - 10 * Comp * l_p_e_p) = 0
                End If
                If (best_move_from = (P_e_P(0) - l_p_e_p * 11 * Comp)) AndAlso ((best_move_to = P_e_P(0)) AndAlso (position(best_move_from) = l_p_e_p * 100 * Comp)) Then
                    position(P_e_P(0) - 10 * Comp * l_p_e_p) = 0
                End If
            End If
            position(best_move_to) = position(best_move_from)
            position(best_move_from) = 0

            ' Promotion is tested after the move and always makes a queen (Comp * 1000). The
            ' logged move then ends in "q".
            If TestPromotion_pere() Then
                position(best_move_to) = Comp * 1000
                Ecriture_board("move " & Num2Alpha(best_move_from) & Num2Alpha(best_move_to) & "q")
                WriteLine(1, "move " & Num2Alpha(best_move_from) & Num2Alpha(best_move_to) & "q")
            Else
                Ecriture_board("move " & Num2Alpha(best_move_from) & Num2Alpha(best_move_to))
                WriteLine(1, "move " & Num2Alpha(best_move_from) & Num2Alpha(best_move_to))
            End If

        End If

    End Sub

    Private Function Alpha_Beta_Perft(ByVal CQJ As Integer, ByVal Adepth As Integer, ByVal Alpha As Integer _
                              , ByVal Beta As Integer _
                              , ByVal Board As Long _
                              ) As Integer

        Dim depth_local As Integer

        Dim Coul As Integer

        Dim val As Integer
        Dim best_val As Integer

        Dim nb_g As Integer

        Dim c_a As Integer
        Dim c_d As Integer

        ' The arrays span indices 0..128, so Gen2 must produce no more than 128 moves per node.
        Const max_gen As Integer = 128

        Dim liste_mouv(max_gen) As Integer
        Dim liste_to(max_gen) As Integer
        Dim liste_from(max_gen) As Integer

        Dim t As Integer
        Dim j As Integer

        Dim P_prise_en_passant As Integer

        Dim Piece_d As Integer
        Dim Piece_a As Integer

        Dim pan As Integer
        Dim TestPromo As Integer
        Dim nbestman As Integer

        Dim White_Best_move_from_local_2(8) As Integer

        Dim T_pck As Integer

        ' Ply from the root. At the root Adepth = depth_max - 1, so depth_local = 1.
        depth_local = depth_max - Adepth

        ' This check runs before the leaf test, so such a node is never counted in ComptA. The
        ' score is larger the closer the node is to the root. Example: depth_local = 3 gives 19997.
        If Echecs(-CQJ) Then
            Return Infini - depth_local
        End If

        'Profondeur maxi atteinte
        If (Adepth = 0) OrElse (depth_local = 17) Then
            ' A leaf returns the side sign CQJ, not an evaluation, so ComptA counts the leaves of
            ' the tree.
            ComptA += 1
            Return CQJ
        End If

        'Recherche a profondeur > 0

        'Initialisation
        best_val = -Infini

        Gen2(CQJ, depth_local, nb_g, liste_from, liste_to, liste_mouv, pan, nbestman, T_pck, 0, White_Best_move_from_local_2)
        'Boucle de recherche
        '-------------------------------------------------

        Coul = CQJ * Comp

        For t = 1 To nb_g Step 1

            ' The chosen move must be placed at index t before the from/to arrays are read.
            take_Next_Move(t, nb_g, depth_local, liste_from, liste_to, liste_mouv)

            c_d = liste_from(t)
            c_a = liste_to(t)
            ' The contents of both squares are saved before MakeMove so that UnMakeMove can
            ' restore them.
            Piece_a = fils(c_a)
            Piece_d = fils(c_d)

            'Prise en passant
            If (P_e_P(depth_local - 1) = c_a) AndAlso (Piece_d = 100 * Coul) AndAlso (Piece_a = 0) Then
                ' The en passant decision uses the P_e_P entry of the previous ply.
                P_prise_en_passant = 1
            Else
                P_prise_en_passant = 0
            End If
            'Ajout castling
            pan = 0
            If (Proq(depth_local) = t) Then
                pan = 1
            End If
            ' This test comes second, so if both tables match t, pan ends as 2.
            If (Groq(depth_local) = t) Then
                pan = 2
            End If

            MakeMove(c_d, c_a, Piece_d, P_prise_en_passant, pan, Coul, depth_local, TestPromo)

            tab_actuelle_variante_from(depth_local) = c_d
            tab_actuelle_variante_to(depth_local) = c_a

            ' Negamax. The child's window is (-Beta, -Alpha) and its score is negated for this
            ' side.
            val = -Alpha_Beta_Perft(-CQJ, Adepth - 1, -Beta, -Alpha, Board)

            UnMakeMove(c_d, c_a, Piece_d, Piece_a, P_prise_en_passant, pan, Coul, depth_local)

            If val > best_val Then
                best_val = val
            End If

            ' Alpha is never raised here and there is no cutoff, so every generated move is
            ' searched. The PV row for this ply is rewritten, from the child's row depth_local + 1, for
            ' each move whose running best exceeds the incoming Alpha.
            If (best_val > Alpha) Then
                tab_best_variante1_from(depth_local, depth_local) = c_d
                tab_best_variante1_to(depth_local, depth_local) = c_a
                For j = depth_local + 1 To depth_max - 1 Step 1
                    tab_best_variante1_from(depth_local, j) = tab_best_variante1_from(depth_local + 1, j)
                    tab_best_variante1_to(depth_local, j) = tab_best_variante1_to(depth_local + 1, j)
                Next
            End If

        Next   ' fin de la boucle de génération
        ' With no generated moves the node returns -20000.
        Return best_val
    End Function

End Module
