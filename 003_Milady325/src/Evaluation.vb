Option Strict On
Option Explicit On
Public Module Evaluation
    ''' <summary>
    ''' Weight per square for centre control, indexed like fils. Init_cc fills it, and EvalSimp,
    ''' New_eval and Finales_Speciales multiply control counts by it. ReadOnly fixes only the array
    ''' reference, so Init_cc can still write its elements.
    ''' </summary>
    Private ReadOnly cc(0 To 128) As Integer 'Tableau des cases centrales


    'Evaluation(Eval.vb)
    '--------------------------------------------------------------------
    'Mise a jour des tableaux ccc et cca des cases controlees
    Public Sub MAJ_cases_controlees()
        ' Rebuilds both attack tables from scratch: ccc(s) becomes the number of computer pieces
        ' that reach square s, and cca(s) the same count for the other side. Each piece adds one
        ' per square it reaches, occupied targets included, so a defended piece shows up in its
        ' own side's table. Call this after every board change and before EvalSimp,
        ' Eval_Securite_Roi, New_eval or the ending scorers, because all of them read both tables.
        Dim case1, Prof As Integer
        Dim t, a As Integer

        ' Only indices 22 to 99 (78 cells) are zeroed. Wall cells inside that band are reset too
        ' but never incremented, because every increment below is guarded by fils <> 1.
        Array.Clear(ccc, 22, 78)
        Array.Clear(cca, 22, 78)

        For case1 = 22 To 99                                                                'Boucle sur toutes les cases du damier
            ' Walls hold 1 and are skipped. Multiplying by Comp turns each computer piece into a
            ' positive value and each opposing piece into a negative one, so a single Select
            ' covers both colours whichever colour the computer plays.
            If fils(case1) <> 1 Then
                t = fils(case1) * Comp
                Select Case t
                    ' Empty square: nothing to project.
                    Case 0
                    Case Pio
                        ' A pawn only reaches its two capture squares, never the square it moves
                        ' to. Dep(3) and Dep(4) are multiplied by Comp so the computer's pawns aim
                        ' one way; the -Pio case below subtracts the same product so the other
                        ' side's pawns aim the opposite way.
                        For a = 3 To 4
                            Prof = case1 + (Comp * Dep(a))
                            If fils(Prof) <> 1 Then
                                ccc(Prof) += 1
                            End If
                        Next
                    Case Cav
                        ' Knight jumps use Dep(13) to Dep(20). Every jump that lands on a non-wall
                        ' square counts, whoever stands there. Jumps from edge squares land on
                        ' wall cells, so fils must extend far enough around 22..99 for those
                        ' indices to exist and hold 1.
                        For a = 13 To 20
                            Prof = case1 + Dep(a)
                            If fils(Prof) <> 1 Then
                                ccc(Prof) += 1
                            End If
                        Next
                    Case Fou
                        For a = 3 To 6
                            Prof = case1 + Dep(a)
                            ' The ray continues through empty squares and also through the
                            ' computer's own 1000 piece, so a bishop standing behind it still
                            ' counts the squares beyond it. Every square walked over, including
                            ' the one holding that 1000 piece, is counted.
                            Do While fils(Prof) = 0 OrElse fils(Prof) * Comp = 1000
                                ccc(Prof) += 1
                                Prof += Dep(a)
                            Loop
                            ' The square that stops the ray is counted unless it is a wall: an
                            ' enemy piece there is attacked, an own piece is defended. Example: a
                            ' diagonal step of 11 from 24 over empty 35 and 46 to a piece on 57
                            ' adds one to ccc at 35, 46 and 57.
                            If fils(Prof) <> 1 Then
                                ccc(Prof) += 1
                            End If
                        Next
                    Case Tou
                        For a = 7 To 10
                            Prof = case1 + Dep(a)
                            ' The rook looks through its own 500 and 1000 pieces, so two rooks on
                            ' a line, or a rook behind a queen, count the squares beyond the front
                            ' piece.
                            Do While fils(Prof) = 0 OrElse fils(Prof) * Comp = 500 OrElse fils(Prof) * Comp = 1000
                                ccc(Prof) += 1
                                Prof += Dep(a)
                            Loop
                            If fils(Prof) <> 1 Then
                                ccc(Prof) += 1
                            End If
                        Next
                    Case Dam
                        ' The queen first scans the Dep 3 to 6 rays, looking through own 310 and
                        ' 1000 pieces, as the Fou case does.
                        For a = 3 To 6
                            Prof = case1 + Dep(a)
                            Do While fils(Prof) = 0 OrElse fils(Prof) * Comp = 310 OrElse fils(Prof) * Comp = 1000
                                ccc(Prof) += 1
                                Prof += Dep(a)
                            Loop
                            If fils(Prof) <> 1 Then
                                ccc(Prof) += 1
                            End If
                        Next
                        ' It then scans the Dep 7 to 10 rays, looking through own 500 and 1000
                        ' pieces, as the Tou case does.
                        For a = 7 To 10
                            Prof = case1 + Dep(a)
                            Do While fils(Prof) = 0 OrElse fils(Prof) * Comp = 500 OrElse fils(Prof) * Comp = 1000
                                ccc(Prof) += 1
                                Prof += Dep(a)
                            Loop
                            If fils(Prof) <> 1 Then
                                ccc(Prof) += 1
                            End If
                        Next
                    Case Roi
                        ' The king reaches its eight neighbours, Dep(3) to Dep(10), with no
                        ' sliding.
                        For a = 3 To 10
                            Prof = case1 + Dep(a)
                            If fils(Prof) <> 1 Then
                                ccc(Prof) += 1
                            End If
                        Next
                    Case -Pio
                        For a = 3 To 4
                            ' Other side's pawn: the capture offsets are subtracted, so these
                            ' pawns point opposite to the computer's pawns whichever colour Comp
                            ' is. The counts go to cca.
                            Prof = case1 - (Comp * Dep(a))
                            If fils(Prof) <> 1 Then
                                cca(Prof) += 1
                            End If
                        Next
                    Case -Cav
                        ' From here on every case mirrors the computer's and adds to cca instead
                        ' of ccc.
                        For a = 13 To 20
                            Prof = case1 + Dep(a)
                            If fils(Prof) <> 1 Then
                                cca(Prof) += 1
                            End If
                        Next
                    Case -Fou
                        For a = 3 To 6
                            Prof = case1 + Dep(a)
                            ' With fils*Comp = -1000 the bishop ray passes through the other
                            ' side's own 1000 piece, mirroring the computer's case.
                            Do While fils(Prof) = 0 OrElse fils(Prof) * Comp = -1000
                                cca(Prof) += 1
                                Prof += Dep(a)
                            Loop
                            If fils(Prof) <> 1 Then
                                cca(Prof) += 1
                            End If
                        Next
                    Case -Tou
                        For a = 7 To 10
                            Prof = case1 + Dep(a)
                            ' The other side's rook looks through that side's 500 and 1000 pieces,
                            ' which read as -500 and -1000 after the Comp product.
                            Do While fils(Prof) = 0 OrElse fils(Prof) * Comp = -500 OrElse fils(Prof) * Comp = -1000
                                cca(Prof) += 1
                                Prof += Dep(a)
                            Loop
                            If fils(Prof) <> 1 Then
                                cca(Prof) += 1
                            End If
                        Next
                    Case -Dam
                        For a = 3 To 6
                            Prof = case1 + Dep(a)
                            ' Queen of the other side: the diagonal rays look through its -310 and
                            ' -1000 pieces, and the straight rays further down look through -500
                            ' and -1000.
                            Do While fils(Prof) = 0 OrElse fils(Prof) * Comp = -310 OrElse fils(Prof) * Comp = -1000
                                cca(Prof) += 1
                                Prof += Dep(a)
                            Loop
                            If fils(Prof) <> 1 Then
                                cca(Prof) += 1
                            End If
                        Next
                        For a = 7 To 10
                            Prof = case1 + Dep(a)
                            Do While fils(Prof) = 0 OrElse fils(Prof) * Comp = -500 OrElse fils(Prof) * Comp = -1000
                                cca(Prof) += 1
                                Prof += Dep(a)
                            Loop
                            If fils(Prof) <> 1 Then
                                cca(Prof) += 1
                            End If
                        Next
                    Case -Roi
                        ' King of the other side: eight single steps, counted in cca.
                        For a = 3 To 10
                            Prof = case1 + Dep(a)
                            If fils(Prof) <> 1 Then
                                cca(Prof) += 1
                            End If
                        Next
                End Select
            End If
        Next
    End Sub


    'Evaluation(Man.vb)
    '--------------------------------------------------------------------
    'Initialisation du tableau des cases centrales
    Public Sub Init_cc()
        ' Fills the centre weights. Every square is 0 except a 4 by 4 block of rows 3 to 6 and
        ' columns 3 to 6: its outer ring weighs 3 and its inner 2 by 2 weighs 5. Must run before
        ' any scorer reads cc.
        Dim i As Integer

        ' Index 0 is left out of this loop. The scorers only read squares 22 to 99, and array
        ' elements start at 0 anyway.
        For i = 1 To 128
            cc(i) = 0
        Next
        ' &H2C is 44, the square at row 3, column 3 (10*3 + 11 + 3). Each later group starts 10
        ' higher (&H36 = 54, &H40 = 64, &H4A = 74), one row up, and spans four columns.
        cc(&H2C + 0) = 3
        cc(&H2C + 1) = 3
        cc(&H2C + 2) = 3
        cc(&H2C + 3) = 3
        cc(&H36 + 0) = 3
        ' Rows 4 and 5, columns 4 and 5, are the four squares weighted 5.
        cc(&H36 + 1) = 5
        cc(&H36 + 2) = 5
        cc(&H36 + 3) = 3
        cc(&H40 + 0) = 3
        cc(&H40 + 1) = 5
        cc(&H40 + 2) = 5
        cc(&H40 + 3) = 3
        cc(&H4A + 0) = 3
        cc(&H4A + 1) = 3
        cc(&H4A + 2) = 3
        cc(&H4A + 3) = 3
    End Sub


    'Man.vb
    '----------------------------------------------------------------------------------------
    ' Distance
    '----------------------------------------------------------------------------------------
    Public Function Distance(ByVal Case1 As Integer, ByVal Case2 As Integer, ByVal Regle_Carre As Integer) As Integer

        ' Computes the gap between two squares from their column and row differences. With
        ' Regle_Carre = 0 the squared Euclidean distance is handed to Truc. With any other value
        ' the result is the larger of the two absolute differences, which is the number of king
        ' steps.
        Dim Colx, Liny As Integer
        Colx = Ncol(Case1) - Ncol(Case2)
        Liny = Nlig(Case1) - Nlig(Case2)

        If Regle_Carre = 0 Then
            ' Example: from 22 (row 1, column 1) to 45 (row 3, column 4) the differences are -3
            ' and -2, so Truc receives 9 + 4 = 13.
            Return Truc(Colx * Colx + Liny * Liny)
        Else
            ' The same pair in king-step mode: the absolute values 3 and 2 give 3.
            If Liny < 0 Then
                Liny = -Liny
            End If
            If Colx < 0 Then
                Colx = -Colx
            End If
            ' On a tie Liny is returned, which then equals Colx.
            If Liny < Colx Then
                Return Colx
            Else
                Return Liny
            End If
        End If
    End Function

    'Evaluation(Eval.vb)
    '--------------------------------------------------------------------
    ' Fonction EvalPieces
    ' Sert pour le test de survie a un coup
    ' Utilise pour le coup pris en passant ou le coup double d'un pion
    '--------------------------------------------------------------------
    Public Function EvalPieces(ByVal Adv As Integer) As Integer
        Dim case1, val_X, Pri As Integer                                                    'case1 pour le balayage des cases, val_X pour la piece, Pri pour la somme du poids des pieces
        Pri = 0
        ' Sums the signed values of every piece of side Adv worth more than a pawn, king included;
        ' Adv must be +1 for white or -1 for black. Pawns drop out because val_X*Adv is exactly
        ' 100 for them. Walls, empty squares and the other side's pieces never exceed 100 after
        ' the sign flip.
        For case1 = 22 To 99
            val_X = fils(case1)
            If val_X * Adv > 100 Then
                Pri += val_X
            End If
        Next
        ' Multiplying by Adv makes the sum positive, and subtracting 10000 removes the king.
        ' Example: Adv = -1 with king, 1000 and 500 gives Pri = -11500, and -11500 * -1 - 10000 =
        ' 1500.
        Return (Pri * Adv - 10000)
    End Function


    'Evaluation(Man.vb)
    '----------------------------------------------------------------------------------------
    ' Fonction Eval_Simp
    ' Evalue seulement le score Material
    '----------------------------------------------------------------------------------------
    Public Function Eval_Simp() As Integer

        ' Material balance from the computer's side: every non-wall value is added, so with both
        ' kings on the board their +10000 and -10000 cancel. The sum is then multiplied by Comp.
        Dim score, i As Integer
        score = 0
        For i = 22 To 99
            If fils(i) <> 1 Then score = score + fils(i)
        Next i

        ' Example: white is a 500 piece ahead and Comp = -1, so the sum 500 becomes -500, a
        ' deficit for the computer playing black.
        Return score * Comp

    End Function


    'Evaluation(Eval.vb)
    '--------------------------------------------------------------------------
    ' Fonction EvalSimp
    ' Evalue le score (evaluation simple)
    ' Cette fonction est appelee dans :
    ' - Quies
    '--------------------------------------------------------------------------
    Public Function EvalSimp(ByVal CQJ As Integer, ByVal Alpha As Integer, ByVal Beta As Integer) As Integer

        '-----------------------------------------------------------
        ' Variables
        '-----------------------------------------------------------
        Dim i, SCORE, Val_Cas, R1, R2, NbCavR2, NBCavR1 As Integer
        ' Pri_B and Pri_N collect the non-pawn values of the computer and of the other side, both
        ' as positive magnitudes and with kings included. Maj_R_B and Maj_R_N do the same for pawn
        ' values.
        Dim Pri_B, Pri_N, Maj_R_B, Maj_R_N As Integer

        '-----------------------------------------------------------
        ' Parcours du tableau pour calculer le matos
        '-----------------------------------------------------------
        For i = 22 To 99                                                                    'Boucle de calcul de la valeur du tableau. compteurs de balayage
            ' After the sign flip walls read 1 or -1 and fall into Case 1, -1. Empty squares read
            ' 0 and match no case.
            Val_Cas = fils(i) * Comp
            Select Case Val_Cas
                Case 1, -1
                Case Pio
                    Maj_R_B += Val_Cas
                Case -Pio
                    Maj_R_N -= Val_Cas
                ' Any value above 100 that is not Pio counts as a piece. Select takes the first
                ' matching case, so Pio never reaches this test.
                Case Is > 100
                    Pri_B += Val_Cas
                Case Is < -100
                    Pri_N -= Val_Cas
            End Select
        Next

        '-----------------------------------------------------------
        ' Evaluation du score
        '-----------------------------------------------------------
        SCORE = (Pri_B - Pri_N + Maj_R_B - Maj_R_N) * CQJ
        ' First lazy cut. If material alone is more than 300 below Alpha or above Beta, the code
        ' takes the remaining positional terms to be too small to bring the score back into the
        ' window, and returns the material score.
        If SCORE < (Alpha - 300) OrElse SCORE > (Beta + 300) Then Return SCORE              'Precision 1er ordre

        '-----------------------------------------------------------
        ' Evaluation du controle des cases cles
        '-----------------------------------------------------------
        If Pri_B >= 1620 Then
            ' Pressure on the other side's king. Each computer piece reaching the king square
            ' weighs 10, each of the eight neighbours 5, the next square along the same ray 3 and
            ' the one after that 1, plus 3 per knight-jump square. A ray stops only at a wall;
            ' pieces on it do not cut it off. The block runs only when Pri_B reaches 1620.
            NbCavR2 = 10 * ccc(Position_Roi_Adver)                                          '1er controle de la case du roi adverse
            For R1 = 3 To 10
                R2 = Position_Roi_Adver + Dep(R1)                                           'pour les 8 cases autour du roi adverse
                If fils(R2) <> 1 Then                                                       'pas un mur
                    NbCavR2 += (5 * ccc(R2))                                                'controle de la case par le compu
                    ' Reached only when the first step was on the board, so the ray never
                    ' continues past a wall.
                    R2 = Position_Roi_Adver + 2 * Dep(R1)                                   '2eme controle de la case
                    If fils(R2) <> 1 Then                                                   'pas un mur
                        NbCavR2 += (3 * ccc(R2))                                            'controle de la case par le compu
                        R2 = Position_Roi_Adver + 3 * Dep(R1)                               ' 3eme controle
                        If fils(R2) <> 1 Then NbCavR2 += (1 * ccc(R2))                      'controle
                    End If
                End If
            Next
            ' Knight-jump squares around the king, Dep(13) to Dep(20), weigh 3 each.
            For R1 = 13 To 20                                                               'cases a un saut de cavalier
                R2 = Position_Roi_Adver + Dep(R1)
                If fils(R2) <> 1 Then NbCavR2 += (3 * ccc(R2))
            Next
        End If

        If Pri_N >= 1620 Then
            ' Mirror for the computer's own king, using the other side's counts cca and gated by
            ' Pri_N.
            NBCavR1 = cca(Position_Roi_Ordi) * 10                                           'meme chose autour de mon roi
            For R1 = 3 To 10
                R2 = Position_Roi_Ordi + Dep(R1)
                If fils(R2) <> 1 Then
                    NBCavR1 += (cca(R2) * 5)
                    R2 = Position_Roi_Ordi + 2 * Dep(R1)
                    If fils(R2) <> 1 Then
                        NBCavR1 += (cca(R2) * 3)
                        R2 = Position_Roi_Ordi + 3 * Dep(R1)
                        If fils(R2) <> 1 Then NBCavR1 += (cca(R2) * 1)
                    End If
                End If
            Next
            For R1 = 13 To 20
                R2 = Position_Roi_Ordi + Dep(R1)
                If fils(R2) <> 1 Then NBCavR1 += (cca(R2) * 3)
            Next
        End If
        ' The difference is scaled by 5 and by CQJ. Example: ccc is 1 on the enemy king square and
        ' 2 on one neighbour, with nothing else. NbCavR2 = 10 + 10 = 20, and with NBCavR1 = 0 the
        ' score rises by 100 for CQJ = 1.
        SCORE += (NbCavR2 - NBCavR1) * CQJ * 5
        ' Second lazy cut with a tighter margin of 100, since only the mobility and centre terms
        ' remain.
        If SCORE < (Alpha - 100) OrElse SCORE > (Beta + 100) Then Return SCORE

        '-----------------------------------------------------------
        ' Evaluation de la mobilite et du controle du centre
        '-----------------------------------------------------------
        Dim Mobi, Cont As Integer
        ' Cont weighs the control lead on each square by the cc centre table. Mobi is the plain
        ' control lead summed over all playable squares and is worth 5 per unit.
        For i = 22 To 99
            If fils(i) <> 1 Then
                Cont += ((ccc(i) - cca(i)) * cc(i))
                Mobi = Mobi + ccc(i) - cca(i)
            End If
        Next
        ' Example: a square of weight 5 reached twice by the computer and once by the other side
        ' adds 5 to Cont and 1 to Mobi, so 10 to the score for CQJ = 1.
        SCORE += (Cont + Mobi * 5) * CQJ

        '-----------------------------------------------------------
        ' Renvoi du score
        '-----------------------------------------------------------
        Return SCORE

    End Function


    'Evaluation(Eval.vb)
    '--------------------------------------------------------------------------
    ' Fonction Eval_Material
    '--------------------------------------------------------------------------
    Private Function Eval_Material(ByRef Nb_Dames As Integer, ByRef Pieces_Compu As Integer, ByRef Matos_Compu As Integer, ByRef Pieces_Adver As Integer, ByRef Matos_Adver As Integer) As Integer

        ' Counts material by colour first. Matos_* receives pawn values and Pieces_* all other
        ' values; the Compu outputs hold white and the Adver outputs hold black until the swap at
        ' the end. All five ByRef arguments are added to, so the caller must pass them in at zero.
        Dim val_X, Tmp As Integer
        For Tmp = 22 To 99
            val_X = fils(Tmp)
            If val_X > 1 Then
                ' CInt(True) is -1 (all bits set) and CInt(False) is 0, so val_X And CInt(cond) is
                ' val_X when cond holds and 0 otherwise. The 100 value therefore goes to
                ' Matos_Compu and every other value, king included, to Pieces_Compu.
                Matos_Compu += (val_X And CInt(val_X = 100))
                Pieces_Compu += (val_X And CInt(val_X <> 100))
                ' 1 And -1 is 1, so each 1000 piece of either colour adds one to Nb_Dames.
                Nb_Dames += (1 And CInt(val_X = 1000))
            ElseIf val_X < 0 Then
                ' Black values are negative, so subtracting them adds their magnitude.
                Matos_Adver -= (val_X And CInt(val_X = -100))
                Pieces_Adver -= (val_X And CInt(val_X <> -100))
                Nb_Dames += (1 And CInt(val_X = -1000))
            End If
        Next
        ' Removes the king's 10000, leaving Pieces_* with non-pawn, non-king material only.
        ' Matos_* then becomes the full total of pawns plus pieces.
        Pieces_Compu -= 10000
        Matos_Compu += Pieces_Compu
        Pieces_Adver -= 10000
        Matos_Adver += Pieces_Adver

        ' The counts were made by colour. When the computer is black the pairs are exchanged, so
        ' that Compu means the computer's side from here on.
        If Comp = -1 Then
            Tmp = Pieces_Compu
            Pieces_Compu = Pieces_Adver
            Pieces_Adver = Tmp
            Tmp = Matos_Compu
            Matos_Compu = Matos_Adver
            Matos_Adver = Tmp
        End If
        ' Example with Comp = 1: white has K, a 500 piece and two pawns, black has K, a 500 piece
        ' and one pawn. Both Pieces totals are 500, Matos_Compu is 700 and Matos_Adver 600, so 100
        ' is returned.
        Return Matos_Compu - Matos_Adver

    End Function


    'Evaluation(Eval.vb)
    '----------------------------------------------------------------------------------------
    ' Fonction Eval_Phase
    ' Detection de la phase du jeu
    '----------------------------------------------------------------------------------------
    Private Function Eval_Phase(ByRef TestPosRoi1 As Integer, ByRef TestPosRoi2 As Integer, ByRef Devel1 As Integer, ByRef Devel2 As Integer, ByRef Pieces_Compu As Integer, ByRef Pieces_Adver As Integer, ByRef Nb_Dames As Integer) As Integer
        'Phase 1 = debut de partie
        'Phase 2 = millieu de partie
        'Phase 3 = fin de partie
        'Phase 4 = proche de la partie de pions
        'Phase 5 = partie de pions pures


        ' Est-ce que les rois ont deja roque ?
        ' Until the exchange below, flag 1 is white's and flag 2 black's, here as in the square
        ' tests.
        If deja_Proque_Blanc = 1 OrElse deja_Groque_Blanc = 1 Then
            ' The two flags and the two development counters are ByRef outputs that this function
            ' only sets to 1 or increments, so the caller must pass them in at zero. A castling
            ' flag from either wing is enough to mark its side.
            TestPosRoi1 = 1
        End If
        If deja_Proque_Noir = 1 OrElse deja_Groque_Noir = 1 Then
            TestPosRoi2 = 1
        End If

        ' Est-ce que les rois se sont deplaces sur une case de roque
        If (fils(28) = 10000 AndAlso fils(29) = 0) OrElse fils(29) = 10000 Then
            ' The king also counts as castled, with no flag, when it stands on 29, on 28 with 29
            ' empty, or on 23 or 24 with 22 empty (for 24, only when 23 holds no 500 piece).
            TestPosRoi1 = 1
        ElseIf (fils(23) = 10000 AndAlso fils(22) = 0) OrElse (fils(24) = 10000 AndAlso fils(22) = 0 AndAlso fils(23) <> 500) Then
            TestPosRoi1 = 1
        End If
        ' The same squares mirrored on row 8 for the black king (-10000).
        If (fils(98) = -10000 AndAlso fils(99) = 0) OrElse fils(99) = -10000 Then
            TestPosRoi2 = 1
        ElseIf (fils(93) = -10000 AndAlso fils(92) = 0) OrElse (fils(94) = -10000 AndAlso fils(93) <> -500 AndAlso fils(92) = 0) Then
            TestPosRoi2 = 1
        End If

        Dim TmpX As Integer
        ' Phase 5 when neither side has more than 620 of non-pawn material; Pieces_* already
        ' exclude the king.
        If Pieces_Compu <= 620 AndAlso Pieces_Adver <= 620 Then Return 5
        ' AndAlso binds tighter than OrElse, so this reads (both below 1610) OrElse (no 1000 piece
        ' on the board), giving phase 4. Returning here skips the swap below, so for phases 4 and
        ' 5 the flags stay in white/black order. New_eval passes them on only below phase 4.
        If Pieces_Compu < 1610 AndAlso Pieces_Adver < 1610 OrElse Nb_Dames = 0 Then Return 4


        ' Development is counted only when both kings are settled, or when neither has castled and
        ' no king stands on any castling square. Mixed cases leave Devel1 and Devel2 at 0. Each
        ' minor piece still on its home square (310 on 24 and 27, 300 on 23 and 28 for white,
        ' mirrored on row 8 for black) adds one.
        If (TestPosRoi1 = 1 AndAlso TestPosRoi2 = 1) Then
            'Calcul du retard de developpement
            If fils(24) = 310 Then Devel1 += 1
            If fils(23) = 300 Then Devel1 += 1
            If fils(28) = 300 Then Devel1 += 1
            If fils(27) = 310 Then Devel1 += 1
            If fils(93) = -300 Then Devel2 += 1
            If fils(98) = -300 Then Devel2 += 1
            If fils(97) = -310 Then Devel2 += 1
            If fils(94) = -310 Then Devel2 += 1

        ElseIf TestPosRoi1 = 0 AndAlso TestPosRoi2 = 0 AndAlso fils(28) <> 10000 AndAlso fils(29) <> 10000 _
                                                    AndAlso fils(23) <> 10000 AndAlso fils(24) <> 10000 _
                                                    AndAlso fils(98) <> -10000 AndAlso fils(99) <> -10000 _
                                                    AndAlso fils(93) <> -10000 AndAlso fils(94) <> -10000 Then
            'Calcul du retard de developpement
            If fils(24) = 310 Then Devel1 += 1
            If fils(23) = 300 Then Devel1 += 1
            If fils(28) = 300 Then Devel1 += 1
            If fils(27) = 310 Then Devel1 += 1
            If fils(93) = -300 Then Devel2 += 1
            If fils(98) = -300 Then Devel2 += 1
            If fils(97) = -310 Then Devel2 += 1
            If fils(94) = -310 Then Devel2 += 1

        End If

        ' Turns the white/black outputs into computer/other-side order, matching the swap in
        ' Eval_Material.
        If Comp = -1 Then
            TmpX = TestPosRoi1
            TestPosRoi1 = TestPosRoi2
            TestPosRoi2 = TmpX
            TmpX = Devel1
            Devel1 = Devel2
            Devel2 = TmpX
        End If

        ' Phase 3 when both sides have at most one home minor piece left, phase 1 when both have
        ' two or more, phase 2 otherwise. Example: the start position has 3220 of pieces a side
        ' and two 1000 pieces, so it passes none of the earlier tests; with four home minors a
        ' side it returns 1.
        If Devel1 <= 1 AndAlso Devel2 <= 1 Then Return 3

        If Devel1 >= 2 AndAlso Devel2 >= 2 Then
            Return 1
        Else
            Return 2
        End If

    End Function


    'Evaluation(Eval.vb)
    '----------------------------------------------------------------------------------------
    ' Fonction Eval_Securite_Roi
    ' Evalue la securite du roi
    '----------------------------------------------------------------------------------------
    Public Function Eval_Securite_Roi(ByVal Phase_Jeux As Integer, _
                               ByVal TestPosRoi1 As Integer, _
                               ByVal TestPosRoi2 As Integer, _
                               ByVal Devel1 As Integer, _
                               ByVal Devel2 As Integer, _
                               ByVal Col_Roi_Ordi As Integer, _
                               ByVal Col_Roi_Adver As Integer, _
                               ByVal Ran_Roi_Ordi As Integer, _
                               ByVal Ran_Roi_Adver As Integer) As Integer


        '-----------------------------------------------------------
        ' Variables
        '-----------------------------------------------------------
        Dim imp, DS, ccn, CColori, BColori As Integer
        ' Scores king exposure and development for the computer in one pass over the board; a
        ' positive result favours the computer. Counters ending in B gather facts about the
        ' computer's pieces and those ending in N about the other side's: pieces bearing on the
        ' enemy king zone, pawns in front of the own king and pieces near it. The outer branch
        ' splits on colour, because pawn direction and home squares depend on it. Inside each
        ' branch the positive cases are the computer's pieces and the negative ones the other
        ' side's. ccc and cca must be current.
        Dim NbTouN As Integer = 0
        Dim NbTouB As Integer = 0
        Dim Devel, Estimation_Securite_Roi As Integer
        Dim J As Integer
        Dim NbFouB, NbFouN, NbDamN, NbCavN, NbDamB, NbCavB, RRED2, RRES2, RRED1, RRES1, Rangi, Colori, Risque As Integer
        Dim Val_Cas, Val_Comp As Integer

        For J = 22 To 99
            Val_Cas = fils(J)
            ' Walls (1) are skipped, and empty squares (0) match neither colour branch.
            If Val_Cas <> 1 Then
                If Val_Cas > 0 Then
                    ' Val_Cas > 0 is a white piece. Val_Comp is positive when white is the
                    ' computer, so the Pio to Roi cases run with Comp = 1 and the -Pio to -Roi
                    ' cases with Comp = -1.
                    Val_Comp = Val_Cas * Comp
                    Select Case Val_Comp
                        Case Pio
                            ' A computer pawn on the king's column or a neighbouring one costs 10
                            ' of Risque for each row it has advanced past row 2. If it also stands
                            ' above the king within one square (squared distance at most 2) it
                            ' counts in NbCavB.
                            If Ncol(J) = Col_Roi_Ordi OrElse Ncol(J) = Col_Roi_Ordi - 1 OrElse Ncol(J) = Col_Roi_Ordi + 1 Then
                                Risque -= (Nlig(J) - 2) * 10
                                If Nlig(J) > Ran_Roi_Ordi Then
                                    DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                    If DS <= 2 Then NbCavB += 1
                                End If
                            End If
                            ' A pawn on or below the enemy king's row and within squared distance
                            ' 4 of that king adds to NbFouB.
                            If Nlig(J) <= Ran_Roi_Adver Then
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 4 Then NbFouB += 1
                            End If
                            ' Pawns still on 34, 35 or 36 (row 2, columns 3 to 5) cost 10 of
                            ' development.
                            If J = 34 OrElse J = 35 OrElse J = 36 Then
                                Devel -= 10
                            End If

                        Case Cav
                            ' A Cav is scored only when the other side does not attack it. Within
                            ' squared distance 13 of the enemy king (for instance two columns and
                            ' three rows away) it adds to NbFouB; within 8 of its own king (two
                            ' and two) it adds to NbDamB.
                            If cca(J) = 0 Then
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 13 Then NbFouB += 1
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 8 Then NbDamB += 1
                            End If

                        Case Fou
                            ' Square-specific terms. A Fou on 38 with a 100 on 48, the square
                            ' above, earns 20. A Fou on 45 above a 100 on 35, or on 46 above a 100
                            ' on 36, costs 30: it stands directly in front of that pawn.
                            If J = 38 AndAlso fils(48) = 100 Then Devel += 20
                            If J = 45 AndAlso fils(35) = 100 Then Devel -= 30
                            If J = 46 AndAlso fils(36) = 100 Then Devel -= 30
                            If cca(J) = 0 Then
                                ' imp is a one-square step toward the enemy king. For an Integer,
                                ' x >> 31 is -1 when x is negative and 0 otherwise, so ((x >> 31)
                                ' << 1) + 1 is -1 or +1, and the row part is scaled by 10.
                                ' Example: from column 3, row 1 toward a king on column 7, row 8,
                                ' both differences are positive, so imp = 1 + 10 = 11. A zero
                                ' difference also gives +1, so this step is always diagonal.
                                imp = (((Col_Roi_Adver - Ncol(J)) >> 31) << 1) + 1 + ((((Ran_Roi_Adver - Nlig(J)) >> 31) << 1) + 1) * 10
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                ' Walks over empty squares along that line, recomputing the
                                ' squared distance to the king at each one. It stops as soon as
                                ' that distance is at most 5 (one square one way and two the
                                ' other), or at the first occupied square or wall.
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                ' When the ray ran into something before reaching the zone, DS is
                                ' recomputed at the blocking square. A piece of the opposite
                                ' colour there earns 5 of development.
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If fils(ccn) * Val_Cas < 0 Then Devel += 5
                                End If
                                ' Reaching squared distance 5 counts the piece as bearing on the
                                ' enemy king and adds 20 of Risque.
                                If DS <= 5 Then
                                    NbFouB += 1
                                    Risque += 20
                                End If
                                ' Separately, the piece counts in NbDamB when it lies within
                                ' squared distance 8 of its own king.
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 8 Then NbDamB += 1
                            End If

                        Case Tou
                            If cca(J) = 0 Then
                                ' Tou: first the horizontal step, ±1 toward the enemy king's
                                ' column, walked exactly like the Fou ray.
                                imp = (((Col_Roi_Adver - Ncol(J)) >> 31) << 1) + 1
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If fils(ccn) * Val_Cas < 0 Then Devel += 5
                                End If
                                If DS <= 5 Then
                                    ' The hit is ignored only when the line ends on a white 100
                                    ' with a black 100 on the square above it (ccn + 10).
                                    If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                        NbFouB += 1
                                        Risque += 20
                                    End If
                                Else
                                    ' Only if the horizontal line fell short is the vertical step,
                                    ' ±10 toward the enemy king's row, tried in the same way.
                                    imp = ((((Ran_Roi_Adver - Nlig(J)) >> 31) << 1) + 1) * 10
                                    ccn = J + imp
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    Do While fils(ccn) = 0
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        If DS <= 5 Then Exit Do
                                        ccn += imp
                                    Loop
                                    If DS > 5 AndAlso fils(ccn) <> 1 Then
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        If fils(ccn) * Val_Cas < 0 Then Devel += 5
                                    End If
                                    If DS <= 5 Then
                                        If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                            NbFouB += 1
                                            Risque += 20
                                        End If
                                    End If
                                End If
                                ' As for Fou, the Tou also counts in NbDamB when within squared
                                ' distance 8 of its own king, whether or not either line reached
                                ' the enemy king.
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 8 Then NbDamB += 1
                            End If

                        Case Dam
                            If cca(J) = 0 Then
                                ' Dam: tries the horizontal, then the vertical, then the diagonal
                                ' line toward the enemy king, stopping at the first one that
                                ' reaches squared distance 5.
                                imp = (((Col_Roi_Adver - Ncol(J)) >> 31) << 1) + 1
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                End If
                                If DS <= 5 Then
                                    If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                        ' NbTouB is set to 2, not incremented, by any queen line
                                        ' that reaches the zone; the final formula adds it to
                                        ' NbFouB or halves it. The loop below then walks backward
                                        ' from the queen over empty squares to the first occupied
                                        ' square or wall.
                                        NbTouB = 2
                                        ccn = J - imp
                                        Do While fils(ccn) = 0
                                            ccn -= imp
                                        Loop
                                        ' A computer 500 or 1000 behind the queen on a straight
                                        ' line adds one to NbFouB.
                                        If Comp * fils(ccn) = 500 OrElse Comp * fils(ccn) = 1000 Then NbFouB += 1
                                    End If
                                Else
                                    imp = ((((Ran_Roi_Adver - Nlig(J)) >> 31) << 1) + 1) * 10
                                    ccn = J + imp
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    Do While fils(ccn) = 0
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        If DS <= 5 Then Exit Do
                                        ccn += imp
                                    Loop
                                    If DS > 5 AndAlso fils(ccn) <> 1 Then
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    End If
                                    If DS <= 5 Then
                                        If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                            NbTouB = 2
                                            ccn = J - imp
                                            Do While fils(ccn) = 0
                                                ccn -= imp
                                            Loop
                                            If Comp * fils(ccn) = 500 OrElse Comp * fils(ccn) = 1000 Then NbFouB += 1
                                        End If
                                    Else
                                        ' Last try: the diagonal step, combining the column and
                                        ' row signs as in the Fou case.
                                        imp = (((Col_Roi_Adver - Ncol(J)) >> 31) << 1) + 1 + ((((Ran_Roi_Adver - Nlig(J)) >> 31) << 1) + 1) * 10
                                        ccn = J + imp
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        Do While fils(ccn) = 0
                                            DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                            If DS <= 5 Then Exit Do
                                            ccn += imp
                                        Loop
                                        If DS > 5 AndAlso fils(ccn) <> 1 Then
                                            DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        End If
                                        If DS <= 5 Then
                                            If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                                NbTouB = 2
                                                ccn = J - imp
                                                Do While fils(ccn) = 0
                                                    ccn -= imp
                                                Loop
                                                ' On the diagonal the backing piece must be a
                                                ' computer 310 or 1000.
                                                If Comp * fils(ccn) = 310 OrElse Comp * fils(ccn) = 1000 Then NbFouB += 1
                                            End If
                                        End If
                                    End If
                                End If
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 8 Then NbDamB += 1
                            End If
                            ' Before phase 3, a Dam that has left rows 1 and 2 costs 20 of
                            ' development per home minor piece the computer still has (Devel1,
                            ' already in computer order after Eval_Phase).
                            If Phase_Jeux < 3 AndAlso Nlig(J) > 2 Then
                                Devel -= 20 * Devel1
                            End If

                        Case Roi
                            ' A king off 26 whose square above is empty or holds a black piece
                            ' costs 20 of Risque. It also sets RRED1 and RRES1 (king row minus 1)
                            ' for the final formula.
                            If J <> 26 AndAlso fils(J + 10) <= 0 Then
                                Risque -= 20
                                RRES1 = Ran_Roi_Ordi - 1
                                RRED1 = 1
                            End If
                            ' A king off 26 that passed neither castling test in Eval_Phase costs
                            ' 40 of development.
                            If TestPosRoi1 = 0 AndAlso J <> 26 Then
                                Devel -= 40
                            End If

                        Case -Pio
                            ' The other side's white pawn when the computer is black: every term
                            ' mirrors the Pio case, with the sign reversed and the N counters in
                            ' place of the B ones.
                            If Ncol(J) = Col_Roi_Adver OrElse Ncol(J) = Col_Roi_Adver - 1 OrElse Ncol(J) = Col_Roi_Adver + 1 Then
                                Risque += (Nlig(J) - 2) * 10
                                If Nlig(J) > Ran_Roi_Adver Then
                                    DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                    If DS <= 2 Then NbCavN += 1
                                End If
                            End If
                            If Nlig(J) <= Ran_Roi_Ordi Then
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 4 Then NbFouN += 1
                            End If
                            If J = 34 OrElse J = 35 OrElse J = 36 Then
                                Devel += 10
                            End If

                        Case -Cav
                            ' The other side's Cav counts only when the computer does not attack
                            ' it (ccc = 0).
                            If ccc(J) = 0 Then
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 13 Then NbFouN += 1
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 8 Then NbDamN += 1
                            End If

                        Case -Fou
                            ' The same square terms as the Fou case with opposite signs, because
                            ' this white bishop belongs to the other side.
                            If J = 38 AndAlso fils(48) = 100 Then Devel -= 20
                            If J = 45 AndAlso fils(35) = 100 Then Devel += 30
                            If J = 46 AndAlso fils(36) = 100 Then Devel += 30
                            ' Rays are aimed at the computer's king (Col_Roi_Ordi, Ran_Roi_Ordi),
                            ' and a hit lowers Risque by 20.
                            If ccc(J) = 0 Then
                                imp = (((Col_Roi_Ordi - Ncol(J)) >> 31) << 1) + 1 + ((((Ran_Roi_Ordi - Nlig(J)) >> 31) << 1) + 1) * 10
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If fils(ccn) * Val_Cas < 0 Then Devel -= 5
                                End If
                                If DS <= 5 Then
                                    NbFouN += 1
                                    Risque -= 20
                                End If
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 8 Then NbDamN += 1
                            End If

                        Case -Tou
                            If ccc(J) = 0 Then
                                ' Mirror of the Tou case against the computer's king, using ccc to
                                ' test whether the rook is attacked.
                                imp = (((Col_Roi_Ordi - Ncol(J)) >> 31) << 1) + 1
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If fils(ccn) * Val_Cas < 0 Then Devel -= 5
                                End If
                                If DS <= 5 Then
                                    If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                        NbFouN += 1
                                        Risque -= 20
                                    End If
                                Else
                                    imp = ((((Ran_Roi_Ordi - Nlig(J)) >> 31) << 1) + 1) * 10
                                    ccn = J + imp
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    Do While fils(ccn) = 0
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        If DS <= 5 Then Exit Do
                                        ccn += imp
                                    Loop
                                    If DS > 5 AndAlso fils(ccn) <> 1 Then
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        If fils(ccn) * Val_Cas < 0 Then Devel -= 5
                                    End If
                                    If DS <= 5 Then
                                        If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                            NbFouN += 1
                                            Risque -= 20
                                        End If
                                    End If
                                End If
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 8 Then NbDamN += 1
                            End If

                        Case -Dam
                            If ccc(J) = 0 Then
                                ' Mirror of the Dam case. Hits set NbTouN, and backing pieces must
                                ' read -500 or -1000 after the Comp product (-310 or -1000 on the
                                ' diagonal).
                                imp = (((Col_Roi_Ordi - Ncol(J)) >> 31) << 1) + 1
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                End If
                                If DS <= 5 Then
                                    If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                        NbTouN = 2
                                        ccn = J - imp
                                        Do While fils(ccn) = 0
                                            ccn -= imp
                                        Loop
                                        If Comp * fils(ccn) = -500 OrElse Comp * fils(ccn) = -1000 Then NbFouN += 1
                                    End If
                                Else
                                    imp = ((((Ran_Roi_Ordi - Nlig(J)) >> 31) << 1) + 1) * 10
                                    ccn = J + imp
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    Do While fils(ccn) = 0
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        If DS <= 5 Then Exit Do
                                        ccn += imp
                                    Loop
                                    If DS > 5 AndAlso fils(ccn) <> 1 Then
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    End If
                                    If DS <= 5 Then
                                        If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                            NbTouN = 2
                                            ccn = J - imp
                                            Do While fils(ccn) = 0
                                                ccn -= imp
                                            Loop
                                            If Comp * fils(ccn) = -500 OrElse Comp * fils(ccn) = -1000 Then NbFouN += 1
                                        End If
                                    Else
                                        imp = (((Col_Roi_Ordi - Ncol(J)) >> 31) << 1) + 1 + ((((Ran_Roi_Ordi - Nlig(J)) >> 31) << 1) + 1) * 10
                                        ccn = J + imp
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        Do While fils(ccn) = 0
                                            DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                            If DS <= 5 Then Exit Do
                                            ccn += imp
                                        Loop
                                        If DS > 5 AndAlso fils(ccn) <> 1 Then
                                            DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        End If
                                        If DS <= 5 Then
                                            If fils(ccn) <> 100 OrElse fils(ccn + 10) <> -100 Then
                                                NbTouN = 2
                                                ccn = J - imp
                                                Do While fils(ccn) = 0
                                                    ccn -= imp
                                                Loop
                                                If Comp * fils(ccn) = -310 OrElse Comp * fils(ccn) = -1000 Then NbFouN += 1
                                            End If
                                        End If
                                    End If
                                End If
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 8 Then NbDamN += 1
                            End If
                            ' Uses Devel2, the other side's home minor count, and adds to Devel.
                            If Phase_Jeux < 3 AndAlso Nlig(J) > 2 Then
                                Devel += 20 * Devel2
                            End If

                        Case -Roi
                            ' The other side's white king off 26, with the square above empty or
                            ' holding a black piece, raises Risque. RRES2 and RRED2 feed the final
                            ' formula.
                            If J <> 26 AndAlso fils(J + 10) <= 0 Then
                                Risque += 20
                                RRES2 = Ran_Roi_Adver - 1
                                RRED2 = 1
                            End If
                            If TestPosRoi2 = 0 AndAlso J <> 26 Then
                                Devel += 40
                            End If
                    End Select

                ElseIf Val_Cas < 0 Then
                    ' Black pieces: same structure with rows reversed. Pawn advance is measured
                    ' from row 7, home squares sit on rows 7 and 8, and the square in front of a
                    ' black king is J - 10.
                    Val_Comp = Val_Cas * Comp
                    Select Case Val_Comp
                        Case Pio
                            If Ncol(J) = Col_Roi_Ordi OrElse Ncol(J) = Col_Roi_Ordi - 1 OrElse Ncol(J) = Col_Roi_Ordi + 1 Then
                                ' A black computer pawn near its king costs 10 per row it has
                                ' advanced below row 7. It counts in NbCavB when it stands on a
                                ' lower row than the king, within one square.
                                Risque -= (7 - Nlig(J)) * 10
                                If Nlig(J) < Ran_Roi_Ordi Then
                                    DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                    If DS <= 2 Then NbCavB += 1
                                End If
                            End If
                            If Nlig(J) >= Ran_Roi_Adver Then
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 4 Then NbFouB += 1
                            End If
                            ' Black pawns still on 84, 85 or 86 cost 10 of development.
                            If J = 84 OrElse J = 85 OrElse J = 86 Then
                                Devel -= 10
                            End If

                        Case Cav
                            ' Black computer Cav: identical to the white case, since these
                            ' distance tests do not depend on direction.
                            If cca(J) = 0 Then
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 13 Then NbFouB += 1
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 8 Then NbDamB += 1
                            End If

                        Case Fou
                            ' Square terms mirrored onto black's side: 88 above a -100 on 78 earns
                            ' 20, and 75 or 76 in front of a -100 on 85 or 86 costs 30.
                            If J = 88 AndAlso fils(78) = -100 Then Devel += 20
                            If J = 75 AndAlso fils(85) = -100 Then Devel -= 30
                            If J = 76 AndAlso fils(86) = -100 Then Devel -= 30
                            If cca(J) = 0 Then
                                ' The diagonal step is built the same way for either colour, since
                                ' it depends only on where the enemy king stands.
                                imp = (((Col_Roi_Adver - Ncol(J)) >> 31) << 1) + 1 + ((((Ran_Roi_Adver - Nlig(J)) >> 31) << 1) + 1) * 10
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If fils(ccn) * Val_Cas < 0 Then Devel += 5
                                End If
                                If DS <= 5 Then
                                    NbFouB += 1
                                    Risque += 20
                                End If
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 8 Then NbDamB += 1
                            End If

                        Case Tou
                            If cca(J) = 0 Then
                                ' Black computer Tou: the horizontal and vertical lines are built
                                ' as for white; only the ignored pawn pair is mirrored.
                                imp = (((Col_Roi_Adver - Ncol(J)) >> 31) << 1) + 1
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If fils(ccn) * Val_Cas < 0 Then Devel += 5
                                End If
                                If DS <= 5 Then
                                    ' For black, the ignored case is a black 100 on ccn with a
                                    ' white 100 on the square below (ccn - 10).
                                    If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                        NbFouB += 1
                                        Risque += 20
                                    End If
                                Else
                                    imp = ((((Ran_Roi_Adver - Nlig(J)) >> 31) << 1) + 1) * 10
                                    ccn = J + imp
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    Do While fils(ccn) = 0
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        If DS <= 5 Then Exit Do
                                        ccn += imp
                                    Loop
                                    If DS > 5 AndAlso fils(ccn) <> 1 Then
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        If fils(ccn) * Val_Cas < 0 Then Devel += 5
                                    End If
                                    If DS <= 5 Then
                                        If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                            NbFouB += 1
                                            Risque += 20
                                        End If
                                    End If
                                End If
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 8 Then NbDamB += 1
                            End If

                        Case Dam
                            If cca(J) = 0 Then
                                ' Black computer Dam: the same three-line search. Backing pieces
                                ' are matched on Comp * fils, so the computer's pieces still read
                                ' 500, 1000 or 310 here.
                                imp = (((Col_Roi_Adver - Ncol(J)) >> 31) << 1) + 1
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                End If
                                If DS <= 5 Then
                                    If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                        NbTouB = 2
                                        ccn = J - imp
                                        Do While fils(ccn) = 0
                                            ccn -= imp
                                        Loop
                                        If Comp * fils(ccn) = 500 OrElse Comp * fils(ccn) = 1000 Then NbFouB += 1
                                    End If
                                Else
                                    imp = ((((Ran_Roi_Adver - Nlig(J)) >> 31) << 1) + 1) * 10
                                    ccn = J + imp
                                    DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    Do While fils(ccn) = 0
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        If DS <= 5 Then Exit Do
                                        ccn += imp
                                    Loop
                                    If DS > 5 AndAlso fils(ccn) <> 1 Then
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                    End If
                                    If DS <= 5 Then
                                        If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                            NbTouB = 2
                                            ccn = J - imp
                                            Do While fils(ccn) = 0
                                                ccn -= imp
                                            Loop
                                            If Comp * fils(ccn) = 500 OrElse Comp * fils(ccn) = 1000 Then NbFouB += 1
                                        End If
                                    Else
                                        imp = (((Col_Roi_Adver - Ncol(J)) >> 31) << 1) + 1 + ((((Ran_Roi_Adver - Nlig(J)) >> 31) << 1) + 1) * 10
                                        ccn = J + imp
                                        DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        Do While fils(ccn) = 0
                                            DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                            If DS <= 5 Then Exit Do
                                            ccn += imp
                                        Loop
                                        If DS > 5 AndAlso fils(ccn) <> 1 Then
                                            DS = (Ncol(ccn) - Col_Roi_Adver) * (Ncol(ccn) - Col_Roi_Adver) + (Nlig(ccn) - Ran_Roi_Adver) * (Nlig(ccn) - Ran_Roi_Adver)
                                        End If
                                        If DS <= 5 Then
                                            If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                                NbTouB = 2
                                                ccn = J - imp
                                                Do While fils(ccn) = 0
                                                    ccn -= imp
                                                Loop
                                                If Comp * fils(ccn) = 310 OrElse Comp * fils(ccn) = 1000 Then NbFouB += 1
                                            End If
                                        End If
                                    End If
                                End If
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 8 Then NbDamB += 1
                            End If
                            ' For black, leaving the home rows means Nlig(J) < 7.
                            If Phase_Jeux < 3 AndAlso Nlig(J) < 7 Then
                                Devel -= 20 * Devel1
                            End If

                        Case Roi
                            ' The black king starts on 96. The square in front of it is J - 10,
                            ' which must be empty or hold a white piece; the > 1 test excludes
                            ' walls.
                            If J <> 96 Then
                                If fils(J - 10) = 0 OrElse fils(J - 10) > 1 Then
                                    Risque -= 20
                                    ' RRES1 = 8 - row measures the black king's distance from its
                                    ' home row, as Ran_Roi_Ordi - 1 does for white.
                                    RRES1 = 8 - Ran_Roi_Ordi
                                    RRED1 = 1
                                End If
                            End If
                            If TestPosRoi1 = 0 AndAlso J <> 96 Then
                                Devel -= 40
                            End If

                        Case -Pio
                            If Ncol(J) = Col_Roi_Adver OrElse Ncol(J) = Col_Roi_Adver - 1 OrElse Ncol(J) = Col_Roi_Adver + 1 Then
                                ' The other side's black pawn near its own king costs that side 10
                                ' per row advanced below row 7, which raises Risque for the
                                ' computer.
                                Risque += (7 - Nlig(J)) * 10
                                If Nlig(J) < Ran_Roi_Adver Then
                                    DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                    If DS <= 2 Then NbCavN += 1
                                End If
                            End If
                            If Nlig(J) >= Ran_Roi_Ordi Then
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 4 Then NbFouN += 1
                            End If
                            If J = 84 OrElse J = 85 OrElse J = 86 Then
                                Devel += 10
                            End If

                        Case -Cav
                            ' The other side's black Cav is scored only when the computer does not
                            ' attack it.
                            If ccc(J) = 0 Then
                                DS = (Ncol(J) - Col_Roi_Ordi) * (Ncol(J) - Col_Roi_Ordi) + (Nlig(J) - Ran_Roi_Ordi) * (Nlig(J) - Ran_Roi_Ordi)
                                If DS <= 13 Then NbFouN += 1
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 8 Then NbDamN += 1
                            End If

                        Case -Fou
                            ' Mirror square terms for the other side's black bishop, with opposite
                            ' signs.
                            If J = 88 AndAlso fils(78) = -100 Then Devel -= 20
                            If J = 75 AndAlso fils(85) = -100 Then Devel += 30
                            If J = 76 AndAlso fils(86) = -100 Then Devel += 30
                            If ccc(J) = 0 Then
                                ' The other side's black bishop aims at the computer's king; a hit
                                ' lowers Risque by 20.
                                imp = (((Col_Roi_Ordi - Ncol(J)) >> 31) << 1) + 1 + ((((Ran_Roi_Ordi - Nlig(J)) >> 31) << 1) + 1) * 10
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If fils(ccn) * Val_Cas < 0 Then Devel -= 5
                                End If
                                If DS <= 5 Then
                                    NbFouN += 1
                                    Risque -= 20
                                End If
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 8 Then NbDamN += 1
                            End If

                        Case -Tou
                            If ccc(J) = 0 Then
                                ' The other side's black rook: the same two-line search against
                                ' the computer's king.
                                imp = (((Col_Roi_Ordi - Ncol(J)) >> 31) << 1) + 1
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If fils(ccn) * Val_Cas < 0 Then Devel -= 5
                                End If
                                If DS <= 5 Then
                                    If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                        NbFouN += 1
                                        Risque -= 20
                                    End If
                                Else
                                    imp = ((((Ran_Roi_Ordi - Nlig(J)) >> 31) << 1) + 1) * 10
                                    ccn = J + imp
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    Do While fils(ccn) = 0
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        If DS <= 5 Then Exit Do
                                        ccn += imp
                                    Loop
                                    If DS > 5 AndAlso fils(ccn) <> 1 Then
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        If fils(ccn) * Val_Cas < 0 Then Devel -= 5
                                    End If
                                    If DS <= 5 Then
                                        If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                            NbFouN += 1
                                            Risque -= 20
                                        End If
                                    End If
                                End If
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 8 Then NbDamN += 1
                            End If

                        Case -Dam
                            If ccc(J) = 0 Then
                                ' The other side's black queen: the three-line search with -500,
                                ' -1000 or -310 backing pieces.
                                imp = (((Col_Roi_Ordi - Ncol(J)) >> 31) << 1) + 1
                                ccn = J + imp
                                DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                Do While fils(ccn) = 0
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    If DS <= 5 Then Exit Do
                                    ccn += imp
                                Loop
                                If DS > 5 AndAlso fils(ccn) <> 1 Then
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                End If
                                If DS <= 5 Then
                                    If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                        NbTouN = 2
                                        ccn = J - imp
                                        Do While fils(ccn) = 0
                                            ccn -= imp
                                        Loop
                                        If Comp * fils(ccn) = -500 OrElse Comp * fils(ccn) = -1000 Then NbFouN += 1
                                    End If
                                Else
                                    imp = ((((Ran_Roi_Ordi - Nlig(J)) >> 31) << 1) + 1) * 10
                                    ccn = J + imp
                                    DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    Do While fils(ccn) = 0
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        If DS <= 5 Then Exit Do
                                        ccn += imp
                                    Loop
                                    If DS > 5 AndAlso fils(ccn) <> 1 Then
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                    End If
                                    If DS <= 5 Then
                                        If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                            NbTouN = 2
                                            ccn = J - imp
                                            Do While fils(ccn) = 0
                                                ccn -= imp
                                            Loop
                                            If Comp * fils(ccn) = -500 OrElse Comp * fils(ccn) = -1000 Then NbFouN += 1
                                        End If
                                    Else
                                        imp = (((Col_Roi_Ordi - Ncol(J)) >> 31) << 1) + 1 + ((((Ran_Roi_Ordi - Nlig(J)) >> 31) << 1) + 1) * 10
                                        ccn = J + imp
                                        DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        Do While fils(ccn) = 0
                                            DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                            If DS <= 5 Then Exit Do
                                            ccn += imp
                                        Loop
                                        If DS > 5 AndAlso fils(ccn) <> 1 Then
                                            DS = (Ncol(ccn) - Col_Roi_Ordi) * (Ncol(ccn) - Col_Roi_Ordi) + (Nlig(ccn) - Ran_Roi_Ordi) * (Nlig(ccn) - Ran_Roi_Ordi)
                                        End If
                                        If DS <= 5 Then
                                            If fils(ccn) <> -100 OrElse fils(ccn - 10) <> 100 Then
                                                NbTouN = 2
                                                ccn = J - imp
                                                Do While fils(ccn) = 0
                                                    ccn -= imp
                                                Loop
                                                If Comp * fils(ccn) = -310 OrElse Comp * fils(ccn) = -1000 Then NbFouN += 1
                                            End If
                                        End If
                                    End If
                                End If
                                DS = (Ncol(J) - Col_Roi_Adver) * (Ncol(J) - Col_Roi_Adver) + (Nlig(J) - Ran_Roi_Adver) * (Nlig(J) - Ran_Roi_Adver)
                                If DS <= 8 Then NbDamN += 1
                            End If
                            ' Before phase 3, the other side's black Dam off rows 7 and 8 adds 20
                            ' per home minor of that side (Devel2).
                            If Phase_Jeux < 3 AndAlso Nlig(J) < 7 Then
                                Devel += 20 * Devel2
                            End If

                        Case -Roi
                            If J <> 96 Then
                                ' The other side's black king off 96, with the square below it
                                ' empty or holding a white piece, raises Risque. RRES2 = 8 - its
                                ' row.
                                If fils(J - 10) = 0 OrElse fils(J - 10) > 1 Then
                                    Risque += 20
                                    RRES2 = 8 - Ran_Roi_Adver
                                    RRED2 = 1
                                End If
                            End If
                            If TestPosRoi2 = 0 AndAlso J <> 96 Then
                                Devel += 40
                            End If
                    End Select
                End If
            End If
        Next

        '-----------------------------------------------------------'
        ' Calcul de la securite du roi
        '-----------------------------------------------------------'
        Colori = 1
        Rangi = 1
        If Col_Roi_Ordi <= 3 Then
            BColori = 2
        ElseIf Col_Roi_Ordi >= 6 Then
            BColori = 7
        End If
        If Col_Roi_Adver <= 3 Then
            CColori = 2
        ElseIf Col_Roi_Adver >= 6 Then
            CColori = 7
        End If
        If Comp = 1 Then
            For J = Ran_Roi_Ordi + 1 To 7
                If fils(BColori + J * 10) = 100 Then
                    Colori = 0
                    Exit For
                End If
            Next
            For J = Ran_Roi_Adver - 1 To 2 Step -1
                If fils(CColori + J * 10) = -100 Then
                    Rangi = 0
                    Exit For
                End If
            Next
        Else
            For J = Ran_Roi_Adver + 1 To 7
                If fils(CColori + J * 10) = 100 Then
                    Rangi = 0
                    Exit For
                End If
            Next
            For J = Ran_Roi_Ordi - 1 To 2 Step -1
                If fils(BColori + J * 10) = -100 Then
                    Colori = 0
                    Exit For
                End If
            Next
        End If

        ' The computer loses 100 per excess piece when the other side's count near the computer's
        ' king reaches twice the computer's nearby defenders and one of that side's queen lines
        ' reached the king (NbTouN set). Example: NbFouN = 2, NbDamB = 1, NbTouN = 2 gives -100.
        If NbFouN >= (NbDamB * 2) AndAlso (NbTouN <> 0) Then
            Risque -= (100 * (NbFouN - NbDamB))
        End If

        ' The mirror term rewards the computer's pressure on the other side's king.
        If NbFouB >= (NbDamN * 2) AndAlso (NbTouB <> 0) Then
            Risque += (100 * (NbFouB - NbDamN))
        End If

        ' Two or more pawns in front of the own king, with RRED1 = 0, count as two extra nearby
        ' pieces.
        If (NbCavB > 1) AndAlso (RRED1 = 0) Then
            NbDamB += 2
        End If

        If (NbCavN > 1) AndAlso (RRED2 = 0) Then
            NbDamN += 2
        End If

        ' A queen line that reached the zone adds 2 when other pieces already bear on the king; on
        ' its own, NbTouB >> 1 leaves 1 (or 0 with no queen line).
        If NbFouB > 0 Then
            NbFouB += NbTouB
        Else
            NbFouB = (NbTouB >> 1)
        End If

        ' Estimate for the other side's king: pieces bearing on it, plus the exposed-king flag,
        ' minus its defenders. Risque grows quadratically as E*(E + RRES2)*20. Example: one piece,
        ' no queen line, RRED2 = 1, RRES2 = 0 and no defenders give E = 2, so 2*2*20 = 80.
        Estimation_Securite_Roi = (NbFouB + RRED2 - NbDamN)

        If Estimation_Securite_Roi >= 1 Then
            Risque += (Estimation_Securite_Roi * (Estimation_Securite_Roi + RRES2) * 20)
        End If

        ' The same combination for the other side's pieces near the computer's king.
        If NbFouN > 0 Then
            NbFouN += NbTouN
        Else
            NbFouN = (NbTouN >> 1)
        End If

        ' That estimate is subtracted from Risque with the computer's RRES1.
        Estimation_Securite_Roi = (NbFouN + RRED1 - NbDamB)

        If Estimation_Securite_Roi >= 1 Then
            Risque -= (Estimation_Securite_Roi * (Estimation_Securite_Roi + RRES1) * 20)
        End If

        If TestPosRoi1 = 1 Then Risque += 40                    'Bonus pour le droit de roquer
        If TestPosRoi2 = 1 Then Risque -= 40

        'Calcul du retard de developpement
        Devel += (20 * (Devel2 - Devel1))

        'renvoi de la securite du roi
        Return (Coeff_SecuriteRoi * Risque) + (Coeff_Developpement * Devel)

    End Function



    'Evaluation(Eval.vb)
    '--------------------------------------------------------------------
    ' Fonction New_eval
    ' Evalue la situation
    '--------------------------------------------------------------------
    Public Function New_eval(ByVal QuiJoue As Integer, ByVal Alpha As Integer, ByVal Beta As Integer) As Integer
        'QuiJoue = 1 pour les blancs, -1 pour les noirs
        'Alpha et Beta pour savoir si l'evaluation est inutile dans un ordre 1

        Dim Exc2 As Integer
        ' Full evaluation for side QuiJoue in stages of rising cost. Material comes first, then
        ' game phase, then king exposure (phases 1 to 3), then placement with mobility, centre and
        ' pawn structure, and finally passed pawns and special endings (phases 4 and 5). After
        ' each stage the partial score is compared with Alpha and Beta, and returned as soon as it
        ' lies far enough outside that the remaining terms are assumed not to matter. Needs ccc,
        ' cca, cc, Position_Roi_Ordi and Position_Roi_Adver to describe the board in fils.
        Dim Ncoll As Integer
        Dim Col_Roi_Adver, Col_Roi_Ordi As Integer
        Dim Mat_Pos As Integer
        Dim WContControl As Integer
        Dim Devel1, Devel2 As Integer
        Dim Colj, Col1, m, n As Integer
        Dim Matos_Adver, Matos_Compu, Mobilite, Nb_Dames, Nb_Fous As Integer
        Dim Pions_Compu, Pions_Adver As Integer
        Dim Nb_Pions_Adver, Nb_Pions_Compu As Integer
        Dim Imp, Phase As Integer
        Dim Pieces_Adver, Pieces_Compu As Integer

        '-----------------------------------------------------------
        ' Calcul de l'importance materielle
        '-----------------------------------------------------------
        Imp = Eval_Material(Nb_Dames, Pieces_Compu, Matos_Compu, Pieces_Adver, Matos_Adver) * QuiJoue
        ' Lazy cut with a margin of 500. Example: Alpha = 0 and a material score of -600 give -100
        ' <= 0, so -600 is returned with no positional work.
        If (Imp + 500 <= Alpha OrElse Imp - 500 >= Beta) Then Return Imp

        Dim SSUMM, Imp1, Lig1, Ran_Roi_Adver, Ran_Roi_Ordi As Integer
        Dim TestPosRoi1, TestPosRoi2 As Integer
        '------------------------------------------------------------
        ' Calcul de la phase de jeu
        '------------------------------------------------------------
        Phase = Eval_Phase(TestPosRoi1, TestPosRoi2, Devel1, Devel2, Pieces_Compu, Pieces_Adver, Nb_Dames)

        '-----------------------------------------------------------
        ' Calcul de la securite du roi
        '-----------------------------------------------------------
        Col_Roi_Ordi = Ncol(Position_Roi_Ordi)
        ' Both kings' rows and columns come from the shared king squares, which must match the
        ' board in fils.
        Ran_Roi_Ordi = Nlig(Position_Roi_Ordi)
        Col_Roi_Adver = Ncol(Position_Roi_Adver)
        Ran_Roi_Adver = Nlig(Position_Roi_Adver)
        ' King exposure is scored only before the ending phases 4 and 5, followed by a cut with a
        ' margin of 100.
        If Phase < 4 Then
            Imp += Eval_Securite_Roi(Phase, TestPosRoi1, TestPosRoi2, Devel1, Devel2, _
                                     Col_Roi_Ordi, Col_Roi_Adver, Ran_Roi_Ordi, Ran_Roi_Adver) * QuiJoue
            If Imp + 100 <= Alpha OrElse Imp - 100 >= Beta Then Return Imp
        End If
        ' Per-column pawn counts (indexed 1 to 8 by Ncol) and pawn square lists (filled from index
        ' 1, index 0 left at 0) for both sides. They are used by the structure pass and by
        ' Eval_Pions1 and Eval_Pions2.
        Dim TabD(0 To 8) As Integer                                                     ' Pions du compu par colonnes
        Dim TabR(0 To 8) As Integer                                                     ' Pions adverses par colonnes
        Dim Lp(0 To 8) As Integer                                                       ' Liste des pions du compu
        Dim Lr(0 To 8) As Integer                                                       ' Liste des pions adverses

        Dim Val_Cas, Exc1, Pions As Integer
        Dim Dist_Promo1, Dist_Promo2, Dist_PromoN, Dist_Roi1, Dist_Roi2, Dist_RoiN, dla As Integer

        '-----------------------------------------------------------
        ' Calcul des differents parametres
        '-----------------------------------------------------------
        For Colj = 22 To 99
            ' One pass gathers centre control, mobility and placement. WContControl sums the
            ' control lead times the cc weight on each playable square. Mobilite credits each
            ' square that only one side reaches with that side's count; squares both sides reach
            ' add nothing.
            If fils(Colj) <> 1 Then
                WContControl += (ccc(Colj) - cca(Colj)) * cc(Colj)
                If cca(Colj) = 0 Then                                                       'Si la case n'est pas controlee par l'adversaire
                    Mobilite += ccc(Colj)                                                   'j'ajoute le nombre de mes controles
                End If
                If ccc(Colj) = 0 Then                                                       'Si la case n'est pas controlee par moi
                    Mobilite -= cca(Colj)                                                   'je retire le nombre de controles de l'adversaire
                End If
                ' Placement tables depend on colour, so black pieces read the _n tables and white
                ' pieces the _b tables. Exc1 = value * Comp decides which side the term is
                ' credited to.
                Val_Cas = fils(Colj)
                If Val_Cas < 0 Then                                                         'Si c'est un noir
                    Exc1 = Val_Cas * Comp
                    Select Case Exc1
                        ' Pawns and Cav on weighted squares add their cc value again for occupying
                        ' them. Pawns are also counted per column and listed for the structure
                        ' pass.
                        Case -Pio
                            WContControl -= cc(Colj)
                            TabR(Ncol(Colj)) += 1
                            Nb_Pions_Adver += 1
                            Lr(Nb_Pions_Adver) = Colj
                        Case -Cav
                            WContControl -= cc(Colj)
                            Mat_Pos -= Cav_n(Colj)
                        Case -Fou
                            Mat_Pos -= Fou_n(Colj)
                            ' Nb_Fous nets the bishops: +1 for each of the computer's, -1 for each
                            ' of the other side's, worth 15 each later.
                            Nb_Fous -= 1
                        Case -Tou
                            Mat_Pos -= Tou_n(Colj)
                            ' A black rook on 32 to 39 stands on row 2. As the other side's rook
                            ' it costs 15; as the computer's (case Tou below) it earns 15.
                            If Colj > 31 AndAlso Colj < 40 Then
                                Exc2 -= 15
                            End If
                        Case -Dam
                            Mat_Pos -= Dam_n(Colj)
                        Case -Roi
                            Mat_Pos -= Roi_n(Colj)
                        Case Pio
                            WContControl += cc(Colj)
                            TabD(Ncol(Colj)) += 1
                            Nb_Pions_Compu += 1
                            Lp(Nb_Pions_Compu) = Colj
                        Case Cav
                            WContControl += cc(Colj)
                            Mat_Pos += Cav_n(Colj)
                        Case Fou
                            Mat_Pos += Fou_n(Colj)
                            Nb_Fous += 1
                        Case Tou
                            Mat_Pos += Tou_n(Colj)
                            ' The computer's black rook on row 2 earns the same 15.
                            If Colj > 31 AndAlso Colj < 40 Then
                                Exc2 += 15
                            End If
                        Case Dam
                            Mat_Pos += Dam_n(Colj)
                        Case Roi
                            Mat_Pos += Roi_n(Colj)
                    End Select
                ElseIf Val_Cas > 0 Then                                                     'Si c'est un Blanc
                    Exc1 = Val_Cas * Comp
                    Select Case Exc1
                        Case -Pio
                            WContControl -= cc(Colj)
                            TabR(Ncol(Colj)) += 1
                            Nb_Pions_Adver += 1
                            Lr(Nb_Pions_Adver) = Colj
                        Case -Cav
                            Mat_Pos -= Cav_b(Colj)
                            WContControl -= cc(Colj)
                        Case -Fou
                            Mat_Pos -= Fou_b(Colj)
                            Nb_Fous -= 1
                        Case -Tou
                            Mat_Pos -= Tou_b(Colj)
                            ' White rooks are checked on row 7, squares 82 to 89, with the same 15
                            ' either way.
                            If Colj > 81 AndAlso Colj < 90 Then
                                Exc2 -= 15
                            End If
                        Case -Dam
                            Mat_Pos -= Dam_b(Colj)
                        Case -Roi
                            Mat_Pos -= Roi_b(Colj)
                        Case Pio
                            WContControl += cc(Colj)
                            TabD(Ncol(Colj)) += 1
                            Nb_Pions_Compu += 1
                            Lp(Nb_Pions_Compu) = Colj
                        Case Cav
                            WContControl += cc(Colj)
                            Mat_Pos += Cav_b(Colj)
                        Case Fou
                            Mat_Pos += Fou_b(Colj)
                            Nb_Fous += 1
                        Case Tou
                            Mat_Pos += Tou_b(Colj)
                            If Colj > 81 AndAlso Colj < 90 Then
                                Exc2 += 15
                            End If
                        Case Dam
                            Mat_Pos += Dam_b(Colj)
                        Case Roi
                            Mat_Pos += Roi_b(Colj)
                    End Select
                End If
            End If
        Next


        '-----------------------------------------------------------
        ' Pions doubles et isoles du compu
        '-----------------------------------------------------------
        For Colj = 1 To Nb_Pions_Compu
            ' Structure penalty for each computer pawn on a column holding more than one computer
            ' pawn. It costs 10 per pawn on that column, then more depending on whether an enemy
            ' pawn stands ahead on the column and whether the neighbouring columns hold enemy
            ' pawns.
            Col1 = Lp(Colj)                                                             'numero de la case
            Ncoll = Ncol(Col1)                                                          'colonne de la case
            Lig1 = Nlig(Col1)                                                           'ligne de la case
            If TabD(Ncoll) > 1 Then
                Pions_Compu -= 10 * TabD(Ncoll)
                If Comp = 1 Then
                    ' SSUMM = 1 when an opposing pawn stands ahead on the same column. For a white
                    ' computer, ahead means higher rows up to 7 (square m*10 + 11 + Ncoll) and the
                    ' opposing pawn is -100.
                    SSUMM = 0
                    For m = Lig1 + 1 To 7
                        n = m * 10 + 11 + Ncoll
                        If fils(n) = -100 Then
                            SSUMM = 1
                            Exit For
                        End If
                    Next
                Else
                    ' For a black computer, ahead means lower rows down to row 2, and the opposing
                    ' pawn is a white 100.
                    SSUMM = 0
                    For m = Lig1 - 1 To 2 Step -1
                        n = m * 10 + 11 + Ncoll
                        If fils(n) = 100 Then
                            SSUMM = 1
                            Exit For
                        End If
                    Next
                End If
                ' With no enemy pawn on the column, or none ahead, a further 10 per pawn.
                ' Otherwise 30 per pawn when the adjacent columns hold no enemy pawns. Column 8
                ' checks only column 7, and the last ElseIf, reached only for column 1, checks
                ' only column 2.
                If TabR(Ncoll) = 0 OrElse SSUMM = 0 Then
                    Pions_Compu -= 10 * TabD(Ncoll)
                ElseIf Ncoll > 1 Then
                    If TabR(Ncoll - 1) = 0 Then
                        If Ncoll < 8 Then
                            If TabR(Ncoll + 1) = 0 Then
                                Pions_Compu -= 30 * TabD(Ncoll)
                            End If
                        Else
                            Pions_Compu -= 30 * TabD(Ncoll)
                        End If
                    End If
                ElseIf TabR(Ncoll + 1) = 0 Then
                    Pions_Compu -= 30 * TabD(Ncoll)
                End If
            End If
        Next
        ' Example: two computer pawns on column 4 with no enemy pawn there cost 10*2 + 10*2 each,
        ' -80 in all. With 3220 of pieces, -80*1000 \ 4220 gives -18, because \ truncates toward
        ' zero; more pieces on the board shrink the term.
        Pions = Pions_Compu * 1000 \ (1000 + Pieces_Compu)

        '-----------------------------------------------------------
        ' Pions doubles et isoles de l'adversaire
        '-----------------------------------------------------------
        For Colj = 1 To Nb_Pions_Adver
            Col1 = Lr(Colj)
            Ncoll = Ncol(Col1)
            Lig1 = Nlig(Col1)
            If TabR(Ncoll) > 1 Then
                ' Same penalties for the other side's pawns, added as a gain for the computer. The
                ' direction test uses Comp = -1, because then the other side is white and moves
                ' up.
                Pions_Adver += 10 * TabR(Ncoll)
                If Comp = -1 Then
                    SSUMM = 0
                    For m = Lig1 + 1 To 7
                        n = m * 10 + 11 + Ncoll
                        If fils(n) = -100 Then
                            SSUMM = 1
                            Exit For
                        End If
                    Next
                Else
                    SSUMM = 0
                    For m = Lig1 - 1 To 2 Step -1
                        n = m * 10 + 11 + Ncoll
                        If fils(n) = 100 Then
                            SSUMM = 1
                            Exit For
                        End If
                    Next
                End If
                If TabD(Ncoll) = 0 OrElse SSUMM = 0 Then
                    Pions_Adver += 10 * TabR(Ncoll)
                ElseIf Ncoll > 1 Then
                    If TabD(Ncoll - 1) = 0 Then
                        If Ncoll < 8 Then
                            If TabD(Ncoll + 1) = 0 Then
                                Pions_Adver += 30 * TabR(Ncoll)
                            End If
                        Else
                            Pions_Adver += 30 * TabR(Ncoll)
                        End If
                    End If
                ElseIf TabD(Ncoll + 1) = 0 Then
                    Pions_Adver += 30 * TabR(Ncoll)
                End If
            End If
        Next
        ' Scaled by the other side's own pieces, as the computer's term was by Pieces_Compu.
        Pions += Pions_Adver * 1000 \ (1000 + Pieces_Adver)

        ' Each bishop of net advantage is worth 15, added to the rook-row terms in Exc2.
        Exc2 += 15 * Nb_Fous
        ' All placement terms are summed and expressed for the scored side by QuiJoue.
        ' Coeff_Mobilite and Coeff_ControleCentre weight the mobility and centre totals.
        Imp1 = (Pions + Exc2 + Mat_Pos + Coeff_Mobilite * Mobilite + Coeff_ControleCentre * WContControl) * QuiJoue

        Imp += Imp1

        ' # Evaluation SIMPLE ?
        If Phase < 4 Then Return Imp
        ' # Arnaque des points de pion doubles ?
        If Imp + 500 <= Alpha OrElse Imp - 500 >= Beta Then Return Imp

        ' # Calcul des pions passes
        Dim List_Pa(0 To 8) As Integer
        ' List_Pa(0) holds how many passed pawns the two Eval_Pions routines record after it; each
        ' routine appends only for one value of QuiJoue.
        List_Pa(0) = 0
        ' dla is a one-tempo correction: -1 for the computer's pawns when QuiJoue is 1 and 0
        ' otherwise, reversed for the other side's pawns below.
        If QuiJoue = 1 Then
            dla = -1
        Else
            dla = 0
        End If

        ' Eval_Pions1 adds the computer's passed-pawn terms into these two accumulators, which
        ' must start at 0.
        Dist_Promo1 = 0
        Dist_Roi1 = 0
        Eval_Pions1(List_Pa, QuiJoue, dla, Lp, TabR, Nb_Pions_Compu, Ran_Roi_Adver, _
                    Col_Roi_Adver, Dist_Roi1, Dist_Promo1)

        ' Eval_Pions2 only subtracts. Starting it from the computer's totals and taking the
        ' difference afterwards leaves the other side's terms as positive numbers. Example:
        ' Dist_Promo1 = 64 and Eval_Pions2 takes off 27, so Dist_PromoN = 37 and Dist_Promo2 = 27.
        Dist_RoiN = Dist_Roi1
        Dist_PromoN = Dist_Promo1
        If QuiJoue = 1 Then
            dla = 0
        Else
            dla = -1
        End If
        Eval_Pions2(List_Pa, QuiJoue, dla, Lr, TabD, Nb_Pions_Adver, Ran_Roi_Ordi, _
                    Col_Roi_Ordi, Dist_RoiN, Dist_PromoN)
        Dist_Roi2 = Dist_Roi1 - Dist_RoiN
        Dist_Promo2 = Dist_Promo1 - Dist_PromoN
        ' A side's king-distance bonus for its passed pawns is kept only when the defending side
        ' has no pieces left: the computer's pieces cancel Dist_Roi2, and the other side's pieces
        ' cancel Dist_Roi1.
        If Pieces_Compu > 0 Then Dist_Roi2 = 0
        If Pieces_Adver > 0 Then Dist_Roi1 = 0
        ' The other side's promotion term is kept only while that side has pieces, and is scaled
        ' by the computer's pieces as 1000 \ (1000 + Pieces_Compu); the computer's term mirrors
        ' this. Example: 200 against 500 of pieces becomes 200000 \ 1500 = 133.
        If Pieces_Adver > 0 Then
            Dist_Promo2 = Dist_Promo2 * 1000 \ (1000 + Pieces_Compu)
        Else
            Dist_Promo2 = 0
        End If
        If Pieces_Compu > 0 Then
            Dist_Promo1 = Dist_Promo1 * 1000 \ (1000 + Pieces_Adver)
        Else
            Dist_Promo1 = 0
        End If

        ' Les 2 camps n'ont plus que des pions
        If Pieces_Compu = 0 AndAlso Pieces_Adver = 0 Then
            ' With no non-pawn material on either side, Finales_Pions decides. It returns Imp plus
            ' the pawn terms unless it recognises a single-pawn ending.
            Return Finales_Pions(Imp, Matos_Compu, Matos_Adver, QuiJoue, Dist_Roi2, Dist_Roi1, Dist_Promo2, Dist_Promo1)
        End If

        ' Finales avec peu de pieces
        If Pieces_Compu <= 1000 AndAlso Pieces_Adver <= 1000 Then
            ' Light endings, with at most 1000 of pieces per side, go to Finales_Speciales, which
            ' checks known material pairs.
            Return Finales_Speciales(Imp, Pieces_Compu, Pieces_Adver, Matos_Compu, Matos_Adver, QuiJoue, Dist_Roi2, _
                                     Dist_Roi1, Dist_Promo2, Dist_Promo1)
        End If

        ' Otherwise the pawn terms are added for the side QuiJoue.
        Imp += (Pions + Dist_Promo1 - Dist_Promo2 + Dist_Roi1 - Dist_Roi2) * QuiJoue
        Return Imp

    End Function

    '----------------------------------------------------------------------------------------
    ' Fonction Finales_Speciales
    '----------------------------------------------------------------------------------------
    Private Function Finales_Speciales(ByVal New_Eval As Integer, _
                                       ByVal Pieces_Compu As Integer, _
                                       ByVal Pieces_Adver As Integer, _
                                       ByVal Matos_Compu As Integer, _
                                       ByVal Matos_Adver As Integer, _
                                       ByVal QuiJoue As Integer, _
                                       ByVal Dist_Roi2 As Integer, _
                                       ByVal Dist_Roi1 As Integer, _
                                       ByVal Dist_Promo2 As Integer, _
                                       ByVal Dist_Promo1 As Integer) As Integer

        ' Recognises specific endings from the material counts and returns a dedicated score for
        ' each; the first matching test wins. Several return 0 or a small margin where the raw
        ' material count would look lopsided. Pieces_* is non-pawn material without kings and
        ' Matos_* includes pawns, so Matos minus Pieces is the pawn material. An unmatched
        ' position falls through to New_Eval plus the passed-pawn terms.
        Dim EST, PMap, PFim, CMap, CFim As Integer
        Dim DSC0, DSC, DSCFin, Cou, Deb As Integer
        Dim PSDA, PSDB As Integer
        Dim WMs, WMe, WDS As Integer

        ' # Le compu a un fou et un pion ?
        If (Pieces_Adver = 0) AndAlso (Matos_Adver <= 100) AndAlso (Matos_Compu = 410) Then

            ' # Determination de la case du pion et de la couleur du fou (compu)
            For Cou = 22 To 99
                ' 310 piece plus one pawn against at most one pawn: records the 310 piece's square
                ' colour from Coul_case and the pawn's square.
                If fils(Cou) = (310 * Comp) Then CMap = Coul_case(Cou)
                If (fils(Cou) = (100 * Comp)) Then PMap = Cou
            Next

            ' The promotion square is on row 8 (91 + column) for a white computer and on row 1 (21
            ' + column) for a black one.
            If (Comp = 1) Then
                PFim = Ncol(PMap) + 91
            Else
                PFim = Ncol(PMap) + 21
            End If

            ' # Calcul des cases distances
            DSC0 = Distance(Position_Roi_Adver, PFim, 1)
            ' King-step distances of both kings to the promotion square.
            DSC = Distance(Position_Roi_Ordi, PFim, 1)

            ' # Case promo de meme couleur que le fou ?
            If (CMap = Coul_case(PFim)) Then
                ' Evaluation
                Return (((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2) + ((DSC0 - DSC) * 20)) * QuiJoue
            End If
            ' From here the 310 piece is not on the promotion square's colour. Deb takes one step
            ' off the defending king's count when QuiJoue is 1.
            If QuiJoue = -1 Then
                Deb = 0
            Else
                Deb = -1
            End If
            ' # Le roi adverse atteint la case de promotion
            If (DSC0 < DSC) AndAlso ((DSC0 + Deb) <= ((Nlig(PFim) - Nlig(PMap)) * Comp)) Then
                ' Defending king closer, and no farther than the pawn's remaining rows: a small
                ' score instead of the material edge. Example: Comp = 1, pawn on 62 (row 5),
                ' target 92, 3 rows left; the defender on 93 is 1 step away and the own king 4.
                ' QuiJoue = 1 gives Deb = -1 and 0 <= 3, so the result is 20 - Dist_Promo2 - 60.
                Return (((20 - Dist_Promo2) + ((DSC0 - DSC) * 20))) * QuiJoue
            End If

            ' Evaluation
            Return (((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2) + ((DSC0 - DSC) * 20)) * QuiJoue
        End If


        ' # L'adversaire a un fou et un pion ?
        If (Pieces_Compu = 0) AndAlso (Matos_Compu <= 100) AndAlso (Matos_Adver = 410) Then

            ' # Determination de la case du pion et de la couleur du fou (adverse)
            For Cou = 22 To 99
                ' Mirror case for the other side's 310 piece and pawn; that pawn promotes on row 1
                ' when the computer is white.
                If fils(Cou) = (-310 * Comp) Then EST = Coul_case(Cou)
                If fils(Cou) = (-100 * Comp) Then PMap = Cou
            Next
            If Comp = 1 Then
                PFim = Ncol(PMap) + 21
            Else
                PFim = Ncol(PMap) + 91
            End If

            ' # Calcul des cases distances
            DSC0 = Distance(Position_Roi_Adver, PFim, 1)
            DSC = Distance(Position_Roi_Ordi, PFim, 1)

            ' Case promo de meme couleur que le fou adverse ?
            If EST = Coul_case(PFim) Then
                ' Evaluation
                Return (((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2) + ((DSC0 - DSC) * 20)) * QuiJoue
            End If

            ' Here Deb is 0 for QuiJoue = 1 and -1 otherwise, the reverse of the case above.
            If QuiJoue = 1 Then
                Deb = 0
            Else
                Deb = -1
            End If

            ' Mon roi atteint la case de promotion
            If ((DSC < DSC0) AndAlso ((DSC + Deb) <= (-(Nlig(PFim) - Nlig(PMap)) * Comp))) Then
                ' The computer's king reaches the square in time: a small negative base of -20
                ' replaces the other side's material edge.
                Return (((-20 + Dist_Promo1) + ((DSC0 - DSC) * 20))) * QuiJoue
            End If

            ' Evaluation classique
            Return (((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2) + ((DSC0 - DSC) * 20)) * QuiJoue

        End If

        ' # Fous de couleurs opposees ?
        If (Pieces_Adver = 310) AndAlso (Pieces_Compu = 310) Then

            ' Determination de la position des fous
            For Cou = 22 To 99
                ' Each side has only a 310 piece; PSDA is the white one and PSDB the black one.
                ' When Coul_case gives the two squares opposite signs, the whole score, pawn terms
                ' included, is cut to a fifth: 250 becomes 50.
                If (fils(Cou) = 310) Then PSDA = Cou
                If (fils(Cou) = -310) Then PSDB = Cou
            Next
            If ((Coul_case(PSDA) = -Coul_case(PSDB))) Then
                ' Evaluation
                Return ((New_Eval + ((((Dist_Promo1 - Dist_Promo2) + Dist_Roi1) - Dist_Roi2) * QuiJoue)) \ 5)
            End If
        End If

        ' # Adverse : rien ?
        If (Pieces_Adver = 0) Then
            ' # Propre : un fou ou un cavalier seul ?
            If (((Matos_Compu = 310) AndAlso (Pieces_Compu = 310)) OrElse _
               ((Matos_Compu = 300) AndAlso (Pieces_Compu = 300))) Then
                ' Adverse : quelque chose ?
                If (Matos_Adver <> 0) Then
                    ' Evaluation simplifiee
                    Matos_Compu = 100
                    ' A lone 310 or 300 piece against pawns is valued as if it were one pawn.
                    Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + Dist_Roi1 - Dist_Roi2) * QuiJoue
                Else
                    ' Evaluation simplifiee
                    Matos_Compu = 0
                    ' Against a bare king the result is 0, since Matos_Adver is 0 here too.
                    Return (Matos_Compu - Matos_Adver) * QuiJoue
                End If
            End If
        End If

        ' # Propre : rien ?
        If (Pieces_Compu = 0) Then
            ' # Adverse : un fou ou un cavalier seul ?
            If (((Matos_Adver = 310) AndAlso (Pieces_Adver = 310)) OrElse _
               ((Matos_Adver = 300) AndAlso (Pieces_Adver = 300))) Then
                ' Propre : quelque chose ?
                If Matos_Compu <> 0 Then
                    ' Evaluation simplifiee
                    Matos_Adver = 100
                    ' Mirror: the other side's lone minor piece counts as 100 against the
                    ' computer's pawns, and as 0 against a bare king.
                    Return (Matos_Compu - Matos_Adver + Dist_Promo1 - Dist_Promo2 + Dist_Roi1 - Dist_Roi2) * QuiJoue
                Else
                    ' Evaluation simplifiee
                    Matos_Adver = 0
                    Return ((Matos_Compu - Matos_Adver)) * QuiJoue
                End If
            End If
        End If

        ' # Tour adverse contre fou ou cavalier ?
        If Pieces_Adver = 500 AndAlso Matos_Adver = 500 Then
            ' Pawnless 500 against a lone 310 or 300: 0 either way.
            If (((Matos_Compu = 310) AndAlso (Pieces_Compu = 310)) OrElse _
               ((Matos_Compu = 300) AndAlso (Pieces_Compu = 300))) Then
                ' Evaluation simplifiee
                Matos_Adver = 0
                Matos_Compu = 0
                Return (((Matos_Compu - Matos_Adver)) * QuiJoue)
            End If
        End If

        ' # Tour propre contre fou ou cavalier ?
        If (Pieces_Compu = 500) AndAlso (Matos_Compu = 500) Then
            ' Same rule with the computer holding the 500 piece.
            If (((Matos_Adver = 310) AndAlso (Pieces_Adver = 310)) OrElse _
               ((Matos_Adver = 300) AndAlso (Pieces_Adver = 300))) Then
                ' Evaluation simplifiee
                Matos_Adver = 0
                Matos_Compu = 0
                Return ((Matos_Compu - Matos_Adver)) * QuiJoue
            End If
        End If

        ' # Dame adverse contre tour et piece mineure ?
        If (Pieces_Adver = 1000) AndAlso (Matos_Adver = 1000) Then
            ' Pawnless 1000 against 500 plus a minor (810 or 800): only 50 for the side with the
            ' 1000.
            If ((((Matos_Compu = 810) AndAlso (Pieces_Compu = 810)) OrElse _
                ((Matos_Compu = 800) AndAlso (Pieces_Compu = 800)))) Then
                ' Evaluation simplifiee
                Matos_Adver = 50
                Matos_Compu = 0
                Return (Matos_Compu - Matos_Adver) * QuiJoue
            End If
        End If
        ' Mirror with the computer holding the 1000.
        If Pieces_Compu = 1000 AndAlso Matos_Compu = 1000 Then
            If (((Matos_Adver = 810) AndAlso (Pieces_Adver = 810)) OrElse _
                ((Matos_Adver = 800) AndAlso (Pieces_Adver = 800))) Then
                ' Evaluation simplifiee
                Matos_Adver = 0
                Matos_Compu = 50
                Return (((Matos_Compu - Matos_Adver)) * QuiJoue)
            End If
        End If

        ' # Tour propre contre tour et pion adverses ?
        If (Pieces_Compu = 500) AndAlso (Matos_Compu = 500) AndAlso (Matos_Adver = 600) AndAlso (Pieces_Adver = 500) Then

            ' Determination de la case du pion adverse et de ma tour
            For Cou = 22 To 99
                ' Computer's lone 500 against 500 and a pawn: locates the other side's pawn and
                ' the computer's 500 piece. That pawn promotes on row 8 when the computer is black
                ' and on row 1 otherwise.
                If (fils(Cou) = (-100 * Comp)) Then PMap = Cou
                If (fils(Cou) = (500 * Comp)) Then CFim = Cou
            Next
            If (Comp = -1) Then
                PFim = Ncol(PMap) + 91
            Else
                PFim = Ncol(PMap) + 21
            End If

            ' # Calcul des distances a la case de promotion
            DSC0 = Distance(Position_Roi_Adver, PFim, 0)
            ' These distances use mode 0, through Truc, not king steps.
            DSC = Distance(Position_Roi_Ordi, PFim, 0)
            DSCFin = Distance(PMap, PFim, 0)
            ' With the pawn within 2 of promotion, the computer's king closer to that square, and
            ' its 500 on a row (signed by Comp) beyond the enemy king's row less one and not
            ' attacked, the result is (-2 + DSC - DSC0)*2 for QuiJoue. A farther pawn needs the
            ' 500 on a lower signed row than both the enemy king and the pawn. Example: DSC = 2,
            ' DSC0 = 4 give -8.
            If (DSCFin <= 2) Then
                If (DSC < DSC0) Then
                    If (Nlig(CFim) * Comp) > ((Nlig(Position_Roi_Adver) - 1) * Comp) AndAlso (cca(CFim) = 0) Then
                        ' Evaluation
                        Return ((-2 + DSC - DSC0) * QuiJoue) * 2
                    End If
                End If
            ElseIf (DSC < DSC0) AndAlso ((Nlig(CFim) * Comp) < (Nlig(Position_Roi_Adver) * Comp)) AndAlso ((Nlig(CFim) * Comp) < (Nlig(PMap) * Comp)) AndAlso (cca(CFim) = 0) Then
                ' Evaluation
                Return ((-2 + DSC - DSC0) * QuiJoue) * 2
            End If
        End If

        ' # Tour et pion propres contre tour adverse ?
        If (Pieces_Compu = 500) AndAlso (Matos_Compu = 600) AndAlso (Matos_Adver = 500) AndAlso (Pieces_Adver = 500) Then

            ' Determination de la case de mon pion et de la tour adverse
            For Cou = 22 To 99
                ' Mirror case where the computer has the extra pawn; its 500 piece is checked
                ' against the computer's own king and ccc.
                If (fils(Cou) = (100 * Comp)) Then PMap = Cou
                If (fils(Cou) = (-500 * Comp)) Then CFim = Cou
            Next
            If (Comp = 1) Then
                PFim = Ncol(PMap) + 91
            Else
                PFim = Ncol(PMap) + 21
            End If

            ' # Calcul des distances a la case de promotion
            DSC0 = Distance(Position_Roi_Adver, PFim, 0)
            DSC = Distance(Position_Roi_Ordi, PFim, 0)
            DSCFin = Distance(PMap, PFim, 0)
            ' The mirror score is (2 + DSC - DSC0)*2, applied when the defending king is the
            ' closer one.
            If (DSCFin <= 2) Then
                If (DSC0 < DSC) Then
                    If ((Nlig(CFim) * Comp) < ((Nlig(Position_Roi_Ordi) - 1) * Comp)) AndAlso (ccc(CFim) = 0) Then
                        ' Evaluation
                        Return ((2 + DSC - DSC0) * QuiJoue) * 2
                    End If
                End If
            ElseIf (DSC0 < DSC) AndAlso ((Nlig(CFim) * Comp) > (Nlig(Position_Roi_Ordi) * Comp)) AndAlso (ccc(CFim) = 0) Then
                ' Evaluation
                Return ((2 + DSC - DSC0) * QuiJoue) * 2
            End If
        End If

        ' # Les 2 camps n'ont rien ?
        If (Pieces_Adver = 0) AndAlso (Matos_Adver = 0) AndAlso (Matos_Compu = 0) AndAlso (Pieces_Compu = 0) Then
            ' No material beyond the kings scores 0.
            Return (0)
        End If

        ' # Propre : 2 cavaliers ?
        If Pieces_Compu = 600 AndAlso Matos_Compu = 600 Then
            ' Two 300 pieces with no pawns, against at most a lone minor with no pawns or against
            ' a single pawn: 0.
            If ((Matos_Adver = Pieces_Adver) AndAlso (Pieces_Adver <= 310)) OrElse ((Matos_Adver = 100) AndAlso (Pieces_Adver = 0)) Then
                ' Evaluation
                Matos_Adver = 0
                Matos_Compu = 0
                Return ((Matos_Compu - Matos_Adver)) * QuiJoue
            End If
        End If

        ' # Adverse : 2 cavaliers ?
        If (Pieces_Adver = 600) AndAlso (Matos_Adver = 600) Then
            ' Mirror for the other side's two 300 pieces.
            If ((Matos_Compu = Pieces_Compu) AndAlso (Pieces_Compu <= 310)) OrElse ((Matos_Compu = 100) AndAlso (Pieces_Compu = 0)) Then
                ' Evaluation
                Matos_Adver = 0
                Matos_Compu = 0
                Return ((Matos_Compu - Matos_Adver)) * QuiJoue
            End If
        End If

        ' # Roi adverse seul contre des pieces
        If Pieces_Adver = 0 AndAlso Pieces_Compu > 310 Then
            ' Bare king against more than a minor. For each square that only the other side
            ' reaches, WMs subtracts that side's count weighted by 1 + cc, so fewer such squares
            ' leave a higher score.
            For Cou = 22 To 99
                If fils(Cou) <> 1 AndAlso ccc(Cou) = 0 Then
                    WMs -= cca(Cou) * (1 + cc(Cou))
                End If
            Next
            ' WDS and WMs are both divided by Matos_Adver + 1. With no defending pawns they count
            ' in full; any defending pawn (100 or more) cuts them by a factor of at least 101. A
            ' shorter king distance scores better for the computer.
            WDS = Distance(Position_Roi_Adver, Position_Roi_Ordi, 0) \ (Matos_Adver + 1)
            WMs \= (Matos_Adver + 1)
            Return (Matos_Compu - Matos_Adver + Dist_Promo1 - Dist_Promo2 + Dist_Roi1 - Dist_Roi2 + (-WDS * 10) + (2 * Coeff_Mobilite * WMs)) * QuiJoue
        End If

        ' # Mon roi seul contre des pieces
        If Pieces_Compu = 0 AndAlso Pieces_Adver > 310 Then
            ' Mirror: the computer's king stands alone against the other side's pieces, and its
            ' own free squares are counted.
            For Cou = 22 To 99
                If fils(Cou) <> 1 AndAlso cca(Cou) = 0 Then
                    WMe += ccc(Cou) * (1 + cc(Cou))
                End If
            Next
            WDS = Distance(Position_Roi_Adver, Position_Roi_Ordi, 0) \ (Matos_Compu + 1)
            WMe \= (Matos_Compu + 1)
            Return (Matos_Compu - Matos_Adver + Dist_Promo1 - Dist_Promo2 + Dist_Roi1 - Dist_Roi2 + (WDS * 10) + (2 * Coeff_Mobilite * WMe)) * QuiJoue
        End If
        ' No special pattern: the general score plus the passed-pawn terms.
        Return New_Eval + (Dist_Promo1 - Dist_Promo2 + Dist_Roi1 - Dist_Roi2) * QuiJoue

    End Function

    '----------------------------------------------------------------------------------------
    ' Fonction Finales_Pions
    '----------------------------------------------------------------------------------------
    Private Function Finales_Pions(ByVal New_Eval As Integer, _
                                   ByVal Matos_Compu As Integer, _
                                   ByVal Matos_Adver As Integer, _
                                   ByVal QuiJoue As Integer, _
                                   ByVal Dist_Roi2 As Integer, _
                                   ByVal Dist_Roi1 As Integer, _
                                   ByVal Dist_Promo2 As Integer, _
                                   ByVal Dist_Promo1 As Integer) As Integer
        ' Pawn-only endings. No pawns at all scores 0. A single pawn against a bare king is judged
        ' by king races to the promotion square and to the pawn, with Guone as a one-step tempo
        ' correction; promotion squares on columns 1 and 8 (22, 29, 92, 99) get their own rule.
        ' Any other pawn count returns New_Eval plus the passed-pawn terms.
        Dim PF, PP As Integer
        Dim Cou, D0, EST, NLS, DC0, DC, Guone, DB0, DB As Integer

        ' # Plus de pions ?
        If (Matos_Compu = 0) AndAlso (Matos_Adver = 0) Then Return (0)

        ' # Un seul pion, au compu ?
        If (Matos_Adver = 0) AndAlso (Matos_Compu = 100) Then

            ' Determination de la case ou se trouve le pion
            For Cou = 22 To 99
                ' With Matos_Compu = 100 and no other side material there is exactly one such
                ' pawn.
                If fils(Cou) = (100 * Comp) Then PF = Cou
            Next

            ' Case promo ?
            If Comp = 1 Then
                D0 = Ncol(PF) + 91
            Else
                D0 = Ncol(PF) + 21
            End If
            DC0 = Distance(Position_Roi_Adver, D0, 1)
            DC = Distance(Position_Roi_Ordi, D0, 1)

            ' # Nombre de cases a parcourir par le pion
            NLS = (Nlig(D0) - Nlig(PF)) * Comp
            ' Guone is -1 when QuiJoue is 1, else 0, and it is added to the defending king's step
            ' count.
            If QuiJoue = -1 Then
                Guone = 0
            Else
                Guone = -1
            End If
            Select Case D0
                ' # Pion sur une colonne de coin
                Case 22, 29, 92, 99
                    ' Pawn on column 1 or 8: if the defending king is closer to the promotion
                    ' square and reaches it in time, the score is only 50 plus 10 per step of king
                    ' lead. Example: DC0 = 1, DC = 3 gives 30.
                    If ((DC0 < DC) AndAlso ((DC0 + Guone) <= NLS)) Then
                        Return (((50 + ((DC0 - DC) * 10))) * QuiJoue)
                    End If
                    Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10)) * QuiJoue
                ' Example of the first test below, with Comp = 1 and QuiJoue = 1: a pawn on 55
                ' (row 4, column 4) heads for 95, so NLS = 4. A defending king on 29 is 7 steps
                ' away and 7 - 1 > 4, so the material score is returned. On 99 it is 4 steps away,
                ' 3 is not above 4, and the later tests decide.
                Case Else
                    ' # Le roi adverse ne rattrape pas le pion
                    If ((DC0 + Guone) > NLS) Then
                        ' Evaluation matos
                        Return (((Matos_Compu - Matos_Adver) + Dist_Promo1) - Dist_Promo2) * QuiJoue
                    End If

                    ' Distances of both kings to the pawn itself, in mode 0.
                    DB0 = Distance(Position_Roi_Adver, PF, 0)
                    DB = Distance(Position_Roi_Ordi, PF, 0)
                    ' Defending king nearer the pawn than the computer's king (after Guone): a
                    ' score of 10 plus 10 per step of difference.
                    If ((DB0 - Guone) < DB) Then
                        Return (((10 + ((DB0 - DB) * 10))) * QuiJoue)
                    End If
                    ' Computer's king no closer to the promotion square than the defender (after
                    ' Guone): material plus 10 per step of difference.
                    If (DC0 + Guone) >= DC Then
                        Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10)) * QuiJoue
                    End If
                    ' Pawn more than 4 rows from promotion: material plus both distance
                    ' differences.
                    If NLS > 4 Then
                        Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10) + ((DB0 - DB) * 10)) * QuiJoue
                    End If

                    ' EST, the king-to-king distance in mode 0, serves the close-range cases that
                    ' follow.
                    EST = Distance(Position_Roi_Adver, Position_Roi_Ordi, 0)

                    ' When QuiJoue is -1 and none of these tests returns, control leaves the
                    ' Select and reaches the general return at the end.
                    If (QuiJoue = -1) Then
                        If (((DC + Guone) <= DC0) AndAlso _
                            Ncol(Position_Roi_Ordi) <> Ncol(Position_Roi_Adver) AndAlso _
                            Ncol(Position_Roi_Ordi) <> (Ncol(Position_Roi_Adver) + 2) AndAlso _
                            Ncol(Position_Roi_Ordi) <> (Ncol(Position_Roi_Adver) - 2)) Then
                            ' Evaluation
                            Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10) + ((DB0 - DB) * 10)) * QuiJoue
                        End If

                        If ((DC + Guone) <= DC0) AndAlso _
                            EST + Guone <> 2 AndAlso _
                            EST + Guone <> 4 AndAlso _
                            EST + Guone = 6 AndAlso _
                            EST + Guone = 8 Then
                            Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 20) + ((DB0 - DB) * 10)) * QuiJoue
                        End If

                        ' Defender no farther (after Guone) than the computer's king from the
                        ' promotion square: 10 - 10*EST.
                        If ((DC0 + Guone) <= DC) Then
                            Return ((10 - (EST * 10))) * QuiJoue
                        End If
                    End If

                    ' For QuiJoue = 1 the tests lead either to 10 - 10*EST or, by default, to
                    ' material plus both distance differences.
                    If (QuiJoue = 1) Then
                        If (((DC + Guone) >= DC0) AndAlso _
                            Ncol(Position_Roi_Ordi) <> Ncol(Position_Roi_Adver) AndAlso _
                            Ncol(Position_Roi_Ordi) <> (Ncol(Position_Roi_Adver) + 2) AndAlso _
                            Ncol(Position_Roi_Ordi) <> (Ncol(Position_Roi_Adver) - 2)) Then
                            Return (((10 - (EST * 10))) * QuiJoue)
                        End If

                        If ((DC + Guone) >= DC0) AndAlso _
                            EST + Guone <> 2 AndAlso _
                            EST + Guone <> 4 AndAlso _
                            EST + Guone = 6 AndAlso _
                            EST + Guone = 8 Then
                            Return (((10 - (EST * 10))) * QuiJoue)
                        End If

                        Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10) + ((DB0 - DB) * 10)) * QuiJoue
                    End If

            End Select
        End If

        ' # Un seul pion, a l'adversaire ?
        If (Matos_Compu = 0) AndAlso (Matos_Adver = 100) Then
            ' Determination de la case ou se trouve le pion adverse
            For Cou = 22 To 99
                ' Mirror for a single pawn of the other side. It promotes on row 1 when the
                ' computer is white, and Guone flips to 0 for QuiJoue = 1.
                If (fils(Cou) = (-100 * Comp)) Then PP = Cou
            Next
            If (Comp = -1) Then
                D0 = Ncol(PP) + 91
            Else
                D0 = Ncol(PP) + 21
            End If

            ' King-step distances from both kings to that pawn's promotion square, with NLS its
            ' rows still to go.
            DC0 = Distance(Position_Roi_Adver, D0, 1)
            DC = Distance(Position_Roi_Ordi, D0, 1)
            NLS = -(Nlig(D0) - Nlig(PP)) * Comp

            If QuiJoue = 1 Then
                Guone = 0
            Else
                Guone = -1
            End If
            Select Case D0
                ' # Pion sur une colonne de coin
                Case 22, 29, 92, 99
                    If ((DC < DC0) AndAlso ((DC + Guone) <= NLS)) Then
                        ' Computer's king closer to a column 1 or 8 promotion square and in time:
                        ' only -50 plus the distance term.
                        Return (((-50 + ((DC0 - DC) * 10))) * QuiJoue)
                    End If
                    Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10)) * QuiJoue
                Case Else
                    ' Computer's king cannot reach the square in time (after Guone): plain
                    ' material.
                    If ((DC + Guone) > NLS) Then
                        ' Evaluation matos
                        Return (((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2)) * QuiJoue
                    End If

                    DB0 = Distance(Position_Roi_Adver, PP, 0)
                    DB = Distance(Position_Roi_Ordi, PP, 0)
                    ' Computer's king nearer the pawn: -10 plus 10 per step of difference.
                    If ((DB - Guone) < DB0) Then
                        Return (((-10 + ((DB0 - DB) * 10))) * QuiJoue)
                    End If
                    If (DC + Guone) >= DC0 Then
                        Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10)) * QuiJoue
                    End If
                    If NLS > 4 Then
                        Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10) + ((DB0 - DB) * 10)) * QuiJoue
                    End If

                    EST = Distance(Position_Roi_Adver, Position_Roi_Ordi, 0)
                    ' For QuiJoue = 1 the close-range tests mirror the computer-pawn case. When
                    ' none of them fires, control falls through to the general return at the end.
                    If (QuiJoue = 1) Then
                        If (((DC + Guone) <= DC0) AndAlso _
                            Ncol(Position_Roi_Ordi) <> Ncol(Position_Roi_Adver) AndAlso _
                            Ncol(Position_Roi_Ordi) <> (Ncol(Position_Roi_Adver) + 2) AndAlso _
                            Ncol(Position_Roi_Ordi) <> (Ncol(Position_Roi_Adver) - 2)) Then
                            ' Evaluation
                            Return (((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10) + ((DB0 - DB) * 10))) * QuiJoue
                        End If

                        If ((DC + Guone) <= DC0) AndAlso _
                            EST + Guone <> 2 AndAlso _
                            EST + Guone <> 4 AndAlso _
                            EST + Guone = 6 AndAlso _
                            EST + Guone = 8 Then
                            Return (((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10) + ((DB0 - DB) * 10))) * QuiJoue
                        End If

                        If ((DC0 + Guone) <= DC) Then
                            Return ((10 - (EST * 10))) * QuiJoue
                        End If
                    End If

                    If (QuiJoue = -1) Then
                        If (((DC + Guone) >= DC0) AndAlso _
                            Ncol(Position_Roi_Ordi) <> Ncol(Position_Roi_Adver) AndAlso _
                            Ncol(Position_Roi_Ordi) <> (Ncol(Position_Roi_Adver) + 2) AndAlso _
                            Ncol(Position_Roi_Ordi) <> (Ncol(Position_Roi_Adver) - 2)) Then
                            Return ((10 - (EST * 10))) * QuiJoue
                        End If

                        If ((DC + Guone) >= DC0) AndAlso _
                            EST + Guone <> 2 AndAlso _
                            EST + Guone <> 4 AndAlso _
                            EST + Guone = 6 AndAlso _
                            EST + Guone = 8 Then
                            Return ((10 - (EST * 10))) * QuiJoue
                        End If

                        Return ((Matos_Compu - Matos_Adver + Dist_Promo1) - Dist_Promo2 + ((DC0 - DC) * 10) + ((DB0 - DB) * 10)) * QuiJoue
                    End If
            End Select
        End If

        ' Any other pawn configuration: the general score plus the passed-pawn terms.
        Return New_Eval + (Dist_Promo1 - Dist_Promo2 + Dist_Roi1 - Dist_Roi2) * QuiJoue
    End Function

    '----------------------------------------------------------------------------------------
    ' Fonction Eval_Pions1
    ' Pions passes du compu
    '----------------------------------------------------------------------------------------
    Private Sub Eval_Pions1( _
                ByRef List_Passed_Pawns() As Integer, _
                ByVal QuiJoue As Integer, _
                ByVal DSCQJ As Integer, _
                ByVal Lp() As Integer, _
                ByVal Col_Pions() As Integer, _
                ByVal NbPi As Integer, _
                ByVal Ran_Roi As Integer, _
                ByVal Col_Roi As Integer, _
                ByRef Dist_Roi As Integer, _
                ByRef Dist_Promo As Integer)

        '-------------------------------------------------------------------
        ' Variables
        '-------------------------------------------------------------------
        Dim i, k, m, P1, Col1, Ncoll, Lig1, DSQR, SSUMM, SSUMM1, SSUMM2 As Integer

        ' For each computer pawn in Lp(1..NbPi), decides whether it is passed by checking the
        ' other side's pawns (counted per column in Col_Pions) ahead of it on its own and adjacent
        ' columns. It then adds two terms: Dist_Promo grows with how far the pawn has advanced,
        ' and Dist_Roi with how far the enemy king (Ran_Roi, Col_Roi) is from stopping it. The
        ' code is repeated for a white and a black computer and for columns 1 and 8, where only
        ' one neighbour exists.
        For i = 1 To NbPi
            ' Numero et coordonnees
            Col1 = Lp(i)
            Ncoll = Ncol(Col1)
            Lig1 = Nlig(Col1)

            ' Le pion a-t-il un pion adverse devant lui ?
            SSUMM = 0
            ' Ahead means higher rows for a white computer (Comp = 1) and lower rows for a black
            ' one; square k*10 + 11 + Ncoll is row k on the pawn's column.
            If Comp = 1 Then
                For k = Lig1 + 1 To 7
                    m = k * 10 + 11 + Ncoll
                    If fils(m) = -100 Then
                        SSUMM = 1
                        Exit For
                    End If
                Next
            Else
                For k = Lig1 - 1 To 2 Step -1
                    m = k * 10 + 11 + Ncoll
                    If fils(m) = 100 Then
                        SSUMM = 1
                        Exit For
                    End If
                Next
            End If

            ' A column with no enemy pawns passes at once; otherwise it passes only when none of
            ' them is ahead. The same test is then run on the left column (k*10 + 10 + Ncoll) and
            ' the right column (k*10 + 12 + Ncoll).
            If Col_Pions(Ncoll) = 0 OrElse SSUMM = 0 Then
                If Ncoll > 1 Then
                    ' Colonne de gauche
                    SSUMM = 0
                    If Comp = 1 Then
                        For k = Lig1 + 1 To 7
                            m = k * 10 + 10 + Ncoll
                            If fils(m) = -100 Then
                                SSUMM = 1
                                Exit For
                            End If
                        Next
                    Else
                        For k = Lig1 - 1 To 2 Step -1
                            m = k * 10 + 10 + Ncoll
                            If fils(m) = 100 Then
                                SSUMM = 1
                                Exit For
                            End If
                        Next
                    End If
                    If Col_Pions(Ncoll - 1) = 0 OrElse SSUMM = 0 Then
                        If Ncoll < 8 Then
                            ' Colonne de droite
                            SSUMM = 0
                            If Comp = 1 Then
                                For k = Lig1 + 1 To 7
                                    m = k * 10 + 12 + Ncoll
                                    If fils(m) = -100 Then
                                        SSUMM = 1
                                        Exit For
                                    End If
                                Next
                            Else
                                For k = Lig1 - 1 To 2 Step -1
                                    m = k * 10 + 12 + Ncoll
                                    If fils(m) = 100 Then
                                        SSUMM = 1
                                        Exit For
                                    End If
                                Next
                            End If
                            If Col_Pions(Ncoll + 1) = 0 OrElse SSUMM = 0 Then
                                ' # Pion passe
                                If Comp = 1 Then
                                    ' SSUMM1 = 1 if some black piece stands ahead on the pawn's
                                    ' column, up to row 8, on a square where the computer's
                                    ' control exceeds the other side's.
                                    SSUMM1 = 0
                                    For k = Lig1 + 1 To 8
                                        If fils(k * 10 + 11 + Ncoll) < 0 AndAlso ccc(k * 10 + 11 + Ncoll) > cca(k * 10 + 11 + Ncoll) Then
                                            SSUMM1 = 1
                                            Exit For
                                        End If
                                    Next
                                    ' SSUMM2 counts the unbroken chain of 500 or 1000 pieces
                                    ' directly behind the pawn; the first other square, empty
                                    ' included, ends it. Each one adds to the pawn's hold on the
                                    ' square ahead.
                                    SSUMM2 = 0
                                    For k = Lig1 - 1 To 1 Step -1
                                        If fils(k * 10 + 11 + Ncoll) < 0 OrElse (fils(k * 10 + 11 + Ncoll) <> 500 AndAlso fils(k * 10 + 11 + Ncoll) <> 1000) Then Exit For
                                        SSUMM2 += 1
                                    Next
                                    P1 = 0
                                    ' With SSUMM1 = 0 the pawn is recorded in List_Passed_Pawns
                                    ' when QuiJoue is 1, and scores the cube of its row, or the
                                    ' cube of the row below when the other side out-controls the
                                    ' square ahead even after the SSUMM2 backing. With SSUMM1 = 1
                                    ' it scores only the square of its row. Example: a pawn on row
                                    ' 6 not out-controlled ahead scores 216.
                                    If SSUMM1 = 0 Then
                                        ' # Liste des pions passes
                                        If QuiJoue = 1 Then
                                            List_Passed_Pawns(0) += 1
                                            List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                        End If
                                        If ccc(Col1 + 10) + SSUMM2 >= cca(Col1 + 10) Then
                                            P1 = Lig1 * Lig1 * Lig1
                                        Else
                                            P1 = (Lig1 - 1) * (Lig1 - 1) * (Lig1 - 1)
                                        End If
                                    Else
                                        P1 = Lig1 * Lig1
                                    End If
                                    ' Adds the advance term. The tests after it add a quarter of
                                    ' P1 (P1 >> 2) for each computer pawn at Col1 - 9 or Col1 - 11
                                    ' (one row back, diagonally) or at Col1 - 1 (alongside) whose
                                    ' square the computer controls more than the other side.
                                    ' Example: the row-6 pawn with one such neighbour totals 216 +
                                    ' 54 = 270.
                                    Dist_Promo = Dist_Promo + P1
                                    ' # Pousse des pions soutenus ?
                                    If fils(Col1 - 9) = 100 AndAlso ccc(Col1 - 9) > cca(Col1 - 9) Then
                                        Dist_Promo = Dist_Promo + (P1 >> 2)
                                    End If
                                    If fils(Col1 - 11) = 100 AndAlso ccc(Col1 - 11) > cca(Col1 - 11) Then
                                        Dist_Promo = Dist_Promo + (P1 >> 2)
                                    End If
                                    If fils(Col1 - 1) = 100 AndAlso ccc(Col1 - 1) > cca(Col1 - 1) Then
                                        Dist_Promo = Dist_Promo + (P1 >> 2)
                                    End If
                                    ' # Distance du roi adverse
                                    DSQR = 9 - Lig1 + DSCQJ
                                    ' DSQR, the rows left to promotion plus the tempo correction,
                                    ' bounds how many columns away the enemy king may stand and
                                    ' still catch up. If the king's column is farther than that,
                                    ' or the king is more than one row behind the pawn (after
                                    ' DSCQJ), the pawn earns 100 per row; otherwise only 5 per row
                                    ' plus 5 per column of distance. Example: row 6, DSCQJ = -1,
                                    ' so DSQR = 2, and a king 3 columns away gives 600.
                                    P1 = 0
                                    If Col_Roi > Ncoll Then
                                        If Col_Roi - Ncoll > DSQR Then
                                            P1 = Lig1 * 100
                                        ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                            P1 = Lig1 * 100
                                        Else
                                            P1 = Lig1 * 5 + (Col_Roi - Ncoll) * 5
                                        End If
                                    ElseIf Col_Roi < Ncoll Then
                                        If Ncoll - Col_Roi > DSQR Then
                                            P1 = Lig1 * 100
                                        ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                            P1 = Lig1 * 100
                                        Else
                                            P1 = Lig1 * 5 + (Ncoll - Col_Roi) * 5
                                        End If
                                    ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                        P1 = Lig1 * 100
                                    Else
                                        P1 = Lig1 * 5
                                    End If
                                    ' Protected pawns raise the king term by a quarter of P1 each,
                                    ' just as they did for Dist_Promo.
                                    If fils(Col1 - 9) = 100 AndAlso ccc(Col1 - 9) > cca(Col1 - 9) Then
                                        Dist_Roi = Dist_Roi + (P1 >> 2)
                                    End If
                                    If fils(Col1 - 11) = 100 AndAlso ccc(Col1 - 11) > cca(Col1 - 11) Then
                                        Dist_Roi = Dist_Roi + (P1 >> 2)
                                    End If
                                    If fils(Col1 - 1) = 100 AndAlso ccc(Col1 - 1) > cca(Col1 - 1) Then
                                        Dist_Roi = Dist_Roi + (P1 >> 2)
                                    End If
                                    Dist_Roi = Dist_Roi + P1
                                Else
                                    ' Black computer pawn: the same tests run downward, with 9 -
                                    ' Lig1 as its progress, so row 3 scores like row 6 does for
                                    ' white.
                                    P1 = 0
                                    SSUMM1 = 0
                                    For k = Lig1 - 1 To 1 Step -1
                                        If fils(k * 10 + 11 + Ncoll) > 0 AndAlso ccc(k * 10 + 11 + Ncoll) > cca(k * 10 + 11 + Ncoll) Then
                                            SSUMM1 = 1
                                            Exit For
                                        End If
                                    Next
                                    ' SSUMM2 here counts the -500 and -1000 pieces directly above
                                    ' the pawn, which stand behind a pawn moving down.
                                    SSUMM2 = 0
                                    For k = Lig1 + 1 To 8
                                        If fils(k * 10 + 11 + Ncoll) > 0 OrElse (fils(k * 10 + 11 + Ncoll) <> -500 AndAlso fils(k * 10 + 11 + Ncoll) <> -1000) Then Exit For
                                        SSUMM2 += 1
                                    Next
                                    If SSUMM1 = 0 Then
                                        ' # Liste des pions passes
                                        If QuiJoue = 1 Then
                                            List_Passed_Pawns(0) += 1
                                            List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                        End If
                                        ' The square ahead of a black pawn is Col1 - 10.
                                        If ccc(Col1 - 10) + SSUMM2 >= cca(Col1 - 10) Then
                                            P1 = (9 - Lig1) * (9 - Lig1) * (9 - Lig1)
                                        Else
                                            P1 = (8 - Lig1) * (8 - Lig1) * (8 - Lig1)
                                        End If
                                    Else
                                        P1 = (9 - Lig1) * (9 - Lig1)
                                    End If
                                    ' Support squares for a black pawn are Col1 + 9, Col1 + 11 and
                                    ' Col1 + 1, each holding -100 on a square the computer
                                    ' out-controls.
                                    Dist_Promo = Dist_Promo + P1
                                    ' # Pousse des pions soutenus ?
                                    If fils(Col1 + 9) = -100 AndAlso ccc(Col1 + 9) > cca(Col1 + 9) Then
                                        Dist_Promo = Dist_Promo + (P1 >> 2)
                                    End If
                                    If fils(Col1 + 11) = -100 AndAlso ccc(Col1 + 11) > cca(Col1 + 11) Then
                                        Dist_Promo = Dist_Promo + (P1 >> 2)
                                    End If
                                    If fils(Col1 + 1) = -100 AndAlso ccc(Col1 + 1) > cca(Col1 + 1) Then
                                        Dist_Promo = Dist_Promo + (P1 >> 2)
                                    End If
                                    ' # Distance du roi adverse
                                    DSQR = Lig1 + DSCQJ
                                    ' Here DSQR = Lig1 + DSCQJ, and behind the pawn means Ran_Roi
                                    ' - Lig1 - DSCQJ > 1.
                                    P1 = 0
                                    If Col_Roi > Ncoll Then
                                        If Col_Roi - Ncoll > DSQR Then
                                            P1 = (9 - Lig1) * 100
                                        ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                            P1 = (9 - Lig1) * 100
                                        Else
                                            P1 = (9 - Lig1) * 5 + (Col_Roi - Ncoll) * 5
                                        End If
                                    ElseIf Col_Roi < Ncoll Then
                                        If Ncoll - Col_Roi > DSQR Then
                                            P1 = (9 - Lig1) * 100
                                        ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                            P1 = (9 - Lig1) * 100
                                        Else
                                            P1 = (9 - Lig1) * 5 + (Ncoll - Col_Roi) * 5
                                        End If
                                    ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                        P1 = (9 - Lig1) * 100
                                    Else
                                        P1 = (9 - Lig1) * 5
                                    End If
                                    If fils(Col1 + 9) = -100 AndAlso ccc(Col1 + 9) > cca(Col1 + 9) Then
                                        Dist_Roi = Dist_Roi + (P1 >> 2)
                                    End If
                                    If fils(Col1 + 11) = -100 AndAlso ccc(Col1 + 11) > cca(Col1 + 11) Then
                                        Dist_Roi = Dist_Roi + (P1 >> 2)
                                    End If
                                    If fils(Col1 + 1) = -100 AndAlso ccc(Col1 + 1) > cca(Col1 + 1) Then
                                        Dist_Roi = Dist_Roi + (P1 >> 2)
                                    End If
                                    Dist_Roi = Dist_Roi + P1
                                End If
                            End If
                        ElseIf Comp = 1 Then
                            ' # Pion passe sur la colonne 8
                            SSUMM1 = 0
                            ' Column 8 with a white computer: only the left column was checked,
                            ' support is tested only at Col1 - 11 and Col1 - 1, and the king can
                            ' only be level with or left of the pawn.
                            For k = Lig1 + 1 To 8
                                If fils(k * 10 + 11 + Ncoll) < 0 AndAlso ccc(k * 10 + 11 + Ncoll) > cca(k * 10 + 11 + Ncoll) Then
                                    SSUMM1 = 1
                                    Exit For
                                End If
                            Next
                            SSUMM2 = 0
                            For k = Lig1 - 1 To 1 Step -1
                                If fils(k * 10 + 11 + Ncoll) < 0 OrElse (fils(k * 10 + 11 + Ncoll) <> 500 AndAlso fils(k * 10 + 11 + Ncoll) <> 1000) Then Exit For
                                SSUMM2 += 1
                            Next
                            P1 = 0
                            If SSUMM1 = 0 Then
                                If QuiJoue = 1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                End If
                                If ccc(Col1 + 10) + SSUMM2 >= cca(Col1 + 10) Then
                                    P1 = Lig1 * Lig1 * Lig1
                                Else
                                    P1 = (Lig1 - 1) * (Lig1 - 1) * (Lig1 - 1)
                                End If
                            Else
                                P1 = Lig1 * Lig1
                            End If
                            Dist_Promo = Dist_Promo + P1
                            If fils(Col1 - 11) = 100 AndAlso ccc(Col1 - 11) > cca(Col1 - 11) Then
                                Dist_Promo = Dist_Promo + (P1 >> 2)
                            End If
                            If fils(Col1 - 1) = 100 AndAlso ccc(Col1 - 1) > cca(Col1 - 1) Then
                                Dist_Promo = Dist_Promo + (P1 >> 2)
                            End If
                            DSQR = 9 - Lig1 + DSCQJ
                            If Col_Roi < Ncoll Then
                                If Ncoll - Col_Roi > DSQR Then
                                    P1 = Lig1 * 100
                                ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                    P1 = Lig1 * 100
                                Else
                                    P1 = Lig1 * 5 + (Ncoll - Col_Roi) * 5
                                End If
                            ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                P1 = Lig1 * 100
                            Else
                                P1 = Lig1 * 5
                            End If
                            If fils(Col1 - 11) = 100 AndAlso ccc(Col1 - 11) > cca(Col1 - 11) Then
                                Dist_Roi = Dist_Roi + (P1 >> 2)
                            End If
                            If fils(Col1 - 1) = 100 AndAlso ccc(Col1 - 1) > cca(Col1 - 1) Then
                                Dist_Roi = Dist_Roi + (P1 >> 2)
                            End If
                            Dist_Roi = Dist_Roi + P1
                        Else
                            ' Column 8 with a black computer: support is tested only at Col1 + 9
                            ' and Col1 + 1.
                            P1 = 0
                            SSUMM1 = 0
                            For k = Lig1 - 1 To 1 Step -1
                                If fils(k * 10 + 11 + Ncoll) > 0 AndAlso ccc(k * 10 + 11 + Ncoll) > cca(k * 10 + 11 + Ncoll) Then
                                    SSUMM1 = 1
                                    Exit For
                                End If
                            Next
                            SSUMM2 = 0
                            For k = Lig1 + 1 To 8
                                If fils(k * 10 + 11 + Ncoll) > 0 OrElse (fils(k * 10 + 11 + Ncoll) <> -500 AndAlso fils(k * 10 + 11 + Ncoll) <> -1000) Then Exit For
                                SSUMM2 += 1
                            Next
                            If SSUMM1 = 0 Then
                                If QuiJoue = 1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                End If
                                If ccc(Col1 - 10) + SSUMM2 >= cca(Col1 - 10) Then
                                    P1 = (9 - Lig1) * (9 - Lig1) * (9 - Lig1)
                                Else
                                    P1 = (8 - Lig1) * (8 - Lig1) * (8 - Lig1)
                                End If
                            Else
                                P1 = (9 - Lig1) * (9 - Lig1)
                            End If
                            Dist_Promo = Dist_Promo + P1
                            If fils(Col1 + 9) = -100 AndAlso ccc(Col1 + 9) > cca(Col1 + 9) Then
                                Dist_Promo = Dist_Promo + (P1 >> 2)
                            End If
                            If fils(Col1 + 1) = -100 AndAlso ccc(Col1 + 1) > cca(Col1 + 1) Then
                                Dist_Promo = Dist_Promo + (P1 >> 2)
                            End If
                            DSQR = Lig1 + DSCQJ
                            P1 = 0
                            If Col_Roi < Ncoll Then
                                If Ncoll - Col_Roi > DSQR Then
                                    P1 = (9 - Lig1) * 100
                                ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                    P1 = (9 - Lig1) * 100
                                Else
                                    P1 = (9 - Lig1) * 5 + (Ncoll - Col_Roi) * 5
                                End If
                            ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                P1 = (9 - Lig1) * 100
                            Else
                                P1 = (9 - Lig1) * 5
                            End If
                            If fils(Col1 + 9) = -100 AndAlso ccc(Col1 + 9) > cca(Col1 + 9) Then
                                Dist_Roi = Dist_Roi + (P1 >> 2)
                            End If
                            If fils(Col1 + 1) = -100 AndAlso ccc(Col1 + 1) > cca(Col1 + 1) Then
                                Dist_Roi = Dist_Roi + (P1 >> 2)
                            End If
                            Dist_Roi = Dist_Roi + P1
                        End If
                    End If
                Else
                    ' Colonne 1 : seulement la colonne de droite
                    If Comp = 1 Then
                        ' Column 1: there is no left column, so only the right neighbour k*10 + 12
                        ' + Ncoll is searched.
                        SSUMM = 0
                        For k = Lig1 + 1 To 7
                            m = k * 10 + 12 + Ncoll
                            If fils(m) = -100 Then
                                SSUMM = 1
                                Exit For
                            End If
                        Next
                    Else
                        SSUMM = 0
                        For k = Lig1 - 1 To 2 Step -1
                            m = k * 10 + 12 + Ncoll
                            If fils(m) = 100 Then
                                SSUMM = 1
                                Exit For
                            End If
                        Next
                    End If
                    If Col_Pions(Ncoll + 1) = 0 OrElse SSUMM = 0 Then
                        ' Column 1, white computer: only Col1 - 9 is checked for support, and the
                        ' king can only be level with or right of the pawn.
                        If Comp = 1 Then
                            SSUMM1 = 0
                            For k = Lig1 + 1 To 8
                                If fils(k * 10 + 11 + Ncoll) < 0 AndAlso ccc(k * 10 + 11 + Ncoll) > cca(k * 10 + 11 + Ncoll) Then
                                    SSUMM1 = 1
                                    Exit For
                                End If
                            Next
                            SSUMM2 = 0
                            For k = Lig1 - 1 To 1 Step -1
                                If fils(k * 10 + 11 + Ncoll) < 0 OrElse (fils(k * 10 + 11 + Ncoll) <> 500 AndAlso fils(k * 10 + 11 + Ncoll) <> 1000) Then Exit For
                                SSUMM2 += 1
                            Next
                            P1 = 0
                            If SSUMM1 = 0 Then
                                If QuiJoue = 1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                End If
                                If ccc(Col1 + 10) + SSUMM2 >= cca(Col1 + 10) Then
                                    P1 = Lig1 * Lig1 * Lig1
                                Else
                                    P1 = (Lig1 - 1) * (Lig1 - 1) * (Lig1 - 1)
                                End If
                            Else
                                P1 = Lig1 * Lig1
                            End If
                            Dist_Promo = Dist_Promo + P1
                            If fils(Col1 - 9) = 100 AndAlso ccc(Col1 - 9) > cca(Col1 - 9) Then
                                Dist_Promo = Dist_Promo + (P1 >> 2)
                            End If
                            DSQR = 9 - Lig1 + DSCQJ
                            P1 = 0
                            If Col_Roi > Ncoll Then
                                If Col_Roi - Ncoll > DSQR Then
                                    P1 = Lig1 * 100
                                ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                    P1 = Lig1 * 100
                                Else
                                    P1 = Lig1 * 5 + (Col_Roi - Ncoll) * 5
                                End If
                            ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                P1 = Lig1 * 100
                            Else
                                P1 = Lig1 * 5
                            End If
                            If fils(Col1 - 9) = 100 AndAlso ccc(Col1 - 9) > cca(Col1 - 9) Then
                                Dist_Roi = Dist_Roi + (P1 >> 2)
                            End If
                            Dist_Roi = Dist_Roi + P1
                        Else
                            ' Column 1, black computer: support is checked at Col1 + 11 and Col1 +
                            ' 1.
                            P1 = 0
                            SSUMM1 = 0
                            For k = Lig1 - 1 To 1 Step -1
                                If fils(k * 10 + 11 + Ncoll) > 0 AndAlso ccc(k * 10 + 11 + Ncoll) > cca(k * 10 + 11 + Ncoll) Then
                                    SSUMM1 = 1
                                    Exit For
                                End If
                            Next
                            SSUMM2 = 0
                            For k = Lig1 + 1 To 8
                                If fils(k * 10 + 11 + Ncoll) > 0 OrElse (fils(k * 10 + 11 + Ncoll) <> -500 AndAlso fils(k * 10 + 11 + Ncoll) <> -1000) Then Exit For
                                SSUMM2 += 1
                            Next
                            If SSUMM1 = 0 Then
                                If QuiJoue = 1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                End If
                                If ccc(Col1 - 10) + SSUMM2 >= cca(Col1 - 10) Then
                                    P1 = (9 - Lig1) * (9 - Lig1) * (9 - Lig1)
                                Else
                                    P1 = (8 - Lig1) * (8 - Lig1) * (8 - Lig1)
                                End If
                            Else
                                P1 = (9 - Lig1) * (9 - Lig1)
                            End If
                            Dist_Promo = Dist_Promo + P1
                            If fils(Col1 + 11) = -100 AndAlso ccc(Col1 + 11) > cca(Col1 + 11) Then
                                Dist_Promo = Dist_Promo + (P1 >> 2)
                            End If
                            If fils(Col1 + 1) = -100 AndAlso ccc(Col1 + 1) > cca(Col1 + 1) Then
                                Dist_Promo = Dist_Promo + (P1 >> 2)
                            End If
                            DSQR = Lig1 + DSCQJ
                            P1 = 0
                            If Col_Roi > Ncoll Then
                                If Col_Roi - Ncoll > DSQR Then
                                    P1 = (9 - Lig1) * 100
                                ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                    P1 = (9 - Lig1) * 100
                                Else
                                    P1 = (9 - Lig1) * 5 + (Col_Roi - Ncoll) * 5
                                End If
                            ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                P1 = (9 - Lig1) * 100
                            Else
                                P1 = (9 - Lig1) * 5
                            End If
                            If fils(Col1 + 11) = -100 AndAlso ccc(Col1 + 11) > cca(Col1 + 11) Then
                                Dist_Roi = Dist_Roi + (P1 >> 2)
                            End If
                            If fils(Col1 + 1) = -100 AndAlso ccc(Col1 + 1) > cca(Col1 + 1) Then
                                Dist_Roi = Dist_Roi + (P1 >> 2)
                            End If
                            Dist_Roi = Dist_Roi + P1
                        End If
                    End If
                End If
            End If
        Next
    End Sub


    '----------------------------------------------------------------------------------------
    ' Fonction Eval_Pions2
    ' Pions passes de l'adversaire
    '----------------------------------------------------------------------------------------
    Private Sub Eval_Pions2( _
                ByRef List_Passed_Pawns() As Integer, _
                ByVal QuiJoue As Integer, _
                ByVal DSCQJ As Integer, _
                ByVal Lp() As Integer, _
                ByVal Col_Pions() As Integer, _
                ByVal NbPi As Integer, _
                ByVal Ran_Roi As Integer, _
                ByVal Col_Roi As Integer, _
                ByRef Dist_Roi As Integer, _
                ByRef Dist_Promo As Integer)

        '-------------------------------------------------------------------
        ' Variables
        '-------------------------------------------------------------------
        Dim i, k, m, P1, Col1, Ncoll, Lig1, DSQR, SSUMM, SSUMM1, SSUMM2 As Integer

        ' Mirror of Eval_Pions1 for the other side's pawns: Lp is Lr, Col_Pions is TabD, and the
        ' king is the computer's. Every term is subtracted from Dist_Roi and Dist_Promo, and ccc
        ' and cca swap roles. Pawns are recorded in List_Passed_Pawns only when QuiJoue is -1.
        For i = 1 To NbPi
            ' Numero et coordonnees
            Col1 = Lp(i)
            Ncoll = Ncol(Col1)
            Lig1 = Nlig(Col1)

            ' Le pion a-t-il un pion adverse devant lui ?
            If Comp = -1 Then
                ' Comp = -1 means this side's pawns are white and move toward higher rows.
                SSUMM = 0
                For k = Lig1 + 1 To 7
                    m = k * 10 + 11 + Ncoll
                    If fils(m) = -100 Then
                        SSUMM = 1
                        Exit For
                    End If
                Next
            Else
                SSUMM = 0
                For k = Lig1 - 1 To 2 Step -1
                    m = k * 10 + 11 + Ncoll
                    If fils(m) = 100 Then
                        SSUMM = 1
                        Exit For
                    End If
                Next
            End If

            ' Passed test as in Eval_Pions1, with the computer's pawns in Col_Pions as the
            ' blockers.
            If Col_Pions(Ncoll) = 0 OrElse SSUMM = 0 Then
                If Ncoll > 1 Then
                    ' Colonne de gauche
                    If Comp = -1 Then
                        SSUMM = 0
                        For k = Lig1 + 1 To 7
                            m = k * 10 + 10 + Ncoll
                            If fils(m) = -100 Then
                                SSUMM = 1
                                Exit For
                            End If
                        Next
                    Else
                        SSUMM = 0
                        For k = Lig1 - 1 To 2 Step -1
                            m = k * 10 + 10 + Ncoll
                            If fils(m) = 100 Then
                                SSUMM = 1
                                Exit For
                            End If
                        Next
                    End If
                    If Col_Pions(Ncoll - 1) = 0 OrElse SSUMM = 0 Then
                        If Ncoll < 8 Then
                            ' Colonne de droite
                            If Comp = -1 Then
                                SSUMM = 0
                                For k = Lig1 + 1 To 7
                                    m = k * 10 + 12 + Ncoll
                                    If fils(m) = -100 Then
                                        SSUMM = 1
                                        Exit For
                                    End If
                                Next
                            Else
                                SSUMM = 0
                                For k = Lig1 - 1 To 2 Step -1
                                    m = k * 10 + 12 + Ncoll
                                    If fils(m) = 100 Then
                                        SSUMM = 1
                                        Exit For
                                    End If
                                Next
                            End If
                            If Col_Pions(Ncoll + 1) = 0 OrElse SSUMM = 0 Then
                                ' # Pion passe
                                If Comp = -1 Then
                                    ' The other side's white pawn: the blocking test uses cca >
                                    ' ccc, so a black piece ahead counts when the other side
                                    ' controls its square.
                                    SSUMM1 = 0
                                    For k = Lig1 + 1 To 8
                                        If fils(k * 10 + 11 + Ncoll) < 0 AndAlso cca(k * 10 + 11 + Ncoll) > ccc(k * 10 + 11 + Ncoll) Then
                                            SSUMM1 = 1
                                            Exit For
                                        End If
                                    Next
                                    SSUMM2 = 0
                                    For k = Lig1 - 1 To 1 Step -1
                                        If fils(k * 10 + 11 + Ncoll) < 0 OrElse (fils(k * 10 + 11 + Ncoll) <> 500 AndAlso fils(k * 10 + 11 + Ncoll) <> 1000) Then Exit For
                                        SSUMM2 += 1
                                    Next
                                    P1 = 0
                                    If SSUMM1 = 0 Then
                                        ' # Liste des pions passes
                                        If QuiJoue = -1 Then
                                            List_Passed_Pawns(0) += 1
                                            List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                        End If
                                        If cca(Col1 + 10) + SSUMM2 >= ccc(Col1 + 10) Then
                                            P1 = Lig1 * Lig1 * Lig1
                                        Else
                                            P1 = (Lig1 - 1) * (Lig1 - 1) * (Lig1 - 1)
                                        End If
                                    Else
                                        P1 = Lig1 * Lig1
                                    End If
                                    ' Subtracted; New_eval recovers the positive total by
                                    ' difference.
                                    Dist_Promo = Dist_Promo - P1
                                    ' # Pousse des pions soutenus ?
                                    If fils(Col1 - 9) = 100 AndAlso cca(Col1 - 9) > ccc(Col1 - 9) Then
                                        Dist_Promo = Dist_Promo - (P1 >> 2)
                                    End If
                                    If fils(Col1 - 11) = 100 AndAlso cca(Col1 - 11) > ccc(Col1 - 11) Then
                                        Dist_Promo = Dist_Promo - (P1 >> 2)
                                    End If
                                    If fils(Col1 - 1) = 100 AndAlso cca(Col1 - 1) > ccc(Col1 - 1) Then
                                        Dist_Promo = Dist_Promo - (P1 >> 2)
                                    End If
                                    ' # Distance du roi
                                    DSQR = 9 - Lig1 + DSCQJ
                                    P1 = 0
                                    If Col_Roi > Ncoll Then
                                        If Col_Roi - Ncoll > DSQR Then
                                            P1 = Lig1 * 100
                                        ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                            P1 = Lig1 * 100
                                        Else
                                            P1 = Lig1 * 5 + (Col_Roi - Ncoll) * 5
                                        End If
                                    ElseIf Col_Roi < Ncoll Then
                                        If Ncoll - Col_Roi > DSQR Then
                                            P1 = Lig1 * 100
                                        ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                            P1 = Lig1 * 100
                                        Else
                                            P1 = Lig1 * 5 + (Ncoll - Col_Roi) * 5
                                        End If
                                    ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                        P1 = Lig1 * 100
                                    Else
                                        P1 = Lig1 * 5
                                    End If
                                    ' The king term is subtracted before the protection quarters
                                    ' here, the reverse order from Eval_Pions1, with the same
                                    ' total.
                                    Dist_Roi = Dist_Roi - P1
                                    If fils(Col1 - 9) = 100 AndAlso cca(Col1 - 9) > ccc(Col1 - 9) Then
                                        Dist_Roi = Dist_Roi - (P1 >> 2)
                                    End If
                                    If fils(Col1 - 11) = 100 AndAlso cca(Col1 - 11) > ccc(Col1 - 11) Then
                                        Dist_Roi = Dist_Roi - (P1 >> 2)
                                    End If
                                    If fils(Col1 - 1) = 100 AndAlso cca(Col1 - 1) > ccc(Col1 - 1) Then
                                        Dist_Roi = Dist_Roi - (P1 >> 2)
                                    End If
                                Else
                                    ' The other side's black pawn, moving down; progress is 9 -
                                    ' Lig1.
                                    SSUMM1 = 0
                                    For k = Lig1 - 1 To 1 Step -1
                                        If fils(k * 10 + 11 + Ncoll) > 0 AndAlso cca(k * 10 + 11 + Ncoll) > ccc(k * 10 + 11 + Ncoll) Then
                                            SSUMM1 = 1
                                            Exit For
                                        End If
                                    Next
                                    SSUMM2 = 0
                                    For k = Lig1 + 1 To 8
                                        If fils(k * 10 + 11 + Ncoll) > 0 OrElse (fils(k * 10 + 11 + Ncoll) <> -500 AndAlso fils(k * 10 + 11 + Ncoll) <> -1000) Then Exit For
                                        SSUMM2 += 1
                                    Next
                                    P1 = 0
                                    If SSUMM1 = 0 Then
                                        ' # Liste des pions passes
                                        If QuiJoue = -1 Then
                                            List_Passed_Pawns(0) += 1
                                            List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                        End If
                                        If cca(Col1 - 10) + SSUMM2 >= ccc(Col1 - 10) Then
                                            P1 = (9 - Lig1) * (9 - Lig1) * (9 - Lig1)
                                        Else
                                            P1 = (8 - Lig1) * (8 - Lig1) * (8 - Lig1)
                                        End If
                                    Else
                                        P1 = (9 - Lig1) * (9 - Lig1)
                                    End If
                                    Dist_Promo = Dist_Promo - P1
                                    ' # Pousse des pions soutenus ?
                                    If fils(Col1 + 9) = -100 AndAlso cca(Col1 + 9) > ccc(Col1 + 9) Then
                                        Dist_Promo = Dist_Promo - (P1 >> 2)
                                    End If
                                    If fils(Col1 + 11) = -100 AndAlso cca(Col1 + 11) > ccc(Col1 + 11) Then
                                        Dist_Promo = Dist_Promo - (P1 >> 2)
                                    End If
                                    If fils(Col1 + 1) = -100 AndAlso cca(Col1 + 1) > ccc(Col1 + 1) Then
                                        Dist_Promo = Dist_Promo - (P1 >> 2)
                                    End If
                                    ' # Distance du roi
                                    DSQR = Lig1 + DSCQJ
                                    P1 = 0
                                    If Col_Roi > Ncoll Then
                                        If Col_Roi - Ncoll > DSQR Then
                                            P1 = (9 - Lig1) * 100
                                        ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                            P1 = (9 - Lig1) * 100
                                        Else
                                            P1 = (9 - Lig1) * 5 + (Col_Roi - Ncoll) * 5
                                        End If
                                    ElseIf Col_Roi < Ncoll Then
                                        If Ncoll - Col_Roi > DSQR Then
                                            P1 = (9 - Lig1) * 100
                                        ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                            P1 = (9 - Lig1) * 100
                                        Else
                                            P1 = (9 - Lig1) * 5 + (Ncoll - Col_Roi) * 5
                                        End If
                                    ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                        P1 = (9 - Lig1) * 100
                                    Else
                                        P1 = (9 - Lig1) * 5
                                    End If
                                    Dist_Roi = Dist_Roi - P1
                                    If fils(Col1 + 9) = -100 AndAlso cca(Col1 + 9) > ccc(Col1 + 9) Then
                                        Dist_Roi = Dist_Roi - (P1 >> 2)
                                    End If
                                    If fils(Col1 + 11) = -100 AndAlso cca(Col1 + 11) > ccc(Col1 + 11) Then
                                        Dist_Roi = Dist_Roi - (P1 >> 2)
                                    End If
                                    If fils(Col1 + 1) = -100 AndAlso cca(Col1 + 1) > ccc(Col1 + 1) Then
                                        Dist_Roi = Dist_Roi - (P1 >> 2)
                                    End If
                                End If
                            End If
                        ElseIf Comp = -1 Then
                            ' # Pion passe sur la colonne 8
                            SSUMM1 = 0
                            ' Column 8, the other side's white pawn: support is checked at Col1 -
                            ' 9 and Col1 - 1.
                            For k = Lig1 + 1 To 8
                                If fils(k * 10 + 11 + Ncoll) < 0 AndAlso cca(k * 10 + 11 + Ncoll) > ccc(k * 10 + 11 + Ncoll) Then
                                    SSUMM1 = 1
                                    Exit For
                                End If
                            Next
                            SSUMM2 = 0
                            For k = Lig1 - 1 To 1 Step -1
                                If fils(k * 10 + 11 + Ncoll) < 0 OrElse (fils(k * 10 + 11 + Ncoll) <> 500 AndAlso fils(k * 10 + 11 + Ncoll) <> 1000) Then Exit For
                                SSUMM2 += 1
                            Next
                            P1 = 0
                            If SSUMM1 = 0 Then
                                If QuiJoue = -1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                End If
                                If cca(Col1 + 10) + SSUMM2 >= ccc(Col1 + 10) Then
                                    P1 = Lig1 * Lig1 * Lig1
                                Else
                                    P1 = (Lig1 - 1) * (Lig1 - 1) * (Lig1 - 1)
                                End If
                            Else
                                P1 = Lig1 * Lig1
                            End If
                            Dist_Promo = Dist_Promo - P1
                            If fils(Col1 - 9) = 100 AndAlso cca(Col1 - 9) > ccc(Col1 - 9) Then
                                Dist_Promo = Dist_Promo - (P1 >> 2)
                            End If
                            If fils(Col1 - 1) = 100 AndAlso cca(Col1 - 1) > ccc(Col1 - 1) Then
                                Dist_Promo = Dist_Promo - (P1 >> 2)
                            End If
                            DSQR = 9 - Lig1 + DSCQJ
                            P1 = 0
                            If Col_Roi < Ncoll Then
                                If Ncoll - Col_Roi > DSQR Then
                                    P1 = Lig1 * 100
                                ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                    P1 = Lig1 * 100
                                Else
                                    P1 = Lig1 * 5 + (Ncoll - Col_Roi) * 5
                                End If
                            ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                P1 = Lig1 * 100
                            Else
                                P1 = Lig1 * 5
                            End If
                            Dist_Roi = Dist_Roi - P1
                            If fils(Col1 - 9) = 100 AndAlso cca(Col1 - 9) > ccc(Col1 - 9) Then
                                Dist_Roi = Dist_Roi - (P1 >> 2)
                            End If
                            If fils(Col1 - 1) = 100 AndAlso cca(Col1 - 1) > ccc(Col1 - 1) Then
                                Dist_Roi = Dist_Roi - (P1 >> 2)
                            End If
                        Else
                            ' Column 8, the other side's black pawn: support is checked only at
                            ' Col1 + 9.
                            SSUMM1 = 0
                            For k = Lig1 - 1 To 1 Step -1
                                If fils(k * 10 + 11 + Ncoll) > 0 AndAlso cca(k * 10 + 11 + Ncoll) > ccc(k * 10 + 11 + Ncoll) Then
                                    SSUMM1 = 1
                                    Exit For
                                End If
                            Next
                            SSUMM2 = 0
                            For k = Lig1 + 1 To 8
                                If fils(k * 10 + 11 + Ncoll) > 0 OrElse (fils(k * 10 + 11 + Ncoll) <> -500 AndAlso fils(k * 10 + 11 + Ncoll) <> -1000) Then Exit For
                                SSUMM2 += 1
                            Next
                            P1 = 0
                            If SSUMM1 = 0 Then
                                If QuiJoue = -1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                End If
                                If cca(Col1 - 10) + SSUMM2 >= ccc(Col1 - 10) Then
                                    P1 = (9 - Lig1) * (9 - Lig1) * (9 - Lig1)
                                Else
                                    P1 = (8 - Lig1) * (8 - Lig1) * (8 - Lig1)
                                End If
                            Else
                                P1 = (9 - Lig1) * (9 - Lig1)
                            End If
                            Dist_Promo = Dist_Promo - P1
                            If fils(Col1 + 9) = -100 AndAlso cca(Col1 + 9) > ccc(Col1 + 9) Then
                                Dist_Promo = Dist_Promo - (P1 >> 2)
                            End If
                            DSQR = Lig1 + DSCQJ
                            P1 = 0
                            If Col_Roi < Ncoll Then
                                If Ncoll - Col_Roi > DSQR Then
                                    P1 = (9 - Lig1) * 100
                                ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                    P1 = (9 - Lig1) * 100
                                Else
                                    P1 = (9 - Lig1) * 5 + (Ncoll - Col_Roi) * 5
                                End If
                            ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                P1 = (9 - Lig1) * 100
                            Else
                                P1 = (9 - Lig1) * 5
                            End If
                            Dist_Roi = Dist_Roi - P1
                            If fils(Col1 + 9) = -100 AndAlso cca(Col1 + 9) > ccc(Col1 + 9) Then
                                Dist_Roi = Dist_Roi - (P1 >> 2)
                            End If
                        End If
                    End If
                Else
                    ' Colonne 1 : seulement la colonne de droite
                    If Comp = -1 Then
                        ' Column 1 searches only the right neighbour for blocking pawns.
                        SSUMM = 0
                        For k = Lig1 + 1 To 7
                            m = k * 10 + 12 + Ncoll
                            If fils(m) = -100 Then
                                SSUMM = 1
                                Exit For
                            End If
                        Next
                    Else
                        SSUMM = 0
                        For k = Lig1 - 1 To 2 Step -1
                            m = k * 10 + 12 + Ncoll
                            If fils(m) = 100 Then
                                SSUMM = 1
                                Exit For
                            End If
                        Next
                    End If
                    If Col_Pions(Ncoll + 1) = 0 OrElse SSUMM = 0 Then
                        ' Column 1, the other side's white pawn: support is checked only at Col1 -
                        ' 11; for a black pawn, at Col1 + 11 and Col1 + 1.
                        If Comp = -1 Then
                            SSUMM1 = 0
                            For k = Lig1 + 1 To 8
                                If fils(k * 10 + 11 + Ncoll) < 0 AndAlso cca(k * 10 + 11 + Ncoll) > ccc(k * 10 + 11 + Ncoll) Then
                                    SSUMM1 = 1
                                    Exit For
                                End If
                            Next
                            SSUMM2 = 0
                            For k = Lig1 - 1 To 1 Step -1
                                If fils(k * 10 + 11 + Ncoll) < 0 OrElse (fils(k * 10 + 11 + Ncoll) <> 500 AndAlso fils(k * 10 + 11 + Ncoll) <> 1000) Then Exit For
                                SSUMM2 += 1
                            Next
                            P1 = 0
                            If SSUMM1 = 0 Then
                                If QuiJoue = -1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                End If
                                If cca(Col1 + 10) + SSUMM2 >= ccc(Col1 + 10) Then
                                    P1 = Lig1 * Lig1 * Lig1
                                Else
                                    P1 = (Lig1 - 1) * (Lig1 - 1) * (Lig1 - 1)
                                End If
                            Else
                                P1 = Lig1 * Lig1
                            End If
                            Dist_Promo = Dist_Promo - P1
                            If fils(Col1 - 11) = 100 AndAlso cca(Col1 - 11) > ccc(Col1 - 11) Then
                                Dist_Promo = Dist_Promo - (P1 >> 2)
                            End If
                            DSQR = 9 - Lig1 + DSCQJ
                            P1 = 0
                            If Col_Roi > Ncoll Then
                                If Col_Roi - Ncoll > DSQR Then
                                    P1 = Lig1 * 100
                                ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                    P1 = Lig1 * 100
                                Else
                                    P1 = Lig1 * 5 + (Col_Roi - Ncoll) * 5
                                End If
                            ElseIf Lig1 - Ran_Roi - DSCQJ > 1 Then
                                P1 = Lig1 * 100
                            Else
                                P1 = Lig1 * 5
                            End If
                            Dist_Roi = Dist_Roi - P1
                            If fils(Col1 - 11) = 100 AndAlso cca(Col1 - 11) > ccc(Col1 - 11) Then
                                Dist_Roi = Dist_Roi - (P1 >> 2)
                            End If
                        Else
                            SSUMM1 = 0
                            For k = Lig1 - 1 To 1 Step -1
                                If fils(k * 10 + 11 + Ncoll) > 0 AndAlso cca(k * 10 + 11 + Ncoll) > ccc(k * 10 + 11 + Ncoll) Then
                                    SSUMM1 = 1
                                    Exit For
                                End If
                            Next
                            SSUMM2 = 0
                            For k = Lig1 + 1 To 8
                                If fils(k * 10 + 11 + Ncoll) > 0 OrElse (fils(k * 10 + 11 + Ncoll) <> -500 AndAlso fils(k * 10 + 11 + Ncoll) <> -1000) Then Exit For
                                SSUMM2 += 1
                            Next
                            P1 = 0
                            If SSUMM1 = 0 Then
                                If QuiJoue = -1 Then
                                    List_Passed_Pawns(0) += 1
                                    List_Passed_Pawns(List_Passed_Pawns(0)) = Col1
                                End If
                                If cca(Col1 - 10) + SSUMM2 >= ccc(Col1 - 10) Then
                                    P1 = (9 - Lig1) * (9 - Lig1) * (9 - Lig1)
                                Else
                                    P1 = (8 - Lig1) * (8 - Lig1) * (8 - Lig1)
                                End If
                            Else
                                P1 = (9 - Lig1) * (9 - Lig1)
                            End If
                            Dist_Promo = Dist_Promo - P1
                            If fils(Col1 + 11) = -100 AndAlso cca(Col1 + 11) > ccc(Col1 + 11) Then
                                Dist_Promo = Dist_Promo - (P1 >> 2)
                            End If
                            If fils(Col1 + 1) = -100 AndAlso cca(Col1 + 1) > ccc(Col1 + 1) Then
                                Dist_Promo = Dist_Promo - (P1 >> 2)
                            End If
                            DSQR = Lig1 + DSCQJ
                            P1 = 0
                            If Col_Roi > Ncoll Then
                                If Col_Roi - Ncoll > DSQR Then
                                    P1 = (9 - Lig1) * 100
                                ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                    P1 = (9 - Lig1) * 100
                                Else
                                    P1 = (9 - Lig1) * 5 + (Col_Roi - Ncoll) * 5
                                End If
                            ElseIf Ran_Roi - Lig1 - DSCQJ > 1 Then
                                P1 = (9 - Lig1) * 100
                            Else
                                P1 = (9 - Lig1) * 5
                            End If
                            Dist_Roi = Dist_Roi - P1
                            If fils(Col1 + 11) = -100 AndAlso cca(Col1 + 11) > ccc(Col1 + 11) Then
                                Dist_Roi = Dist_Roi - (P1 >> 2)
                            End If
                            If fils(Col1 + 1) = -100 AndAlso cca(Col1 + 1) > ccc(Col1 + 1) Then
                                Dist_Roi = Dist_Roi - (P1 >> 2)
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

End Module
