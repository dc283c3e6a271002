''' <summary>
''' Scores a chess position for the search, on squares 22 to 99 where fils holds signed piece
''' values, cp marks playable squares and fils*Comp is positive for the computer's side.
''' MAJ_cases_controlees fills the attack counters ccc (computer) and cca (opponent). Eval_simp
''' calls it first and reuses those counts for passed pawns, mobility, centre control and king
''' safety. Eval_simp adds its terms in stages and may return early against the Alpha/Beta window.
''' Only when each side keeps at least 1500 of non-pawn material does it call secu_roi and add
''' king-safety and development terms. Eval is a bare material sum.
''' </summary>
Module Evaluation

    ''' <summary>
    ''' King-zone weights around the computer's king, rebuilt by secu_roi and read only by the
    ''' king-safety sum in Eval_simp: 5 on the king's square, 3 on adjacent playable squares, and cp
    ''' (1 or 0) two steps out and a knight jump away; declared with upper bound 128.
    ''' </summary>
    Private Pos_Roi_Compu(128) As Byte
    ''' <summary>
    ''' Same weights centred on the opponent's king; Eval_simp adds both tables, so a square near
    ''' both kings gets the sum of the two weights.
    ''' </summary>
    Private Pos_Roi_Adver(128) As Byte

    ''' <summary>
    ''' Recounts how many of the computer's pieces (ccc) and of the opponent's pieces (cca) attack
    ''' each square. Every contribution is cp of the target square, so a step onto a square with cp
    ''' 0 adds nothing. Sliders also count the square that stops them, whoever owns it, so defended
    ''' pieces show up. Eval_simp calls this before reading either array.
    ''' </summary>
    Public Sub MAJ_cases_controlees()

        'Calcul des cases controlees (ccc et cca)

        Dim Piece2 As Integer
        Dim Position2 As Short, Position3 As Short

        ' Array.Clear with start 22 and length 78 zeroes indices 22 through 99, exactly the
        ' squares scanned below; other entries keep their values.
        Array.Clear(ccc, 22, 78)
        Array.Clear(cca, 22, 78)

        For Case1 As Byte = 22 To 99

            ' The product is non-zero only for an occupied playable square; VB treats the non-zero
            ' value as True, so empty squares and squares with cp 0 are skipped.
            If (cp(Case1) * fils(Case1)) Then

                'Selon la piece, on balaye les cases accessibles en partant de la piece
                Piece2 = fils(Case1) * Comp

                ' Piece2 is the piece seen from the computer's side: positive cases credit ccc and
                ' negated cases credit cca, so the same code serves whichever colour the computer
                ' has.
                Select Case Piece2

                    Case Pio ' Pion

                        ' Pawn attacks use the diagonal steps Dep(3) and Dep(4) multiplied by
                        ' Comp, pointing the computer's pawns toward its own forward direction;
                        ' the opponent's pawns below use the opposite sign.
                        For direction As Byte = 3 To 4
                            Position2 = Case1 + (Comp * Dep(direction))
                            ccc(Position2) += cp(Position2)
                        Next

                    Case Cav ' Cavalier

                        ' Dep(13) to Dep(20) are the eight knight jumps; each target is counted
                        ' once, weighted by cp.
                        For direction As Byte = 13 To 20
                            Position2 = Case1 + Dep(direction)
                            ccc(Position2) += cp(Position2)
                        Next


                    Case Fou ' Fou

                        ' Dep(3) to Dep(6) are the diagonal steps; the queen and king use them
                        ' together with the straight steps Dep(7) to Dep(10).
                        For direction As Byte = 3 To 6

                            Position2 = Case1 + Dep(direction)

                            ' The sum equals 1 for an empty playable square (fils 0, cp 1), so the
                            ' walk crosses empty squares and stops at the first square that is not
                            ' one.
                            Do While (fils(Position2) + cp(Position2) = 1)

                                ccc(Position2) += cp(Position2)
                                Position2 += Dep(direction)

                            Loop

                            ' Only a stop with cp 1 is counted and examined; the ray is extended
                            ' through it when its value from the computer's side is 1000.
                            If (cp(Position2) = 1) Then

                                ccc(Position2) += cp(Position2)

                                ' X-ray through a piece of value 1000: the scan resumes beyond the
                                ' blocker, then runs a second time from the square before it back
                                ' toward the bishop.
                                If (fils(Position2) * Comp = 1000) Then

                                    Position3 = Position2 + Dep(direction)

                                    Do While (fils(Position3) + cp(Position3) = 1)

                                        ccc(Position3) += cp(Position3)
                                        Position3 += Dep(direction)

                                    Loop

                                    ccc(Position3) += cp(Position3)

                                    ' The squares between bishop and blocker are empty, so this
                                    ' backward walk adds to them a second time and ends on the
                                    ' bishop's own square, which is counted too.
                                    Position3 = Position2 - Dep(direction)

                                    Do While (fils(Position3) + cp(Position3) = 1)

                                        ccc(Position3) += cp(Position3)
                                        Position3 -= Dep(direction)

                                    Loop

                                    ccc(Position3) += cp(Position3)

                                End If

                            End If

                        Next


                    Case Tou ' Tour

                        For direction As Byte = 7 To 10

                            Position2 = Case1 + Dep(direction)

                            Do While (fils(Position2) + cp(Position2) = 1)

                                ccc(Position2) += cp(Position2)
                                Position2 += Dep(direction)

                            Loop

                            ' No cp test here, unlike the bishop branch; the cp weight alone keeps
                            ' a stop with cp 0 from adding anything.
                            ccc(Position2) += cp(Position2)

                            ' Extends the rook ray through a blocker of value 1000 from the
                            ' computer's side, forward past it and back toward the rook, as in the
                            ' bishop branch.
                            If (fils(Position2) * Comp = 1000) Then

                                Position3 = Position2 + Dep(direction)

                                Do While (fils(Position3) + cp(Position3) = 1)

                                    ccc(Position3) += cp(Position3)
                                    Position3 += Dep(direction)

                                Loop
                                ccc(Position3) += cp(Position3)

                                Position3 = Position2 - Dep(direction)

                                Do While (fils(Position3) + cp(Position3) = 1)

                                    ccc(Position3) += cp(Position3)
                                    Position3 -= Dep(direction)

                                Loop

                                ccc(Position3) += cp(Position3)

                            End If

                            ' A separate extension for a blocker of value 500; one blocker cannot
                            ' match both values, so at most one of the two extensions runs per
                            ' direction.
                            If (fils(Position2) * Comp = 500) Then

                                Position3 = Position2 + Dep(direction)

                                Do While (fils(Position3) + cp(Position3) = 1)

                                    ccc(Position3) += cp(Position3)
                                    Position3 += Dep(direction)

                                Loop

                                ccc(Position3) += cp(Position3)
                                Position3 = Position2 - Dep(direction)

                                Do While (fils(Position3) + cp(Position3) = 1)

                                    ccc(Position3) += cp(Position3)
                                    Position3 -= Dep(direction)

                                Loop

                                ccc(Position3) += cp(Position3)
                            End If

                        Next


                    Case Dam ' Dame

                        ' Queen rays cover all eight directions and get no x-ray extension.
                        For direction As Byte = 3 To 10


                            Position2 = Case1 + Dep(direction)

                            Do While (fils(Position2) + cp(Position2) = 1)

                                ccc(Position2) += cp(Position2)
                                Position2 += Dep(direction)

                            Loop

                            ccc(Position2) += cp(Position2)

                        Next


                    Case Roi ' Roi

                        ' King: one step in each of the eight directions, weighted by cp.
                        For direction As Byte = 3 To 10

                            Position2 = Case1 + Dep(direction)
                            ccc(Position2) += cp(Position2)

                        Next


                    Case -Pio ' Pion

                        For direction As Byte = 3 To 4

                            ' Subtracting Comp*Dep gives the opponent's pawns the capture squares
                            ' mirrored from the computer's.
                            Position2 = Case1 - (Comp * Dep(direction))
                            cca(Position2) += cp(Position2)

                        Next


                    Case -Cav ' Cavalier

                        For direction As Byte = 13 To 20

                            Position2 = Case1 + Dep(direction)
                            cca(Position2) += cp(Position2)

                        Next


                    Case -Fou ' Fou

                        For direction As Byte = 3 To 6

                            Position2 = Case1 + Dep(direction)

                            Do While (fils(Position2) + cp(Position2) = 1)

                                cca(Position2) += cp(Position2)
                                Position2 += Dep(direction)

                            Loop

                            If (cp(Position2) = 1) Then

                                cca(Position2) += cp(Position2)

                                ' For the opponent's bishop the blocker must read -1000 from the
                                ' computer's side, meaning an opponent piece worth 1000.
                                If (fils(Position2) * Comp = -1000) Then

                                    Position3 = Position2 + Dep(direction)

                                    Do While (fils(Position3) + cp(Position3) = 1)

                                        cca(Position3) += cp(Position3)
                                        Position3 += Dep(direction)

                                    Loop

                                    cca(Position3) += cp(Position3)
                                    Position3 = Position2 - Dep(direction)

                                    Do While (fils(Position3) + cp(Position3) = 1)

                                        cca(Position3) += cp(Position3)
                                        Position3 -= Dep(direction)

                                    Loop

                                    cca(Position3) += cp(Position3)

                                End If

                            End If

                        Next


                    Case -Tou ' Tour

                        For direction As Byte = 7 To 10

                            Position2 = Case1 + Dep(direction)

                            Do While (fils(Position2) + cp(Position2) = 1)

                                cca(Position2) += cp(Position2)
                                Position2 += Dep(direction)

                            Loop

                            cca(Position2) += cp(Position2)

                            ' Same x-ray as for the computer's rook, keyed on opponent pieces
                            ' worth 1000 and 500.
                            If (fils(Position2) * Comp = -1000) Then

                                Position3 = Position2 + Dep(direction)

                                Do While (fils(Position3) + cp(Position3) = 1)

                                    cca(Position3) += cp(Position3)
                                    Position3 += Dep(direction)

                                Loop

                                cca(Position3) += cp(Position3)
                                Position3 = Position2 - Dep(direction)

                                Do While (fils(Position3) + cp(Position3) = 1)

                                    cca(Position3) += cp(Position3)
                                    Position3 -= Dep(direction)

                                Loop

                                cca(Position3) += cp(Position3)

                            End If

                            If (fils(Position2) * Comp = -500) Then

                                Position3 = Position2 + Dep(direction)

                                Do While (fils(Position3) + cp(Position3) = 1)

                                    cca(Position3) += cp(Position3)
                                    Position3 += Dep(direction)

                                Loop

                                cca(Position3) += cp(Position3)
                                Position3 = Position2 - Dep(direction)

                                Do While (fils(Position3) + cp(Position3) = 1)

                                    cca(Position3) += cp(Position3)
                                    Position3 -= Dep(direction)

                                Loop

                                cca(Position3) += cp(Position3)
                            End If

                        Next


                    Case -Dam ' Dame
                        For direction As Byte = 3 To 10

                            Position2 = Case1 + Dep(direction)

                            Do While (fils(Position2) + cp(Position2) = 1)

                                cca(Position2) += cp(Position2)
                                Position2 += Dep(direction)

                            Loop

                            cca(Position2) += cp(Position2)

                        Next


                    Case -Roi ' Roi

                        For direction As Byte = 3 To 10

                            Position2 = Case1 + Dep(direction)
                            cca(Position2) += cp(Position2)

                        Next

                End Select

            End If

        Next Case1

    End Sub

    ''' <summary>
    ''' Returns the score from the computer's side multiplied by QuiJoue. Stages: material and pawn
    ''' advancement. Then either a bare-king mating term with an immediate return, or draw
    ''' discounts, a lazy cut against Alpha and Beta with a margin of 100, mobility, centre, pawn
    ''' structure and piece-square terms. King safety and development follow only with at least 1500
    ''' non-pawn material per side. Overwrites ccc, cca and the king-zone tables.
    ''' </summary>
    Public Function Eval_simp(ByVal QuiJoue As Short, ByVal Alpha As Integer, ByVal Beta As Integer) As Short

        ' Nothing gives numeric locals their zero value, so every accumulator starts at 0.
        Dim Bonus As Short = Nothing
        Dim Avantage_spatial As Integer = Nothing
        Dim mauvais_fous As Short = Nothing
        Dim pions_doubles As Short = Nothing
        Dim EvalPieces As Integer = Nothing
        Dim nbre_coups As Short = Nothing
        Dim nbre_cases As Short = Nothing
        Dim Nbre_Mvt_Tours As Short = Nothing
        Dim Coup_en_Prise As Short = Nothing
        Dim Securite_Roi As Short = Nothing
        Dim Avance_Developpement As Short = Nothing
        Dim Mob_Pieces_Piece_Mineure As Short = Nothing
        Dim Mob_Pieces_Tour As Integer = Nothing
        Dim Mob_Pieces_Piece_Majeure As Integer = Nothing
        Dim Coup_Avantage As Integer = Nothing
        Dim Mob_Pieces_Piece_Majeure_adver As Integer = Nothing
        Dim Mob_Pieces_Tour_adver As Integer = Nothing
        Dim EvalPieces_adver As Integer = Nothing
        Dim Materiel_Pieces As Integer = Nothing
        Dim Materiel_Pieces_adver As Integer = Nothing
        Dim PB As Short = Nothing
        Dim Case1 As Byte = Nothing
        Dim Pion_F1 As Boolean = Nothing
        Dim Pion_F2 As Boolean = Nothing
        Dim Flag_roque As Byte = Nothing

        ' Per-column pawn counts indexed by Ncol: pdn for the computer's pawns, pdb for the
        ' opponent's; sized 0 to 8 by the ReDim below.
        Dim pdn(), pdb() As Byte
        Dim Piece As Integer
        Dim TypePiece As Integer

        ' Fills ccc and cca, which the pawn tests, mobility, centre and king-safety terms below
        ' all read.
        MAJ_cases_controlees()

        For Case1 = 22 To 99

            Piece = fils(Case1)

            Select Case Piece

                ' Positive values are one board colour. Mob_Pieces_Piece_Majeure sums every
                ' positive value including king and pawns; Mob_Pieces_Tour only values above 100,
                ' king included.
                Case Is > 0

                    Mob_Pieces_Piece_Majeure += Piece

                    If Piece > 100 Then

                        Mob_Pieces_Tour += Piece

                    ElseIf Piece * Comp = 100 Then

                        ' A positive pawn with Comp equal to 1 is the computer's, advancing toward
                        ' higher ranks; its Avantage_spatial bonus grows with the rank from Nlig.
                        Select Case Nlig(Case1)
                            Case 2
                                Avantage_spatial -= 5

                            Case 3
                                Avantage_spatial += 0

                            Case 4
                                Avantage_spatial += 5

                            Case 5
                                ' Rank 5: if the opponent attacks none of +10, +20, +30 and the
                                ' square at +30 holds no opponent piece, or an opponent piece
                                ' stands on +29 or +31, the pawn gets 50 instead of 15. The two
                                ' single-line Ifs are nested, and Exit Select leaves only the rank
                                ' Select, skipping the +15.
                                If cca(Case1 + 10) = 0 AndAlso cca(Case1 + 20) = 0 AndAlso cca(Case1 + 30) = 0 Then _
                                   If fils(Case1 + 30) * Comp >= 0 OrElse fils(Case1 + 29) * Comp < 0 OrElse fils(Case1 + 31) * Comp < 0 Then Avantage_spatial += 50 : Exit Select
                                Avantage_spatial += 15

                            Case 6
                                ' Example: a computer pawn on rank 6 with cca 0 on the next two
                                ' squares and nothing of the opponent two ahead scores 150; if
                                ' either square is attacked it scores 30.
                                If cca(Case1 + 10) = 0 AndAlso cca(Case1 + 20) = 0 Then _
                                   If fils(Case1 + 20) * Comp >= 0 OrElse fils(Case1 + 19) * Comp < 0 OrElse fils(Case1 + 21) * Comp < 0 Then Avantage_spatial += 150 : Exit Select
                                Avantage_spatial += 30

                            Case 7
                                ' Rank 7: with the square ahead unattacked and either empty or
                                ' flanked by an opponent piece on +9 or +11, the pawn scores 900;
                                ' otherwise 70.
                                If cca(Case1 + 10) = 0 Then _
                                   If fils(Case1 + 10) * Comp = 0 OrElse fils(Case1 + 9) * Comp < 0 OrElse fils(Case1 + 11) * Comp < 0 Then Avantage_spatial += 900 : Exit Select
                                Avantage_spatial += 70

                        End Select

                    Else
                        ' A positive pawn with Comp equal to -1 belongs to the opponent; the same
                        ' rank table is subtracted, and ccc now marks the squares the computer
                        ' could use to stop it.
                        Select Case Nlig(Case1)
                            Case 2
                                Avantage_spatial += 5
                            Case 3
                                Avantage_spatial -= 0
                            Case 4
                                Avantage_spatial -= 5
                            Case 5
                                If ccc(Case1 + 10) = 0 AndAlso ccc(Case1 + 20) = 0 AndAlso ccc(Case1 + 30) = 0 Then _
                                    If fils(Case1 + 30) * Comp <= 0 OrElse fils(Case1 + 29) * Comp > 0 OrElse fils(Case1 + 31) * Comp > 0 Then Avantage_spatial -= 50 : Exit Select
                                Avantage_spatial -= 15
                            Case 6
                                If ccc(Case1 + 10) = 0 AndAlso ccc(Case1 + 20) = 0 Then _
                                   If fils(Case1 + 20) * Comp <= 0 OrElse fils(Case1 + 19) * Comp > 0 OrElse fils(Case1 + 21) * Comp > 0 Then Avantage_spatial -= 150 : Exit Select
                                Avantage_spatial -= 30

                            Case 7
                                If ccc(Case1 + 10) = 0 Then _
                                      If fils(Case1 + 10) * Comp = 0 OrElse fils(Case1 + 9) * Comp > 0 OrElse fils(Case1 + 11) * Comp > 0 Then Avantage_spatial -= 900 : Exit Select
                                Avantage_spatial -= 70
                        End Select
                    End If

                ' Mirror of the positive branch: sums go to the _adver accumulators, and pawns
                ' advance toward lower ranks, so the squares ahead are Case1-10, -20 and -30, and
                ' rank 2 is the last step.
                Case Is < 0

                    Mob_Pieces_Piece_Majeure_adver += Piece

                    If Piece < -100 Then

                        Mob_Pieces_Tour_adver += Piece

                    ElseIf Piece * Comp = 100 Then

                        ' A negative pawn with Comp equal to -1 is the computer's, scored on the
                        ' reversed table: rank 2 is worth 900 or 70, while rank 7 costs 5.
                        Select Case Nlig(Case1)
                            Case 2
                                If cca(Case1 - 10) = 0 Then
                                    If fils(Case1 - 10) = 0 OrElse fils(Case1 - 9) * Comp < 0 OrElse fils(Case1 - 11) * Comp < 0 Then Avantage_spatial += 900 : Exit Select
                                End If
                                Avantage_spatial += 70

                            Case 3
                                If cca(Case1 - 10) = 0 AndAlso cca(Case1 - 20) = 0 Then _
                                    If fils(Case1 - 20) = 0 OrElse fils(Case1 - 19) * Comp < 0 OrElse fils(Case1 - 21) * Comp < 0 Then Avantage_spatial += 150 : Exit Select
                                Avantage_spatial += 30

                            Case 4
                                If cca(Case1 - 10) = 0 AndAlso cca(Case1 - 20) = 0 AndAlso cca(Case1 - 30) = 0 Then _
                                      If fils(Case1 - 30) * Comp >= 0 OrElse fils(Case1 - 29) * Comp < 0 OrElse fils(Case1 - 31) * Comp < 0 Then Avantage_spatial += 50 : Exit Select
                                Avantage_spatial += 15

                            Case 5
                                Avantage_spatial += 5

                            Case 6
                                Avantage_spatial += 0

                            Case 7
                                Avantage_spatial -= 5

                        End Select

                    Else

                        ' A negative pawn with Comp equal to 1 is the opponent's; the reversed
                        ' table is subtracted, with ccc as the stopping side.
                        Select Case Nlig(Case1)
                            Case 2

                                If ccc(Case1 - 10) = 0 Then
                                    If fils(Case1 - 10) = 0 OrElse fils(Case1 - 9) * Comp > 0 OrElse fils(Case1 - 11) * Comp > 0 Then Avantage_spatial -= 900 : Exit Select
                                End If
                                Avantage_spatial -= 70

                            Case 3
                                If ccc(Case1 - 10) = 0 AndAlso ccc(Case1 - 20) = 0 Then _
                                    If fils(Case1 - 20) = 0 OrElse fils(Case1 - 19) * Comp > 0 OrElse fils(Case1 - 21) * Comp > 0 Then Avantage_spatial -= 150 : Exit Select
                                Avantage_spatial -= 30

                            Case 4
                                If ccc(Case1 - 10) = 0 AndAlso ccc(Case1 - 20) = 0 AndAlso ccc(Case1 - 30) = 0 Then _
                                      If fils(Case1 - 30) * Comp <= 0 OrElse fils(Case1 - 29) * Comp > 0 OrElse fils(Case1 - 31) * Comp > 0 Then Avantage_spatial -= 50 : Exit Select
                                Avantage_spatial -= 15

                            Case 5
                                Avantage_spatial -= 5
                            Case 6
                                Avantage_spatial -= 0

                            Case 7
                                Avantage_spatial += 5

                        End Select
                    End If


            End Select

        Next Case1

        ' Turns the colour sums into the computer's totals and the opponent's totals. Subtracting
        ' 10000 removes a king worth 10000, so a side left with only its king totals 0. Example:
        ' king, one 500 and three pawns give EvalPieces 10800 - 10000 = 800 and Materiel_Pieces
        ' 10500 - 10000 = 500.
        If Comp = 1 Then
            EvalPieces = Mob_Pieces_Piece_Majeure - 10000
            Materiel_Pieces = Mob_Pieces_Tour - 10000
            EvalPieces_adver = -Mob_Pieces_Piece_Majeure_adver - 10000
            Materiel_Pieces_adver = -Mob_Pieces_Tour_adver - 10000
        Else
            ' With Comp equal to -1 the negative sums are the computer's, so the roles swap and
            ' the signs flip to keep every total positive.
            EvalPieces_adver = Mob_Pieces_Piece_Majeure - 10000
            Materiel_Pieces_adver = Mob_Pieces_Tour - 10000
            EvalPieces = -Mob_Pieces_Piece_Majeure_adver - 10000
            Materiel_Pieces = -Mob_Pieces_Tour_adver - 10000
        End If


        ' The opponent has a bare king and the computer has more than 320 of non-pawn material.
        ' The score then rewards reducing the opponent's uncontested squares and returns without
        ' any later term.
        If Materiel_Pieces_adver = 0 AndAlso EvalPieces_adver = 0 AndAlso Materiel_Pieces > 320 Then

            For Case1 = 22 To 99
                ' Subtracts opponent attack counts on playable squares the computer does not
                ' attack; with a bare king these are only king attacks, so five such squares give
                ' -5.
                If cp(Case1) = 1 AndAlso ccc(Case1) = 0 Then Coup_Avantage -= cca(Case1)
            Next

            ' The mating term is weighted 3 * Coeff_Mobilite, and no lazy cut applies to this
            ' return.
            Return ((EvalPieces - EvalPieces_adver + Avantage_spatial + 3 * Coeff_Mobilite * Coup_Avantage) * QuiJoue)

        Else
            ' Low-material endings, with both sides at 500 or less of non-pawn material: a lone
            ' piece worth 310 or 320 with no pawns has its material discounted.
            If Materiel_Pieces <= 500 AndAlso Materiel_Pieces_adver <= 500 Then

                If Materiel_Pieces_adver = 0 Then
                    ' EvalPieces equal to Materiel_Pieces means no pawns. The Else belongs to the
                    ' inner If: against pawns the lone piece counts 100, against a bare king 0.
                    ' Example: 320 against a king and two pawns gives 100 against 200.
                    If (EvalPieces = 320 AndAlso Materiel_Pieces = 320) OrElse (EvalPieces = 310 AndAlso Materiel_Pieces = 310) Then If EvalPieces_adver <> 0 Then EvalPieces = 100 Else EvalPieces = 0
                End If

                ' A lone 310 or 320 against a lone 500, neither side with pawns, scores both sides
                ' 0.
                If Materiel_Pieces_adver = 500 AndAlso EvalPieces_adver = 500 Then
                    If (EvalPieces = 320 AndAlso Materiel_Pieces = 320) OrElse (EvalPieces = 310 AndAlso Materiel_Pieces = 310) Then EvalPieces_adver = 0 : EvalPieces = 0
                End If

                ' The same two discounts with the sides swapped.
                If Materiel_Pieces = 0 Then
                    If (EvalPieces_adver = 320 AndAlso Materiel_Pieces_adver = 320) OrElse (EvalPieces_adver = 310 AndAlso Materiel_Pieces_adver = 310) Then If EvalPieces <> 0 Then EvalPieces_adver = 100 Else EvalPieces_adver = 0
                End If

                If Materiel_Pieces = 500 AndAlso EvalPieces = 500 Then
                    If (EvalPieces_adver = 320 AndAlso Materiel_Pieces_adver = 320) OrElse (EvalPieces_adver = 310 AndAlso Materiel_Pieces_adver = 310) Then EvalPieces_adver = 0 : EvalPieces = 0
                End If

            End If

            ' Partial score from material and pawn advancement, given the sign of QuiJoue.
            Eval_simp = ((EvalPieces - EvalPieces_adver + Avantage_spatial) * QuiJoue)
            ' Lazy cut: if moving the score 100 either way still cannot reach the Alpha..Beta
            ' window, the cheap value is returned. Example: Alpha 50 and a partial score of -80
            ' give -80 + 100 = 20 < 50, so -80 is returned.
            If Eval_simp + 100 < Alpha OrElse Eval_simp - 100 > Beta Then Return Eval_simp

            ' ReDim allocates fresh zeroed arrays with indices 0 to 8 on every call, so counts
            ' never carry over.
            ReDim pdn(8) : ReDim pdb(8)

            ' Pion_F1 turns False when an opponent queen is found, Pion_F2 when a computer queen
            ' is; together they set the pawn-structure weight below.
            Pion_F1 = True : Pion_F2 = True

            For Case1 = 22 To 99

                If cp(Case1) = 1 Then

                    ' Centre control adds each square's cc weight times the attack difference.
                    ' Mobility counts only uncontested squares, e.g. ccc 2 with cca 0 adds 2 and
                    ' ccc 0 with cca 1 subtracts 1.
                    nbre_cases += (ccc(Case1) - cca(Case1)) * cc(Case1)
                    If cca(Case1) = 0 Then nbre_coups += ccc(Case1)
                    If ccc(Case1) = 0 Then nbre_coups -= cca(Case1)
                    TypePiece = fils(Case1)

                    ' The outer Select uses the piece's colour to choose between the _n tables
                    ' (negative values) and the _b tables (positive values). The inner one uses
                    ' TypePiece * Comp, so positive cases are the computer's pieces in either
                    ' colour.
                    Select Case TypePiece
                        'Piece mobile
                        Case Is < 0
                            Select Case TypePiece * Comp
                                ' An opponent pawn subtracts its own square's cc weight, is
                                ' counted in its column, and costs 5 for each same-colour pawn
                                ' (-100) on Case1-11, Case1-1 or Case1+9.
                                Case -Pio
                                    nbre_cases -= cc(Case1)
                                    pdb(Ncol(Case1)) += 1
                                    If fils(Case1 - 11) = -100 Then PB -= 5
                                    If fils(Case1 - 1) = -100 Then PB -= 5
                                    If fils(Case1 + 9) = -100 Then PB -= 5

                                Case -Cav
                                    nbre_cases -= cc(Case1)
                                    Mob_Pieces_Piece_Mineure -= Cav_n(Case1)

                                Case -Fou
                                    Mob_Pieces_Piece_Mineure -= Fou_n(Case1)
                                    ' mauvais_fous counts the computer's bishops minus the
                                    ' opponent's, and later adds 15 per bishop of difference to
                                    ' Bonus.
                                    mauvais_fous -= 1

                                Case -Tou
                                    Mob_Pieces_Piece_Mineure -= Tou_n(Case1)
                                    ' An opponent rook on squares 32 to 39 costs 15, and a
                                    ' computer rook on 82 to 89 earns 15, whatever colour each
                                    ' side plays.
                                    If Case1 > 31 AndAlso Case1 < 40 Then Bonus -= 15

                                Case -Dam
                                    Mob_Pieces_Piece_Mineure -= Dam_n(Case1)
                                    Pion_F1 = False

                                Case -Roi
                                    Mob_Pieces_Piece_Mineure -= Roi_n(Case1)

                                Case Pio
                                    nbre_cases += cc(Case1)
                                    pdn(Ncol(Case1)) += 1
                                    If fils(Case1 - 11) = -100 Then PB += 5
                                    If fils(Case1 - 1) = -100 Then PB += 5
                                    If fils(Case1 + 9) = -100 Then PB += 5

                                Case Cav
                                    nbre_cases += cc(Case1)
                                    Mob_Pieces_Piece_Mineure += Cav_n(Case1)

                                Case Fou
                                    Mob_Pieces_Piece_Mineure += Fou_n(Case1)
                                    mauvais_fous += 1

                                Case Tou
                                    Mob_Pieces_Piece_Mineure += Tou_n(Case1)
                                    If Case1 > 81 AndAlso Case1 < 90 Then Bonus += 15

                                Case Dam
                                    Mob_Pieces_Piece_Mineure += Dam_n(Case1)
                                    Pion_F2 = False

                                Case Roi
                                    Mob_Pieces_Piece_Mineure += Roi_n(Case1)
                            End Select
                        Case Is > 0
                            Select Case TypePiece * Comp

                                ' Positive-colour pawns look at Case1+11, Case1+1 and Case1-9, the
                                ' mirror of the negative side's offsets, for same-colour pawns of
                                ' value 100.
                                Case -Pio
                                    nbre_cases -= cc(Case1)
                                    pdb(Ncol(Case1)) += 1
                                    If fils(Case1 + 11) = 100 Then PB -= 5
                                    If fils(Case1 + 1) = 100 Then PB -= 5
                                    If fils(Case1 - 9) = 100 Then PB -= 5

                                Case -Cav
                                    Mob_Pieces_Piece_Mineure -= Cav_b(Case1)
                                    nbre_cases -= cc(Case1)

                                Case -Fou
                                    Mob_Pieces_Piece_Mineure -= Fou_b(Case1)
                                    mauvais_fous -= 1

                                Case -Tou
                                    Mob_Pieces_Piece_Mineure -= Tou_b(Case1)
                                    If Case1 > 31 AndAlso Case1 < 40 Then Bonus -= 15

                                Case -Dam
                                    Mob_Pieces_Piece_Mineure -= Dam_b(Case1)
                                    Pion_F1 = False

                                Case -Roi
                                    Mob_Pieces_Piece_Mineure -= Roi_b(Case1)

                                Case Pio
                                    nbre_cases += cc(Case1)
                                    pdn(Ncol(Case1)) += 1
                                    If fils(Case1 + 11) = 100 Then PB += 5
                                    If fils(Case1 + 1) = 100 Then PB += 5
                                    If fils(Case1 - 9) = 100 Then PB += 5

                                Case Cav
                                    nbre_cases += cc(Case1)
                                    Mob_Pieces_Piece_Mineure += Cav_b(Case1)

                                Case Fou
                                    Mob_Pieces_Piece_Mineure += Fou_b(Case1)
                                    mauvais_fous += 1

                                Case Tou
                                    Mob_Pieces_Piece_Mineure += Tou_b(Case1)
                                    If Case1 > 81 AndAlso Case1 < 90 Then Bonus += 15

                                Case Dam
                                    Mob_Pieces_Piece_Mineure += Dam_b(Case1)
                                    Pion_F2 = False

                                Case Roi
                                    Mob_Pieces_Piece_Mineure += Roi_b(Case1)
                            End Select
                    End Select
                End If
            Next Case1

            'Pions doubles/isoles
            For Case1 = 1 To 8
                ' For each column holding computer pawns: two or more there subtract their count
                ' from pions_doubles, so a doubled pair costs 2. If neither neighbouring column
                ' has a computer pawn, Nbre_Mvt_Tours loses 1. Column 1 checks only column 2 and
                ' column 8 only column 7, keeping indices within 0..8.
                If pdn(Case1) > 0 Then
                    If pdn(Case1) > 1 Then pions_doubles -= pdn(Case1)
                    If Case1 > 1 Then
                        If pdn(Case1 - 1) = 0 Then
                            If Case1 < 8 Then
                                If pdn(Case1 + 1) = 0 Then Nbre_Mvt_Tours -= 1
                            Else
                                Nbre_Mvt_Tours -= 1
                            End If
                        End If
                    Else
                        If pdn(Case1 + 1) = 0 Then Nbre_Mvt_Tours -= 1
                    End If
                End If
                ' The opponent's pawns, counted in pdb, change the same two counters with the
                ' opposite sign.
                If pdb(Case1) > 0 Then
                    If pdb(Case1) > 1 Then pions_doubles += pdb(Case1)
                    If Case1 > 1 Then
                        If pdb(Case1 - 1) = 0 Then
                            If Case1 < 8 Then
                                If pdb(Case1 + 1) = 0 Then Nbre_Mvt_Tours += 1
                            Else
                                Nbre_Mvt_Tours += 1
                            End If
                        End If
                    Else
                        If pdb(Case1 + 1) = 0 Then Nbre_Mvt_Tours += 1
                    End If
                End If
            Next Case1

            ' Weight for the doubled and isolated counts: 5 before move 25, afterwards 15 only if
            ' a side has no queen, otherwise 0. Example: after move 25 with one queen gone, a
            ' computer doubled pair plus an isolated pawn give 15 * (-1 - 2) = -45.
            If Num_coup < 25 Then
                Coup_en_Prise = 5
            ElseIf Pion_F1 OrElse Pion_F2 Then
                Coup_en_Prise = 15
            End If

            ' Worked number: two bishops against one adds 15 * 1 = 15.
            Bonus += 15 * mauvais_fous

            ' Adds the positional terms, multiplied by QuiJoue so they share the sign of the
            ' partial score.
            Eval_simp += ((Bonus + Mob_Pieces_Piece_Mineure + (Coeff_Mobilite * nbre_coups) + (Coeff_ControleCentre * nbre_cases) + PB + (Coup_en_Prise * (Nbre_Mvt_Tours + pions_doubles))) * QuiJoue)

            ' King safety and development need at least 1500 of non-pawn material on each side;
            ' otherwise the score is returned as it stands.
            If Materiel_Pieces_adver >= 1500 AndAlso Materiel_Pieces >= 1500 Then

                ' Rebuilds both king-zone tables from Position_Roi_Ordi and Position_Roi_Adver,
                ' which must already match the current board.
                secu_roi()

                ' Development: a piece still on one of the fixed squares tested below adds
                ' developpement of that square for the computer and subtracts it for the opponent.
                ' Squares 22..46 serve the positive colour and 75..98 the negative one.
                For Case1 = 22 To 99
                    If cp(Case1) = 1 Then
                        TypePiece = fils(Case1)
                        Select Case TypePiece
                            Case Is > 0
                                Select Case TypePiece * Comp
                                    Case Pio
                                        If Case1 = 34 OrElse Case1 = 35 OrElse Case1 = 36 Then Avance_Developpement += developpement(Case1)
                                    Case Cav
                                        If Case1 = 23 OrElse Case1 = 28 Then Avance_Developpement += developpement(Case1)
                                    Case Fou
                                        ' A bishop on 38 with a pawn of 100 on 48 subtracts twice
                                        ' developpement(27). A bishop on 45 or 46 with a pawn of
                                        ' 100 on 35 or 36 adds twice developpement(27) or (24).
                                        ' For the opponent's bishop the signs are reversed.
                                        If Case1 = 38 AndAlso fils(48) = 100 Then Avance_Developpement -= developpement(27) : Avance_Developpement -= developpement(27)
                                        If Case1 = 45 AndAlso fils(35) = 100 Then Avance_Developpement += developpement(27) : Avance_Developpement += developpement(27)
                                        If Case1 = 46 AndAlso fils(36) = 100 Then Avance_Developpement += developpement(24) : Avance_Developpement += developpement(24)
                                        If Case1 = 24 OrElse Case1 = 27 Then Avance_Developpement += developpement(Case1)
                                    Case Dam
                                        ' A queen still on 25 is charged while any of 23, 24, 27
                                        ' or 28 still holds a piece of value 310 or 320.
                                        If Case1 = 25 AndAlso (fils(23) = 310 OrElse fils(24) = 320 OrElse fils(27) = 320 OrElse fils(28) = 310) Then Avance_Developpement += developpement(25)
                                    Case Roi
                                        ' Flag_roque is 1 for a king on 28 with 29 empty and a 500
                                        ' on 27, on 24 with 22 and 23 empty and a 500 on 25, or on
                                        ' 23 with 22 empty. A king on 26 is never charged; a king
                                        ' elsewhere without one of these patterns is charged
                                        ' developpement(26).
                                        Flag_roque = 0
                                        If Case1 = 28 AndAlso fils(29) = 0 AndAlso fils(27) = 500 Then Flag_roque = 1
                                        If Case1 = 24 AndAlso fils(23) = 0 AndAlso fils(22) = 0 AndAlso fils(25) = 500 Then Flag_roque = 1
                                        If Case1 = 23 AndAlso fils(22) = 0 Then Flag_roque = 1
                                        If Flag_roque = 0 AndAlso Case1 <> 26 Then Avance_Developpement -= developpement(26)
                                    Case -Pio
                                        If Case1 = 34 OrElse Case1 = 35 OrElse Case1 = 36 Then Avance_Developpement -= developpement(Case1)
                                    Case -Cav
                                        If Case1 = 23 OrElse Case1 = 28 Then Avance_Developpement -= developpement(Case1)
                                    Case -Fou
                                        If Case1 = 38 AndAlso fils(48) = 100 Then Avance_Developpement += developpement(27) : Avance_Developpement += developpement(27)
                                        If Case1 = 45 AndAlso fils(35) = 100 Then Avance_Developpement -= developpement(27) : Avance_Developpement -= developpement(27)
                                        If Case1 = 46 AndAlso fils(36) = 100 Then Avance_Developpement -= developpement(24) : Avance_Developpement -= developpement(24)
                                        If Case1 = 24 OrElse Case1 = 27 Then Avance_Developpement -= developpement(Case1)
                                    Case -Dam
                                        If Case1 = 25 AndAlso (fils(23) = 310 OrElse fils(24) = 320 OrElse fils(27) = 320 OrElse fils(28) = 310) Then Avance_Developpement -= developpement(Case1)
                                    Case -Roi
                                        Flag_roque = 0
                                        If Case1 = 28 AndAlso fils(29) = 0 AndAlso fils(27) = 500 Then Flag_roque = 1
                                        If Case1 = 24 AndAlso fils(23) = 0 AndAlso fils(22) = 0 AndAlso fils(25) = 500 Then Flag_roque = 1
                                        If Case1 = 23 AndAlso fils(22) = 0 Then Flag_roque = 1
                                        If Flag_roque = 0 AndAlso Case1 <> 26 Then Avance_Developpement += developpement(26)
                                End Select
                            ' The negative colour repeats the same tests on mirrored squares in
                            ' the 70s to 90s, with negative values.
                            Case Is < 0
                                Select Case TypePiece * Comp
                                    Case Pio
                                        If Case1 = 84 OrElse Case1 = 85 OrElse Case1 = 86 Then Avance_Developpement += developpement(Case1)
                                    Case Cav
                                        If Case1 = 93 OrElse Case1 = 98 Then Avance_Developpement += developpement(Case1)
                                    Case Fou
                                        If Case1 = 88 AndAlso fils(78) = -100 Then Avance_Developpement -= developpement(97) : Avance_Developpement -= developpement(97)
                                        If Case1 = 75 AndAlso fils(85) = -100 Then Avance_Developpement += developpement(97) : Avance_Developpement += developpement(97)
                                        If Case1 = 76 AndAlso fils(86) = -100 Then Avance_Developpement += developpement(94) : Avance_Developpement += developpement(94)
                                        If Case1 = 94 OrElse Case1 = 97 Then Avance_Developpement += developpement(Case1)
                                    Case Dam
                                        If Case1 = 95 AndAlso (fils(93) = -310 OrElse fils(94) = -320 OrElse fils(97) = -320 OrElse fils(98) = -310) Then Avance_Developpement += developpement(Case1)
                                    Case Roi
                                        Flag_roque = 0
                                        If Case1 = 98 AndAlso fils(99) = 0 AndAlso fils(97) = -500 Then Flag_roque = 1
                                        If Case1 = 94 AndAlso fils(93) = 0 AndAlso fils(92) = 0 AndAlso fils(95) = -500 Then Flag_roque = 1
                                        If Case1 = 93 AndAlso fils(92) = 0 Then Flag_roque = 1
                                        If Flag_roque = 0 AndAlso Case1 <> 96 Then Avance_Developpement -= developpement(96)
                                    Case -Pio
                                        If Case1 = 84 OrElse Case1 = 85 OrElse Case1 = 86 Then Avance_Developpement -= developpement(Case1)
                                    Case -Cav
                                        If Case1 = 93 OrElse Case1 = 98 Then Avance_Developpement -= developpement(Case1)
                                    Case -Fou
                                        If Case1 = 88 AndAlso fils(78) = -100 Then Avance_Developpement += developpement(97) : Avance_Developpement += developpement(97)
                                        If Case1 = 75 AndAlso fils(85) = -100 Then Avance_Developpement -= developpement(97) : Avance_Developpement -= developpement(97)
                                        If Case1 = 76 AndAlso fils(86) = -100 Then Avance_Developpement -= developpement(94) : Avance_Developpement -= developpement(94)
                                        If Case1 = 94 OrElse Case1 = 97 Then Avance_Developpement -= developpement(Case1)
                                    Case -Dam
                                        If Case1 = 95 AndAlso (fils(93) = -310 OrElse fils(94) = -320 OrElse fils(97) = -320 OrElse fils(98) = -310) Then Avance_Developpement -= developpement(Case1)
                                    Case -Roi
                                        Flag_roque = 0
                                        If Case1 = 98 AndAlso fils(99) = 0 AndAlso fils(97) = -500 Then Flag_roque = 1
                                        If Case1 = 94 AndAlso fils(93) = 0 AndAlso fils(92) = 0 AndAlso fils(95) = -500 Then Flag_roque = 1
                                        If Case1 = 93 AndAlso fils(92) = 0 Then Flag_roque = 1
                                        If Flag_roque = 0 AndAlso Case1 <> 96 Then Avance_Developpement += developpement(96)
                                End Select
                        End Select
                    End If
                    ' Runs for every square 22..99, outside the cp test; the weights are zero away
                    ' from the kings. Example: a square next to the computer's king (weight 3)
                    ' attacked once by the computer and twice by the opponent adds 3 * (1 - 2) =
                    ' -3.
                    Securite_Roi += (Pos_Roi_Compu(Case1) + Pos_Roi_Adver(Case1)) * (ccc(Case1) - cca(Case1))
                Next Case1

                ' Castling term from the current variation: entries 1 and 3 of
                ' tab_actuelle_variante_from/to are scored for the computer, 2 and 4 against it. A
                ' king still on its home square in position and not yet castled per the deja_
                ' flags earns 50 or 25 when it steps two squares sideways.
                If Comp = 1 Then

                    If position(26) = 10000 AndAlso deja_Proq = 0 AndAlso deja_Groq = 0 Then
                        If tab_actuelle_variante_from(1) = 26 Then
                            If tab_actuelle_variante_to(1) = 28 Then Securite_Roi += 50
                            If tab_actuelle_variante_to(1) = 24 Then Securite_Roi += 50
                        ElseIf tab_actuelle_variante_from(3) = 26 Then
                            If tab_actuelle_variante_to(3) = 28 Then Securite_Roi += 25
                            If tab_actuelle_variante_to(3) = 24 Then Securite_Roi += 25
                        End If
                    End If

                    ' The opponent stepping its king two squares sideways costs 25 on entry 2 or
                    ' 15 on entry 4.
                    If position(96) = -10000 AndAlso deja_P_roque_adver = 0 AndAlso deja_G_roque_adver = 0 Then
                        If tab_actuelle_variante_from(2) = 96 Then
                            If tab_actuelle_variante_to(2) = 98 Then Securite_Roi -= 25
                            If tab_actuelle_variante_to(2) = 94 Then Securite_Roi -= 25
                        ElseIf tab_actuelle_variante_from(4) = 96 Then
                            If tab_actuelle_variante_to(4) = 98 Then Securite_Roi -= 15
                            If tab_actuelle_variante_to(4) = 94 Then Securite_Roi -= 15
                        End If
                    End If


                Else
                    ' With Comp equal to -1 the computer's king is the one worth -10000 on 96, so
                    ' the same bonuses apply with the home squares swapped.
                    If position(96) = -10000 AndAlso deja_Proq = 0 AndAlso deja_Groq = 0 Then
                        If tab_actuelle_variante_from(1) = 96 Then
                            If tab_actuelle_variante_to(1) = 98 Then Securite_Roi += 50
                            If tab_actuelle_variante_to(1) = 94 Then Securite_Roi += 50
                        ElseIf tab_actuelle_variante_from(3) = 96 Then
                            If tab_actuelle_variante_to(3) = 98 Then Securite_Roi += 25
                            If tab_actuelle_variante_to(3) = 94 Then Securite_Roi += 25
                        End If
                    End If

                    If position(26) = 10000 AndAlso deja_P_roque_adver = 0 AndAlso deja_G_roque_adver = 0 Then
                        If tab_actuelle_variante_from(2) = 26 Then
                            If tab_actuelle_variante_to(2) = 28 Then Securite_Roi -= 25
                            If tab_actuelle_variante_to(2) = 24 Then Securite_Roi -= 25
                        ElseIf tab_actuelle_variante_from(4) = 26 Then
                            If tab_actuelle_variante_to(4) = 28 Then Securite_Roi -= 15
                            If tab_actuelle_variante_to(4) = 24 Then Securite_Roi -= 15
                        End If
                    End If
                End If

                ' Final score with both weighted terms given the QuiJoue sign.
                Return (Eval_simp + ((Coeff_SecuriteRoi * Securite_Roi) + (Coeff_Developpement * Avance_Developpement)) * QuiJoue)
            End If
        End If

        ' Reached when either side has less than 1500 of non-pawn material; the positional terms
        ' are already included.
        Return Eval_simp

    End Function

    ''' <summary>
    ''' Plain material balance: sums every signed value on 22..99 in a Short and gives it the
    ''' computer's sign through Comp, with no use of ccc, cca or positional tables.
    ''' </summary>
    Public Function Eval() As Short

        Dim score As Short

        For pos As Byte = 22 To 99
            score += fils(pos)
        Next pos

        Return (score * Comp)

    End Function

    ''' <summary>
    ''' Rebuilds the king-zone weights for the king-safety sum. Each king's square gets 5. For each
    ''' of the eight directions whose first step lands on a playable square, that square gets 3. The
    ''' next square in that direction and the knight jump Dep(d + 10) from the king each get cp, so
    ''' 1 on the board and 0 off it.
    ''' </summary>
    Private Sub secu_roi()

        Dim pos_case As Short

        ' Clearing 22..99 removes the weights left by earlier king positions before the new ones
        ' are written.
        Array.Clear(Pos_Roi_Compu, 22, 78) : Array.Clear(Pos_Roi_Adver, 22, 78)

        'position du roi ami

        Pos_Roi_Compu(Position_Roi_Ordi) = 5

        For depl_roi As Byte = 3 To 10
            pos_case = Position_Roi_Ordi + Dep(depl_roi)
            If cp(pos_case) = 1 Then
                Pos_Roi_Compu(pos_case) = 3
                pos_case += Dep(depl_roi)
                Pos_Roi_Compu(pos_case) = cp(pos_case)
                ' Direction d is paired with knight jump Dep(d + 10), so directions 3..10 cover
                ' jumps 13..20. A knight square is weighted only when its paired first step is
                ' playable.
                pos_case = Position_Roi_Ordi + Dep(depl_roi + 10)
                Pos_Roi_Compu(pos_case) = cp(pos_case)
            End If
        Next depl_roi

        'on refait le même travail avec l'adversaire

        Pos_Roi_Adver(Position_Roi_Adver) = 5

        For depl_roi As Byte = 3 To 10
            pos_case = Position_Roi_Adver + Dep(depl_roi)
            If cp(pos_case) = 1 Then
                Pos_Roi_Adver(pos_case) = 3
                pos_case += Dep(depl_roi)
                Pos_Roi_Adver(pos_case) = cp(pos_case)
                ' Same pairing of each direction with a knight jump for the opponent's king.
                pos_case = Position_Roi_Adver + Dep(depl_roi + 10)
                Pos_Roi_Adver(pos_case) = cp(pos_case)
            End If
        Next depl_roi

    End Sub

End Module
