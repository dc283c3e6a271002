''' <summary>
''' Builds an opening book from a PGN file and picks book moves from it during play. Create_Book
''' replays the first moves of each game through Decode_Move, which turns a SAN token into from and
''' to square indices on the shared position array, and Add_Move, which plays the move there while
''' XOR-updating the running key Bitboard_ini with random keys from HashPos2. Every key reached is
''' counted in Mybook2. InitHash must fill HashPos2 before any move is replayed, and the book file
''' stores those keys after the counts. NewReadBook looks up the keys of positions reachable from
''' the current game position in Mybook2 and draws one move, weighted by how often its position was
''' seen.
''' </summary>
Module Book
    ''' <summary>
    ''' Nb_Moves bounds how deep into each game moves are recorded, but the check is made once per
    ''' line of move text, so a line started below the limit is read to its end. Example: with
    ''' Nb_Moves = 20, a line starting at IndiceMove 15 (15 &lt; 16) is fully replayed even if it
    ''' runs to move 19.
    ''' </summary>
    Friend Sub Create_Book(ByVal Nb_Moves As Integer)
        Dim pas As Integer
        Dim IndJeu, nb_blancs, nb_noirs, nb_nulle, nb_indetermine, Nb_parties, IndiceMove, Nb_coups_lus, compt, op, j As Integer
        Dim m_d, m_a As Integer
        Dim Coups(20) As String
        Dim MyString, MyMove, ch As String

        '*****************************************************
        '*********Initialisation des tables***************************
        '*****************************************************
        Init_tables()
        Pos_Roi_Ini()
        Randomize()
        ' InitHash draws fresh keys after Randomize, so every run hashes positions differently;
        ' that is why the keys are written to the book together with the counts.
        InitHash()
        Console.WriteLine("Creation de Milady.bok à partir du fichier Milady.pgn")

        FileOpen(2, "Milady.pgn", OpenMode.Input)
        ' Channel 1 is written here without being opened, so the caller must already have it open
        ' as a log. This method closes it and reuses the number for the book.
        WriteLine(1, "***************************************************************")
        WriteLine(1, "****Creation de Milady.bok à partir du fichier Milady.pgn******")
        WriteLine(1, "***************************************************************")

        ' Tag lines starting with "[" are skipped. The first other line, normally the blank line
        ' after the tags, starts a game, and its move text is expected from the next line on.
        While (Not EOF(2))
            ch = LineInput(2)
            If EOF(2) = True Then Exit While
            If Left(ch, 1) <> "[" Then
                IndJeu = 0
                Nb_parties += 1
                IndiceMove = 0
                Nb_coups_lus = 0
                ' Each game replays from the start position, and Cree_Pos gives that position's
                ' key, which Add_Move then updates incrementally.
                Init_Position()
                Bitboard_ini = Cree_Pos()
                Console.WriteLine("n° " & Nb_parties)
                ' Reads move lines until one ends in a result token; a file that ends inside a
                ' game without one makes LineInput read past the end.
                While (IndJeu = 0)
                    MyString = LineInput(2)

                    ' The last three characters identify the result, so "1/2" also catches
                    ' "1/2-1/2". The moves on the result line are not replayed because IndJeu is
                    ' already nonzero when the check below runs.
                    MyMove = Right(MyString, 3)
                    If MyMove = "1-0" Then
                        IndJeu = 1
                        nb_blancs += 1
                    ElseIf MyMove = "0-1" Then
                        IndJeu = -1
                        nb_noirs += 1
                    ElseIf MyMove = "1/2" Then
                        IndJeu = 2
                        nb_nulle += 1
                    ElseIf Right(MyString, 1) = "*" Then
                        IndJeu = -2
                        nb_indetermine += 1
                    End If

                    ' Split with no separator cuts on single spaces, so tokens alternate numbered
                    ' white moves and black moves, e.g. "1.e4 e5 2.Nf3 Nc6".
                    If IndiceMove < Nb_Moves - 4 AndAlso IndJeu = 0 Then
                        Coups = Split(MyString)

                        ' pas is the length of the move-number prefix: "1." to "9." take two
                        ' characters, "10." and later take three. IndiceMove counts full moves
                        ' already played, so move 10 starts at IndiceMove 9.
                        If IndiceMove < 9 Then
                            pas = 2
                        Else
                            pas = 3
                        End If
                        compt = 0
                        ' Nb_coups_lus records the move count at the start of this line, so
                        ' 2*(IndiceMove - Nb_coups_lus) is the index of the current white token
                        ' within Coups.
                        Nb_coups_lus = IndiceMove
                        ' Continues while tokens remain and the white token carries the expected
                        ' number. Example: "1.e4 e5 2.Nf3 Nc6" has Length 4, so compt stops at 2;
                        ' a number out of sequence ends the line early.
                        While (compt < 0.5 * Coups.Length AndAlso Left(Coups(2 * (IndiceMove - Nb_coups_lus)), pas) = CStr(IndiceMove + 1) & ".")
                            compt += 1
                            j = Coups(2 * (IndiceMove - Nb_coups_lus)).Length
                            ' Drops the number prefix, e.g. "12.Nf3" with pas 3 leaves "Nf3".
                            Coups(2 * (IndiceMove - Nb_coups_lus)) = Right(Coups(2 * (IndiceMove - Nb_coups_lus)), j - pas)


                            Decode_Move(Coups(2 * (IndiceMove - Nb_coups_lus)), m_d, m_a, 1)

                            ' The move is played first and then counted, so the key counted is the
                            ' position after each half-move; the start position itself is never
                            ' added.
                            Add_Move(m_d, m_a, 1)

                            If Mybook2.ContainsKey((Bitboard_ini)) Then
                                Mybook2(Bitboard_ini) = Mybook2(Bitboard_ini) + 1
                            Else
                                Mybook2.Add(Bitboard_ini, 1)
                            End If

                            ' op is the index of black's reply, just after the white token.
                            op = 2 * (IndiceMove - Nb_coups_lus) + 1
                            ' A line that ends with white's move, or with a space after it, ends
                            ' here: black's token is not on this line.
                            If op = Coups.Length OrElse Coups(op) = "" Then Exit While
                            Decode_Move(Coups(op), m_d, m_a, -1)

                            Add_Move(m_d, m_a, -1)

                            If Mybook2.ContainsKey((Bitboard_ini)) Then
                                Mybook2(Bitboard_ini) = Mybook2(Bitboard_ini) + 1
                            Else
                                Mybook2.Add(Bitboard_ini, 1)
                            End If

                            ' The full-move count advances only after both halves, and pas is
                            ' recomputed for the next number.
                            IndiceMove += 1
                            If IndiceMove < 9 Then
                                pas = 2
                            Else
                                pas = 3
                            End If
                        End While
                    End If
                End While
            End If
        End While


        WriteLine(1, "***************************************************************")
        WriteLine(1, "************************Fin d'analyse**************************")
        WriteLine(1, "***************************************************************")


        WriteLine(1, "Nombre total de parties analysées " & Nb_parties)
        WriteLine(1, "Nb gains blancs " & nb_blancs & _
                     ",Nb gains noirs " & nb_noirs & _
                     "Nb matchs nuls " & nb_nulle & _
                     ",Nb parties indeterminees " & nb_indetermine)
        ' / is floating division here, so with no games the percentages print as NaN instead of
        ' raising an error.
        WriteLine(1, "% gains blancs " & 100 * nb_blancs / Nb_parties & _
        ",% gains noirs " & 100 * nb_noirs / Nb_parties & _
        "% matchs nuls " & 100 * nb_nulle / Nb_parties & _
        ",% parties indeterminees " & 100 * nb_indetermine / Nb_parties)
        WriteLine(1, "***************************************************************")

        FileClose(2)
        FileClose(1)

        ' Channel 1 now holds the book: lines of key and count, a single 0, then every hash key
        ' with its random value.
        FileOpen(1, "Milady.book", OpenMode.Output)

        Dim dico As IDictionaryEnumerator = Mybook2.GetEnumerator()
        While dico.MoveNext()
            Nb_parties = dico.Value
            ' Nb_parties is reused as scratch here. Only keys seen more than once are kept, so a
            ' position reached just once in the whole file is left out.
            If Nb_parties > 1 Then
                WriteLine(1, dico.Key, dico.Value)
            End If
        End While
        ' The lone 0 separates the counted positions from the key table that follows.
        WriteLine(1, 0)

        ' The whole key table is dumped because the stored position keys were built from
        ' timer-seeded random values and mean nothing without them.
        dico = HashPos2.GetEnumerator()
        While dico.MoveNext()
            WriteLine(1, dico.Key, dico.Value)
        End While

        FileClose(1)


        ' Rebuilds the start position after the replay and shows its key.
        Init_Position()
        Bitboard_ini = Cree_Pos()
        MsgBox(Bitboard_ini)


    End Sub

    ''' <summary>
    ''' Turns one SAN token into from square c_d and to square c_a for side Coul (1 or -1), reading
    ''' the current position array, so it must run before Add_Move plays that move. Piece values are
    ''' signed by colour: pawn 100, knight 300, bishop 310, rook 500, queen 1000, king 10000. When
    ''' no square name or piece matches, c_a or c_d keeps the value passed in.
    ''' </summary>
    Private Sub Decode_Move(ByVal Chaine As String, ByRef c_d As Integer, ByRef c_a As Integer, ByVal Coul As Integer)
        Dim MyChar, MyChar2 As String
        Dim l_a, l_d, l, c, n As Integer
        n = Chaine.Length

        ' Trailing check and mate signs and annotations are removed first and then "=Q", so
        ' "e8=Q+" becomes "e8".
        Chaine = Chaine.TrimEnd("+"c, "#"c, "!"c, "?"c)
        n = Chaine.Length

        If Right(Chaine, 2) = "=Q" Then
            Chaine = Left(Chaine, n - 2)
            n = Chaine.Length
        End If

        ' Castling squares come from Coul. For Coul = 1: 61 - 35 = 26 to 63 - 35 = 28, or 24
        ' queenside. For Coul = -1: 61 + 35 = 96 to 98, or 94.
        If Chaine = "o-o" OrElse Chaine = "0-0" OrElse Chaine = "O-O" Then
            c_d = 61 - Coul * 35
            c_a = 63 - Coul * 35
        ElseIf Chaine = "o-o-o" OrElse Chaine = "0-0-0" OrElse Chaine = "O-O-O" Then
            c_d = 61 - Coul * 35
            c_a = 59 - Coul * 35
        Else

            ' Two characters means a pawn push to that square; the square index is found by
            ' scanning 22 to 99 for the matching Num2Alpha name.
            If n = 2 Then
                l = 22

                Do While (l < 100)
                    If Num2Alpha(l) = Chaine Then
                        c_a = l
                        Exit Do
                    End If
                    l += 1
                Loop

                ' If one square back (c_a - 10*Coul) holds this side's pawn, the move is a single
                ' push. Otherwise a double push from c_a - 20*Coul is assumed, and that square is
                ' not checked.
                If position(c_a - Coul * 10) = Coul * 100 Then
                    c_d = c_a - Coul * 10
                Else
                    c_d = c_a - Coul * 20
                End If

            ElseIf n = 3 Then

                ' One letter plus a square, e.g. "Nf3": the letter picks which piece moves to
                ' reverse from the target.
                MyChar = Left(Chaine, 1)
                Chaine = Right(Chaine, 2)

                l = 22

                Do While (l < 100)
                    If Num2Alpha(l) = Chaine Then
                        c_a = l
                        Exit Do
                    End If
                    l += 1
                Loop
                ' Each case walks outward from the target square and takes the first own piece of
                ' that kind it finds. No other candidate is checked, so an ambiguous move written
                ' without disambiguation takes whichever direction Dep lists first.
                Select Case MyChar
                    Case "N"
                        c = 13
                        ' Dep(13) to Dep(20) are single jumps; a match needs the exact signed
                        ' knight value 300 * Coul.
                        While c <= 20
                            If (position(c_a + Dep(c)) = 300 * Coul) Then
                                c_d = c_a + Dep(c)
                                Exit While
                            End If
                            c += 1

                        End While

                    Case "B"
                        c = 3
                        ' Dep(3) to Dep(6) are the rays tried for a bishop and Dep(7) to Dep(10)
                        ' those for a rook; the queen and king use all eight. Each ray slides
                        ' across empty on-board squares (cp = 1) and stops at the first occupied
                        ' or off-board square.
                        While c <= 6
                            l_a = c_a + Dep(c)
                            While (position(l_a) = 0 AndAlso cp(l_a) = 1)
                                l_a = l_a + Dep(c)
                            End While
                            ' A ray that ended on a board square found a piece, and it counts only
                            ' if it is this side's bishop.
                            If (cp(l_a) = 1) Then
                                If (position(l_a) = 310 * Coul) Then
                                    c_d = l_a
                                    Exit While
                                End If
                            End If
                            c += 1
                        End While

                    Case "R"
                        c = 7
                        While c <= 10
                            l_a = c_a + Dep(c)
                            While (position(l_a) = 0 AndAlso cp(l_a) = 1)
                                l_a = l_a + Dep(c)
                            End While
                            If (cp(l_a) = 1) Then
                                If (position(l_a) = 500 * Coul) Then
                                    c_d = l_a
                                    Exit While
                                End If
                            End If
                            c += 1

                        End While

                    ' A queen search covers both sets of rays, 3 to 10.
                    Case "Q"
                        c = 3
                        While c <= 10
                            l_a = c_a + Dep(c)
                            While (position(l_a) = 0 AndAlso cp(l_a) = 1)
                                l_a = l_a + Dep(c)
                            End While
                            If (cp(l_a) = 1) Then
                                If (position(l_a) = 1000 * Coul) Then
                                    c_d = l_a
                                    Exit While
                                End If
                            End If
                            c += 1

                        End While

                    ' The king looks just one step along each of the same eight offsets.
                    Case "K"
                        c = 3
                        While c <= 10
                            If (position(c_a + Dep(c)) = 10000 * Coul) Then
                                c_d = c_a + Dep(c)
                                Exit While
                            End If
                            c += 1

                        End While

                End Select

            ElseIf n >= 4 Then
                ' Four or more characters means either a capture ("Nxe4", "exd5") when the second
                ' character is "x", or a disambiguated move ("Nbd2", "R1e2") otherwise. The target
                ' is always the last two characters, so "Nbxd2" is handled as disambiguated by
                ' "b".
                MyChar = Left(Chaine, 1)
                MyChar2 = Right(Left(Chaine, 2), 1)

                Chaine = Right(Chaine, 2)
                l = 22

                Do While (l < 100)
                    If Num2Alpha(l) = Chaine Then
                        c_a = l
                        Exit Do
                    End If
                    l += 1
                Loop
                ' Piece captures use the same searches as plain moves; Add_Move later finds what
                ' is taken from the target's contents.
                If MyChar2 = "x" Then


                    Select Case MyChar
                        Case "N"
                            c = 13
                            While c <= 20
                                If (position(c_a + Dep(c)) = 300 * Coul) Then
                                    c_d = c_a + Dep(c)
                                    Exit While
                                End If
                                c += 1

                            End While

                        Case "B"
                            c = 3
                            While c <= 6
                                l_a = c_a + Dep(c)
                                While (position(l_a) = 0 AndAlso cp(l_a) = 1)
                                    l_a = l_a + Dep(c)
                                End While
                                If (cp(l_a) = 1) Then
                                    If (position(l_a) = 310 * Coul) Then
                                        c_d = l_a
                                        Exit While
                                    End If
                                End If
                                c += 1
                            End While

                        Case "R"
                            c = 7
                            While c <= 10
                                l_a = c_a + Dep(c)
                                While (position(l_a) = 0 AndAlso cp(l_a) = 1)
                                    l_a = l_a + Dep(c)
                                End While
                                If (cp(l_a) = 1) Then
                                    If (position(l_a) = 500 * Coul) Then
                                        c_d = l_a
                                        Exit While
                                    End If
                                End If
                                c += 1

                            End While


                        Case "Q"
                            c = 3
                            While c <= 10
                                l_a = c_a + Dep(c)
                                While (position(l_a) = 0 AndAlso cp(l_a) = 1)
                                    l_a = l_a + Dep(c)
                                End While
                                If (cp(l_a) = 1) Then
                                    If (position(l_a) = 1000 * Coul) Then
                                        c_d = l_a
                                        Exit While
                                    End If
                                End If
                                c += 1

                            End While

                        Case "K"
                            c = 3
                            While c <= 10
                                If (position(c_a + Dep(c)) = 10000 * Coul) Then
                                    c_d = c_a + Dep(c)
                                    Exit While
                                End If
                                c += 1

                            End While

                        ' A first letter other than a piece letter means a pawn capture. The pawn
                        ' stands one step behind the target along Dep(3) or Dep(4) scaled by
                        ' -Coul, and it must sit on the file named by MyChar; l_d counts pawns
                        ' found on the wrong file.
                        Case Else
                            l_d = 0

                            c = 3
                            While c <= 4
                                If (position(c_a - Coul * Dep(c)) = 100 * Coul) Then
                                    c_d = c_a - Coul * Dep(c)

                                    If (Left(Num2Alpha(c_d), 1) = MyChar) Then
                                        Exit While
                                    Else
                                        l_d += 1
                                    End If
                                End If
                                c += 1

                            End While
                            ' l_d = 2 means both diagonals held a pawn on the wrong file, and c =
                            ' 5 means the loop ran out without a file match. c_d then keeps the
                            ' last wrong-file pawn found, if any, or else the value passed in.
                            If l_d = 2 Then
                                MsgBox("deux coups possibles et on ne trouve aucun pion !")
                            End If
                            If c = 5 Then
                                MsgBox("prise par pion non trouvée !")
                            End If
                    End Select

                Else

                    ' Here the second character disambiguates: a file letter sets l_d to 1-8, or a
                    ' rank digit sets n to 1-8, and the other stays 0. n is reused because the
                    ' length is no longer needed.
                    l_d = 0
                    n = 0

                    Select Case MyChar2
                        Case "a"
                            l_d = 1
                        Case "b"
                            l_d = 2
                        Case "c"
                            l_d = 3
                        Case "d"
                            l_d = 4
                        Case "e"
                            l_d = 5
                        Case "f"
                            l_d = 6
                        Case "g"
                            l_d = 7
                        Case "h"
                            l_d = 8
                        Case "1"
                            n = 1
                        Case "2"
                            n = 2
                        Case "3"
                            n = 3
                        Case "4"
                            n = 4
                        Case "5"
                            n = 5
                        Case "6"
                            n = 6
                        Case "7"
                            n = 7
                        Case "8"
                            n = 8
                    End Select

                    Select Case MyChar
                        Case "N"
                            c = 13
                            While c <= 20
                                If position(c_a + Dep(c)) = 300 * Coul Then
                                    ' A candidate is accepted when either its column equals l_d or
                                    ' its rank equals n.
                                    If l_d = Ncol(c_a + Dep(c)) OrElse n = Nlig(c_a + Dep(c)) Then
                                        c_d = c_a + Dep(c)
                                        Exit While
                                    End If
                                End If
                                c += 1

                            End While


                        Case "B"
                            c = 3
                            While c <= 6
                                l_a = c_a + Dep(c)
                                While (position(l_a) = 0 AndAlso cp(l_a) = 1)
                                    l_a = l_a + Dep(c)
                                End While
                                If (cp(l_a) = 1) Then
                                    If (position(l_a) = 310 * Coul) Then
                                        If l_d = Ncol(l_a) OrElse n = Nlig(l_a) Then
                                            c_d = l_a
                                            Exit While
                                        End If
                                    End If
                                End If
                                c += 1
                            End While


                        Case "R"
                            c = 7
                            While c <= 10
                                l_a = c_a + Dep(c)
                                While (position(l_a) = 0 AndAlso cp(l_a) = 1)
                                    l_a = l_a + Dep(c)
                                End While
                                If (cp(l_a) = 1) Then
                                    If (position(l_a) = 500 * Coul) Then
                                        If l_d = Ncol(l_a) OrElse n = Nlig(l_a) Then
                                            c_d = l_a
                                            Exit While
                                        End If
                                    End If
                                End If
                                c += 1

                            End While

                        ' Only knights, bishops and rooks are disambiguated. Any other letter
                        ' here, queen and king included, shows the target in a message box and
                        ' leaves c_d as passed in.
                        Case Else
                            MsgBox(Chaine)

                    End Select

                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Plays the move on position and updates Bitboard_ini to match by XORing HashPos2 keys of the
    ''' form piece*10 + trc(square). Every hash term is read before position changes, so the order
    ''' of the blocks below must stay. XORing keys 65 and 66 on every call flips the side to move.
    ''' </summary>
    Private Sub Add_Move(ByVal case_d As Integer, ByVal case_a As Integer, ByVal Coul As Integer)

        Dim cap As Integer

        ' A pawn reaching rank 1 or 8 is hashed out as a pawn and back in as a queen. Coul*1000*10
        ' is the queen key, e.g. 10000 + trc(case_a) for Coul = 1.
        If position(case_d) = 100 * Coul AndAlso (Nlig(case_a) = 1 OrElse Nlig(case_a) = 8) Then
            ' Cas d'une promotion
            If position(case_a) = 0 Then
                Bitboard_ini = Bitboard_ini Xor HashPos2(Coul * 1000 * 10 + trc(case_a)) Xor HashPos2(position(case_d) * 10 + trc(case_d)) Xor HashPos2(65) Xor HashPos2(66)
            Else
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_a) * 10 + trc(case_a)) Xor HashPos2(position(case_d) * 10 + trc(case_d)) Xor HashPos2(Coul * 1000 * 10 + trc(case_a)) Xor HashPos2(65) Xor HashPos2(66)
            End If
        Else

            ' Quiet move: the mover's key leaves the from square and enters the to square; empty
            ' squares contribute no term here.
            If position(case_a) = 0 Then
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_d) * 10 + trc(case_a)) Xor HashPos2(position(case_d) * 10 + trc(case_d)) Xor HashPos2(65) Xor HashPos2(66)
            Else
                ' Capture: the captured piece's key also leaves the target.
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_a) * 10 + trc(case_a)) Xor HashPos2(position(case_d) * 10 + trc(case_d)) Xor HashPos2(position(case_d) * 10 + trc(case_a)) Xor HashPos2(65) Xor HashPos2(66)
            End If

        End If

        ' A king moving two files is castling, +2 kingside and -2 queenside; the rook is moved
        ' after the king has been placed.
        If position(case_d) = 10000 * Coul Then
            If (case_a - case_d = 2) Then cap = 1 ' petit roque
            If (case_a - case_d = -2) Then cap = 2 ' grand roque
        End If

        ' P_e_P(0) is the square skipped by the opponent's double push, or 0 when the last move
        ' was not one.
        If (P_e_P(0) <> 0) Then
            ' En passant is a pawn moving diagonally into the empty skipped square, and it takes
            ' the pawn one rank behind that square. Example: black plays 86 to 66, so P_e_P(0) =
            ' 76; white moving from 65 or 67 (76 - 11, 76 - 9) to 76 removes the pawn at 66 along
            ' with its key.
            If case_d = P_e_P(0) - Coul * 9 AndAlso case_a = P_e_P(0) AndAlso position(case_d) = Coul * 100 AndAlso position(case_a) = 0 Then
                ' prise en passant
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(P_e_P(0) - 10 * Coul) * 10 + trc(P_e_P(0) - 10 * Coul))
                position(P_e_P(0) - 10 * Coul) = 0
            End If
            If case_d = P_e_P(0) - Coul * 11 AndAlso case_a = P_e_P(0) AndAlso position(case_d) = Coul * 100 AndAlso position(case_a) = 0 Then
                ' prise en passant
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(P_e_P(0) - 10 * Coul) * 10 + trc(P_e_P(0) - 10 * Coul))
                position(P_e_P(0) - 10 * Coul) = 0
            End If
        End If

        ' The move is applied only now, because the en passant test needed the target still empty
        ' and the pawn still on case_d.
        position(case_a) = position(case_d)
        position(case_d) = 0

        ' Promotion always yields a queen, matching the queen key hashed above.
        If position(case_a) = 100 * Coul Then ' cas de la promotion

            If Nlig(case_a) = 1 Or Nlig(case_a) = 8 Then
                position(case_a) = Coul * 1000
            End If

        End If

        ' A pawn advancing 20 (two ranks) records the skipped square for the next move's en
        ' passant test, and any other move clears it. Example: Coul = 1 from 35 to 55 gives (55 -
        ' 35) * 1 = 20, so P_e_P(0) = 45.
        If position(case_a) = 100 * Coul AndAlso (case_a - case_d) * Coul = 20 Then

            P_e_P(0) = case_a - 10 * Coul
        Else
            P_e_P(0) = 0
        End If

        ' Kingside, the rook jumps from case_a + 1 to case_a - 1; queenside, from case_a - 2 to
        ' case_a + 1. For example, king 26 to 28 moves the rook from 29 to 27.
        If cap = 1 Then
            Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_a + 1) * 10 + trc(case_a + 1)) Xor HashPos2(position(case_a + 1) * 10 + trc(case_a - 1))
            position(case_a - 1) = position(case_a + 1)
            position(case_a + 1) = 0
        ElseIf cap = 2 Then
            Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_a - 2) * 10 + trc(case_a - 2)) Xor HashPos2(position(case_a - 2) * 10 + trc(case_a + 1))
            position(case_a + 1) = position(case_a - 2)
            position(case_a - 2) = 0
        End If

    End Sub
    ''' <summary>
    ''' Chooses a book move for the side Comp in the current game position. It logs a depth-2
    ''' Alpha_Beta result, then tries every generated move and keeps those whose resulting key is in
    ''' Mybook2 and whose quiescence score is above -100. It draws one of them weighted by its book
    ''' count and sets IsInBook, which is False when nothing qualifies; c_d and c_a carry the
    ''' choice.
    ''' </summary>
    Public Sub NewReadBook(ByRef c_d As Integer, ByRef c_a As Integer)
        Dim Piece_d, i, j, nb_occ, Coul As Integer
        Dim Bitboard As Long
        Dim Piece_a, ep, Ro, alea, TestPromo As Integer
        Dim tb_From(80), tb_To(80), tb_Value(80) As Integer 'Pour stocker les listes des cases
        Dim tb_c_d(20), tb_c_a(20), Occ_sum(20) As Integer
        Dim coups_consideres(8) As Integer 'traitement des coups par priorité
        Dim nb_gen, null1, null2 As Integer
        Dim MoveChosen As String
        Coul = Comp

        Clear_Tables()
        Pos_Roi_Ini()

        ' The search and the generator work on fils, so fils gets a copy of the current position
        ' first.
        position.CopyTo(fils, 0)
        depth_max = 2
        max_d = depth_max + 9
        ' hist_bitboard(i_bouc - 1) is the current position's key. Past the first entry an unknown
        ' key leaves the book at once, while at the start the search runs even if the key is
        ' absent.
        Bitboard = hist_bitboard(i_bouc - 1)
        If i_bouc > 1 Then
            If (Mybook2.ContainsKey(Bitboard) = False) Then
                j = 0
                IsInBook = False
                Exit Sub
            End If
        End If

        ' This search result is only logged; c_d and c_a are overwritten by the book choice below.
        Dim val As Integer = Alpha_Beta(1, 1, -Infini, Infini, 0, 0, 0, True, 0, 0, 0, Bitboard)

        c_d = tab_best_variante1_from(1, 1)
        c_a = tab_best_variante1_to(1, 1)

        WriteLine(1, "Book_test : best move " & Num2Alpha(c_d) & Num2Alpha(c_a) & " Alpha_Beta search Value " & val)

        Clear_Tables()
        Pos_Roi_Ini()

        ' fils is recopied so Gen2 starts from the current position again after the search.
        position.CopyTo(fils, 0)

        Bitboard = hist_bitboard(i_bouc - 1)
        depth_max = 1

        ' Gen2 fills tb_From, tb_To and tb_Value with nb_gen moves, indexed from 1.
        Gen2(1, 1, nb_gen, tb_From, tb_To, tb_Value, null1, null2, 0, 0, coups_consideres)

        For i = 1 To nb_gen

            c_d = tb_From(i)
            c_a = tb_To(i)

            Piece_d = fils(c_d)
            Piece_a = fils(c_a)

            ' En passant is recognised as in Add_Move: this side's pawn moving to the empty
            ' skipped square.
            If (P_e_P(0) = c_a AndAlso Piece_d = 100 * Coul AndAlso Piece_a = 0) Then
                ep = 1
            Else
                ep = 0
            End If

            Ro = 0

            ' Proq(1) and Groq(1) hold the list index of a castling move; Ro passes 1 for kingside
            ' and 2 for queenside to UpdateBoard and MakeMove.
            If Proq(1) = i Then Ro = 1
            If Groq(1) = i Then Ro = 2

            UpdateBoard(Bitboard, 1, c_d, c_a, Piece_d, Piece_a, ep, Ro, Coul)

            ' After UpdateBoard, the key of the position this move leads to is read from
            ' hist_bitboard(i_bouc), the slot after the current position's key.
            If Mybook2.ContainsKey(hist_bitboard(i_bouc)) Then ' la possibilité est présente dans le book avec bitboard dans le bitboard actuel

                TestPromo = 0
                MakeMove(c_d, c_a, Piece_d, ep, Ro, Coul, 1, TestPromo)

                ' Quiescence is run from the opponent's side and negated to give the mover's view,
                ' and UnMakeMove restores the position before the next candidate.
                val = -Quiescence(-1, 0, -Infini, Infini, 0, 0, 0) ' 1 ply search pour evaluer le resultat du coup

                UnMakeMove(c_d, c_a, Piece_d, Piece_a, ep, Ro, Coul, 1)

                ' On ne prend pas en compte les positions de book qui perdent le pion
                If val > -100 Then
                    j += 1
                    nb_occ = Mybook2(hist_bitboard(i_bouc))
                    WriteLine(1, "BookMove : " & Num2Alpha(c_d) & Num2Alpha(c_a) & " , nb_occ = " & nb_occ & " , Val_Gen2 " & tb_Value(i) & " Val_Quiescente " & val)
                    ' Occ_sum is a running total, so kept move j owns the range Occ_sum(j-1)+1 to
                    ' Occ_sum(j); Occ_sum(0) stays 0.
                    Occ_sum(j) = Occ_sum(j - 1) + nb_occ
                    tb_c_a(j) = c_a
                    tb_c_d(j) = c_d
                End If

            Else
                ' On ne prend pas en compte la position si le bitboard est inconnu dans le book.
            End If

        Next i

        If j > 0 Then
            ' Draws a number from 1 to Occ_sum(j) and finds the range that holds it. Example:
            ' counts 5, 3 and 2 give totals 5, 8 and 10; alea = 7 falls in 6..8, so the second
            ' move is chosen, with chance 3/10.
            alea = CInt(Int(Rnd() * Occ_sum(j)) + 1.0F)
            For i = 1 To j
                If alea > Occ_sum(i - 1) Then
                    If alea <= Occ_sum(i) Then
                        Exit For
                    End If
                End If
            Next i
            c_d = tb_c_d(i)
            c_a = tb_c_a(i)

            MoveChosen = Num2Alpha(c_d) & Num2Alpha(c_a)


            ' Castling choices are recorded in Proq(1) and Groq(1) with i, the move's position in
            ' the kept list.
            If MoveChosen = "e1g1" Or MoveChosen = "e8g8" Then
                Proq(1) = i
            End If

            If MoveChosen = "e1c1" Or MoveChosen = "e8c8" Then
                Groq(1) = i
            End If

            IsInBook = True
        Else
            IsInBook = False
            WriteLine(1, "No more positions in book !")

        End If

    End Sub
    ''' <summary>
    ''' Fills HashPos2 with one random 64-bit key for each piece kind and colour on each on-board
    ''' square, keyed piece*10 + trc(square) to match Add_Move. It also adds an empty-square key
    ''' trc(square) and the two side-to-move keys. Add rejects a repeated key, so every resulting
    ''' key, 65 and 66 included, must be distinct.
    ''' </summary>
    Public Sub InitHash()
        Dim i As Integer
        Dim MaxRandom As Long = &H7FFFFFFFFFFFFFFFL
        ' Clearing first lets InitHash run again without Add failing on keys already present.
        If HashPos2.Count <> 0 Then HashPos2.Clear()

        For i = 22 To 99
            If (cp(i)) = 1 Then

                ' Each key is Rnd() scaled to the positive Long range, plus 0 or 1 from a second
                ' draw.
                HashPos2.Add(trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(1000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(3000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(3100 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(5000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(10000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(100000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))


                HashPos2.Add(-1000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(-3000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(-3100 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(-5000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(-10000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(-100000 + trc(i), CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2)))


            End If
        Next i

        HashPos2.Add(65, CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2))) 'white to move
        HashPos2.Add(66, CLng(Rnd() * MaxRandom) + CLng(Int(Rnd() * 2))) 'black to move

    End Sub

End Module
