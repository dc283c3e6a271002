' Runs the chess engine's main program. It reads Milady.cfg, then does one of two things: it
' speaks an xboard-style text protocol on standard input and output, or, when the interface name
' is Console, it runs one test batch named in the config and ends. In protocol mode Main gathers
' commands until the otim line, derives a per-move time from both clocks, then takes the next line
' as go or as the opponent's move and lets Think play. Set_Position and Initialisation_Milady set
' the board, castling flags, the side fields Comp and Comp_Tour and the ply counter i_bouc, all
' shared through Search. Cree_Pos hashes the board with the HashPos2 table that LoadBook fills
' once from Milady.book.
Imports System.Math
Imports System.IO

Module Program

    ''' <summary>
    ''' Time budget in milliseconds. It is set by level from the base time, may be replaced by the
    ''' bands applied after otim, and is divided by Leve into Search.TimePerMove.
    ''' </summary>
    Dim Temps_total As Int32




    Sub Main()


        Dim [Continue] As Boolean = True
        Dim TexteTmp(2) As String
        Dim Analyse_Mode, Force_Mode As Boolean
        Dim Ligne_cfg, Sym_FEN As String
        Dim Ligne(4) As String
        Dim c_dep, c_arr As Integer
        Dim Mot_cle, Console_Line As String
        Dim TempsRest As Int32
        ' Moves per time control: 60 until a level command gives another, and level 0 also gives
        ' 60.
        Dim Leve As Int32 = 60
        Dim Opp_Time, My_Time As Int32

        GC.Collect()

        ' File channels are numbered: 1 is the log, open until quit; 3 is Milady.cfg; 4 is used by
        ' SetPerso while 1 and 3 are still open, so the three numbers must stay distinct.
        FileOpen(1, "Logfile.log", OpenMode.Output)
        WriteLine(1, "***********************************")
        WriteLine(1, "**********ouverture fichier********")
        WriteLine(1, "***********************************")

        ' The config is read by position: two lines are skipped, the third is the interface name,
        ' and the fourth and fifth hold the null-move and debug flags as their third
        ' space-separated word, so a line NullMove = True gives TexteTmp(2) = True.
        FileOpen(3, "Milady.cfg", OpenMode.Input)
        LineInput(3)
        LineInput(3)
        Ligne_cfg = LineInput(3)

        TexteTmp = Split(LineInput(3))
        Search.AllowNullMove = CBool(TexteTmp(2))

        TexteTmp = Split(LineInput(3))
        Search.Debug = CBool(TexteTmp(2))

        WriteLine(1, "Nom interface " & Ligne_cfg)
        WriteLine(1, "Debug = " & Search.Debug & " NullMove " & Search.AllowNullMove)

        ' Console skips the protocol entirely and jumps to the test runner at label 100.
        If Ligne_cfg = "Console" Then GoTo 100

        ' Config lines after the flags, up to the ***** marker, may select a personality; other
        ' keywords are ignored here.
        Init_Connection()
        Do Until EOF(3)
            Ligne_cfg = LineInput(3)
            Mot_cle = Left(Ligne_cfg, 5)
            Select Case Mot_cle
                Case "Perso"
                    SetPerso(Ligne_cfg)
                Case "*****"
                    Exit Do
            End Select
        Loop
        FileClose(3)

        ' One pass per engine move, until the ply counter reaches 500, after which Main returns.
        Do While Search.i_bouc < 500
            Console_Line = System.Console.ReadLine()
            [Continue] = True

            ' Commands are handled until otim, and the first four characters pick the case: level
            ' 40 5 0 matches leve, while a bare go matches nothing and falls to Case Else, where
            ' its length of 2 keeps it from being applied.
            Do While [Continue]
                ' The end of standard input ends the engine, as quit does.
                If Console_Line Is Nothing Then Console_Line = "quit"
                WriteLine(1, Console_Line)
                Mot_cle = Left(Console_Line, 4)
                Select Case Mot_cle
                    Case "acce"
                    Case "new"
                        If Force_Mode Then Force_Mode = False
                        Search.i_bouc = 0
                        Initialisation_Milady()
                    Case "quit"
                        FileClose(1)
                        End
                    Case "exit"
                        Analyse_Mode = False
                    Case "forc"
                        ' force sets force mode, however often it comes; new ends it.
                        Force_Mode = True
                    Case "go  "
                    Case "."
                    Case "leve"
                        Ligne = Split(Console_Line)
                        If CInt(Ligne(1)) = 0 Then
                            Leve = 60
                        Else
                            Leve = CInt(Ligne(1))
                        End If
                        ' The second argument is base minutes, or minutes:seconds, kept in ms:
                        ' "level 40 5 0" gives 300000 and "level 40 0:30 0" 30000.
                        Ligne = Split(Ligne(2), ":")
                        Temps_total = CInt(Ligne(0)) * 60 * 1000
                        If Ligne.Length > 1 Then Temps_total += CInt(Ligne(1)) * 1000
                    Case "time"
                        TexteTmp = Split(Console_Line)
                        ' time and otim give centiseconds; multiplying by 10 stores milliseconds,
                        ' so time 30000 becomes 300000.
                        My_Time = CInt(TexteTmp(1)) * 10
                    Case "otim"
                        [Continue] = False
                        TexteTmp = Split(Console_Line)
                        Opp_Time = CInt(TexteTmp(1)) * 10
                        Exit Do
                    Case "?   "
                    Case "anal"
                        Analyse_Mode = True
                        ' Analysis allows 900000 ms per move, and the occupied squares are logged
                        ' before the search starts.
                        Search.TimePerMove = 900000
                        Take_Side_To_Move()

                        For l1 As Integer = 22 To 99
                            If Search.position(l1) <> 0 Then WriteLine(1, CStr(l1) & " " & CStr(Search.position(l1)))
                        Next

                        Think.Think1()
                    Case "draw"
                    Case "setb"
                        Initialisation_Milady()

                        Sym_FEN = ""
                        ' Drops the nine characters of setboard and its space;
                        ' Initialisation_Milady runs first, so flags and counters are reset before
                        ' the FEN is loaded.
                        Set_Position(Right(Console_Line, Console_Line.Length - 9), Sym_FEN)

                        Ecriture_board("********** Analyse  **********")
                        WriteLine(1, "********** Analyse  **********")
                    Case "edit"
                    Case "undo"
                        ' With nothing played the game is left as it is.
                        If Search.i_bouc > 0 Then
                            ' Comp_Tour is flipped only around Retour_Arriere, so that call sees
                            ' the other turn; Comp_Tour ends unchanged while Comp stays flipped.
                            Search.i_bouc -= 1
                            Search.Comp_Tour = -Search.Comp_Tour
                            Retour_Arriere()
                            Search.Comp = -Search.Comp
                            Search.Comp_Tour = -Search.Comp_Tour
                        Else
                            System.Console.WriteLine("Error")
                        End If
                    Case "remo"
                        ' Going back two plies leaves the same side to move, so Comp and Comp_Tour
                        ' are left alone here, unlike undo.
                        If Search.i_bouc > 1 Then
                            Search.i_bouc -= 2
                        Else
                            System.Console.WriteLine("Error")
                        End If
                        Retour_Arriere()

                    Case Else '"e2e4"
                        If Force_Mode OrElse Analyse_Mode Then
                            ' Only four-character moves are applied, and only while Force_Mode or
                            ' Analyse_Mode is set.
                            If Console_Line.Length = 4 Then

                                ' Both indices must lie from 22 to 99, the range Set_Position
                                ' fills (a1 is 22, h8 is 99). A five-character move such as e7e8q
                                ' is not applied here.
                                Alpha2Num(Console_Line, c_dep, c_arr)

                                If c_dep > 21 AndAlso c_dep < 100 AndAlso c_arr > 21 AndAlso c_arr < 100 Then

                                    Search.i_bouc += 1
                                    ' Comp is flipped when the ply before was the opponent's too
                                    ' (Comp_Tour 1), so the mover is always the opponent.
                                    If Search.Comp_Tour = 1 Then Search.Comp = -Search.Comp
                                    Search.Comp_Tour = -1

                                    Think.Coup_Adverse(Console_Line)
                                End If


                            End If

                        End If

                End Select
                Console_Line = System.Console.ReadLine
            Loop
            ' TempsRest weighs the clock lead. With 300000 ms against 200000 it is 2*300000-200000
            ' = 400000; with 60000 against 90000 it is 60000 + (-30000)\2 = 45000.
            If My_Time > Opp_Time Then
                TempsRest = 2 * My_Time - Opp_Time
            Else
                TempsRest = My_Time + (My_Time - Opp_Time) \ 2
            End If

            ' The bands run in order and later ones win. The upper three need Num_coup above 3,
            ' and the lower four always apply. 400000 at move 4 gives 1200000 (30000 ms per move
            ' with Leve 40); 45000 gives 90000. At move 3 or earlier with TempsRest of 300000 or
            ' more, the level value stays.
            If TempsRest > 180000 AndAlso Search.Num_coup > 3 Then Temps_total = 1200000

            If TempsRest > 1800000 AndAlso Search.Num_coup > 3 Then Temps_total = 3600000

            If TempsRest > 3600000 AndAlso Search.Num_coup > 3 Then Temps_total = 14000000

            If TempsRest < 300000 Then Temps_total = 900000
            If TempsRest < 180000 Then Temps_total = 300000
            If TempsRest < 60000 Then Temps_total = 90000
            If TempsRest < 10000 Then Temps_total = 20000
            ' Without a level command Leve is 60, as for a move count of 0. With Leve 40 and
            ' Temps_total 300000 ms, each move gets 7500 ms.
            Search.TimePerMove = Temps_total \ Leve

            ' The line right after otim bypasses the command switch and is taken as either go or a
            ' move.
            Console_Line = System.Console.ReadLine()

            ' "go" means the engine moves now, playing the side to move: it changes sides only when
            ' the turn is not its own (after new or its own move), not after setboard or force
            ' moves. Anything else is the opponent's move, followed at once by the engine's reply,
            ' one ply each.
            If Console_Line = "go" Then
                Take_Side_To_Move()
                Think.Think1()
            Else
                Search.i_bouc += 1
                Think.Coup_Adverse(Console_Line)
                Search.i_bouc += 1
                Think.Think1()
            End If

        Loop
        Exit Sub

100:
        ' Config lines are read in order: Perso lines set the personality, and the first test
        ' keyword runs its batch, shows a message box and ends the process. Mot_cle is the first
        ' five characters, so WAC, LCT2 and ECM match only a line that is exactly that word.
        Do Until EOF(3)
            Ligne_cfg = LineInput(3)
            Mot_cle = Left(Ligne_cfg, 5)

            Select Case Mot_cle
                Case "Manua"
                    TexteTmp = Split(Ligne_cfg)
                    ' The third space-separated word names the position file, and .fen is
                    ' appended.
                    TestManual(TexteTmp(2) & ".fen")
                    MsgBox("Test Manual")
                    End
                Case "Combi"
                    TestCombi()
                    MsgBox("Test Combinaisons")
                    End
                Case "Tests"
                    TestTests()
                    MsgBox("Positions Test")
                    End
                Case "Perft"
                    TestPerft()
                    MsgBox("Test Perft")
                    End
                Case "Final"
                    TestFinales()
                    MsgBox("Finales")
                    End
                Case "FastM"
                    TestFastMates()
                    MsgBox("FastMates")
                    End
                Case "NewIQ"
                    TestIQ()
                    MsgBox("NewIQ")
                    End
                Case "WAC"
                    TestWAC()
                    MsgBox("WAC")
                    End
                Case "NullM"
                    TestNullMoves()
                    MsgBox("NullMoves")
                    End
                Case "WCSAC"
                    TestWCSAC()
                    MsgBox("WCSAC")
                    End
                Case "BT263"
                    TestBT2630()
                    MsgBox("BT2630")
                    End
                Case "LCT2"
                    TestLCT2()
                    MsgBox("LCT2")
                    End
                Case "ECM"
                    TestECM()
                    MsgBox("ECM")
                    End
                Case "Echec"
                    TestMats()
                    MsgBox("Test Mats")
                    End
                Case "NewBo"
                    ' The last two characters of the line are read as the number passed to
                    ' Create_Book.
                    Create_Book(CInt(Right(Ligne_cfg, 2)))
                    MsgBox("Create_Book")
                    End
                Case "Perso"
                    SetPerso(Ligne_cfg)
                Case "*****"
                    Exit Do
            End Select
        Loop
        FileClose(3)

        ' Reached only when no test keyword comes before ***** or the end of the file.
        Search.i_bouc = 0

    End Sub

    ''' <summary>
    ''' For go and analyze: the engine takes the side to move, changing sides when the turn is not
    ''' its own (Comp_Tour -1), and its ply.
    ''' </summary>
    Sub Take_Side_To_Move()
        If Search.Comp_Tour = -1 Then
            Search.Comp = -Search.Comp
            Search.Comp_Tour = -Search.Comp_Tour
        End If
        ' i_bouc counts plies, and the engine's ply is counted before Think1 runs.
        Search.i_bouc += 1
    End Sub

    Sub Init_Connection()
        ' The first two lines from the GUI are read and discarded unchecked. The reply asks for
        ' setboard and analyze, turns off the color commands with colors=0, and ends feature
        ' negotiation with done=1.
        System.Console.ReadLine()
        System.Console.ReadLine()

        System.Console.WriteLine("feature setboard=1 analyse=1 colors=0 done=1")

    End Sub

    Sub Ecriture_board(ByVal OutputString As String)
        ' Ends with a bare line feed rather than the platform newline.
        System.Console.Write(OutputString & vbLf)

    End Sub

    ''' <summary>
    ''' Loads a FEN into the board array and returns in Sym_FEN the color-mirrored FEN: ranks
    ''' reversed, piece case swapped, side to move and castling letters swapped, and the en passant
    ''' square mirrored. Chaine needs at least six space-separated fields, because fields 0 to 5 are
    ''' copied.
    ''' </summary>
    Sub Set_Position(ByVal Chaine As String, ByRef Sym_FEN As String)
        Dim Set_Tmp, Position_F As String
        Dim Ligne(6), Ligne2(8), Ligne_Tmp(6), Ligne2_Tmp(8) As String
        Dim Debut, Fin, Case_Tmp, Cpt, l1 As Integer

        For l1 = 22 To 99
            Position(l1) = 0
        Next

        Fin = Chaine.Length
        Ligne = Split(Chaine)
        Ligne2 = Split(Ligne(0), "/")

        For l1 = 0 To 5
            Ligne_Tmp(l1) = Ligne(l1)
        Next

        For l1 = 0 To 7
            Ligne2_Tmp(l1) = Ligne2(7 - l1)
            ' Case is swapped through X as a placeholder, a letter FEN never uses: Pp becomes PX,
            ' then pX, then pP.
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("p", "X")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("P", "p")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("X", "P")

            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("n", "X")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("N", "n")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("X", "N")

            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("b", "X")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("B", "b")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("X", "B")

            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("r", "X")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("R", "r")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("X", "R")

            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("q", "X")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("Q", "q")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("X", "Q")

            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("k", "X")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("K", "k")
            Ligne2_Tmp(l1) = Ligne2_Tmp(l1).Replace("X", "K")
        Next

        ' The ranks were taken in reverse, so the input's rank 1 comes first in the mirrored FEN.
        Ligne_Tmp(0) = Ligne2_Tmp(0)

        For l1 = 1 To 7
            Ligne_Tmp(0) += "/" & Ligne2_Tmp(l1)
        Next

        ' The index reduces to (10 - l1)*10 + Cpt + 1. FEN rank l1 = 1 is rank 8, so a8 is 92 and
        ' h8 is 99, while l1 = 8 gives a1 = 22. Digits advance Cpt over empty squares, and a
        ' wholly empty rank is skipped. White pieces are positive and black negative: pawn 100,
        ' knight 300, bishop 310, rook 500, queen 1000, king 10000.
        For l1 = 1 To 8
            If Ligne2(l1 - 1) <> "8" Then

                Cpt = 0
                Fin = Ligne2(l1 - 1).Length
                For Debut = 1 To Fin

                    Position_F = Mid(Ligne2(l1 - 1), Debut, 1)

                    Select Case Position_F
                        Case "1"
                            Cpt += 1
                        Case "2"
                            Cpt += 2
                        Case "3"
                            Cpt += 3
                        Case "4"
                            Cpt += 4
                        Case "5"
                            Cpt += 5
                        Case "6"
                            Cpt += 6
                        Case "7"
                            Cpt += 7
                        Case "p"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = -100
                        Case "P"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = 100
                        Case "k"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = -10000
                        Case "K"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = 10000
                        Case "q"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = -1000
                        Case "Q"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = 1000
                        Case "n"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = -300
                        Case "N"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = 300
                        Case "b"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = -310
                        Case "B"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = 310
                        Case "r"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = -500
                        Case "R"
                            Cpt += 1
                            Case_Tmp = (12 - (l1 + 1) - 1) * 10 + Cpt + 1
                            position(Case_Tmp) = 500
                    End Select

                Next

            End If

        Next

        ' The engine is set to play the side to move with its turn pending: Comp is 1 for white
        ' and -1 for black, and Comp_Tour is 1.
        If Ligne(1) = "b" Then
            Search.Comp = -1
            Search.Comp_Tour = 1
        Else
            Search.Comp = 1
            Search.Comp_Tour = 1
        End If

        If Ligne_Tmp(1) = "w" Then
            Ligne_Tmp(1) = "b"
        Else
            Ligne_Tmp(1) = "w"
        End If

        Fin = Ligne(2).Length

        ' All rights start cleared, so only letters present set them: Q and q are the left rights,
        ' K and k the right ones. A dash resets the mirrored string to -.
        White_Can_LeftCastle = 0
        White_Can_RightCastle = 0
        Black_Can_LeftCastle = 0
        Black_Can_RightCastle = 0
        Set_Tmp = ""

        For l1 = 1 To Fin
            Position_F = Mid(Ligne(2), l1, 1)

            Select Case Position_F
                Case "Q"
                    White_Can_LeftCastle = 1
                    Set_Tmp &= "q"
                Case "q"
                    Black_Can_LeftCastle = 1
                    Set_Tmp &= "Q"
                Case "K"
                    White_Can_RightCastle = 1
                    Set_Tmp &= "k"
                Case "k"
                    Black_Can_RightCastle = 1
                    Set_Tmp &= "K"
                Case "-"
                    Set_Tmp = "-"
            End Select

        Next

        Ligne_Tmp(2) = Set_Tmp

        ' P_e_P(0) holds the en passant square's index found by matching Num2Alpha, or 0 when
        ' there is none.
        If Ligne(3) <> "-" Then
            For l1 = 22 To 99
                If Ligne(3) = Num2Alpha(l1) Then Exit For
            Next
            Ligne_Tmp(3) = Num2Alpha(Table.Ncol(l1) + 1 + (9 - Table.Nlig(l1)) * 10 + 10)

            P_e_P(0) = l1
        Else
            P_e_P(0) = 0
            Ligne_Tmp(3) = "-"
        End If

        ' Num_coup is 0 after Initialisation_Milady, so a setboard position counts as move 40 and
        ' ply 79, and the time bands that need Num_coup above 3 apply. History 1 to 79 gets a
        ' fixed move string, and the hash goes to hist_bitboard(78).
        If Num_coup = 0 Then Num_coup = 40

        Search.i_bouc = 2 * Num_coup - 1

        Ligne_Tmp(4) = "40"
        Ligne_Tmp(5) = ";"
        For l1 = 1 To Search.i_bouc
            Search.History(l1) = "e2a3"
        Next

        Search.IsInBook = False
        Search.hist_bitboard(Search.i_bouc - 1) = Cree_Pos()

        Sym_FEN = Ligne_Tmp(0)

        For l1 = 1 To 5
            Sym_FEN &= " " & Ligne_Tmp(l1)
        Next

        WriteLine(1, Chaine)
        WriteLine(1, Sym_FEN)

    End Sub

    ''' <summary>
    ''' Resets for a new game with the engine as black (Comp -1) and not on turn (Comp_Tour -1), so
    ''' a following go flips it to white through Take_Side_To_Move. LoadBook must run before
    ''' Cree_Pos, which reads HashPos2.
    ''' </summary>
    Sub Initialisation_Milady()

        Search.Comp = -1
        Search.Comp_Tour = -1
        Search.Num_coup = 0
        Search.IsInBook = True
        Search.P_e_P(0) = 0

        Table.Init_tables()

        Search.deja_Groque_Blanc = 0
        Search.deja_Proque_Blanc = 0
        Search.deja_Groque_Noir = 0
        Search.deja_Proque_Noir = 0
        Search.White_Can_LeftCastle = 1
        Search.White_Can_RightCastle = 1
        Search.Black_Can_LeftCastle = 1
        Search.Black_Can_RightCastle = 1

        Think.Pos_Roi_Ini()
        Randomize()
        LoadBook()
        Search.hist_bitboard(0) = Cree_Pos()

    End Sub

    ''' <summary>
    ''' XOR hash of the board. Each occupied square with cp(l1) = 1 mixes in HashPos2 at key
    ''' piece*10 + trc(l1); for example, a white pawn uses 1000 + trc(l1) and a black knight -3000 +
    ''' trc(l1). Key 65 is mixed in last, so an empty board hashes to HashPos2(65) alone, and the
    ''' order of squares does not change the result.
    ''' </summary>
    Function Cree_Pos() As Int64
        Dim result As Int64

        result = 0
        For l1 As Integer = 22 To 99
            If cp(l1) = 1 AndAlso position(l1) <> 0 Then
                result = result Xor HashPos2(position(l1) * 10 + trc(l1))
            End If
        Next

        Cree_Pos = result Xor HashPos2(65)
    End Function

    ''' <summary>
    ''' Reads Milady.book only while HashPos2 is empty, so repeated new commands add nothing. The
    ''' file holds comma pairs: Mybook2 entries up to a line whose first field is 0, which is not
    ''' stored, then HashPos2 key and value pairs to the end.
    ''' </summary>
    Sub LoadBook()
        If HashPos2.Count = 0 Then
            Dim Str() As String = New String(1) {}

            Dim Stream As FileStream = New FileStream("Milady.book", IO.FileMode.Open, IO.FileAccess.Read)
            Dim SR As StreamReader = New StreamReader(Stream)

            SR.BaseStream.Seek(0, IO.SeekOrigin.Begin)

            Str = Split(SR.ReadLine(), ",")

            Do Until Str(0) = "0"
                Mybook2.Add(CLng(Str(0)), CInt(Str(1)))
                Str = Split(SR.ReadLine(), ",")
            Loop

            Do While SR.Peek > -1
                Str = Split(SR.ReadLine(), ",")
                HashPos2.Add(CInt(Str(0)), CLng(Str(1)))
            Loop

            SR.Close()
        End If

    End Sub

    ''' <summary>
    ''' Chaine is the Perso config line, and its characters 16 to 22 name the personality.
    ''' Personnalites.txt has three header lines, then six-line blocks that each start with a name
    ''' line. The search stops at the matching block or at the first one named Default, so blocks
    ''' after Default are never chosen. The next four lines each give one digit at a fixed column,
    ''' so each coefficient lies from 0 to 9.
    ''' </summary>
    Sub SetPerso(ByVal Chaine As String)
        Dim Perso As String

        FileOpen(4, "Personnalites.txt", OpenMode.Input)
        LineInput(4)
        LineInput(4)
        LineInput(4)

        Perso = Mid(Chaine, 16, 7)
        Chaine = Left(LineInput(4), 7)

        Do Until Chaine = Perso OrElse Chaine = "Default"

            LineInput(4)
            LineInput(4)
            LineInput(4)
            LineInput(4)
            LineInput(4)

            Chaine = Left(LineInput(4), 7)
        Loop

        Chaine = Mid(LineInput(4), 24, 1)
        Coeff_ControleCentre = CInt(Chaine)
        Chaine = Mid(LineInput(4), 18, 1)
        Coeff_Mobilite = CInt(Chaine)
        Chaine = Mid(LineInput(4), 23, 1)
        Coeff_Developpement = CInt(Chaine)
        Chaine = Mid(LineInput(4), 21, 1)
        Coeff_SecuriteRoi = CInt(Chaine)
        FileClose(4)

    End Sub


End Module
