''' <summary>
''' Builds an opening book by replaying the first moves of each game in Milady.pgn on the shared
''' board and counting how often each resulting position key occurs. Create_Book reads the file line
''' by line. It passes each move token to Decode_Move, which turns algebraic notation into from and
''' to squares by searching the current board, and then to Add_Move, which updates the key
''' Bitboard_ini and the arrays position and P_e_P. Both helpers must run in that order on each
''' half-move, because decoding reads the board as it stands before the move. Result statistics go
''' to file number 1, and Milady.book receives the counts in Mybook2, a 0 line and the HashPos2
''' table.
''' </summary>
Module Book

    ''' <summary>
    ''' File number 1 must already be open for output when this runs: the headers and statistics are
    ''' written to it, and it is then closed and reopened as Milady.book.
    ''' </summary>
    Friend Sub Create_Book()
        Init_tables()
        Pos_Roi_Ini()
        Randomize()
        InitHash()

        Console.WriteLine("Creation de Milady.bok à partir du fichier Milady.pgn")
        FileOpen(2, "Milady.pgn", OpenMode.Input)

        Dim coup As String
        Dim lacase_d, lacase_a As Integer

        Dim i, j, k As Integer
        Dim cpt_b, cpt_n, cpt_pat, cpt_part, cpt_nb_p As Integer

        Dim fin_p(20) As String

        Dim enu As System.Collections.IDictionaryEnumerator


        ' Games are replayed only while fewer than taillebook - 4 = 6 full moves have been
        ' counted; that check is made once per line, so a line begun under the limit is replayed
        ' to its end.
        Dim taillebook As Byte = 10
        Dim nb_coups As Integer

        Dim fin As Integer
        Dim lg_num As Integer

        Dim chaineE As String

        WriteLine(1, "***************************************************************")
        WriteLine(1, "****Creation de Milady.bok à partir du fichier Milady.pgn******")
        WriteLine(1, "***************************************************************")


        Dim str As String


        Do While Not EOF(2)

            str = LineInput(2)
            ' When EOF is reached right after a read, the loop stops before handling that line, so
            ' the file's last line is never examined.
            If EOF(2) Then Exit Do

            'lecture d'une partie
            If Left(str, 1) <> "[" Then

                ' Per-game state: i stays 0 until a result marker is seen, nb_coups counts
                ' completed full moves, and the board and its key Bitboard_ini are reset to the
                ' start position.
                i = 0
                cpt_nb_p += 1
                nb_coups = 0
                lg_num = 0
                Init_Position()
                Bitboard_ini = Cree_Pos()

                Console.WriteLine("n° " & cpt_nb_p)


                ' Each pass reads one more move-text line; the result markers 1-0, 0-1, 1/2 and *
                ' are tested on the line's last characters and set i to 1, -1, 2 or -2, which ends
                ' the game.
                Do While i = 0
                    str = LineInput(2)

                    chaineE = Right(str, 3)

                    If chaineE = "1-0" Then 'gain blancs
                        i = 1
                        cpt_b = cpt_b + 1

                    ElseIf chaineE = "0-1" Then 'gain noirs
                        i = -1
                        cpt_n = cpt_n + 1

                    ElseIf chaineE = "1/2" Then 'match nul
                        i = 2
                        cpt_pat = cpt_pat + 1

                    ElseIf Right(str, 1) = "*" Then 'partie non décidée
                        i = -2
                        cpt_part = cpt_part + 1

                    End If

                    ' A line on which the result is found is not replayed, because i is no longer
                    ' 0 by then.
                    If nb_coups < taillebook - 4 AndAlso i = 0 Then
                        fin_p = Split(str, " ")

                        ' lg_num is the length of the move-number prefix, such as "7." (2) or
                        ' "12." (3); nb_coups < 9 means the next number, nb_coups + 1, has one
                        ' digit.
                        If nb_coups < 9 Then
                            lg_num = 2
                        Else
                            lg_num = 3
                        End If

                        fin = 0
                        ' k holds nb_coups as it was when the line began, so 2 * (nb_coups - k)
                        ' indexes the white token of the current move within this line and the
                        ' next index holds black's token. Starting at nb_coups = 2 with "3.Nf3 Nc6
                        ' 4.Bb5", indices 0 and 1 are move 3 and index 2 is move 4.
                        k = nb_coups

                        'we reproduce the game moves
                        Do While fin < 0.5 * fin_p.Length AndAlso Left(fin_p(2 * (nb_coups - k)), lg_num) = CStr(nb_coups + 1) & "."

                            ' fin counts white moves taken from this line and is capped at half
                            ' the token count; the loop also stops as soon as the token at the
                            ' expected index does not start with the expected move number.
                            fin = fin + 1
                            j = fin_p(2 * (nb_coups - k)).Length
                            ' Strips the number prefix, so "3.Nf3" reaches Decode_Move as "Nf3".
                            fin_p(2 * (nb_coups - k)) = Right(fin_p(2 * (nb_coups - k)), j - lg_num)


                            ' Decoding must come before Add_Move, since Decode_Move looks for the
                            ' moving piece on the board before the move is played.
                            Decode_Move(fin_p(2 * (nb_coups - k)), lacase_d, lacase_a, 1)
                            Add_Move(lacase_d, lacase_a, 1)

                            ' Mybook2 counts how many times each position key is reached after a
                            ' half-move, across all replayed games; a key seen for the first time
                            ' starts at 1.
                            If Mybook2.Contains(Bitboard_ini) Then
                                Mybook2(Bitboard_ini) += 1
                            Else
                                Mybook2.Add(Bitboard_ini, 1)
                            End If

                            ' A line that ends with white's move, or with a space after it, ends
                            ' here: black's token is not on this line.
                            If 2 * (nb_coups - k) + 1 = fin_p.Length OrElse fin_p(2 * (nb_coups - k) + 1) = "" Then Exit Do

                            'Black move
                            coup = fin_p(2 * (nb_coups - k) + 1)
                            ' Black's move is decoded with colour -1, which reverses pawn
                            ' direction and the sign of the piece values searched for.
                            Decode_Move(coup, lacase_d, lacase_a, -1)
                            Add_Move(lacase_d, lacase_a, -1)

                            If Mybook2.Contains(Bitboard_ini) Then
                                Mybook2(Bitboard_ini) += 1
                            Else
                                Mybook2.Add(Bitboard_ini, 1)
                            End If

                            ' nb_coups advances only after black's move, so a line ending with
                            ' white's move leaves the same move number expected at the start of
                            ' the next line.
                            nb_coups = nb_coups + 1

                            If nb_coups < 9 Then
                                lg_num = 2
                            Else
                                lg_num = 3
                            End If


                        Loop

                    End If

                Loop
            End If

        Loop
        WriteLine(1, "***************************************************************")
        WriteLine(1, "************************Fin d'analyse**************************")
        WriteLine(1, "***************************************************************")
        WriteLine(1, "Nombre total de parties analysées " & cpt_nb_p)
        WriteLine(1, "Nb gains blancs " & cpt_b & ",Nb gains noirs " & cpt_n & "Nb matchs nuls " & cpt_pat & ",Nb parties indeterminees " & cpt_part)
        WriteLine(1, "% gains blancs " & (100 * cpt_b) / cpt_nb_p & ",% gains noirs " & (100 * cpt_n) / cpt_nb_p & "% matchs nuls " & (100 * cpt_pat) / (cpt_nb_p) & ",% parties indeterminees " & (100 * cpt_part) / (cpt_nb_p))

        WriteLine(1, "***************************************************************")

        FileClose(2)
        FileClose(1)

        ' Milady.book receives one key and count per distinct position, then a single 0, then
        ' every HashPos2 entry.
        FileOpen(1, "Milady.book", OpenMode.Output)

        enu = Mybook2.GetEnumerator()
        Do While enu.MoveNext

            WriteLine(1, enu.Key, enu.Value)
        Loop

        WriteLine(1, 0)

        enu = HashPos2.GetEnumerator()
        Do While enu.MoveNext

            WriteLine(1, enu.Key, enu.Value)
        Loop

        FileClose(1)

        ' The shared board is left at the start position rather than at the last replayed game,
        ' and its key is shown in a message box.
        Init_Position()
        Bitboard_ini = Cree_Pos()

        MsgBox(Bitboard_ini)

    End Sub

    ''' <summary>
    ''' Converts one move token into a from-square c_d and a to-square c_a for colour Coul (1 white,
    ''' -1 black) by finding a piece on the current board that can reach the target. Squares run
    ''' from 22 to 99, and Num2Alpha gives each one its algebraic name. Pieces are stored as colour
    ''' times 100, 310, 320, 500, 1000 or 10000. When no piece matches, c_d keeps the value the
    ''' caller passed in.
    ''' </summary>
    Private Sub Decode_Move(ByVal Chaine As String, ByRef c_d As Integer, ByRef c_a As Integer, ByVal Coul As Integer)
        Dim intZ, intS, col, lig As Integer
        Dim xs As String

        Dim Long_coup As Integer = Chaine.Length
        ' Only a trailing "+" and then a trailing "=Q" are removed; any other suffix stays in the
        ' token and changes its length.
        If Right(Chaine, 1) = "+" Then
            Chaine = Left(Chaine, Long_coup - 1)
            Long_coup = Chaine.Length
        End If

        If Right(Chaine, 2) = "=Q" Then
            Chaine = Left(Chaine, Long_coup - 2)
            Long_coup = Chaine.Length
        End If

        If Chaine = "o-o" Or Chaine = "0-0" Or Chaine = "O-O" Then
            ' Castling gives the king squares only: for white 61-35 = 26 to 28 (short) or 24
            ' (long), and for black 61+35 = 96 to 98 or 94. Add_Move moves the rook.
            c_d = 61 - Coul * 35 : c_a = 63 - Coul * 35
        ElseIf Chaine = "o-o-o" Or Chaine = "0-0-0" Or Chaine = "O-O-O" Then
            c_d = 61 - Coul * 35 : c_a = 59 - Coul * 35
        ElseIf Long_coup = 2 Then
            For intS = 22 To 99
                If Num2Alpha(intS) = Chaine Then c_a = intS : Exit For
            Next
            If position(c_a - Coul * 10) = 100 * Coul Then
                c_d = c_a - Coul * 10
            Else : c_d = c_a - Coul * 20
            End If
            Return
        ElseIf Long_coup = 3 Then


            ' For piece moves, the first character names the piece and the last two characters
            ' give the target square.
            xs = Left(Chaine, 1)
            Chaine = Right(Chaine, 2)

            For intS = 22 To 99
                If Num2Alpha(intS) = Chaine Then c_a = intS : Exit For
            Next
            Select Case xs
                Case "N"
                    ' Knight offsets are Dep(13) to Dep(20); the first square holding a knight of
                    ' this colour is taken, so when two knights qualify the first in table order
                    ' wins.
                    For intZ = 13 To 20
                        If position(c_a + Dep(intZ)) = 310 * Coul Then c_d = c_a + Dep(intZ) : Exit For
                    Next
                Case "B"
                    ' Sliders walk outward from the target, along Dep(3) to Dep(6) for a bishop,
                    ' Dep(7) to Dep(10) for a rook, or both for a queen, while squares are empty
                    ' and cp marks them as on the board. They then test whether the first occupied
                    ' square holds the piece.
                    For intS = 3 To 6
                        intZ = c_a + Dep(intS)
                        While position(intZ) = 0 AndAlso cp(intZ) = 1
                            intZ = intZ + Dep(intS)
                        End While
                        If cp(intZ) = 1 AndAlso position(intZ) = 320 * Coul Then c_d = intZ : Exit For
                    Next
                Case "R"
                    For intS = 7 To 10
                        intZ = c_a + Dep(intS)
                        While position(intZ) = 0 AndAlso cp(intZ) = 1
                            intZ = intZ + Dep(intS)
                        End While
                        If cp(intZ) = 1 AndAlso position(intZ) = 500 * Coul Then c_d = intZ : Exit For
                    Next
                Case "Q"
                    For intS = 3 To 10
                        intZ = c_a + Dep(intS)
                        While position(intZ) = 0 AndAlso cp(intZ) = 1
                            intZ = intZ + Dep(intS)
                        End While
                        If cp(intZ) = 1 AndAlso position(intZ) = 1000 * Coul Then c_d = intZ : Exit For
                    Next
                Case "K"
                    ' The king looks one step along each of the eight directions Dep(3) to
                    ' Dep(10).
                    For intZ = 3 To 10
                        If position(c_a + Dep(intZ)) = 10000 * Coul Then c_d = c_a + Dep(intZ) : Exit For
                    Next
            End Select
        ElseIf Long_coup >= 4 Then 'cas prio ou capture

            Dim Piece, Ligne As String
            Dim mycol, mylig As Integer
            ' In longer tokens, the first character is the piece letter or, for pawn captures, the
            ' pawn's file. The second is "x" or a file or rank that picks between two pieces, and
            ' the last two are the target; "Nbxd7" thus reads as knight, file b, target d7.
            Piece = Left(Chaine, 1)
            Ligne = Right(Left(Chaine, 2), 1)

            Chaine = Right(Chaine, 2)

            For intS = 22 To 99
                If Num2Alpha(intS) = Chaine Then c_a = intS : Exit For
            Next

            ' With "x" in second place, a capture is resolved exactly like a plain piece move,
            ' because the captured piece plays no part in the search.
            If Ligne = "x" Then

                Select Case Piece
                    Case "N"
                        For intZ = 13 To 20
                            If position(c_a + Dep(intZ)) = 310 * Coul Then c_d = c_a + Dep(intZ) : Exit For
                        Next
                    Case "B"
                        For intS = 3 To 6
                            intZ = c_a + Dep(intS)
                            While position(intZ) = 0 AndAlso cp(intZ) = 1
                                intZ = intZ + Dep(intS)
                            End While
                            If cp(intZ) = 1 AndAlso position(intZ) = 320 * Coul Then c_d = intZ : Exit For
                        Next
                    Case "R"
                        For intS = 7 To 10
                            intZ = c_a + Dep(intS)
                            While position(intZ) = 0 AndAlso cp(intZ) = 1
                                intZ = intZ + Dep(intS)
                            End While
                            If cp(intZ) = 1 AndAlso position(intZ) = 500 * Coul Then c_d = intZ : Exit For
                        Next
                    Case "Q"
                        For intS = 3 To 10
                            intZ = c_a + Dep(intS)
                            While position(intZ) = 0 AndAlso cp(intZ) = 1
                                intZ = intZ + Dep(intS)
                            End While
                            If cp(intZ) = 1 AndAlso position(intZ) = 1000 * Coul Then c_d = intZ : Exit For
                        Next
                    Case "K"
                        For intZ = 3 To 10
                            If position(c_a + Dep(intZ)) = 10000 * Coul Then c_d = c_a + Dep(intZ) : Exit For
                        Next
                    Case Else
                        'prise par pion
                        Dim cpt As Integer = 0
                        ' Pawn captures try both diagonals behind the target, c_a - Coul*Dep(3)
                        ' and c_a - Coul*Dep(4), and keep the pawn whose file letter matches the
                        ' token's first character; cpt counts pawns found on a different file.
                        intZ = 3
                        While intZ <= 4
                            If position(c_a - Coul * Dep(intZ)) = 100 * Coul Then
                                c_d = c_a - Coul * Dep(intZ)

                                If Left(Num2Alpha(c_d), 1) = Piece Then Exit While
                                cpt = cpt + 1
                            End If
                            intZ = intZ + 1
                        End While

                        If cpt = 2 Then MsgBox("deux coups possibles et on ne trouve aucun pion !")
                        If intZ = 2 Then
                            MsgBox("prise par pion non trouvée !")
                        End If

                End Select


            Else 'prise pieces par desambiguation par la colonne ou par la ligne
                ' Only one of mycol and mylig is set from the second character (a to h become 1 to
                ' 8, digits stay as they are); the other stays 0.
                mycol = 0
                mylig = 0

                Select Case Ligne
                    Case "a"
                        mycol = 1
                    Case "b"
                        mycol = 2
                    Case "c"
                        mycol = 3
                    Case "d"
                        mycol = 4
                    Case "e"
                        mycol = 5
                    Case "f"
                        mycol = 6
                    Case "g"
                        mycol = 7
                    Case "h"
                        mycol = 8
                    Case "1"
                        mylig = 1
                    Case "2"
                        mylig = 2
                    Case "3"
                        mylig = 3
                    Case "4"
                        mylig = 4
                    Case "5"
                        mylig = 5
                    Case "6"
                        mylig = 6
                    Case "7"
                        mylig = 7
                    Case "8"
                        mylig = 8
                End Select


                Select Case Piece
                    Case "N"
                        For intZ = 13 To 20
                            If position(c_a + Dep(intZ)) = 310 * Coul Then
                                If mycol = Ncol(c_a + Dep(intZ)) OrElse mylig = Nlig(c_a + Dep(intZ)) Then
                                    c_d = c_a + Dep(intZ) : Exit For
                                End If
                            End If
                        Next
                    Case "B"
                        For intS = 3 To 6
                            intZ = c_a + Dep(intS)
                            While position(intZ) = 0 AndAlso cp(intZ) = 1
                                intZ = intZ + Dep(intS)
                            End While
                            If cp(intZ) = 1 AndAlso position(intZ) = 320 * Coul Then
                                If mycol = Ncol(intZ) OrElse mylig = Nlig(intZ) Then c_d = intZ : Exit For
                            End If
                        Next
                    Case "R"
                        For intS = 7 To 10
                            intZ = c_a + Dep(intS)
                            While position(intZ) = 0 AndAlso cp(intZ) = 1
                                intZ = intZ + Dep(intS)
                            End While
                            If cp(intZ) = 1 AndAlso position(intZ) = 500 * Coul Then
                                If mycol = Ncol(intZ) OrElse mylig = Nlig(intZ) Then c_d = intZ : Exit For
                            End If
                        Next
                    ' Disambiguation is handled for knights, bishops and rooks only; any other
                    ' letter shows the target square in a message box and leaves c_d unchanged.
                    Case Else
                        MsgBox(Chaine)
                End Select
            End If

        End If

    End Sub

    ''' <summary>
    ''' Plays a decoded move on the shared board and keeps Bitboard_ini in step by XORing
    ''' square-piece terms out and in. Each key update reads position before the squares change, so
    ''' the order of the sections below matters. Because + binds tighter than Xor, each term is the
    ''' sum HashPos2(trc(square)) + HashPos2(piece).
    ''' </summary>
    Private Sub Add_Move(ByVal case_d As Integer, ByVal case_a As Integer, ByVal Coul As Short)
        Dim roque As Integer
        'mise a jour hashbook pp
        If position(case_d) = 100 * Coul Then
            If Nlig(case_a) = 1 OrElse Nlig(case_a) = 8 Then
                'promotion

                If position(case_a) = 0 Then
                    Bitboard_ini = _
                    Bitboard_ini Xor HashPos2(trc(case_a)) + HashPos2(CShort(1000 * Coul)) Xor HashPos2(trc(case_d)) + HashPos2(position(case_d)) Xor HashPos2(65) Xor HashPos2(66)
                Else
                    Bitboard_ini = _
                    Bitboard_ini Xor HashPos2(trc(case_a)) + HashPos2(position(case_a)) Xor HashPos2(trc(case_d)) + HashPos2(position(case_d)) Xor HashPos2(trc(case_a)) + HashPos2(CShort(Coul * 1000)) Xor HashPos2(65) Xor HashPos2(66)
                End If

                GoTo suite
            End If
        End If

        ' A quiet move shifts the piece's term from case_d to case_a; a capture also removes the
        ' captured piece's term from case_a.
        If position(case_a) = 0 Then
            ' HashPos2(65) and HashPos2(66) are XORed on every half-move, so the key also reflects
            ' whether an odd or even number of half-moves has been played.
            Bitboard_ini = _
            Bitboard_ini Xor HashPos2(trc(case_a)) + HashPos2(position(case_d)) Xor HashPos2(trc(case_d)) + HashPos2(position(case_d)) Xor HashPos2(65) Xor HashPos2(66)
        Else
            Bitboard_ini = _
            Bitboard_ini Xor HashPos2(trc(case_a)) + HashPos2(position(case_a)) Xor HashPos2(trc(case_d)) + HashPos2(position(case_d)) Xor HashPos2(trc(case_a)) + HashPos2(position(case_d)) Xor HashPos2(65) Xor HashPos2(66)


        End If


suite:

        'detection roque 
        If position(case_d) = 10000 * Coul Then
            ' A king move of two squares is castling, +2 for short and -2 for long; this is read
            ' while the king still stands on case_d.
            If case_a - case_d = 2 Then 'petit roque
                roque = 1
            End If

            If case_a - case_d = -2 Then 'grand roque
                roque = 2
            End If
        End If


        'gestion prise en passant

        If P_e_P(0) <> 0 Then

            ' P_e_P(0) holds the square a pawn passed over on the previous half-move, or 0. A pawn
            ' moving diagonally onto that empty square (offset 9 or 11 times Coul) captures en
            ' passant, so the pawn beside it at P_e_P(0) - 10*Coul is removed from the key and the
            ' board. The moving pawn itself was already hashed as a quiet move above.
            If case_d = P_e_P(0) - Coul * 9 AndAlso case_a = P_e_P(0) AndAlso position(case_d) = 100 * Coul AndAlso position(case_a) = 0 Then

                Bitboard_ini = _
                Bitboard_ini Xor HashPos2(trc(P_e_P(0) - 10 * Coul)) + HashPos2(position(P_e_P(0) - 10 * Coul))

                position(P_e_P(0) - 10 * Coul) = 0
            End If

            If case_d = P_e_P(0) - Coul * 11 AndAlso case_a = P_e_P(0) AndAlso position(case_d) = 100 * Coul AndAlso position(case_a) = 0 Then

                Bitboard_ini = _
                Bitboard_ini Xor HashPos2(trc(P_e_P(0) - 10 * Coul)) + HashPos2(position(P_e_P(0) - 10 * Coul))

                position(P_e_P(0) - 10 * Coul) = 0
            End If


        End If


        position(case_a) = position(case_d)
        position(case_d) = 0

        ' The board shows the promoted queen only after the move, matching the key update made
        ' earlier.
        If position(case_a) = 100 * Coul Then
            If Nlig(case_a) = 1 OrElse Nlig(case_a) = 8 Then
                position(case_a) = CShort(1000 * Coul)
            End If
        End If


        ' Only a two-rank pawn advance sets the en passant square to the square passed over. For
        ' example, a white pawn from 36 to 56 gives (56-36)*1 = 20 and P_e_P(0) = 46; every other
        ' move clears it.
        If position(case_a) = 100 * Coul AndAlso (case_a - case_d) * Coul = 20 Then
            P_e_P(0) = CByte(case_a - 10 * Coul)
        Else : P_e_P(0) = 0
        End If

        ' The rook moves after the king. Short castling takes it from case_a+1 to case_a-1 (white
        ' 29 to 27), long castling from case_a-2 to case_a+1 (white 22 to 25), with the same key
        ' update as a quiet move.
        If roque = 1 Then
            Bitboard_ini = Bitboard_ini Xor HashPos2(trc(case_a + 1)) + HashPos2(position(case_a + 1)) Xor HashPos2(trc(case_a - 1)) + HashPos2(position(case_a + 1))
            position(case_a - 1) = position(case_a + 1)
            position(case_a + 1) = 0
        ElseIf roque = 2 Then
            Bitboard_ini = Bitboard_ini Xor HashPos2(trc(case_a - 2)) + HashPos2(position(case_a - 2)) Xor HashPos2(trc(case_a + 1)) + HashPos2(position(case_a - 2))
            position(case_a + 1) = position(case_a - 2)
            position(case_a - 2) = 0
        End If

    End Sub

End Module
