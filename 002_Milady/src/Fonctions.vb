Module Fonctions
'> Converti une notation numérique en notation algébrique
    Function Num2Alpha(num_case As Integer) As String
        Return ChrW(96 + Ncol(num_case)) & Nlig(num_case)
    End Function
'Convert an Algebraic notion in a Numerical one
Sub Alpha2Num(ByVal Chaine_move As String, ByRef c_dep As Integer, ByRef c_arr As Integer)
'Algebraic Notion like "g2g3" or "e2g4"
    Dim prov As String
    ' Only the first four characters are read, so any suffix after the two squares is ignored.
    Chaine_move = Left(Chaine_move, 4)
    prov = Left(Chaine_move, 2)
    ' Squares use a 10-wide numbering where a1 = 22 and h8 = 99; "e2" gives 101 - 95 + (2 + 1) *
    ' 10 = 36.
    c_dep = AscW(Left(prov, 1)) - 95 + (CInt(Right(prov, 1)) + 1) * 10
    prov = Right(Chaine_move, 2)
    c_arr = AscW(Left(prov, 1)) - 95 + (CInt(Right(prov, 1)) + 1) * 10
End Sub
'Return a game position to the previous step
Sub Retour_Arriere()
    Dim position_copie(hist_bitboard.Length - 1) As Long
    Dim hist_copie() As String
    Dim A As Integer, B As Integer, coup As Integer, joueur As Integer
    Dim C_Comp As Integer = Comp, C_Comp_Tour As Integer = Comp_Tour
'Récupérer le contenu de la partie avant les moves non-joués
    ReDim hist_copie(history.Length - 1)
    history.CopyTo(hist_copie, 0)
    hist_bitboard.CopyTo(position_copie, 0)
'Revenir à une position initiale connue
    Initialisation_Milady()
    hist_copie.CopyTo(history, 0)
    position_copie.CopyTo(hist_bitboard, 0)
    ' Two plies make one move number; i_bouc = 3 gives Num_coup = 2.
    Num_coup = (i_bouc + 1) \ 2
    Comp = C_Comp : Comp_Tour = C_Comp_Tour
'Joue tous les coups de la partie
    joueur = 1
    For coup = 1 To i_bouc
        Alpha2Num(history(coup), B, A)
        ' A pawn going aside onto an empty square takes en passant the pawn beside it.
        If Math.Abs(position(B)) = 100 AndAlso position(A) = 0 AndAlso (A - B) Mod 10 <> 0 Then position(A - 10 * Math.Sign(A - B)) = 0
        If joueur = Comp Then ' --> si le player est un ordi
            ' A rook leaving its corner square removes castling on that side only.
            If position(B) * Comp = 500 Then
                If joueur = 1 Then
                    If B = 22 Then White_Can_LeftCastle = 0
                    If B = 29 Then White_Can_RightCastle = 0
                Else
                    If B = 92 Then Black_Can_LeftCastle = 0
                    If B = 99 Then Black_Can_RightCastle = 0
                End If
            End If
            position(A) = position(B)
            position(B) = 0
            If position(A) = 10000 * Comp Then
                If joueur = 1 Then
                    White_Can_LeftCastle = 0 : White_Can_RightCastle = 0
                Else
                    Black_Can_LeftCastle = 0 : Black_Can_RightCastle = 0
                End If
                ' Kingside castle: king 26 to 28, rook 29 to 27.
                If A = B + 2 Then 'mouvement de tour en cas de proque
                    position(A - 1) = position(A + 1) : position(A + 1) = 0
                    If joueur = 1 Then deja_Proque_Blanc = 1 Else deja_Proque_Noir = 1
                ElseIf A = B - 2 Then 'mouvement de tour en cas de groque
                    position(A + 1) = position(A - 2) : position(A - 2) = 0
                    If joueur = 1 Then deja_Groque_Blanc = 1 Else deja_Groque_Noir = 1
                End If
            End If
            If TestPromotion_pere() Then position(A) = 1000 * Comp
        Else
            If position(B) * Comp = -500 Then
                If joueur = 1 Then
                    If B = 22 Then White_Can_LeftCastle = 0
                    If B = 29 Then White_Can_RightCastle = 0
                Else
                    If B = 92 Then Black_Can_LeftCastle = 0
                    If B = 99 Then Black_Can_RightCastle = 0
                End If
            End If
            position(A) = position(B)
            position(B) = 0
            If position(A) = -10000 * Comp Then
                If joueur = 1 Then
                    White_Can_LeftCastle = 0 : White_Can_RightCastle = 0
                Else
                    Black_Can_LeftCastle = 0 : Black_Can_RightCastle = 0
                End If
                If A = B + 2 Then 'mouvement de tour en cas de proque
                    position(A - 1) = position(A + 1) : position(A + 1) = 0
                    If joueur = 1 Then deja_Proque_Blanc = 1 Else deja_Proque_Noir = 1
                ElseIf A = B - 2 Then 'mouvement de tour en cas de groque
                    position(A + 1) = position(A - 2) : position(A - 2) = 0
                    If joueur = 1 Then deja_Groque_Blanc = 1 Else deja_Groque_Noir = 1
                End If
            End If
            If TestPromotion_pere() Then position(A) = -1000 * Comp
        End If
        If Math.Abs(position(A)) = 100 AndAlso Math.Abs(A - B) = 20 Then P_e_P(0) = (A + B) \ 2 Else P_e_P(0) = 0
        joueur = -joueur
    Next
End Sub
''' <summary>
''' True when any pawn stands on the far back rank, not just the destination square.
''' </summary>
Function TestPromotion_pere() As Boolean
    Dim i As Integer
    For i = 22 To 29
        If position(i) = -100 Then Return True
    Next
    For i = 92 To 99
        If position(i) = 100 Then Return True
    Next
    Return False
End Function
End Module
