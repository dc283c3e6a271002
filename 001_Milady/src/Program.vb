Module Program
    Dim Nom_interface As String
    Dim Temps_total As Integer

    Sub Main()
        Dim Console_Line As String
        Dim MessageRecu_Board(2) As String
        Dim MaxCountMoves As Integer
        Dim TempsRestant As Integer
        Dim TempsJ As Integer
        Dim TempsA As Integer

        Threading.Thread.MemoryBarrier()
        FileOpen(1, "Logfile.log", OpenMode.Output, OpenAccess.Default)
        WriteLine(1, "***********************************")
        WriteLine(1, "**********ouverture fichier********")
        WriteLine(1, "***********************************")

        'initialise la communication avec le board'

        'ouvre le fichier de config'
        FileOpen(3, "Milady.cfg", OpenMode.Input, OpenAccess.Default)
        ' The first two lines are skipped, and the third names the interface; "Console" skips all
        ' the mode lines below.
        LineInput(3)
        LineInput(3)
        Nom_interface = LineInput(3)
        WriteLine(1, "Nom interface " & Nom_interface)

        If Nom_interface <> "Console" Then
            Dim Ligne_cfg As String
            Dim Commande As String
            Dim Mot_cle As String
            'lecture du fichier de config pour savoir si mode ouvertue choisi'
            While Not EOF(3)
                Ligne_cfg = LineInput(3)
                Mot_cle = Left(Ligne_cfg, 5)
                ' Left takes five characters, so "WAC" and "ECM" match only a line that is exactly
                ' that word. Test modes end the program without closing the files, and "*****"
                ' ends the list.
                Select Case Mot_cle
                    Case "Combi"
                        TestCombi()
                        MsgBox("Test Combinaisons")
                        End
                    Case "Perft"
                        TestPerft()
                        MsgBox("Test Perft")
                        End
                    Case "WAC"
                        TestWAC()
                        MsgBox("WAC")
                        End
                    Case "WCSAC"
                        TestWCSAC()
                        MsgBox("WCSAC")
                        End
                    Case "ECM"
                        TestECM()
                        MsgBox("ECM")
                        End
                    Case "Echec"
                        TestMats()
                        MsgBox("Test Mats")
                        End
                    Case "Book"
                        Create_Book()
                        MsgBox("Create_Book")
                        End
                    Case "Perso"
                        SetPerso(Ligne_cfg)
                    Case "*****"
                        Exit While
                End Select
            End While
            'passe en mode standard avec des mats si besoin'
            'ferme le fichier de config'
            FileClose(3)

            ' The handshake must come before the first read of a game command, since it consumes a
            ' fixed number of lines.
            Init_Connection()

            Commande = Lecture_board()
            WriteLine(1, Commande)
            'si nouveau jeu on initialise Milady et on start le board'

            If Commande = "new" Then
                Initialisation_Milady()
            End If
            'lecture des 3 premieres lignes de l'echecs'
            Start_engine(MaxCountMoves)
        Else
            Initialisation_Milady()
            Temps_total = 600000
            MaxCountMoves = 60
        End If

        'debut du jeu, demarrage ici avec blanc ; le jeu sera toujours trite de ce point'


DebutJeu:
        Dim Continue_jeu As Boolean
        Continue_jeu = True
        i_bouc = 0
        WriteLine(1, "**** debut partie ****")
        ' TimePerMove is recomputed at the top of each pass as Temps_total \ MaxCountMoves, so a
        ' clock change below only counts from the next pass. For example, 900000 over 60 moves
        ' gives 15000 ms.
        While Continue_jeu
JeuArgos:
            'on calcule le temps pour ce coup'

            TimePerMove = Temps_total \ MaxCountMoves


            Console_Line = Test_Lect()
            WriteLine(1, Console_Line)
            'passage en mode console pour compatibilite'
            Select Case Nom_interface

                'format affichage console'
                Case "Console"
                    Select Case Console_Line
                        Case "white"
                            Comp = 1
                            Comp_Tour = 1
                        Case Else
                            Select Case Console_Line
                                Case "black" 'milady commence donc essais de trouver un coup'
                                    Comp = -1
                                    Comp_Tour = -1
                                    Console_Line = Lecture_board()
                                    WriteLine(1, Console_Line)
                                Case "new" 'quand nouvelle partie on reinitialise'
                                    Initialisation_Milady()
                                    GoTo DebutJeu
                                Case "quit"
                                    'on ferme les fichiers de log et de configuration'
                                    FileClose(1)
                                    FileClose(3)
                                    'on quitte le programme'
                                    'suppres stream fichier'
                                    End
                            End Select
                            ' i_bouc counts plies. It is raised before each opponent move and
                            ' before each search, and reset to 0 at DebutJeu.
                            i_bouc += 1
                            MsgBox(Console_Line)
                            Coup_Adverse(Console_Line)
                    End Select

                Case "Winboard"
                    If Console_Line = "black" Or Console_Line = "white" Then
                        Change_Cote()

                    ElseIf Console_Line = "force" Then
                        Console_Line = Test_Lect()
                        WriteLine(1, Console_Line)
                        If Console_Line = "new" Then
                            Initialisation_Milady()
                            Start_engine(MaxCountMoves)
                            GoTo DebutJeu
                        End If
                        If Console_Line = "Comp" Then
                            Console_Line = Test_Lect()
                            WriteLine(1, Console_Line)
                            Change_Cote()
                            If Comp = -1 Then Comp = 1
                            If Comp_Tour = -1 Then GoTo JeuArgos
                        End If

                        If Left(Console_Line, 8) = "setboard" Or Left(Console_Line, 4) = "edit" Then
                            'on considere qu'apres set board'
                            'on a la confirmation de blanc ou noir d'abord'
                            'on teste donc si setboard' >> c'est le setboard de start
                            'on reinitialise et on set le board'
                            Initialisation_Milady()
                            Start_engine(MaxCountMoves)
                            Set_Position(Mid(Console_Line, 10))
                        ElseIf Console_Line = "analyse" Then
                            'on lit la prochaine ligne, on considere que c'est black'
                            Console_Line = Test_Lect()
                            WriteLine(1, Console_Line)
                            Change_Cote()
                            ' The analysis budget is 6000000 ms, so the search is effectively not
                            ' limited by time.
                            TimePerMove = 6000000
                        End If

                    Else
                        'c'est le cas ou nous sommes en train de jouer et que l'on est en train de commencer'
                        'format <time> <temps> <otime> <otemps>'

                        MessageRecu_Board = Split(Console_Line)
                        ' Clock values arrive in centiseconds, so x10 gives milliseconds. Field 1
                        ' of the first line is taken as TempsA and field 1 of the next line as
                        ' TempsJ.
                        TempsA = 10 * CInt(MessageRecu_Board(1))
                        Console_Line = Test_Lect()
                        MessageRecu_Board = Split(Console_Line)
                        TempsJ = 10 * CInt(MessageRecu_Board(1))

                        'on calcule le temps de reflexion en mililiemes de secondes'
                        If TempsA > TempsJ Then
                            ' When ahead, the lead is counted double; when behind, only half the
                            ' deficit is taken off. For example, 120000/100000 gives 140000, and
                            ' 100000/120000 gives 100000 + (-20000)\2 = 90000.
                            TempsRestant = 2 * TempsA - TempsJ
                        Else
                            TempsRestant = TempsA + (TempsA - TempsJ) \ 2
                        End If

                        WriteLine(1, Console_Line)
                        ' Order matters, because each later matching line overwrites Temps_total.
                        ' The upward ladder only applies after move 3. In the lower ladder the
                        ' smallest matching bound wins, so 200000 ms gives 900000, not 1200000. If
                        ' no line matches, Temps_total keeps its old value.
                        If TempsRestant > 180000 And Num_coup > 3 Then Temps_total = 1200000
                        If TempsRestant > 1800000 And Num_coup > 3 Then Temps_total = 3600000
                        If TempsRestant > 3600000 And Num_coup > 3 Then Temps_total = 14000000
                        'trois minutes et moins restantes'

                        If TempsRestant < 300000 Then Temps_total = 900000
                        If TempsRestant < 180000 Then Temps_total = 300000
                        If TempsRestant < 60000 Then Temps_total = 90000
                        If TempsRestant < 10000 Then Temps_total = 6000

                        'on lit le coup'
                        Console_Line = Test_Lect()
                        WriteLine(1, Console_Line)
                        i_bouc += 1
                        Coup_Adverse(Console_Line)
                    End If

                Case Else
                    While Left(Console_Line, 4) <> "time"
                        Select Case Console_Line
                            Case "white"
                                Comp = 1
                                Comp_Tour = 1
                                GoTo CommanceBlancs
                            Case "black" 'milady commence donc essais de trouver un coup'
                                Comp = -1
                                Comp_Tour = -1
                            Case "new" 'quand nouvelle partie on reinitialise'
                                Initialisation_Milady()
                                Start_engine(MaxCountMoves)
                                GoTo DebutJeu
                            Case "quit"
                                'on ferme les fichiers de log et de configuration'
                                FileClose(1)
                                FileClose(3)
                                'on quitte le programme'
                                'suppres stream fichier'
                                End
                        End Select


                        If Left(Console_Line, 8) = "setboard" Or Left(Console_Line, 4) = "edit" Then
                            Initialisation_Milady()
                            Start_engine(MaxCountMoves)
                            Set_Position(Mid(Console_Line, 10))
                            GoTo CommanceBlancs
                        End If
                        Console_Line = Lecture_board()
                        WriteLine(1, Console_Line)
                    End While

                    MessageRecu_Board = Split(Console_Line)
                    TempsA = 10 * CInt(MessageRecu_Board(1))
                    Console_Line = Test_Lect()
                    MessageRecu_Board = Split(Console_Line)
                    TempsJ = 10 * CInt(MessageRecu_Board(1))

                    'on calcule le temps de reflexion en mileniemes de secondes'
                    If TempsA > TempsJ Then
                        TempsRestant = 2 * TempsA - TempsJ
                    Else
                        TempsRestant = TempsA + (TempsA - TempsJ) \ 2
                    End If

                    WriteLine(1, Console_Line)

                    If TempsRestant > 180000 And Num_coup > 3 Then Temps_total = 1200000
                    If TempsRestant > 1800000 And Num_coup > 3 Then Temps_total = 3600000
                    If TempsRestant > 3600000 And Num_coup > 3 Then Temps_total = 14000000
                    'trois minutes et moins restantes'

                    If TempsRestant < 300000 Then Temps_total = 900000
                    If TempsRestant < 180000 Then Temps_total = 300000
                    If TempsRestant < 60000 Then Temps_total = 90000
                    If TempsRestant < 10000 Then Temps_total = 6000

                    Console_Line = Test_Lect()
                    WriteLine(1, Console_Line)
                    Select Case Console_Line
                        Case "white"
                            Comp = 1
                            Comp_Tour = 1
                        Case "black" 'milady commence donc essais de trouver un coup'
                            Comp = -1
                            Comp_Tour = 1
                        Case "new" 'quand nouvelle partie on reinitialise'
                            Initialisation_Milady()
                            Start_engine(MaxCountMoves)
                            GoTo DebutJeu
                        Case Else
                            i_bouc += 1
                            Coup_Adverse(Console_Line)
                    End Select

                    'milady commence'

            End Select
CommanceBlancs:
            ' Every path through the loop ends here, so the engine searches once per pass.
            i_bouc += 1
            Think1()
        End While

    End Sub

    Function Test_Lect() As String
        Dim Console_Line As String
        Console_Line = Lecture_board()
        ' "quit" ends the process right here, whatever the caller was waiting for.
        If Console_Line = "quit" Then
            'on quitte le jeu
            End
        End If
        ' After taking back two moves, the next line is read and returned in place of "remove".
        If Console_Line = "remove" Then
            'on backtrack deux coups'
            Retour_Arriere()
            Return Test_Lect()
        End If
        Return Console_Line
    End Function

    Sub Change_Cote()
        Dim Chaine As String
        WriteLine(1, " **** changement de couleur ****")

        'la chaine lue doit etre go si c'est black'
        'la chaine lue doit etre black ou white si c'est square'
        Chaine = Lecture_board()
        WriteLine(1, Chaine)
        Chaine = Lecture_board()
        WriteLine(1, Chaine)
        Chaine = Lecture_board()
        WriteLine(1, Chaine)
        If Chaine = "white" Or Chaine = "black" Then MsgBox("j'ai les " & Chaine)
        Chaine = Lecture_board()
        WriteLine(1, Chaine)
        ' The sides flip only when the fourth line read is "go". The earlier lines are only
        ' logged.
        If Chaine = "go" Then Comp = -Comp : Comp_Tour = -Comp_Tour

    End Sub


    Sub Init_Connection()
        Dim Chaine As String
        WriteLine(1, "**** initialisation connection ****")
        WriteLine(1, "Lecture")
        Chaine = Lecture_board()
        WriteLine(1, Chaine)
        Chaine = Lecture_board()
        WriteLine(1, Chaine)
        If Nom_interface = "Winboard" Then
            WriteLine(1, "Ecriture")
            ' setboard=1 asks the interface to send positions as setboard rather than edit, and
            ' done=1 ends the feature list.
            Chaine = "feature setboard=1 analyse=0 done=1"
            Ecriture_board(Chaine)
            WriteLine(1, Chaine)
            Chaine = Lecture_board()
            WriteLine(1, "Lecture")
            WriteLine(1, Chaine)
            Chaine = Lecture_board()
            WriteLine(1, Chaine)
            Chaine = Lecture_board()
            WriteLine(1, Chaine)
        End If
    End Sub


    Public Sub Start_engine(ByRef NumberofMoves As Integer)
        'On calcule le temps de reflexion dynamiquement'
        Dim Chaine As String
        Dim Temps(4) As String
        Dim Tps As String
        WriteLine(1, "**** start engine ****")
        '1>: force
        'le moteur separe les 3 premieres lignes de l'echeq par des retours charriots'
        'la premiere ligne contient la confirmation de la demande de force'
        'la seconde ligne contient le nombre de coups maxi qu'il est possible de jouer avant chaque contrôle d'horloge et le temps pour jouer ces coups'
        '                      ou une partie du temps ou l'incrément pour chaque coup (ces valeurs sont séparées par un espace)'
        'la troisième ligne contient le temps restant pour jouer (en centième de sec)'
        Tps = Lecture_board()
        WriteLine(1, Tps)
        Chaine = Lecture_board()
        WriteLine(1, Chaine)
        ' The level line is split on spaces: field 1 is the move count and field 2 is the minutes.
        ' A move count of 0 becomes 60, which keeps the division in Main away from zero.
        Temps = Split(Chaine)
        'le temps est donne en minutes, la boucle tourne a 100ms potentiellement, 10000 temps ms MAX'
        'on convertit en minute'

        If CInt(Temps(1)) = 0 Then NumberofMoves = 60 Else NumberofMoves = CInt(Temps(1))
        ' Minutes are converted to milliseconds. For example, "level 40 5 0" gives 300000 ms over
        ' 40 moves, or 7500 ms per move.
        Temps_total = 60000 * CInt(Temps(2))
        Tps = Lecture_board()
        WriteLine(1, Tps)
        Tps = Lecture_board()
        WriteLine(1, Tps)
        'j'ai supprimer la ligne qui decrivait le temps de calcul possible car le programme avait un gigantesque bug!!!
        If Nom_interface <> "Winboard" Then
            ' One line fewer is read under Winboard, so the number of lines consumed here must
            ' match what each interface sends.
            Tps = Lecture_board()
            WriteLine(1, Tps)
        End If
        'j'ai supprime ici le temps de reflection de 10000 car il n'a aucun sens en partie'

    End Sub

    Public Function Lecture_board() As String

        Dim Inwhile As Boolean
        Dim Console_a_lire As String

        Inwhile = True
        While Inwhile
            ' Empty lines are skipped, so callers never receive "".
            Console_a_lire = [Console].ReadLine
            ' The end of standard input ends the engine, as quit does.
            If Console_a_lire Is Nothing Then End
            If Console_a_lire <> "" Then
                Inwhile = False
            End If
        End While

        Return Console_a_lire

    End Function

    Sub NewReadBook(ByRef c_d As Byte, ByRef c_a As Byte)
        'routine qui choisit un coup'
        'a partir du livre d'ouverture'
        Dim ZK1 As Long
        Dim k, Original_Color As Short
        Dim ScoreBook, ScoreMoveFrom(20) As Integer
        Dim x_d, Countdone, CountBook As Byte
        Dim Scores As Integer
        Dim MoveChosen As String

        'HistBackup[], HistBackup_To[] sont les tableaux des coups possibles en tactique'
        Dim HistBackup(80) As Byte, HistBackup_To(80) As Byte

        Dim HistBackupAlpha(80) As Integer
        Dim MoveChosen_From(20) As Byte, MoveChosen_To(20) As Byte

        Original_Color = Comp
        Clear_Tables()
        Pos_Roi_Ini()
        'on est en mode iteratif, on lance une iteration plus large que le tour pour avoir la notation de la tactique
        depth_max = 2
        ' The search runs at depth_max 2..5, passing depth 1..4 to Alpha_Beta with a -500..500
        ' window. k keeps the score of the last pass only.
        Do
            position.CopyTo(fils, 0)
            k = Alpha_Beta(depth_max - 1, -500, 500, 0) : depth_max += 1
        Loop While depth_max <= 5
        'boucle de un a deux tours de profondeur suivante'
        'si le score est trop mauvais on va dans le livre, ligne suivante'
        'sinon on met notre meilleur coup en ecart de 50 coups au plus pour ne pas trop s'eloigner du meilleur'
        'on fait donc le traitement suivant'
        'on rentre la position de depart, la position de fin et le score'
        'i valeur du tableau on aleatoire, plus bourrin et moins reflechi mais....'
        If k > 200 Then
            ' When the search already scores above 200, the engine leaves the book for good
            ' instead of picking a book move.
            IsInBook = False
            Countdone = 0
            'on sort dans le cas sans livre'
            Exit Sub
        End If


        ' CountBook and the HistBackup arrays are filled by the search just run, so this must
        ' follow the Alpha_Beta loop.
        Restore_Liste_Tactique(CountBook, HistBackup, HistBackup_To, HistBackupAlpha)
        'on place ici le score'

        For x_d = 1 To CountBook

            'on lit le premier coup'
            c_d = HistBackup(x_d)
            c_a = HistBackup_To(x_d)
            'on teste apres avoir calcule le hashing si le coup existe'
            'on cree le hash de la position d'arrivee'
            If position(c_a) = 0 Then
                ' The hash is updated from the previous one, not rebuilt. Each piece counts as the
                ' sum of its square key and its piece key (+ binds tighter than Xor), as in
                ' Cree_Pos. The mover is XORed out of c_d and into c_a, a captured piece is XORed
                ' out of c_a, and keys 65 and 66 are toggled.
                ZK1 = hist_bitboard(i_bouc - 1) Xor HashPos2(Table.trc(c_d)) + HashPos2(position(c_d)) Xor HashPos2(Table.trc(c_a)) + HashPos2(position(c_d)) Xor HashPos2(65) Xor HashPos2(66)
            Else
                ZK1 = hist_bitboard(i_bouc - 1) Xor HashPos2(Table.trc(c_a)) + HashPos2(position(c_a)) Xor HashPos2(Table.trc(c_d)) + HashPos2(position(c_d)) Xor HashPos2(Table.trc(c_a)) + HashPos2(position(c_d)) Xor HashPos2(65) Xor HashPos2(66)
            End If
            'cas d'un deplacmeent de roi'
            If position(c_d) = 10000 * Comp Then
                If c_a = c_d + 2 Then
                    ZK1 = ZK1 Xor HashPos2(Table.trc(c_a + 1)) + HashPos2(position(c_a + 1)) Xor HashPos2(Table.trc(c_a - 1)) + HashPos2(position(c_a + 1))
                ElseIf c_a = c_d - 2 Then
                    ZK1 = ZK1 Xor HashPos2(Table.trc(c_a - 2)) + HashPos2(position(c_a - 2)) Xor HashPos2(Table.trc(c_a + 1)) + HashPos2(position(c_a - 2))
                End If
            End If

            ' For an en passant capture (a diagonal pawn step of 9 or 11 onto the P_e_P(0)
            ' square), the captured pawn sits one rank behind the target, so it is XORed out
            ' there.
            If P_e_P(0) <> 0 Then
                If c_d = P_e_P(0) - Original_Color * 9 And c_a = P_e_P(0) And position(c_d) = Original_Color * 100 And position(c_a) = 0 Then
                    'xor avec la case de depart'
                    ZK1 = ZK1 Xor HashPos2(Table.trc(P_e_P(0) - 10 * Original_Color)) + HashPos2(position(P_e_P(0) - 10 * Original_Color))
                End If
                If c_d = P_e_P(0) - Original_Color * 11 And c_a = P_e_P(0) And position(c_d) = Original_Color * 100 And position(c_a) = 0 Then
                    ZK1 = ZK1 Xor HashPos2(Table.trc(P_e_P(0) - 10 * Original_Color)) + HashPos2(position(P_e_P(0) - 10 * Original_Color))
                End If
            End If

            If Mybook2.Contains(ZK1) Then
                ' Only book moves scoring within 50 of the search result k are kept, so the book
                ' never strays far from the best line.
                If HistBackupAlpha(x_d) > k - 50 Then
                    Countdone += 1 : ScoreBook = Mybook2(ZK1)
                    ScoreMoveFrom(Countdone) = ScoreMoveFrom(Countdone - 1) + ScoreBook : MoveChosen_To(Countdone) = c_a : MoveChosen_From(Countdone) = c_d
                End If
            End If
        Next

        'a la fin de la routine countdone doit etre l'element chercher'
        If Countdone > 0 Then
            ' This is a weighted draw over the running totals in ScoreMoveFrom, and
            ' ScoreMoveFrom(0) stays 0. With weights 3 and 5 the totals are 3 and 8, Scores falls
            ' in 1..8, and a draw of 4 selects the second move.
            Scores = Int(Rnd() * ScoreMoveFrom(Countdone)) + 1
            For x_d = 1 To Countdone
                If Scores > ScoreMoveFrom(x_d - 1) And Scores <= ScoreMoveFrom(x_d) Then Exit For
            Next

            c_d = MoveChosen_From(x_d)
            c_a = MoveChosen_To(x_d)
            MoveChosen = Num2Alpha(c_d) & Num2Alpha(c_a)

            If MoveChosen = "e1g1" Or MoveChosen = "e8g8" Then
                Proq(1) = x_d

            End If
            If MoveChosen = "e1c1" Or MoveChosen = "e8c8" Then
                Groq(1) = x_d

            End If
        Else
            IsInBook = False
        End If

    End Sub


    Sub LoadBook()
        'on charge un hashtable a partir d'unefichier disque'
        Dim STR_LineRead(1) As String
        Dim Mystream As IO.FileStream
        Dim MyReader As IO.StreamReader

        'changement de methode de book'
        If HashPos2.Count = 0 Then

            ' Keys are read from the book file rather than generated, so the hashes computed here
            ' are comparable with the stored ones. Everything loads only while HashPos2 is empty,
            ' so later new games do not add the same entries again.
            Mystream = New IO.FileStream("Milady.book", IO.FileMode.Open, IO.FileAccess.Read)
            MyReader = New IO.StreamReader(Mystream)
            MyReader.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            STR_LineRead = Split(MyReader.ReadLine, ",")
            'on lit toutes les lignes une par une'
            While STR_LineRead(0) <> "0"
                Mybook2.Add(CLng(STR_LineRead(0)), CInt(STR_LineRead(1)))
                STR_LineRead = Split(MyReader.ReadLine, ",")
            End While
            'on est dans le fichier livre univers, maintenant il faut lire les hashings'
            While MyReader.Peek > -1
                STR_LineRead = Split(MyReader.ReadLine, ",")
                HashPos2.Add(CInt(STR_LineRead(0)), CLng(STR_LineRead(1)))
            End While
            MyReader.Close()

        End If
    End Sub

    Public Sub Ecriture_board(ByVal OutputString As String)

        [Console].Write(OutputString & vbLf)

    End Sub
    Sub Set_Position(ByVal Chaine As String)
        Dim Mot As String
        Dim I_Str, Y, X, C, C_Chaine As Integer
        Dim Chr_Str As String
        Dim MessageRecu_Board(6), Mot_all(8) As String
        For X = 22 To 99
            position(X) = 0
        Next
        C_Chaine = Chaine.Length
        MessageRecu_Board = Split(Chaine, " ")
        Mot_all = Split(MessageRecu_Board(0), "/")

        For X = 1 To 8
            ' A row that is exactly "8" is skipped because the loop above has already emptied
            ' every square from 22 to 99.
            If Mot_all(X - 1) <> "8" Then
                C = 0
                C_Chaine = Mot_all(X - 1).Length
                'Ici on met des ^ces dans la chaine vide'
                For Y = 1 To C_Chaine
                    Mot = Mid(Mot_all(X - 1), Y, 1)
                    Select Case Mot
                        Case "1"
                            C += 1
                        Case "2"
                            C += 2
                        Case "3"
                            C += 3
                        Case "4"
                            C += 4
                        Case "5"
                            C += 5
                        Case "6"
                            C += 6
                        Case "7"
                            C += 7
                        Case "p"
                            C += 1
                            ' Rows are indexed so the first board-notation row lands on 92..99 and
                            ' the eighth on 22..29: (12-(X+1)-1)*10 is (10-X)*10, and C+1 gives
                            ' the file. For example, X=1 with C=1 gives 92, and X=8 with C=8 gives
                            ' 29.
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = -100
                        Case "P"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = 100
                        Case "k"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = -10000
                        Case "K"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = 10000
                        Case "q"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = -1000
                        Case "Q"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = 1000
                        Case "n"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = -310
                        Case "N"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = 310
                        Case "b"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = -320
                        Case "B"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = 320
                        Case "r"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = -500
                        Case "R"
                            C += 1
                            I_Str = ((12 - (X + 1) - 1) * 10) + C + 1
                            position(I_Str) = 500
                    End Select
                Next Y
            End If
        Next X
        ' Comp follows the side to move in the notation: "b" makes it -1, anything else 1.
        ' Comp_Tour is set to 1 either way.
        If MessageRecu_Board(1) = "b" Then
            Comp = -1
            Comp_Tour = 1
        Else
            Comp = 1
            Comp_Tour = 1
        End If
        'on traite le roque'
        C_Chaine = MessageRecu_Board(2).Length
        ' 1 means no castling right. Each letter clears the flag for our side or the opponent's,
        ' depending on the colour in Comp.
        deja_P_roque_adver = 1
        deja_G_roque_adver = 1
        deja_Proq = 1
        deja_Groq = 1
        For X = 1 To C_Chaine
            Mot = Mid(MessageRecu_Board(2), X, 1)
            Chr_Str = Mot
            Select Case Chr_Str
                Case "Q"
                    If Comp = 1 Then
                        deja_Groq = 0
                    Else
                        deja_G_roque_adver = 0
                    End If
                Case "q"
                    If Comp = -1 Then
                        deja_Groq = 0
                    Else
                        deja_G_roque_adver = 0
                    End If
                Case "K"
                    If Comp = 1 Then
                        deja_Proq = 0
                    Else
                        deja_P_roque_adver = 0
                    End If
                Case "k"
                    If Comp = -1 Then
                        deja_Proq = 0
                    Else
                        deja_P_roque_adver = 0
                    End If
            End Select
        Next
        'on teste la possibilite de pion passant'
        If MessageRecu_Board(3) <> "-" Then
            ' The target square is found by matching its name against each index from 22 to 99. If
            ' no name matches, the loop leaves X at 100.
            For X = 22 To 99
                If MessageRecu_Board(3) = Num2Alpha(X) Then Exit For
            Next
            P_e_P(0) = X
        Else
            P_e_P(0) = 0
        End If


        ' With no move number known, 40 is used, so i_bouc becomes 2*40-1 = 79.
        If Num_coup = 0 Then
            Num_coup = 40
        End If

        i_bouc = 2 * Num_coup - 1

        ' History entries 1..i_bouc are all filled with the same move string, so none of them is
        ' left empty.
        For X = 1 To i_bouc
            history(X) = "e2a3"
        Next
        ' Book moves are turned off after a set-up position, and hist_bitboard(i_bouc-1) is the
        ' base that NewReadBook hashes from.
        IsInBook = False
        hist_bitboard(i_bouc - 1) = Cree_Pos()
    End Sub

    Sub Initialisation_Milady()
        'si nouveau jeu on initialise quelques variables'
        Comp = -1
        Comp_Tour = -1
        Num_coup = 0
        IsInBook = True
        P_e_P(0) = 0
        Table.Init_tables()
        deja_Groq = 0 : deja_Proq = 0 : deja_G_roque_adver = 0 : deja_P_roque_adver = 0
        Pos_Roi_Ini()

        Randomize()
        LoadBook()
        ' The starting hash goes in slot 0 and becomes the base for the first incremental update.
        hist_bitboard(0) = Cree_Pos()

    End Sub

    Function Cree_Pos() As Long
        Dim CreationZK As Long
        Dim I As Integer
        'on cree un hashtache de la position courante'
        CreationZK = 0

        For I = 22 To 99
            If cp(I) = 1 Then
                ' Only squares with cp(I)=1 that hold a piece contribute. Empty squares add
                ' nothing, and key 65 is always XORed in for the side to move.
                If position(I) <> 0 Then CreationZK = CreationZK Xor HashPos2(position(I)) + HashPos2(Table.trc(I))
            End If
        Next
        'on retourne le hashcode'
        'on met ici le signe de qui doit jouer
        Return CreationZK Xor (HashPos2(65))
    End Function

    Sub InitHash()
        If HashPos2.Count <> 0 Then HashPos2.Clear()
        Dim I As Byte
        Dim Number As Long = Long.MaxValue \ 2
        '#####################################################################
        'Creation du tableau'
        'on cree deux dictionnaires contenant la clef d'unicite et la position'
        'le premier pour le calcul du hash, le second pour le calcul de variationa'
        '#####################################################################
        For I = 22 To 99
            If cp(I) = 1 Then
                ' Each key is a random value up to Long.MaxValue\2, plus 0 or 1. Keys exist for
                ' playable squares, for 65 and 66, and for each signed piece value used in
                ' position.
                HashPos2.Add(Table.trc(I), CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
            End If
        Next
        'rajout de six parametres pour le hashkey'
        HashPos2.Add(65, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        'on doit rajouter le rajout des cases vides'
        HashPos2.Add(66, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        'ajout des trois pions'
        HashPos2.Add(100, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(310, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(320, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(500, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(1000, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(10000, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(-100, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(-310, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(-320, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(-500, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(-1000, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        HashPos2.Add(-10000, CLng(Rnd() * Number) + CLng(Int(Rnd() * 2)))
        'ajout des six pieces'

    End Sub
    Sub SetPerso(ByVal Chaine As String)
        Dim Chaine1 As String
        FileOpen(4, "Personnalites.txt", OpenMode.Input, OpenAccess.Default)
        LineInput(4)
        LineInput(4)
        LineInput(4)
        ' The personality name is the seven characters starting at column 16 of the config line.
        Chaine1 = Mid(Chaine, 16, 7)
        Chaine = Left(LineInput(4), 7)
        ' After three header lines, each block is six lines long: a name line and five more. The
        ' search stops at the requested name or at "Default".
        While Chaine <> Chaine1 And Chaine <> "Default"
            LineInput(4)
            LineInput(4)
            LineInput(4)
            LineInput(4)
            LineInput(4)
            Chaine = Left(LineInput(4), 7)
        End While
        'on arrive a lire le Coeff_Roi'
        Chaine = Mid(LineInput(4), 24, 1)
        ' Each coefficient is a single character at a fixed column, so only values 0..9 can be
        ' set.
        Table.Coeff_ControleCentre = CByte(Chaine)
        Chaine = Mid(LineInput(4), 18, 1)
        Table.Coeff_Mobilite = CByte(Chaine)
        Chaine = Mid(LineInput(4), 23, 1)
        Table.Coeff_Developpement = CByte(Chaine)
        Chaine = Mid(LineInput(4), 21, 1)
        Table.Coeff_SecuriteRoi = CByte(Chaine)
        FileClose(4)
    End Sub
End Module
