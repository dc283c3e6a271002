' Runs a chess engine's entry point: Main reads six search switches from Milady.cfg, then either
' speaks a line-based protocol over standard input and output or, when the interface is named
' "Console", runs a batch task named in the configuration. Protocol commands change shared Search
' fields (the mailbox board, Comp, Comp_Tour, i_bouc, Num_coup, TimePerMove) before handing
' control to Think.Think1 or Think.Coup_Adverse. Set_Position loads a FEN string into the 10-wide
' board, whose border cells hold 1. Cree_Pos and Scratch_Pos hash a board by XORing entries of
' Search.HashPos2. Log text goes to file number 1, which is opened before anything writes to it.
Imports System.Threading

Module Program

    ''' <summary>
    ''' Total time budget in milliseconds. level sets it, the thresholds after each otim may
    ''' overwrite it, and it is divided by TCoups to give TimePerMove. Being module-level, it keeps
    ''' its value from one move to the next.
    ''' </summary>
    Dim Temps_total As Integer


    Sub Main()

        Dim Temps_Restant As Integer
        Dim T_adv As Integer
        Dim Force_Mode As Boolean
        Dim Analyse_Mode As Boolean
        ' Moves per time control, used as the divisor for TimePerMove. level replaces it but maps
        ' 0 back to 60, so the division never sees zero.
        Dim TCoups As Integer = 60
        Dim T_Ordi As Integer

        ' The whole engine, search included, runs on this thread at the highest priority.
        Thread.CurrentThread.Priority = ThreadPriority.Highest

        GC.Collect()

        Dim Continu As Boolean
        Continu = True

        Dim Linet(2) As String
        Dim Temps(4) As String
        Dim Console_Line As String
        Dim Ligne_cfg As String

        Dim Mot_cle As String

        'open output for writting (debug messages)
        FileOpen(1, "Logfile.log", OpenMode.Output)

        ' Every WriteLine(1, ...) in the module, including those in Set_Position and TestManual,
        ' writes to the log opened just above, which stays open until quit.
        WriteLine(1, "***********************************")
        WriteLine(1, "**********ouverture fichier********")
        WriteLine(1, "***********************************")

        'open configuration file
        FileOpen(3, "Milady.cfg", OpenMode.Input)

        ' The first two configuration lines are skipped and the third names the interface. The
        ' next six lines are read in a fixed order: null move, LMR, full eval, extensions, hash,
        ' debug. From each, the third space-separated field is parsed as a Boolean, so a line with
        ' fewer than three fields throws.
        LineInput(3)
        LineInput(3)
        Ligne_cfg = LineInput(3)

        Linet = Split(LineInput(3), " ")
        Search.AllowNullMove = CType(Linet(2), Boolean)
        Linet = Split(LineInput(3), " ")
        Search.AllowLMR = CType(Linet(2), Boolean)
        Linet = Split(LineInput(3), " ")
        Search.AllowFullEval = CType(Linet(2), Boolean)
        Linet = Split(LineInput(3), " ")
        Search.AllowExtensions = CType(Linet(2), Boolean)
        Linet = Split(LineInput(3), " ")
        Search.AllowHash = CType(Linet(2), Boolean)
        Linet = Split(LineInput(3), " ")
        Search.Debug = CType(Linet(2), Boolean)

        WriteLine(1, "Nom interface " + Ligne_cfg)

        ' Any interface name other than "Console" selects the protocol loop; "Console" selects
        ' batch mode.
        If Ligne_cfg <> "Console" Then

            ' Reads and discards two input lines and then announces the features, so it must run
            ' before the command loop starts reading.
            Init_Connection()

            ' Lecture d'une ligne du fichier
            While Not EOF(3)

                ' The remaining configuration lines are scanned until a "*****" line or the end of
                ' the file. In this branch only "Perso" lines act; the Manua and NewBo keys are
                ' honoured only in console mode.
                Ligne_cfg = LineInput(3)
                Mot_cle = Left(Ligne_cfg, 5)
                If Mot_cle = "Perso" Then
                    SetPerso(Ligne_cfg)
                ElseIf Mot_cle = "*****" Then
                    Exit While
                End If
            End While

            'close the configuration file
            FileClose(3)

            ' Each pass handles one engine turn: it reads commands until otim, works out the time
            ' budget, then reads one more line, which is either go or the opponent's move. Play
            ' stops once i_bouc reaches 500 plies.
            While Search.i_bouc < 500
                Console_Line = Console.ReadLine()
                Continu = True
                ' Only otim leaves this loop. Every other branch falls through to the ReadLine at
                ' the bottom.
                While Continu
                    ' The end of standard input ends the engine, as quit does.
                    If Console_Line Is Nothing Then Console_Line = "quit"
                    ' Every command line is logged before it is matched.
                    WriteLine(1, Console_Line)


                    ' instruction 'acce' : accepte le dernier coup comme legal
                    If Microsoft.VisualBasic.Left(Console_Line, 4) = "acce" Then

                        ' instruction 'new' : reinitialisation du programme
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "new" Then

                        ' Left returns the whole line when it is shorter than four characters,
                        ' which is how the three-letter "new" and the one-character "." are
                        ' matched exactly. new also ends force mode.
                        If Force_Mode = True Then

                            Force_Mode = False

                        End If

                        ' Resetting the ply counter and calling Initialisation_Milady sets Comp
                        ' and Comp_Tour to -1, so the next go switches the engine to the other
                        ' side.
                        Search.i_bouc = 0
                        Initialisation_Milady()

                        ' instruction 'quit' : fin du programme
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "quit" Then

                        ' Configuration file 3 is already closed, so closing the log is the only
                        ' cleanup before End terminates the process.
                        FileClose(1)
                        End


                        ' instruction 'exit' : passage en mode console (analyse)
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "exit" Then

                        ' Once analyse mode ends, move lines are accepted only in force mode.
                        Analyse_Mode = False


                        ' instruction 'forc' : passage en mode console
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "forc" Then

                        ' force sets force mode, however often it comes; new ends it.
                        Force_Mode = True

                        ' instruction 'go' : passage en mode console + calcul coup suivant
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "go  " Then

                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "." Then

                        ' instruction 'level' : gestion du temps pour les tournois
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "leve" Then

                        ' Temps(1) is the moves-per-control field and Temps(2) is the base time. A
                        ' line with fewer than three fields throws when indexed.
                        Temps = Split(Console_Line, " ")

                        If CType(Temps(1), Integer) = 0 Then

                            TCoups = 60

                        Else

                            TCoups = CType(Temps(1), Integer)

                        End If

                        ' level gives minutes, or minutes:seconds, in its third field; multiplying
                        ' by 60000 turns minutes into milliseconds.
                        Temps = Split(Temps(2), ":")
                        ' For example, "5" gives 300000 ms, and "0:30" gives 0 + 30000 = 30000 ms.
                        Temps_total = 60000 * CType(Temps(0), Integer)
                        If Temps.Length > 1 Then Temps_total += 1000 * CType(Temps(1), Integer)

                        ' instruction 'time' : gestion du temps en calcul
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "time" Then

                        Linet = Split(Console_Line, " ")
                        ' Multiplying by 10 puts the engine clock on the same scale as the
                        ' millisecond thresholds below; for example, "time 6000" gives 60000.
                        T_Ordi = 10 * CType(Linet(1), Integer)

                        ' instruction 'otim' : gestion du temps de l'adversaire
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "otim" Then

                        ' Exit While skips the ReadLine at the loop's end, so the line read after
                        ' the time budget is worked out is the one that follows otim. otim must
                        ' therefore be the last command before go or a move.
                        Continu = False
                        Linet = Split(Console_Line, " ")
                        T_adv = 10 * CType(Linet(1), Integer)
                        Exit While

                        ' instruction '?' : re-affiche le dernier coup
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "?   " Then

                        ' instruction 'analyse' : lance l'analyse de la position
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "anal" Then

                        Analyse_Mode = True

                        ' 2700000 ms is 45 minutes. Take_Side_To_Move then makes the engine the
                        ' side to move before the search starts.
                        Search.TimePerMove = 2700000
                        Take_Side_To_Move()

                        Dim t As Integer

                        ' Every non-zero cell from 22 to 99 is logged, including border cells such
                        ' as 30 and 31, which hold 1.
                        For t = 22 To 99
                            If (Search.position(t) <> 0) Then
                                WriteLine(1, CStr(t) + " " + CStr(Search.position(t)))
                            End If
                        Next
                        Think.Think1()


                        ' instruction 'draw' propose l'arbitrage
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "draw" Then

                        ' instruction 'setboard', charge un ensemble de donnees
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "setb" Then

                        ' Set_Position receives everything after the first nine characters, the
                        ' length of "setboard ". The mirrored FEN it returns through Sym_FEN is
                        ' not kept.
                        Initialisation_Milady()

                        Set_Position(Right(Console_Line, Console_Line.Length - 9), "")

                        Ecriture_board("********** Analyse  **********")
                        WriteLine(1, "********** Analyse  **********")

                        ' instruction 'edit' ++
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "edit" Then

                        ' instruction 'undo' : revient sur le dernier coup
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "undo" Then

                        ' Comp_Tour is flipped here and again after Retour_Arriere, so it ends
                        ' unchanged. With nothing played the game is left as it is.
                        If Search.i_bouc > 0 Then
                            ' Comp ends negated, while Comp_Tour is negated only around the
                            ' Retour_Arriere call. i_bouc is lowered before that call runs.
                            Search.i_bouc = Search.i_bouc - 1
                            Search.Comp_Tour = - Search.Comp_Tour
                            Fonctions.Retour_Arriere()
                            Search.Comp = - Search.Comp
                            Search.Comp_Tour = - Search.Comp_Tour
                        Else
                            Console.WriteLine("Error")
                        End If

                        ' instruction 'remove' ++
                    ElseIf Microsoft.VisualBasic.Left(Console_Line, 4) = "remo" Then

                        ' When more than one ply has been played, two plies come off i_bouc.
                        ' Retour_Arriere runs once in both branches, after Error as well.
                        If Search.i_bouc > 1 Then
                            Search.i_bouc = Search.i_bouc - 2
                        Else
                            Console.WriteLine("Error")
                        End If
                        Fonctions.Retour_Arriere()

                        ' Dans tous les autres cas, tester si Move normal (ex: b2b1 b8c6)
                    ElseIf (Force_Mode = True) Or (Analyse_Mode = True) Then

                        ' Move lines are taken only in force or analyse mode. Outside these modes
                        ' an unrecognised line is ignored and the next one is read.
                        Dim i_Case_Depart As Integer
                        Dim i_Case_Arrivee As Integer

                        If Console_Line.Length = 4 Then

                            Fonctions.Alpha2Num(Console_Line, i_Case_Depart, i_Case_Arrivee)

                            ' Only four-character lines such as "e2e4" reach Alpha2Num. Both board
                            ' indices must lie in 22..99, which excludes cell 21 and the rows
                            ' outside the board.
                            If i_Case_Depart > 21 AndAlso i_Case_Depart < 100 AndAlso i_Case_Arrivee > 21 AndAlso i_Case_Arrivee < 100 Then

                                Search.i_bouc = Search.i_bouc + 1
                                ' Comp is flipped when the ply before was the opponent's too
                                ' (Comp_Tour 1), so the mover is always the opponent.
                                If Search.Comp_Tour = 1 Then
                                    Search.Comp = - Search.Comp
                                End If
                                Search.Comp_Tour = - 1
                                ' The move is replayed from its text, after the ply count and the
                                ' side-to-move flags have been updated.
                                Think.Coup_Adverse(Console_Line)

                            End If

                        End If

                    End If
                    ' Reads the next command of the batch.
                    Console_Line = Console.ReadLine()
                End While

                ' Estimates the time left from both clocks. For example, T_Ordi 300000 and T_adv
                ' 200000 give 400000; T_Ordi 100000 and T_adv 200000 give 100000 + (-100000) \ 2 =
                ' 50000.
                If T_Ordi > T_adv Then
                    Temps_Restant = 2 * T_Ordi - T_adv

                Else
                    Temps_Restant = T_Ordi + (T_Ordi - T_adv) \ 2


                End If
                ' The thresholds run in order and a later match overrides an earlier one. The
                ' upper three apply only after move 3; the lower four always apply, and the
                ' smallest match wins. For example, 250000 ms at move 5 gives 1200000, then
                ' 900000. 150000 ms gives 900000, then 300000. If nothing matches, the level value
                ' stands.
                If Temps_Restant > 180000 AndAlso Search.Num_coup > 3 Then
                    Temps_total = 20 * 60000
                End If

                If Temps_Restant > 1800000 AndAlso Search.Num_coup > 3 Then
                    Temps_total = 60 * 60000
                End If

                If Temps_Restant > 3600000 AndAlso Search.Num_coup > 3 Then
                    Temps_total = 14000 * 1000
                End If

                If Temps_Restant < 300000 Then
                    Temps_total = 15 * 60000
                End If
                If Temps_Restant < 180000 Then
                    Temps_total = 5 * 60000
                End If

                If Temps_Restant < 60000 Then
                    ' 1500 * 60 is 90000 ms.
                    Temps_total = 1500 * 60
                End If
                If Temps_Restant < 10000 Then
                    Temps_total = 20 * 1000

                End If

                ' TCoups comes from level, where 0 becomes 60, and is 60 without one. For example,
                ' 300000 ms over 40 moves gives 7500 ms per move.
                Search.TimePerMove = Temps_total \ TCoups

                ' This line is either go or the opponent's move.
                Console_Line = Console.ReadLine()
                ' instruction 'go' : passage en mode console + calcul coup suivant
                ' go makes the engine play the side to move: it changes sides only when the turn is
                ' not its own (after new or its own move), not after setboard or force moves.
                If Console_Line = "go" Then
                    Take_Side_To_Move()

                    Think.Think1()
                Else
                    ' i_bouc rises once for the opponent's ply before Coup_Adverse and again for
                    ' the engine's reply before Think1. Unlike the force-mode path, this path
                    ' leaves Comp and Comp_Tour unchanged.
                    Search.i_bouc = Search.i_bouc + 1
                    Think.Coup_Adverse(Console_Line)
                    Search.i_bouc = Search.i_bouc + 1
                    Think.Think1()
                End If

            End While

        Else


            ' Lecture d'une ligne du fichier
            While Not EOF(3)

                Ligne_cfg = LineInput(3)

                Mot_cle = Left(Ligne_cfg, 5)
                If Mot_cle = "Manua" Then

                    ' Split with no delimiter splits on spaces, so the third field gives the test
                    ' file's base name.
                    Linet = Split(Ligne_cfg)
                    TestManual(Linet(2) + ".fen")
                    MsgBox("Test Manual")
                    End

                ElseIf Mot_cle = "NewBo" Then

                    ' The last two characters of the line are parsed as the integer passed to
                    ' Create_Book. Both this key and Manua end the process right after a message
                    ' box.
                    Create_Book(CType(Microsoft.VisualBasic.Right(Ligne_cfg, 2), Integer))
                    MsgBox("Create_Book")
                    End

                ElseIf Mot_cle = "Perso" Then

                    SetPerso(Ligne_cfg)

                ElseIf Mot_cle = "*****" Then

                    Exit While

                End If
            End While

            'close the configuration file because not used
            FileClose(3)
            ' When the configuration holds neither a Manua nor a NewBo line, Main resets the ply
            ' counter and returns.
            Search.i_bouc = 0
        End If

    End Sub

    ''' <summary>
    ''' For go and analyze: the engine takes the side to move, changing sides when the turn is not
    ''' its own (Comp_Tour -1), and its ply.
    ''' </summary>
    Private Sub Take_Side_To_Move()
        If Search.Comp_Tour = -1 Then
            Search.Comp = - Search.Comp
            Search.Comp_Tour = - Search.Comp_Tour
        End If
        Search.i_bouc = Search.i_bouc + 1
    End Sub

    Private Sub Init_Connection()

        ' The two discarded lines are neither logged nor parsed.
        Console.ReadLine()
        Console.ReadLine()

        Console.WriteLine("feature setboard=1 analyse=1 colors=0 done=1")

    End Sub

    Public Sub Ecriture_board(ByVal OutputString As String)

        ' Ends the text with a bare line feed rather than the platform newline that
        ' Console.WriteLine would use.
        Console.Write(OutputString + vbLf)

    End Sub

    Private Sub Set_Position(ByVal Chaine As String, ByRef Sym_FEN As String)

        Dim X As Integer
        Dim Long_Chaine As Integer
        Dim Caractere As String
        Dim Long_Ligne As Integer
        Dim Tool(6) As String
        Dim Fen(8) As String
        Dim Compt As Integer
        Dim FEN_tool(6) As String
        Dim FEN_tool2(8) As String
        Dim j As Integer
        Dim strCouleur As String
        Dim ii As Integer

        ' Cells 0..127 are cleared, then the border cells are set to 1. The board is 10 cells
        ' wide: rows 2..9 hold the playable cells 22..29 up to 92..99, and the cells ending in 0
        ' or 1, plus 21, are border. Cree_Pos skips both 0 and 1.
        Array.Clear(Search.position, 0, 128)

        Search.position(0) = 1
        Search.position(1) = 1
        Search.position(2) = 1
        Search.position(3) = 1
        Search.position(4) = 1
        Search.position(5) = 1
        Search.position(6) = 1
        Search.position(7) = 1
        Search.position(8) = 1
        Search.position(9) = 1
        Search.position(10) = 1
        Search.position(11) = 1
        Search.position(12) = 1
        Search.position(13) = 1
        Search.position(14) = 1
        Search.position(15) = 1
        Search.position(16) = 1
        Search.position(17) = 1
        Search.position(18) = 1
        Search.position(19) = 1
        Search.position(20) = 1
        Search.position(100) = 1
        Search.position(101) = 1
        Search.position(102) = 1
        Search.position(103) = 1
        Search.position(104) = 1
        Search.position(105) = 1
        Search.position(106) = 1
        Search.position(107) = 1
        Search.position(108) = 1
        Search.position(109) = 1
        Search.position(110) = 1
        Search.position(111) = 1
        Search.position(112) = 1
        Search.position(113) = 1
        Search.position(114) = 1
        Search.position(115) = 1
        Search.position(116) = 1
        Search.position(117) = 1
        Search.position(118) = 1
        Search.position(119) = 1
        Search.position(120) = 1
        Search.position(121) = 1
        Search.position(122) = 1
        Search.position(123) = 1
        Search.position(124) = 1
        Search.position(125) = 1
        Search.position(126) = 1
        Search.position(127) = 1
        Search.position(128) = 1

        Search.position(21) = 1
        Search.position(30) = 1
        Search.position(31) = 1
        Search.position(40) = 1
        Search.position(41) = 1
        Search.position(50) = 1
        Search.position(51) = 1
        Search.position(60) = 1
        Search.position(61) = 1
        Search.position(70) = 1
        Search.position(71) = 1
        Search.position(80) = 1
        Search.position(81) = 1
        Search.position(90) = 1
        Search.position(91) = 1

        Long_Chaine = Chaine.Length

        ' The FEN must have at least six space-separated fields, because Tool(0..5) are all
        ' copied. The piece-placement field is split into eight rows on "/".
        Tool = Split(Chaine, " ")
        Fen = Split(Tool(0), "/")

        For Compt = 0 To 5

            FEN_tool(Compt) = Tool(Compt)

        Next

        For Compt = 0 To 7

            ' Builds a mirrored FEN by reversing the row order and swapping the case of each piece
            ' letter through a temporary X, which is not a FEN piece letter. For example,
            ' "rnbqkbnr" becomes "RNBQKBNR".
            FEN_tool2(Compt) = Fen(7 - Compt)
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("p", "X")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("P", "p")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("X", "P")

            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("n", "X")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("N", "n")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("X", "N")

            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("b", "X")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("B", "b")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("X", "B")

            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("r", "X")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("R", "r")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("X", "R")

            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("q", "X")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("Q", "q")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("X", "Q")

            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("k", "X")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("K", "k")
            FEN_tool2(Compt) = FEN_tool2(Compt).Replace("X", "K")

        Next

        FEN_tool(0) = FEN_tool2(0)
        For Compt = 1 To 7
            FEN_tool(0) = FEN_tool(0) + "/" + FEN_tool2(Compt)
        Next


        ' *****************************************************************************************
        '    Initialisation du board : balance de la chaine fen dans les positions
        '    ATTENTION : la chaine est ecrite pour un echiquier partant vers NORD
        '    Mise a jour egalement de la position des rois
        ' *****************************************************************************************
        For ii = 1 To 8

            ' Fen(ii - 1) is FEN row ii, rank 8 first. The index (10 - ii) * 10 + j + 1 puts rank
            ' 8, file a at 92 and rank 1, file h at 29. Rows of "8" are skipped, and unknown
            ' characters neither place a piece nor advance j.
            If Fen(ii - 1) <> "8" Then

                j = 0
                Long_Ligne = Fen(ii - 1).Length

                For X = 1 To Long_Ligne

                    Caractere = Microsoft.VisualBasic.Mid(Fen(ii - 1), X, 1)

                    Select Case Caractere

                        Case "1"
                            j = j + 1

                        Case "2"
                            j = j + 2

                        Case "3"
                            j = j + 3

                        Case "4"
                            j = j + 4

                        Case "5"
                            j = j + 5

                        Case "6"
                            j = j + 6

                        Case "7"
                            j = j + 7

                        ' Pieces are stored as signed values: pawn 100, knight 300, bishop 310,
                        ' rook 500, queen 1000, king 10000. White is positive and black negative.
                        Case "p"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = - 100

                        Case "P"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = 100

                        Case "k"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = - 10000

                        Case "K"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = 10000

                        Case "q"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = - 1000

                        Case "Q"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = 1000

                        Case "n"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = - 300

                        Case "N"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = 300

                        Case "b"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = - 310

                        Case "B"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = 310

                        Case "r"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = - 500

                        Case "R"
                            j = j + 1
                            Search.position(((12 - (ii + 1) - 1) * 10) + j + 1) = 500


                    End Select

                Next

            End If


        Next

        ' Comp becomes the side to move, and Comp_Tour is 1 in both cases, so a later go keeps
        ' that side rather than switching.
        If Tool(1) = "b" Then


            Search.Comp = - 1
            Search.Comp_Tour = 1

        Else

            Search.Comp = 1
            Search.Comp_Tour = 1


        End If

        ' The mirrored FEN gets the opposite side to move.
        If FEN_tool(1) = "w" Then

            FEN_tool(1) = "b"

        Else

            FEN_tool(1) = "w"

        End If
        Long_Chaine = Tool(2).Length

        ' All four castling rights start at 0 and are granted only by their letters. The mirrored
        ' string gets the case-swapped letter, and "-" resets it to "-".
        Search.White_Can_LeftCastle = 0
        Search.White_Can_RightCastle = 0
        Search.Black_Can_LeftCastle = 0
        Search.Black_Can_RightCastle = 0

        strCouleur = ""
        For X = 1 To Long_Chaine
            Caractere = Mid(Tool(2), X, 1)

            Select Case Caractere
                Case "Q"
                    Search.White_Can_LeftCastle = 1
                    strCouleur = strCouleur + "q"
                Case "q"
                    Search.Black_Can_LeftCastle = 1
                    strCouleur = strCouleur + "Q"
                Case "K"
                    Search.White_Can_RightCastle = 1
                    strCouleur = strCouleur + "k"
                Case "k"
                    Search.Black_Can_RightCastle = 1
                    strCouleur = strCouleur + "K"
                Case "-"
                    strCouleur = "-"
            End Select
        Next

        FEN_tool(2) = strCouleur



        ' X ends on the board index whose Num2Alpha text equals the en-passant field, and P_e_P(0)
        ' stores that index.
        If Tool(3) <> "-" Then
            For X = 22 To 99
                If Tool(3) = Num2Alpha(X) Then


                    Exit For
                End If
            Next


            FEN_tool(3) = Num2Alpha(Table.Ncol(X) + 1 + ((9 - Table.Nlig(X)) * 10) + 10)


            Search.P_e_P(0) = X
        Else

            Search.P_e_P(0) = 0
            FEN_tool(3) = "-"

        End If


        ' Num_coup is 0 after Initialisation_Milady, so it becomes 40 and i_bouc becomes 79. The
        ' FEN move counters in Tool(4) and Tool(5) are never read.
        If Search.Num_coup = 0 Then

            Search.Num_coup = 40

        End If
        Search.i_bouc = 2 * Search.Num_coup - 1

        FEN_tool(4) = "40"
        FEN_tool(5) = ";"

        ' history(1..i_bouc) all receive the same move text. With IsInBook set to False, the
        ' opening book is not consulted for this position.
        For Compt = 1 To Search.i_bouc

            Search.history(Compt) = "e2a3"

        Next

        Search.IsInBook = False

        ' The position's hash goes to slot i_bouc - 1, which is 78 in the usual case.
        Search.hist_bitboard(Search.i_bouc - 1) = Cree_Pos()

        Sym_FEN = FEN_tool(0)
        For Compt = 1 To 5
            Sym_FEN = Sym_FEN + " " + FEN_tool(Compt)
        Next

        WriteLine(1, Chaine)
        WriteLine(1, Sym_FEN)

    End Sub

    Public Sub Initialisation_Milady()


        ' Comp_Tour -1 marks the turn as not the engine's, so the first go or analyze switches
        ' Comp to 1.
        Search.Comp = - 1
        Search.Comp_Tour = - 1
        Search.Num_coup = 0
        Search.IsInBook = True
        Search.P_e_P(0) = 0

        ' The tables and kings are set up before Cree_Pos hashes Search.position into the first
        ' history slot. Randomize seeds Rnd from the system timer.
        Init_tables()

        Search.deja_Groque_Blanc = 0
        Search.deja_Proque_Blanc = 0
        Search.deja_Groque_Noir = 0
        Search.deja_Proque_Noir = 0

        Search.White_Can_LeftCastle = 1
        Search.White_Can_RightCastle = 1
        Search.Black_Can_LeftCastle = 1
        Search.Black_Can_RightCastle = 1

        Pos_Roi_Ini()

        Randomize()

        LoadBook()

        Search.hist_bitboard(0) = Cree_Pos()


    End Sub

    Public Function Cree_Pos() As Long

        Dim Compt As Integer
        Dim Clef As Long

        Clef = 0

        ' Each occupied cell contributes HashPos2(value * 10 + trc(cell)); a white pawn, for
        ' example, contributes entry 1000 + trc(cell). Because XOR is order-free, the key depends
        ' only on the board contents. HashPos2(65) is always added, so the result matches
        ' Scratch_Pos(1) on an equal board.
        For Compt = 22 To 99

            If Search.position(Compt) <> 1 AndAlso Search.position(Compt) <> 0 Then

                Clef = Clef Xor Search.HashPos2((Search.position(Compt) * 10) + Table.trc(Compt))

            End If

        Next Compt

        Clef = Clef Xor Search.HashPos2(65)

        Return (Clef)

    End Function

    Public Function Scratch_Pos(ByVal Coul As Integer) As Long

        Dim Compt As Integer
        Dim Clef As Long

        Clef = 0
        ' Hashes the Search.fils board the same way, adding HashPos2(65) for Coul 1 and
        ' HashPos2(66) for any other value.
        For Compt = 22 To 99
            If Search.fils(Compt) <> 1 AndAlso Search.fils(Compt) <> 0 Then
                Clef = Clef Xor Search.HashPos2((Search.fils(Compt) * 10) + Table.trc(Compt))
            End If
        Next Compt

        If Coul = 1 Then
            Clef = Clef Xor Search.HashPos2(65)
        Else
            Clef = Clef Xor Search.HashPos2(66)
        End If

        Scratch_Pos = Clef

    End Function

    Sub SetPerso(ByVal Chaine As String)

        Dim Pers As String

        ' After three header lines, each record in Personnalites.txt is a name line followed by
        ' five more lines. The first seven characters of the name line are compared with the seven
        ' characters taken from position 16 of the configuration line.
        FileOpen(4, "Personnalites.txt", OpenMode.Input)

        LineInput(4)
        LineInput(4)
        LineInput(4)

        Pers = Mid(Chaine, 16, 7)

        Chaine = Microsoft.VisualBasic.Left(LineInput(4), 7)

        ' The search stops at the first matching name or at "Default". If neither is found before
        ' the end of the file, LineInput throws.
        While Chaine <> Pers AndAlso Chaine <> "Default"
            LineInput(4)
            LineInput(4)
            LineInput(4)
            LineInput(4)
            LineInput(4)

            Chaine = Microsoft.VisualBasic.Left(LineInput(4), 7)
        End While

        ' The four lines after the matched name each give one digit at a fixed column, so each
        ' coefficient lies in 0..9, and a non-digit throws.
        Chaine = Microsoft.VisualBasic.Mid(LineInput(4), 24, 1)
        Table.Coeff_ControleCentre = CType(Chaine, Integer)

        Chaine = Microsoft.VisualBasic.Mid(LineInput(4), 18, 1)
        Table.Coeff_Mobilite = CType(Chaine, Integer)

        Chaine = Microsoft.VisualBasic.Mid(LineInput(4), 23, 1)
        Table.Coeff_Developpement = CType(Chaine, Integer)

        Chaine = Microsoft.VisualBasic.Mid(LineInput(4), 21, 1)
        Table.Coeff_SecuriteRoi = CType(Chaine, Integer)
        FileClose(4)

    End Sub

    Sub TestManual(ByVal Console_Line As String)

        Dim Chaine As String
        Dim Compt As Integer
        Dim FEN_init As String


        FEN_init = ""

        ' Each line of the file is one FEN position.
        FileOpen(2, Console_Line, OpenMode.Input)

        Compt = 0
        While Not EOF(2)

            Compt = Compt + 1

            ' Reinitialising before Set_Position resets Num_coup to 0, so every test starts at
            ' move 40 with fresh castling rights and 30000 ms per move.
            Initialisation_Milady()
            Search.TimePerMove = 30000
            WriteLine(1, vbLf)
            WriteLine(1, vbLf)
            Chaine = "********** Test numero " + CStr(Compt) + " **********"
            Ecriture_board(Chaine)
            WriteLine(1, Chaine)
            WriteLine(1, vbLf)


            Chaine = LineInput(2)
            Set_Position(Chaine, FEN_init)

            Think.Think1()

        End While


    End Sub


End Module
