' Builds, stores and uses an opening book keyed by position hashes. Create_Book replays the games
' of Milady.pgn through Decode_Move and Add_Move, which keep a board and an XOR hash in step. It
' counts how often each resulting hash occurs, then writes the frequent hashes and the random key
' table to Milady.book. LoadBook reads that file back into the same two tables. During play,
' NewReadBook keeps the generated moves whose child position is in the book and that pass a
' quiescence check, then draws one weighted by its count.
Imports System
Imports System.IO
Imports System.Collections

Module Book
    ''' <summary>
    ''' Running hash of the board that Create_Book replays. Add_Move XORs HashPos2 values into it
    ''' for every piece moved, captured or promoted, so it stays in step with position only while
    ''' each replayed move goes through Add_Move.
    ''' </summary>
    Dim Bitboard_ini As Long
    ''' <summary>
    ''' Book table mapping a position hash to the number of times a replayed half-move reached it.
    ''' Create_Book or LoadBook fills it, and NewReadBook only reads it.
    ''' </summary>
    Dim Mybook2 As New Dictionary(Of Long, Integer)

    ''' <summary>
    ''' Lines are parsed only while the full-move counter is below Nb_Moves - 4. With Nb_Moves = 20,
    ''' a line is started only while fewer than 16 moves are replayed, though that line can carry
    ''' the game past 16. Log output goes to file number 1, which must already be open for output;
    ''' it is closed and reused for Milady.book at the end.
    ''' </summary>
    Friend Sub Create_Book(ByVal Nb_Moves As Integer)
        Init_tables()
        Pos_Roi_Ini()
        ' Rnd is reseeded, so InitHash draws new keys on each build, and the book only makes sense
        ' alongside the key table saved with it.
        Randomize()
        InitHash()
        Dim ar As String
        'cree milady.bok ä patir de milady.pgn 
        Console.WriteLine("Creation de Milady.bok à partir du fichier Milady.pgn")
        FileOpen(2, "Milady.pgn", OpenMode.Input)
        Dim Result As Integer
        '0= game not over ;1 = win white ; -1 = win black ; 2 = draw' -2 == unknown 
        Dim stockstr() As String
        ReDim stockstr(20)
        Dim nb_parties_analy As Integer
        Dim nb_partieBlanc As Integer
        Dim nb_partieNoir As Integer
        Dim nb_partieNul As Integer
        Dim nb_partieInd As Integer
        nb_parties_analy = 0
        WriteLine(1, "***************************************************************")
        WriteLine(1, "****Creation de Milady.bok à partir du fichier Milady.pgn******")
        WriteLine(1, "***************************************************************")
        While (Not (EOF(2)))
            ' Lecture d'un enregistrement ...
            ar = LineInput(2)
            If EOF(2) Then
                Exit While
            End If
            ' Lines starting with "[" are PGN tags and are skipped. Any other line marks the start
            ' of a game, and the moves are read from the lines after it.
            If Left(ar, 1) <> "[" Then
                Result = 0
                nb_parties_analy += 1
                Dim Nb_Move As Integer = 0
                Dim nb_coup_fin As Integer = 0
                ' Each game starts from the initial board, and Cree_Pos gives the matching
                ' starting hash for Add_Move to update.
                Init_Position()
                Bitboard_ini = Cree_Pos()
                Console.WriteLine("n° " & nb_parties_analy)
                ' Lines are read until one ends in a result marker. That line's moves are not
                ' parsed, because Result is no longer 0 by the test below.
                Do While Result = 0
                    ar = LineInput(2)
                    Select Case (Right(ar, 3))
                        Case "1-0"
                            Result = 1
                            nb_partieBlanc += 1
                        Case "0-1"
                            Result = -1
                            nb_partieNoir += 1
                        Case "1/2"
                            Result = 2
                            nb_partieNul += 1
                        Case Else
                            If Right(ar, 1) = "*" Then
                                Result = -2
                                nb_partieInd += 1
                            End If
                    End Select
                    If Nb_Move < Nb_Moves - 4 Then
                        If Result = 0 Then
                            Dim long_num_coup As Integer
                            stockstr = Split(ar, " ")
                            'modif Milady 0.5 pour les num_coup=10
                            If Nb_Move < 9 Then
                                long_num_coup = 2
                            Else
                                long_num_coup = 3
                            End If
                            ' fin modif
                            Dim lm As Integer = 0
                            ' nb_coup_fin holds the move count at the start of the line, so 2 *
                            ' (Nb_Move - nb_coup_fin) indexes White's token and the next index
                            ' Black's. For "1.e4 e5 2.Nf3 Nc6", tokens 0 and 1 give move 1 and
                            ' tokens 2 and 3 give move 2; lm then reaches 2, half of the four
                            ' tokens, and the loop ends.
                            nb_coup_fin = Nb_Move
                            ' Parsing also stops at the first token whose prefix is not the next
                            ' move number.
                            While lm < 0.5 * stockstr.Length AndAlso (Left(stockstr(2 * (Nb_Move - nb_coup_fin)), long_num_coup) = CStr(Nb_Move + 1) & ".")
                                lm += 1
                                Dim longjunk As Integer = stockstr(2 * (Nb_Move - nb_coup_fin)).Length
                                stockstr(2 * (Nb_Move - nb_coup_fin)) = Right(stockstr(2 * (Nb_Move - nb_coup_fin)), longjunk - long_num_coup)
                                Dim C_dep, C_arr, k As Integer
                                Decode_Move(stockstr(2 * (Nb_Move - nb_coup_fin)), C_dep, C_arr, 1)
                                Add_Move(C_dep, C_arr, 1)
                                ' The count is for the position after White's move, keyed by the
                                ' hash Add_Move just updated. Transpositions from different games
                                ' add to the same entry.
                                If Mybook2.ContainsKey(Bitboard_ini) Then
                                    Mybook2(Bitboard_ini) = Mybook2(Bitboard_ini) + 1
                                Else
                                    Mybook2.Add(Bitboard_ini, 1)
                                End If
                                k = 2 * (Nb_Move - nb_coup_fin) + 1
                                ' A line that ends with White's move, or with a space after it,
                                ' ends here: Black's token is not on this line.
                                If k = stockstr.Length OrElse stockstr(k) = "" Then Exit While
                                'nouveau livre de Milady
                                Decode_Move(stockstr(k), C_dep, C_arr, -1)
                                Add_Move(C_dep, C_arr, -1)
                                If Mybook2.ContainsKey(Bitboard_ini) Then
                                    Mybook2(Bitboard_ini) = Mybook2(Bitboard_ini) + 1
                                Else
                                    Mybook2.Add(Bitboard_ini, 1)
                                End If
                                Nb_Move += 1
                                'modif Milady 0.5 pour les num_coup=10
                                If Nb_Move < 9 Then
                                    long_num_coup = 2
                                Else
                                    long_num_coup = 3
                                End If
                                'fin modif
                            End While
                        End If
                    End If
                Loop
            End If
        End While
        WriteLine(1, "***************************************************************")
        WriteLine(1, "************************Fin d'analyse**************************")
        WriteLine(1, "***************************************************************")
        WriteLine(1, "Nombre total de parties analysées " & nb_parties_analy)
        WriteLine(1, "Nb gains blancs " & nb_partieBlanc & ",Nb gains noirs " & nb_partieNoir & "Nb matchs nuls " & nb_partieNul & ",Nb parties indeterminees " & nb_partieInd)
        ' The percentages use floating division, so with no games read they come out as NaN
        ' instead of raising an error.
        WriteLine(1, "% gains blancs " & 100 * nb_partieBlanc / nb_parties_analy & ",% gains noirs " & 100 * nb_partieNoir / nb_parties_analy & "% matchs nuls " & 100 * nb_partieNul / nb_parties_analy & ",% parties indeterminees " & 100 * nb_partieInd / nb_parties_analy)
        WriteLine(1, "***************************************************************")
        FileClose(2)
        FileClose(1)
        ' Book layout: a "hash,count" line per position seen more than once, a line holding 0,
        ' then a "key,value" line per HashPos2 entry, as LoadBook reads it.
        FileOpen(1, "Milady.book", OpenMode.Output)
        Dim enumerator As System.Collections.IDictionaryEnumerator = Mybook2.GetEnumerator
        While enumerator.MoveNext
            nb_parties_analy = enumerator.Value
            ' nb_parties_analy is reused as a scratch count here; positions reached only once are
            ' dropped.
            If nb_parties_analy > 1 Then
                WriteLine(1, enumerator.Key, enumerator.Value)
            End If
        End While
        WriteLine(1, 0)
        ' The keys are saved because the stored hashes are only meaningful with these exact random
        ' values.
        enumerator = HashPos2.GetEnumerator
        While enumerator.MoveNext
            WriteLine(1, enumerator.Key, enumerator.Value)
        End While
        FileClose(1)
        Init_Position()
        Bitboard_ini = Cree_Pos()
        MsgBox(Bitboard_ini)
    End Sub

    ''' <summary>
    ''' Turns a SAN-style token for side Coul (1 White, -1 Black) into start square c_d and target
    ''' c_a. It finds the target through Num2Alpha, then searches from it for a piece of the named
    ''' kind and colour. Piece codes are 100 pawn, 300 knight, 310 bishop, 500 rook, 1000 queen and
    ''' 10000 king, negative for Black. If no piece matches, c_d is left as passed in.
    ''' </summary>
    Private Sub Decode_Move(ByVal Chaine As String, ByRef c_d As Integer, ByRef c_a As Integer, ByVal Coul As Integer)
        Dim L, passage, j1, i As Integer
        Dim Col_d As String

        L = Chaine.Length
        If Right(Chaine, 1) = "+" Then
            Chaine = Left(Chaine, L - 1)
            L = Chaine.Length
        End If
        ' Only a queen suffix is stripped; Add_Move turns any pawn reaching the last rank into a
        ' queen.
        If Right(Chaine, 2) = "=Q" Then
            'traitement partiel des promotions 
            Chaine = Left(Chaine, L - 2)
            L = Chaine.Length
        End If

        Select Case Chaine
            Case "o-o", "0-0", "O-O"
                ' Coul = 1 gives king square 61 - 35 = 26, with target 28 short or 24 long. Coul =
                ' -1 gives 96, with target 98 or 94.
                c_d = 61 - Coul * 35
                c_a = 63 - Coul * 35
                Exit Sub
            Case "o-o-o", "0-0-0", "O-O-O"
                c_d = 61 - Coul * 35
                c_a = 59 - Coul * 35
                Exit Sub
        End Select
        ' Two characters is a pawn push such as "e4". The pawn is taken from one rank behind (ten
        ' squares against the side's direction), or else from two ranks behind for a double step.
        If L = 2 Then
            For passage = 22 To 99
                If Num2Alpha(passage) = Chaine Then
                    c_a = passage
                    Exit For
                End If
            Next
            If position(c_a - Coul * 10) = Coul * 100 Then
                c_d = c_a - Coul * 10
            Else
                c_d = c_a - Coul * 20
            End If
        ElseIf L = 3 Then
            ' Three characters is a piece letter plus a target, such as "Nf3"; the first matching
            ' piece found is used.
            Col_d = Left(Chaine, 1)
            Chaine = Right(Chaine, 2)
            For passage = 22 To 99
                If Num2Alpha(passage) = Chaine Then
                    c_a = passage
                    Exit For
                End If
            Next
            Select Case Col_d
                Case "N"
                    For i = 13 To 20
                        If position(c_a + Dep(i)) = Coul * 300 Then
                            c_d = c_a + Dep(i)
                            Exit Sub
                        End If
                    Next
                Case "B"
                    ' Dep(3) to Dep(6) are diagonal steps and Dep(7) to Dep(10) straight ones, as
                    ' the queen's range 3 to 10 shows. Each ray is walked from the target over
                    ' squares holding 0, and the first non-empty square decides.
                    For j1 = 3 To 6
                        i = c_a + Dep(j1)
                        Do While position(i) = 0
                            i = i + Dep(j1)
                        Loop
                        If position(i) = Coul * 310 Then
                            c_d = i
                            Exit Sub
                        End If
                    Next
                Case "R"
                    For j1 = 7 To 10
                        i = c_a + Dep(j1)
                        Do While position(i) = 0
                            i = i + Dep(j1)
                        Loop
                        If position(i) = Coul * 500 Then
                            c_d = i
                            Exit Sub
                        End If
                    Next
                Case "Q"
                    For j1 = 3 To 10
                        i = c_a + Dep(j1)
                        Do While position(i) = 0
                            i = i + Dep(j1)
                        Loop
                        If position(i) = Coul * 1000 Then
                            c_d = i
                            Exit Sub
                        End If
                    Next
                Case "K"
                    For i = 3 To 10
                        If position(c_a + Dep(i)) = Coul * 10000 Then
                            c_d = c_a + Dep(i)
                            Exit Sub
                        End If
                    Next
            End Select
        ElseIf L >= 4 Then
            Dim Col_d_tempo As String
            Dim Colonne, ligne As Integer
            Dim tempo_bloc As Integer
            ' With four or more characters, Col_d is the first character (a piece letter or a
            ' pawn's file). Col_d_tempo is "x" for a capture such as "Bxe5" or "exd5", or a file
            ' or rank hint as in "Nbd7" or "R1e2". The target is the last two characters.
            Col_d = Left(Chaine, 1)
            Col_d_tempo = Right(Left(Chaine, 2), 1)
            Chaine = Right(Chaine, 2)
            For passage = 22 To 99
                If Num2Alpha(passage) = Chaine Then
                    c_a = passage
                    Exit For
                End If
            Next
            If Col_d_tempo = "x" Then
                Select Case Col_d
                    Case "N"
                        For i = 13 To 20
                            If position(c_a + Dep(i)) = Coul * 300 Then
                                c_d = c_a + Dep(i)
                                Exit Sub
                            End If
                        Next
                    Case "B"
                        For j1 = 3 To 6
                            i = c_a + Dep(j1)
                            Do While position(i) = 0
                                i = i + Dep(j1)
                            Loop
                            If position(i) = Coul * 310 Then
                                c_d = i
                                Exit Sub
                            End If
                        Next
                    Case "R"
                        For j1 = 7 To 10
                            i = c_a + Dep(j1)
                            Do While position(i) = 0
                                i = i + Dep(j1)
                            Loop
                            If position(i) = Coul * 500 Then
                                c_d = i
                                Exit Sub
                            End If
                        Next
                    Case "Q"
                        For j1 = 3 To 10
                            i = c_a + Dep(j1)
                            Do While position(i) = 0
                                i = i + Dep(j1)
                            Loop
                            If position(i) = Coul * 1000 Then
                                c_d = i
                                Exit Sub
                            End If
                        Next
                    Case "K"
                        For i = 3 To 10
                            If position(c_a + Dep(i)) = Coul * 10000 Then
                                c_d = c_a + Dep(i)
                                Exit Sub
                            End If
                        Next
                    Case Else
                        'prise par pion
                        tempo_bloc = 0
                        For i = 3 To 4
                            If position(c_a - Coul * (Dep(i))) = Coul * 100 Then
                                c_d = c_a - Coul * (Dep(i))
                                If Left(Num2Alpha(c_d), 1) = Col_d Then
                                    Exit Sub
                                Else
                                    tempo_bloc += 1
                                End If
                            End If
                        Next
                        ' tempo_bloc counts own pawns found on the wrong file, and i is 5 only
                        ' when the loop ended without an exit.
                        If tempo_bloc = 2 Then
                            MsgBox("deux coups possibles et on ne trouve aucun pion !")
                        End If
                        If i = 5 Then
                            MsgBox("prise par pion non trouvée !")
                        End If
                End Select
            Else
                ' Only one of Colonne or ligne is set from the hint, and a candidate is accepted
                ' when its file or its rank equals that hint.
                Colonne = 0
                ligne = 0
                Select Case Col_d_tempo
                    Case "a"
                        Colonne = 1
                    Case "b"
                        Colonne = 2
                    Case "c"
                        Colonne = 3
                    Case "d"
                        Colonne = 4
                    Case "e"
                        Colonne = 5
                    Case "f"
                        Colonne = 6
                    Case "g"
                        Colonne = 7
                    Case "h"
                        Colonne = 8
                    Case "1"
                        ligne = 1
                    Case "2"
                        ligne = 2
                    Case "3"
                        ligne = 3
                    Case "4"
                        ligne = 4
                    Case "5"
                        ligne = 5
                    Case "6"
                        ligne = 6
                    Case "7"
                        ligne = 7
                    Case "8"
                        ligne = 8
                End Select
                Select Case Col_d
                    Case "N"
                        For i = 13 To 20
                            If position(c_a + Dep(i)) = Coul * 300 Then
                                If (Colonne = Ncol(c_a + Dep(i))) OrElse (ligne = Nlig(c_a + Dep(i))) Then
                                    c_d = c_a + Dep(i)
                                    Exit Sub
                                End If
                            End If
                        Next
                    Case "B"
                        For j1 = 3 To 6
                            i = c_a + Dep(j1)
                            Do While position(i) = 0
                                i = i + Dep(j1)
                            Loop
                            If position(i) = Coul * 310 Then
                                If (Colonne = Ncol(i)) OrElse (ligne = Nlig(i)) Then
                                    c_d = i
                                    Exit Sub
                                End If
                            End If
                        Next
                    Case "R"
                        For j1 = 7 To 10
                            i = c_a + Dep(j1)
                            Do While position(i) = 0
                                i = i + Dep(j1)
                            Loop
                            If position(i) = Coul * 500 Then
                                If (Colonne = Ncol(i)) OrElse (ligne = Nlig(i)) Then
                                    c_d = i
                                    Exit Sub
                                End If
                            End If
                        Next
                    ' Hints are handled only for knights, bishops and rooks; for anything else the
                    ' target is shown in a message box and c_d is left unchanged.
                    Case Else
                        MsgBox(Chaine)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Plays a decoded move on position and updates Bitboard_ini, where the key for a piece on a
    ''' square is HashPos2(piece code × 10 + trc(square)). The hash terms and the castling and en
    ''' passant tests read the board before the move is applied, and the rook is moved afterwards.
    ''' Keys 65 and 66 are XORed on every call, flipping those components each half-move.
    ''' </summary>
    Private Sub Add_Move(ByVal case_d As Integer, ByVal case_a As Integer, ByVal Coul As Integer)
        Dim Flag_Roque As Integer
        ' On promotion, the pawn's key leaves case_d and a queen key (Coul × 10000 + trc) enters
        ' case_a. Any captured piece's key is XORed out as well.
        If position(case_d) = Coul * 100 AndAlso ((Nlig(case_a) = 1) OrElse (Nlig(case_a) = 8)) Then
            'promotion
            If position(case_a) = 0 Then
                Bitboard_ini = Bitboard_ini Xor HashPos2(Coul * 1000 * 10 + trc(case_a)) Xor HashPos2(position(case_d) * 10 + trc(case_d)) Xor HashPos2(65) Xor HashPos2(66)
            Else
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_a) * 10 + trc(case_a)) Xor HashPos2(position(case_d) * 10 + trc(case_d)) Xor HashPos2(Coul * 1000 * 10 + trc(case_a)) Xor HashPos2(65) Xor HashPos2(66)
            End If
        Else
            ' On an ordinary move, the mover's key is XORed out at case_d and in at case_a, and a
            ' captured piece's key at case_a is XORed out.
            If position(case_a) = 0 Then
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_d) * 10 + trc(case_a)) Xor HashPos2(position(case_d) * 10 + trc(case_d)) Xor HashPos2(65) Xor HashPos2(66)
            Else
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_a) * 10 + trc(case_a)) Xor HashPos2(position(case_d) * 10 + trc(case_d)) Xor HashPos2(position(case_d) * 10 + trc(case_a)) Xor HashPos2(65) Xor HashPos2(66)
            End If
        End If
        ' A king moving two squares is castling. +2 moves the rook from case_a + 1 to case_a - 1,
        ' so White's 26 to 28 takes the rook from 29 to 27. -2 moves it from case_a - 2 to case_a
        ' + 1.
        If position(case_d) = 10000 * Coul Then
            If case_a - case_d = 2 Then
                Flag_Roque = 1
            End If
            If case_a - case_d = -2 Then
                Flag_Roque = 2
            End If
        End If
        ' P_e_P(0) holds the square skipped by the last double step, or 0. A pawn reaching that
        ' empty square from 9 or 11 squares behind captures en passant, and the pawn ten squares
        ' behind the target is removed from board and hash.
        If P_e_P(0) <> 0 Then
            If case_d = P_e_P(0) - Coul * 9 AndAlso case_a = P_e_P(0) AndAlso position(case_d) = Coul * 100 AndAlso position(case_a) = 0 Then
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(P_e_P(0) - 10 * Coul) * 10 + trc(P_e_P(0) - 10 * Coul))
                position(P_e_P(0) - 10 * Coul) = 0
            End If
            If case_d = P_e_P(0) - Coul * 11 AndAlso case_a = P_e_P(0) AndAlso position(case_d) = Coul * 100 AndAlso position(case_a) = 0 Then
                Bitboard_ini = Bitboard_ini Xor HashPos2(position(P_e_P(0) - 10 * Coul) * 10 + trc(P_e_P(0) - 10 * Coul))
                position(P_e_P(0) - 10 * Coul) = 0
            End If
        End If
        position(case_a) = position(case_d)
        position(case_d) = 0
        If position(case_a) = Coul * 100 AndAlso (Nlig(case_a) = 1 OrElse Nlig(case_a) = 8) Then
            position(case_a) = Coul * 1000
        End If
        ' A double step of 20 squares records the skipped square, so White going from 35 to 55
        ' sets 45; any other move clears it.
        If position(case_a) = Coul * 100 AndAlso (case_a - case_d) * Coul = 20 Then
            P_e_P(0) = case_a - 10 * Coul

        Else
            P_e_P(0) = 0
        End If
        If Flag_Roque = 1 Then
            Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_a + 1) * 10 + trc(case_a + 1)) Xor HashPos2(position(case_a + 1) * 10 + trc(case_a - 1))
            position(case_a - 1) = position(case_a + 1)
            position(case_a + 1) = 0
        ElseIf Flag_Roque = 2 Then
            Bitboard_ini = Bitboard_ini Xor HashPos2(position(case_a - 2) * 10 + trc(case_a - 2)) Xor HashPos2(position(case_a - 2) * 10 + trc(case_a + 1))
            position(case_a + 1) = position(case_a - 2)
            position(case_a - 2) = 0
        End If
    End Sub

    ''' <summary>
    ''' Picks a book move for side Comp in the position hashed at hist_bitboard(i_bouc - 1), setting
    ''' c_d, c_a and IsInBook. Gen2 lists the root moves, and a move is kept when its child hash is
    ''' in Mybook2 and its quiescence score is above -100. One kept move is then drawn with
    ''' probability proportional to its book count.
    ''' </summary>
    Public Sub NewReadBook(ByRef c_d As Integer, ByRef c_a As Integer)
        Dim Bitboard_tempo As Long
        Dim Coul_IA As Integer
        Dim flagprisepassant As Boolean
        Dim Piece_d, nb_coups As Integer
        Dim Ro, Piece_a, mating_val As Integer
        Dim nb_occ, alea As Integer
        Dim r, nb_depart As Integer
        Dim tb_From(0 To 80), tb_To(0 To 80), done_pos, tb_Value(0 To 80) As Integer
        Dim tb_c_d(20) As Integer
        Dim tb_c_a(20) As Integer
        Dim Occ_sum(20) As Integer
        Coul_IA = Comp
        'on initialise les tables
        Clear_Tables()
        Pos_Roi_Ini()
        position.CopyTo(fils, 0)
        depth_max = 2 ' on fait une recherche ply à 2
        max_d = depth_max + 9
        Bitboard_tempo = hist_bitboard(i_bouc - 1)
        ' With i_bouc at 1 or below, the current position is not looked up before candidates are
        ' generated.
        If i_bouc > 1 AndAlso Not Mybook2.ContainsKey(Bitboard_tempo) Then
            nb_coups = 0
            IsInBook = False ' position not found
            Exit Sub
        End If
        Dim bufval, tmp As Integer
        bufval = Alpha_Beta(1, 1, -Infini, +Infini, 0, 0, 0, 0, Bitboard_tempo, 0)
        ' These results only go to the log; the candidate loop below overwrites c_d and c_a.
        c_d = tab_best_variante1_from(1, 1)
        c_a = tab_best_variante1_to(1, 1)
        WriteLine(1, "Book_test : best move " & Num2Alpha(c_d) & Num2Alpha(c_a) & " Alpha_Beta search Value " & bufval)
        Clear_Tables()
        Pos_Roi_Ini()
        position.CopyTo(fils, 0)
        Bitboard_tempo = hist_bitboard(i_bouc - 1)
        depth_max = 1

        Gen2(-Infini, 1, 1, nb_depart, tb_From, tb_To, tb_Value, mating_val, done_pos, tmp, 0)
        For r = 1 To nb_depart
            c_d = tb_From(r)
            c_a = tb_To(r)
            Piece_d = fils(c_d)
            Piece_a = fils(c_a)
            If P_e_P(0) = c_a AndAlso Piece_d = 100 * Coul_IA AndAlso Piece_a = 0 Then
                flagprisepassant = True
            Else
                flagprisepassant = False
            End If
            Ro = 0
            ' Ro 1 or 2 flags a king moving two squares right or left, the same castling rule
            ' Add_Move uses.
            If Piece_d = 10000 * Comp OrElse Piece_d = -10000 * Comp Then
                If c_a - c_d = 2 Then
                    Ro = 1
                End If
            End If
            If Piece_d = 10000 * Comp OrElse Piece_d = -10000 * Comp Then
                If c_d - c_a = 2 Then
                    Ro = 2
                End If
            End If
            ' The lookup below reads hist_bitboard(i_bouc), the slot after the current position,
            ' as the child position's hash.
            UpdateBoard(Bitboard_tempo, 1, c_d, c_a, Piece_d, Piece_a, flagprisepassant, Ro, Coul_IA)
            If Mybook2.ContainsKey(hist_bitboard(i_bouc)) Then
                Dim num_cap As Integer = 0
                MakeMove(c_d, c_a, Piece_d, flagprisepassant, Ro, Coul_IA, 1, num_cap)
                ' The move is made only for the quiescence call, whose score from the opponent's
                ' side is negated. It is then undone, so the next candidate starts from the same
                ' board.
                bufval = -Quiescence(-1, 2, -Infini, +Infini, 0, 0, False)
                UnMakeMove(c_d, c_a, Piece_d, Piece_a, flagprisepassant, Ro, Coul_IA, 1)
                If bufval > -100 Then
                    nb_coups += 1
                    nb_occ = Mybook2.Item(hist_bitboard(i_bouc))
                    WriteLine(1, "BookMove : " & Num2Alpha(c_d) & Num2Alpha(c_a) & " , nb_occ = " & nb_occ & " , Val_Gen2 " & tb_Value(r) & " Val_Quiescente " & bufval)
                    ' Occ_sum holds running totals, with Occ_sum(0) = 0. For example, counts
                    ' 5, 3 and 2 give 5, 8 and 10. At most 20 accepted moves fit in these tables.
                    Occ_sum(nb_coups) = Occ_sum(nb_coups - 1) + nb_occ
                    tb_c_a(nb_coups) = c_a
                    tb_c_d(nb_coups) = c_d
                End If ' fin du if sur quiescente
            End If ' fin du if sur contains
        Next r
        If nb_coups > 0 Then
            ' alea is uniform over 1 to Occ_sum(nb_coups). With totals 5, 8 and 10, alea = 7 lies
            ' in (5, 8] and selects the second move.
            alea = CInt(Int(Rnd() * Occ_sum(nb_coups)) + 1)
            For r = 1 To nb_coups
                If alea > Occ_sum(r - 1) AndAlso alea <= Occ_sum(r) Then
                    Exit For
                End If
            Next
            c_d = tb_c_d(r)
            c_a = tb_c_a(r)
            IsInBook = True
        Else
            IsInBook = False
            WriteLine(1, "No more positions in book !")
        End If
    End Sub

    ''' <summary>
    ''' Gives a random Long to each key piece code × 10 + trc(i), for every square from 22 to 99
    ''' whose position value is not 1. Each such square gets an empty key (code 0) and six white and
    ''' six black piece keys, which are the keys Add_Move reads. The board must be set up first,
    ''' because position is read here.
    ''' </summary>
    Public Sub InitHash()
        If HashPos2.Count <> 0 Then
            HashPos2.Clear()
        End If
        Dim range As Long = &H7FFFFFFFFFFFFFFF
        Dim i As Integer
        For i = 22 To 99
            If position(i) <> 1 Then 'x
                HashPos2.Add((trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2)))
                HashPos2.Add(1000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(pion blanc) partie decimale
                HashPos2.Add(3000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(chevalier blanc) partie decimale
                HashPos2.Add(3100 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(fou blanc) partie decimale
                HashPos2.Add(5000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(tour blanc) partie decimale
                HashPos2.Add(10000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(dame blanc) partie decimale
                HashPos2.Add(100000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(roi blanc) partie decimale
                HashPos2.Add(-1000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(pion noir)
                HashPos2.Add(-3000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(chevalier noir)
                HashPos2.Add(-3100 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(fou noir)
                HashPos2.Add(-5000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(tour noire)
                HashPos2.Add(-10000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(dame noire)
                HashPos2.Add(-100000 + (trc(i)), CLng(Rnd() * range) + CLng(Int(Rnd() * 2))) '(roi noir)
            End If
        Next i
        ' On ajoute les index de trait et de roque
        HashPos2.Add(65, CLng(Rnd() * range) + CLng(Int(Rnd() * 2)))   'trait partagé
        HashPos2.Add(66, CLng(Rnd() * range) + CLng(Int(Rnd() * 2)))  ' roque partagé

    End Sub


    ''' <summary>
    ''' Loads Milady.book into Mybook2 and HashPos2, but only when HashPos2 is empty. The lines
    ''' before the lone 0 are hash and count pairs, and the rest are key and value pairs, in the
    ''' layout Create_Book writes.
    ''' </summary>
    Public Sub LoadBook()
        Dim BookFile As System.IO.StreamReader
        Dim BookFileStream As System.IO.FileStream
        Dim lign() As String
        ReDim lign(1)
        If HashPos2.Count = 0 Then
            BookFileStream = New System.IO.FileStream("Milady.book", System.IO.FileMode.Open, System.IO.FileAccess.Read)
            BookFile = New System.IO.StreamReader(BookFileStream)
            BookFile.BaseStream.Seek(0, SeekOrigin.Begin)
            lign = Split(BookFile.ReadLine(), ",")
            Do While lign(0) <> "0"
                Mybook2.Add(CLng(lign(0)), CInt(lign(1)))
                lign = Split(BookFile.ReadLine(), ",")
            Loop
            Do While BookFile.Peek() > -1
                lign = Split(BookFile.ReadLine(), ",")
                HashPos2.Add(CInt(lign(0)), CLng(lign(1)))
            Loop
            BookFile.Close()
        End If
    End Sub

End Module
