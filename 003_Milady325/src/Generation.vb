Module Generation

    ' Sort ordering for moves: the sum of the scores recorded by HH_new in HHs and their count in
    ' HHn, by the trc of both squares and by ply. The ply is the last index, so Increase_HH can
    ' grow it with ReDim Preserve.
    Private HHs(64, 64, 32) As Long
    Private HHn(64, 64, 32) As Integer

    ''' <summary>
    ''' The pseudo-legal moves of side CQJ on fils, from index 1, with the count in N: castling as a
    ''' king step of two squares, en passant onto P_e_P(depth - 1) outside null-move lines. Ord gets
    ''' the ordering score: captures first (most valuable victim, then least valuable attacker),
    ''' then promotions, then the history average of the move at this ply. c1, c2 and c3 end as the
    ''' number of captures, quiet moves and castles. Alpha is not used.
    ''' </summary>
    Public Sub [Gen2](ByVal Alpha As Integer, ByVal CQJ As Integer, ByVal depth As Integer, ByRef N As Integer, ByVal T_fr() As Integer, ByVal T_to() As Integer, ByVal Ord() As Integer, ByRef c1 As Integer, ByRef c2 As Integer, ByRef c3 As Integer, ByVal NullMove As Integer)
        Dim ii, de, king, d, a As Integer
        N = 0
        Pseudo_Moves(CQJ, depth, N, T_fr, T_to, Ord, False, NullMove = 0)
        c1 = 0
        For ii = 1 To N
            If fils(T_to(ii)) <> 0 Then
                c1 += 1
            ElseIf HHn(trc(T_fr(ii)), trc(T_to(ii)), depth) > 0 AndAlso Ord(ii) = 0 Then
                d = trc(T_fr(ii))
                a = trc(T_to(ii))
                Ord(ii) = CInt(HHs(d, a, depth) \ HHn(d, a, depth))
            End If
        Next
        c2 = N - c1

        ' Castling: the right still held, king and rook on their squares, the squares between
        ' empty, and the king neither in check nor passing an attacked square.
        c3 = 0
        de = Comp * CQJ
        king = 61 - de * 35
        If fils(king) = Roi * de AndAlso Echecs(CQJ) = 0 Then
            If (de = 1 AndAlso White_Can_RightCastle = 1 AndAlso deja_Proque_Blanc = 0) OrElse
               (de = -1 AndAlso Black_Can_RightCastle = 1 AndAlso deja_Proque_Noir = 0) Then
                If fils(king + 1) = 0 AndAlso fils(king + 2) = 0 AndAlso fils(king + 3) = Tou * de AndAlso Legal(CQJ, king, king + 1, 0) Then
                    Add_Move(N, T_fr, T_to, Ord, king, king + 2, 0)
                    c3 += 1
                End If
            End If
            If (de = 1 AndAlso White_Can_LeftCastle = 1 AndAlso deja_Groque_Blanc = 0) OrElse
               (de = -1 AndAlso Black_Can_LeftCastle = 1 AndAlso deja_Groque_Noir = 0) Then
                If fils(king - 1) = 0 AndAlso fils(king - 2) = 0 AndAlso fils(king - 3) = 0 AndAlso fils(king - 4) = Tou * de AndAlso Legal(CQJ, king, king - 1, 0) Then
                    Add_Move(N, T_fr, T_to, Ord, king, king - 2, 0)
                    c3 += 1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Captures only, with no en passant (MakeMoveQS2 does not take the pawn). A
    ''' capture that cannot lift the standing score Val to Alpha, even with two pawns to spare, is
    ''' listed with the score -Infini: Quiescence does not play it.
    ''' </summary>
    Public Sub [Gen2_Q](ByVal CQJ As Integer, ByRef N As Integer, ByVal fr() As Integer, ByVal [to]() As Integer, ByVal Tri() As Integer, ByVal Val As Integer, ByVal Alpha As Integer, ByVal Beta As Integer, ByVal depth As Integer)
        Dim ii As Integer
        N = 0
        Pseudo_Moves(CQJ, depth, N, fr, [to], Tri, True, False)
        For ii = 1 To N
            If Val + Math.Abs(fils([to](ii))) + 2 * Pio <= Alpha Then Tri(ii) = -Infini
        Next
    End Sub

    ''' <summary>
    ''' Every legal move of side CQJ, which is in check: an empty list means mate. No en passant,
    ''' which MakeMoveQS2 cannot play, and no castling, which check forbids.
    ''' </summary>
    Public Sub [Gen2_Q_Check](ByVal CQJ As Integer, ByRef N As Integer, ByVal fr() As Integer, ByVal [to]() As Integer, ByVal Tri() As Integer)
        Dim ii, Legal_N As Integer
        N = 0
        Pseudo_Moves(CQJ, 1, N, fr, [to], Tri, False, False)
        For ii = 1 To N
            If Legal(CQJ, fr(ii), [to](ii), 0) Then
                Legal_N += 1
                fr(Legal_N) = fr(ii)
                [to](Legal_N) = [to](ii)
                Tri(Legal_N) = Tri(ii)
            End If
        Next
        N = Legal_N
    End Sub

    ''' <summary>
    ''' Counts in legalmove the legal replies of side CQJ, which is in check, en passant included
    ''' outside null-move lines. GivesCheck is not used.
    ''' </summary>
    Public Sub Coup_Check(ByVal CQJ As Integer, ByVal depth As Integer, ByRef legalmove As Integer, ByVal NullMove As Integer, ByVal GivesCheck As Integer)
        Dim ii, N, Ep_Pawn, Coul As Integer
        Dim fr(128), [to](128), Tri(128) As Integer
        Coul = Comp * CQJ
        Pseudo_Moves(CQJ, depth, N, fr, [to], Tri, False, NullMove = 0)
        legalmove = 0
        For ii = 1 To N
            Ep_Pawn = 0
            If [to](ii) = P_e_P(depth - 1) AndAlso fils(fr(ii)) = Pio * Coul AndAlso fils([to](ii)) = 0 Then Ep_Pawn = [to](ii) - 10 * Coul
            If Legal(CQJ, fr(ii), [to](ii), Ep_Pawn) Then legalmove += 1
        Next
    End Sub

    ''' <summary>
    ''' The index of the highest Ord among i..N; the first one wins a tie. Nothing is swapped: the
    ''' caller does it.
    ''' </summary>
    Public Sub take_Next_Move(ByVal i As Integer, ByVal N As Integer, ByVal Ord() As Integer, ByRef Best As Integer)
        Dim ii As Integer
        Best = i
        For ii = i + 1 To N
            If Ord(ii) > Ord(Best) Then Best = ii
        Next
    End Sub

    Public Sub take_Next_MoveQS(ByVal i As Integer, ByVal N As Integer, ByVal Tri() As Integer, ByRef Best As Integer)
        take_Next_Move(i, N, Tri, Best)
    End Sub

    ''' <summary>
    ''' The index of the move c_d to c_a in the list; Best is left as it was when it is absent.
    ''' </summary>
    Public Sub take_Hash_Move(ByVal c_d As Integer, ByVal c_a As Integer, ByVal N As Integer, ByVal fr() As Integer, ByVal [to]() As Integer, ByRef Best As Integer)
        Dim ii As Integer
        For ii = 1 To N
            If fr(ii) = c_d AndAlso [to](ii) = c_a Then
                Best = ii
                Exit For
            End If
        Next
    End Sub

    Public Sub HH_new(ByVal c_d As Integer, ByVal c_a As Integer, ByVal ply As Integer, ByVal score As Integer)
        HHs(trc(c_d), trc(c_a), ply) += score
        HHn(trc(c_d), trc(c_a), ply) += 1
    End Sub

    Public Sub Increase_HH(ByVal d As Integer)
        ReDim Preserve HHs(64, 64, d), HHn(64, 64, d)
    End Sub

    Public Sub Clear_HH()
        Array.Clear(HHs, 0, HHs.Length)
        Array.Clear(HHn, 0, HHn.Length)
    End Sub

    ''' <summary>
    ''' The history average of the move at the root ply, for the log.
    ''' </summary>
    Public Function WriteHH(ByVal c_d As Integer, ByVal c_a As Integer) As Integer
        If HHn(trc(c_d), trc(c_a), 1) = 0 Then Return 0
        Return CInt(HHs(trc(c_d), trc(c_a), 1) \ HHn(trc(c_d), trc(c_a), 1))
    End Function

    ''' <summary>
    ''' The moves of side CQJ (colour Comp * CQJ) on fils, castling left out. Border squares hold 1,
    ''' so a piece of colour de is fils * de > 1 and an enemy fils * de &lt; 0 on a square that is
    ''' not 1. Pawns always promote to a queen, as in MakeMove.
    ''' </summary>
    Private Sub Pseudo_Moves(ByVal CQJ As Integer, ByVal depth As Integer, ByRef N As Integer, ByVal T_fr() As Integer, ByVal T_to() As Integer,
                             ByVal Ord() As Integer, ByVal Captures_Only As Boolean, ByVal With_Ep As Boolean)
        Dim ii, k, w, de, p, first, last As Integer
        Dim Slides As Boolean
        de = Comp * CQJ
        For ii = Cmin To Cmax
            p = fils(ii) * de
            If p > 1 Then
                If p = Pio Then
                    w = ii + 10 * de
                    If fils(w) = 0 AndAlso (Not Captures_Only) Then
                        Add_Move(N, T_fr, T_to, Ord, ii, w, 0)
                        ' The double step from the pawn's own second rank.
                        If (de = 1 AndAlso ii < 40 OrElse de = -1 AndAlso ii > 80) AndAlso fils(w + 10 * de) = 0 Then
                            Add_Move(N, T_fr, T_to, Ord, ii, w + 10 * de, 0)
                        End If
                    End If
                    For Each w In New Integer() {ii + 9 * de, ii + 11 * de}
                        If fils(w) <> 1 AndAlso fils(w) * de < 0 Then
                            Add_Move(N, T_fr, T_to, Ord, ii, w, p)
                        ElseIf With_Ep AndAlso w = P_e_P(depth - 1) AndAlso fils(w) = 0 Then
                            Add_Move(N, T_fr, T_to, Ord, ii, w, p)
                        End If
                    Next
                Else
                    ' Dep(3) to Dep(10) are the eight king and queen directions, 3 to 6 the
                    ' diagonals, 7 to 10 the lines, 13 to 20 the knight jumps.
                    Select Case p
                        Case Cav
                            first = 13 : last = 20 : Slides = False
                        Case Fou
                            first = 3 : last = 6 : Slides = True
                        Case Tou
                            first = 7 : last = 10 : Slides = True
                        Case Dam
                            first = 3 : last = 10 : Slides = True
                        Case Else
                            first = 3 : last = 10 : Slides = False
                    End Select
                    For k = first To last
                        w = ii + Dep(k)
                        Do
                            If fils(w) = 0 Then
                                If Not Captures_Only Then Add_Move(N, T_fr, T_to, Ord, ii, w, 0)
                            Else
                                If fils(w) <> 1 AndAlso fils(w) * de < 0 Then Add_Move(N, T_fr, T_to, Ord, ii, w, p)
                                Exit Do
                            End If
                            w += Dep(k)
                        Loop While Slides
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends one move. A capture, by a piece worth Attacker, is ordered above every quiet move:
    ''' first by the victim, then by the cheapest attacker. A pawn reaching the last rank comes
    ''' next. A full list takes no more moves: Quiescence hands Gen2_Q lists of 32.
    ''' </summary>
    Private Sub Add_Move(ByRef N As Integer, ByVal T_fr() As Integer, ByVal T_to() As Integer, ByVal Ord() As Integer,
                         ByVal c_d As Integer, ByVal c_a As Integer, ByVal Attacker As Integer)
        If N = UBound(T_fr) Then Return
        N += 1
        T_fr(N) = c_d
        T_to(N) = c_a
        Ord(N) = 0
        If Attacker <> 0 Then Ord(N) = 100000 + 10 * Math.Abs(fils(c_a)) - Attacker \ 10
        If Math.Abs(fils(c_d)) = Pio AndAlso (c_a > 91 OrElse c_a < 30) Then Ord(N) += 90000
    End Sub

    ''' <summary>
    ''' True when moving c_d to c_a (and taking the pawn on Ep_Pawn, when not 0) leaves the king of
    ''' side CQJ out of check. fils and the king squares are put back as they were.
    ''' </summary>
    Private Function Legal(ByVal CQJ As Integer, ByVal c_d As Integer, ByVal c_a As Integer, ByVal Ep_Pawn As Integer) As Boolean
        Dim Piece_d As Integer = fils(c_d)
        Dim Piece_a As Integer = fils(c_a)
        Dim Taken As Integer = fils(Ep_Pawn)
        Dim Roi_Ordi As Integer = Position_Roi_Ordi
        Dim Roi_Adver As Integer = Position_Roi_Adver
        fils(c_a) = Piece_d
        fils(c_d) = 0
        If Ep_Pawn <> 0 Then fils(Ep_Pawn) = 0
        If Piece_d * Comp = Roi Then Position_Roi_Ordi = c_a
        If Piece_d * Comp = -Roi Then Position_Roi_Adver = c_a
        Legal = Echecs(CQJ) = 0
        Position_Roi_Ordi = Roi_Ordi
        Position_Roi_Adver = Roi_Adver
        fils(Ep_Pawn) = Taken
        fils(c_d) = Piece_d
        fils(c_a) = Piece_a
    End Function

End Module
