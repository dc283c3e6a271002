Module Fonctions
    Function Num2Alpha(ByVal num_case As Integer) As String
        ' Column 1 maps to ChrW(97), "a"; the rank is appended as the text of Nlig.
        Return ChrW(96 + Ncol(num_case)) & Nlig(num_case)
        'Renvoie le n° de case de la notation alpha
    End Function
    ''' <summary>
    ''' Reads a four-character move such as "e2e4"; a fifth character is dropped. Example:
    ''' "e2e4" gives c_dep = (101-95) + 3*10 = 36 and c_arr = 6 + 5*10 = 56.
    ''' </summary>
    Sub Alpha2Num(ByVal Chaine_move As String, ByRef c_dep As Integer, ByRef c_arr As Integer)
        'Convertit le n° de case en notation alpha (a1...)à la notation numérique ( exemple a1=22;h1=29;a8=92;h8=99)
        Dim chaine As String
        Dim car As String
        If Chaine_move.Length = 5 Then Chaine_move = Left(Chaine_move, 4)
        chaine = Left(Chaine_move, 2)
        car = Left(chaine, 1)
        c_dep = AscW(car) - 95
        car = Right(chaine, 1)
        c_dep = c_dep + (CInt(car) + 1) * 10
        chaine = Right(Chaine_move, 2)
        car = Left(chaine, 1)
        c_arr = AscW(car) - 95
        car = Right(chaine, 1)
        c_arr = c_arr + (CInt(car) + 1) * 10
    End Sub

    Public Function Calc_MilliSecondes() As Integer
        ' Milliseconds since midnight, at most 86,399,999. The value restarts at 0 at
        ' midnight, so a difference taken across midnight comes out negative.
        Dim Instant As Date = Date.Now
        Return (Instant.Hour * 3600000) + (Instant.Minute * 60000) + (Instant.Second * 1000) + Instant.Millisecond
    End Function

    Sub Retour_Arriere()
        Dim c_arr, c_dep As Integer
        Dim C_Comp As Integer = Comp

        ' Indices 0 to 300; CopyTo throws if history holds more than 301 entries.
        Dim save_history(300) As String
        ' Two plies are taken back; the i_bouc plies left are replayed from the start.
        i_bouc -= 2
        ' history is kept aside across Initialisation_Milady so the replay reads the record as
        ' it was before that call.
        history.CopyTo(save_history, 0)
        Initialisation_Milady()
        save_history.CopyTo(history, 0)

        ' Each full move uses two history entries: white's at 2*coup-1 and black's at 2*coup,
        ' so the replay runs as if the engine played white. Move 3 reads entries 5 and 6.
        Comp = 1
        For coup As Integer = 1 To (i_bouc + 1) \ 2
            Comp_Tour = 1
            Alpha2Num(history(2 * (coup - 1) + 1), c_dep, c_arr)
            Proq(1) = 0
            Groq(1) = 0
            ' Castling tests run before the king is moved, and only when the target square is
            ' an empty board square (cp holds 1 on the board).
            If position(c_arr) = 0 AndAlso cp(c_arr) = 1 Then
                If TestGRoque(position, c_dep, c_arr, 1) = True Then
                    Groq(1) = 1
                End If
            End If
            If position(c_arr) = 0 AndAlso cp(c_arr) = 1 Then
                If TestPRoque(position, c_dep, c_arr, 1) = True Then
                    Proq(1) = 1
                End If
            End If
            position(c_arr) = position(c_dep)
            position(c_dep) = 0
            If Proq(1) = 1 Then
                ' Short castling: the rook goes from c_arr+1 to c_arr-1. King 26 to 28 moves
                ' the rook from 29 to 27.
                position(c_arr - 1) = position(c_arr + 1)
                position(c_arr + 1) = 0
            End If
            If Groq(1) = 1 Then
                ' Long castling: the rook goes from c_arr-2 to c_arr+1. King 26 to 24 moves
                ' the rook from 22 to 25.
                position(c_arr + 1) = position(c_arr - 2)
                position(c_arr - 2) = 0
            End If
            ' Checked after the move, so the pawn that has just reached the last rank is the
            ' one replaced.
            If TestPromotion_pere() = True Then
                position(c_arr) = Comp * 1000
            End If
            MajdejaPRoque(c_dep)
            MajdejaGRoque(c_dep)
            If 2 * coup > i_bouc Then Exit For
            Comp_Tour = -1
            Alpha2Num(history(2 * (coup - 1) + 2), c_dep, c_arr)
            If TestPRoque(position, c_dep, c_arr, -1) = True Then
                position(c_arr - 1) = position(c_arr + 1)
                position(c_arr + 1) = 0
                ' Once the other side castles, both of its flags are set, so Gen2 offers
                ' neither castling to it again.
                deja_P_roque_adver = 1
                deja_G_roque_adver = 1
            End If
            If TestGRoque(position, c_dep, c_arr, -1) = True Then
                position(c_arr + 1) = position(c_arr - 2)
                position(c_arr - 2) = 0
                deja_P_roque_adver = 1
                deja_G_roque_adver = 1
            End If
            MajdejaPRoque(c_dep)
            MajdejaGRoque(c_dep)


            position(c_arr) = position(c_dep)
            position(c_dep) = 0
            If TestPromotion_pere() = True Then
                position(c_arr) = -1000 * Comp
            End If

            Comp_Tour = 1

        Next
        Comp = C_Comp
        ' The replay ran with white as the engine: when the engine plays black, its castling flags
        ' are black's, and the user's are white's.
        If C_Comp = -1 Then
            Dim P_roque As Byte = deja_Proq, G_roque As Byte = deja_Groq
            deja_Proq = deja_P_roque_adver : deja_Groq = deja_G_roque_adver
            deja_P_roque_adver = P_roque : deja_G_roque_adver = G_roque
        End If
        ' A double step as the last ply left opens en passant to the reply.
        If i_bouc > 0 Then
            Alpha2Num(history(i_bouc), c_dep, c_arr)
            If Math.Abs(position(c_arr)) = 100 AndAlso Math.Abs(c_arr - c_dep) = 20 Then P_e_P(0) = (c_arr + c_dep) \ 2
        End If
    End Sub
    ''' <summary>
    ''' True when a -100 stands on 22..29 or a 100 stands on 92..99, the first and last ranks in
    ''' this numbering.
    ''' </summary>
    Function TestPromotion_pere() As Boolean
        For i As Byte = 22 To 29
            If position(i) = -100 Then Return True
        Next
        For i As Byte = 92 To 99
            If position(i) = 100 Then Return True
        Next
        Return False
    End Function
End Module
