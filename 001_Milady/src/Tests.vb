''' <summary>
''' Runs the engine over chess positions read one FEN line at a time from test files and writes the
''' results to file number 1, which these routines do not open. Each test routine resets the engine
''' with Initialisation_Milady, loads the line with Set_Position, sets TimePerMove, writes a
''' numbered header and then calls Think1 or, for the perft file, the local Think_Perft. Think_Perft
''' deepens iteratively by calling Alpha_Beta_Perft, which counts leaves in Search.ComptA and builds
''' the principal line in the triangular tables. It then plays the first move of that line on
''' Search.position and passes the turn by setting Comp_Tour to -1. All test routines read through
''' file number 2, so one must finish before another starts.
''' </summary>
Module Tests

 Public Sub TestCombi()
  FileOpen(2, "TestCombinaisons.fen", OpenMode.Input)

  Dim a_fen As String
  Dim num_test As Byte = 0

  While EOF(2) = False
   num_test += 1
   ' The engine is reset before each line so that the previous position's search state does not
   ' carry into the next test.
   Initialisation_Milady()

   a_fen = LineInput(2)

   Set_Position(a_fen)
   TimePerMove = 6000000
   WriteLine(1, "********** Test numero " & num_test & " **********")
   Think1()
  End While
  FileClose(2)
 End Sub

 Public Sub TestPerft()
  FileOpen(2, "TestPerft.fen", OpenMode.Input)

  Dim a_fen As String
  Dim num_test As Byte = 0

  While EOF(2) = False
   num_test += 1
   Initialisation_Milady()

   a_fen = LineInput(2)

   Set_Position(a_fen)
   TimePerMove = 90000
   WriteLine(1, "********** Test numero " & num_test & " **********")
   Think_Perft()
  End While
  FileClose(2)
 End Sub

 Public Sub TestMats()
  FileOpen(2, "TestMats.fen", OpenMode.Input)

  Dim a_fen As String
  Dim num_test As Byte = 0

  While EOF(2) = False
   num_test += 1
   Initialisation_Milady()

   a_fen = LineInput(2)

   Set_Position(a_fen)
   TimePerMove = 90000
   WriteLine(1, "********** Test numero " & num_test & " **********")
   Think1()
  End While
  FileClose(2)
 End Sub

 Public Sub TestWAC()
  FileOpen(2, "WAC.fen", OpenMode.Input)

  Dim a_fen As String
  Dim num_test As Byte = 0

  While EOF(2) = False
   num_test += 1
   Initialisation_Milady()

   a_fen = LineInput(2)

   Set_Position(a_fen)
   TimePerMove = 42000
   WriteLine(1, "********** Test numero " & num_test & " **********")
   Think1()
  End While
  FileClose(2)
 End Sub

 Public Sub TestWCSAC()
  FileOpen(2, "WCSAC.fen", OpenMode.Input)

  Dim a_fen As String
  Dim num_test As Byte = 0

  While EOF(2) = False
   num_test += 1
   Initialisation_Milady()

   a_fen = LineInput(2)

   Set_Position(a_fen)
   TimePerMove = 42000
   WriteLine(1, "********** Test numero " & num_test & " **********")
   Think1()
  End While
  FileClose(2)
 End Sub

 Public Sub TestECM()
  FileOpen(2, "ECM.fen", OpenMode.Input)

  Dim a_fen As String
  Dim num_test As Byte = 0

  While EOF(2) = False
   num_test += 1
   Initialisation_Milady()

   a_fen = LineInput(2)

   Set_Position(a_fen)
   TimePerMove = 42000
   WriteLine(1, "********** Test numero " & num_test & " **********")
   Think1()
  End While
  FileClose(2)
 End Sub


 Private Sub Think_Perft()

  ' The body runs only when Comp_Tour is 1, and it sets Comp_Tour to -1 at the end, so a second
  ' call does nothing until Comp_Tour is set back to 1.
  If Search.Comp_Tour = 1 Then

   Dim t_init As Int32
   Dim temps_calcul As Double
   Dim temps_moyen As Byte = 0
   Dim move_from As Int32
   Dim move_to As Int32

   t_init = Calc_MilliSecondes()

   ' Half-move index to move number, for example i_bouc 5 gives (5 + 1) \ 2 = 3.
   Search.Num_coup = CByte((Search.i_bouc + 1) \ 2)
   WriteLine(1, "**********************************************")
   WriteLine(1, "********coup : " & Search.Num_coup & "***************")
   WriteLine(1, "**********************************************")


   ' IsInBook is forced to False, so the search block below always runs.
   Search.IsInBook = False

   If Search.IsInBook = False Then

    Dim y As Byte
    Dim depth_max_pro As Byte
    Dim Alpha As Int32 = -Search.Infini
    Dim Beta As Int32 = Search.Infini
    Dim temp_mat As Int32
    Dim old_nbnodes As Int32 = 1
    Dim temps As Int32 = 0

    Dim lig As Byte
    Dim column As Byte

    Search.depth_max = 1
    Search.depth_term = 20
    t_init = Calc_MilliSecondes()


    ' The variation tables are cleared for plies 1 to 16 so that no line from an earlier test is
    ' reported.
    For column = 1 To 16
     For lig = 1 To 16
      Search.tab_actuelle_variante_from(column) = 0
      Search.tab_actuelle_variante_to(column) = 0
      Search.tab_best_variante1_from(lig, column) = 0
      Search.tab_best_variante1_to(lig, column) = 0

     Next
    Next column

    For column = 1 To 16
     Search.tab_best_move_from(column) = 0
     Search.tab_best_move_to(column) = 0
     Search.Proq(column) = 0
     Search.Groq(column) = 0
    Next column

    Generation.Clear_HH()

    Think.Pos_Roi_Ini()

    ' temps_moyen times temps predicts the cost of the next iteration from the branching factor
    ' and the last elapsed time. On the first pass temps_moyen is 0, so the loop always runs at
    ' least once while depth_max is below depth_term, which is 20.
    While temps_moyen * temps < 4 * Search.TimePerMove And Search.depth_max < Search.depth_term

     Search.ComptA = 0
     Search.depth_max += 1
     ' Alpha_Beta_Perft computes depth_local as depth_max - Adepth, so passing depth_max - 1 puts
     ' the root at ply 1. For example, depth_max 3 gives Adepth 2 and a root ply of 1.
     depth_max_pro = Search.depth_max - 1
     ' max_d is the smaller of depth_max + 7 and depth_term - 1. For example, depth_max 5 gives 12
     ' and depth_max 15 gives 19.
     If Search.depth_max + 7 < Search.depth_term - 1 Then
      Search.max_d = Search.depth_max + 7
     Else
      Search.max_d = Search.depth_term - 1
     End If

     ' The search makes and unmakes moves on fils, a copy of the real board, so Search.position is
     ' untouched until the chosen move is played below.
     Search.position.CopyTo(Search.fils, 0)
     temp_mat = Alpha_Beta_Perft(depth_max_pro, Alpha, Beta)

     Dim t_int32 As Int32
     t_int32 = Calc_MilliSecondes()
     temps = t_int32 - t_init
     ' The logged time is the elapsed time divided by 10. It is multiplied by 10 again after
     ' logging, so the loop test uses the elapsed time truncated to a multiple of 10.
     temps = temps \ 10

     Dim Best_Variante As String = ""

     ' Effective branching factor is the node growth raised to the power 1 / (depth_max - 1). For
     ' example, ComptA 400, old_nbnodes 20 and depth_max 3 give the square root of 380, about
     ' 19.49, which CByte rounds to 19.
     temps_calcul = Math.Pow(Search.ComptA - old_nbnodes, 1 / (Search.depth_max - 1))
     temps_moyen = CByte(temps_calcul)

     ' Row 1 of the triangular table is the root's best line. It becomes tab_best_move, the
     ' previous line is kept in old_best_move, and the line's text is built for logging.
     For y = 1 To Search.depth_max - 1
      Search.old_best_move_from(y) = Search.tab_best_move_from(y)
      Search.old_best_move_to(y) = Search.tab_best_move_to(y)
      Search.tab_best_move_from(y) = Search.tab_best_variante1_from(1, y)
      Search.tab_best_move_to(y) = Search.tab_best_variante1_to(1, y)

      move_from = Search.tab_best_move_from(y)
      move_to = Search.tab_best_move_to(y)

      Best_Variante += " " & Num2Alpha(move_from) & Num2Alpha(move_to)
     Next

     Ecriture_board(depth_max_pro & " " & temp_mat & " " & temps & " " & Search.ComptA & " " & Best_Variante)

     WriteLine(1, "depth " & depth_max_pro & " score " & temp_mat & " temps " & temps & " nbnod " & Search.ComptA & " B_F :" & temps_calcul & " : " & Best_Variante & " : Alpha futur " & Alpha & " , Beta futur " & Beta)

     temps *= 10

     old_nbnodes = Search.ComptA
    End While

    Dim ii As Byte = 1
    move_from = Search.tab_best_move_from(ii)
    move_to = Search.tab_best_move_to(ii)

    ' Below -5000 the engine resets and leaves without playing. Below -900 after move 30 it
    ' resigns but still plays the move, and below -50 after move 20 it only offers a draw.
    If temp_mat < -5000 Then
     Initialisation_Milady()
     Ecriture_board("resign")
     WriteLine(1, "resign")
     Exit Sub
    End If
    If temp_mat < -50 AndAlso Search.Num_coup > 20 Then
     Ecriture_board("offer draw")
     WriteLine(1, "offer draw")
    End If
    If temp_mat < -900 AndAlso Search.Num_coup > 30 Then
     Ecriture_board("resign")
     WriteLine(1, "resign")
    End If

   End If

   ' Castling also moves the rook. On the short side it goes from move_to + 1 to move_to - 1, and
   ' on the long side from move_to - 2 to move_to + 1.
   If Think.TestPRoque(Search.position, move_from, move_to, 1) Then
    Search.position(move_to - 1) = Search.position(move_to + 1)
    Search.position(move_to + 1) = 0
    Search.deja_Proq = 1
    Search.deja_Groq = 1
   End If

   If Think.TestGRoque(Search.position, move_from, move_to, 1) Then
    Search.position(move_to + 1) = Search.position(move_to - 2)
    Search.position(move_to - 2) = 0
    Search.deja_Proq = 1
    Search.deja_Groq = 1
   End If

   Dim tr As Int32 = 1

   If Search.P_e_P(0) <> 0 Then
    ' A pawn of the side to move that lands diagonally (offset 9 or 11) on the en passant square
    ' removes the pawn 10 squares behind it. For example, with Comp 1 and P_e_P(0) 55, a pawn
    ' moving from 46 or 44 to 55 removes the pawn on 45.
    If move_from = Search.P_e_P(0) - tr * 9 * Search.Comp AndAlso move_to = Search.P_e_P(0) AndAlso Search.position(move_from) = tr * 100 * Search.Comp Then
     Search.position(Search.P_e_P(0) - 10 * Search.Comp * tr) = 0
    ElseIf move_from = Search.P_e_P(0) - tr * 11 * Search.Comp AndAlso move_to = Search.P_e_P(0) AndAlso Search.position(move_from) = tr * 100 * Search.Comp Then
     Search.position(Search.P_e_P(0) - 10 * Search.Comp * tr) = 0
    End If
   End If


   Search.position(move_to) = Search.position(move_from)
   Search.position(move_from) = 0

   ' A promotion always becomes a queen, 1000 * Comp, and "q" is appended to the move text.
   If TestPromotion_pere() Then
    Search.position(move_to) = CShort(Search.Comp * 1000)
    Ecriture_board("move " & Num2Alpha(move_from) & Num2Alpha(move_to) & "q")
    WriteLine(1, "move " & Num2Alpha(move_from) & Num2Alpha(move_to) & "q")
   Else
    Ecriture_board("move " & Num2Alpha(move_from) & Num2Alpha(move_to))
    WriteLine(1, "move " & Num2Alpha(move_from) & Num2Alpha(move_to))
   End If


   ' A pawn push of 20 records the skipped square for the opponent. For example, with Comp 1 a
   ' pawn moving from 35 to 55 sets P_e_P(0) to 45.
   If move_to - move_from = tr * 20 * Search.Comp AndAlso Search.position(move_to) = tr * 100 * Search.Comp Then
    Search.P_e_P(0) = CByte(move_from + tr * 10 * Search.Comp)
   Else
    Search.P_e_P(0) = 0
   End If

   ' Castling rights are updated from the square the piece left.
   Think.MajdejaPRoque(move_from)
   Think.MajdejaGRoque(move_from)


   Search.history(Search.i_bouc) = Num2Alpha(move_from) & Num2Alpha(move_to)

   Search.Comp_Tour = -1
  End If
 End Sub

 ''' <summary>
 ''' Negamax search in which every leaf adds one to Search.ComptA and scores as CQJ at its ply. The
 ''' result therefore reflects the side to move more than material.
 ''' </summary>
 Private Function Alpha_Beta_Perft(ByVal Adepth As Byte, ByVal Alpha As Int32, ByVal Beta As Int32) As Int32
  Dim c_d As Byte
  Dim c_a As Byte
  Dim x As Int32
  Dim score As Int32
  Dim depth_local As Byte
  Dim C_Q_J As Short

  depth_local = Search.depth_max - Adepth
  C_Q_J = Search.CQJ(depth_local)
  Dim Piece_d As Short

  ' A nonzero check flag for the previous ply ends this node with Infini - depth_local. The parent
  ' receives it negated, so that move can never become its best.
  If Not Search.Echecs(depth_local - 1) = 0 Then
   Return Search.Infini - depth_local
  End If

  ' The tables hold 16 plies, so ply 17 is always treated as a leaf.
  If Adepth = 0 OrElse depth_local = 17 Then
   Search.ComptA += 1
   Return C_Q_J
  End If

  Dim liste_coups(128) As Int32
  Dim liste_to(128) As Byte
  Dim liste_from(128) As Byte
  Dim I As Int32

  Alpha_Beta_Perft = -Search.Infini
  Dim nb_coups As Byte
  Dim y As Int32
  Dim en_passant As Byte
  Dim Ro As Byte
  Dim Coul As Short
  Dim Piece_a As Short
  Dim roi As Integer

  roi = Search.Echecs(depth_local)

  Evaluation.MAJ_cases_controlees()
  Generation.Gen2(depth_local, nb_coups, liste_from, liste_to, liste_coups)


  ' Piece codes carry the colour's sign, so an own pawn here is 100 * Coul.
  Coul = CShort(C_Q_J * Search.Comp)
  For I = 1 To nb_coups
   c_d = liste_from(I)
   c_a = liste_to(I)
   Piece_a = Search.fils(c_a)
   Piece_d = Search.fils(c_d)

   ' En passant applies only when an own pawn moves to the previous ply's en passant square and
   ' that square is empty.
   If Search.P_e_P(depth_local - 1) = c_a AndAlso Piece_d = 100 * Coul AndAlso Piece_a = 0 Then
    en_passant = 1
   Else
    en_passant = 0
   End If

   Ro = 0
   ' Matching Proq gives Ro 1, matching Groq gives Ro 2.
   If Search.Proq(depth_local) = I Then Ro = 1
   If Search.Groq(depth_local) = I Then Ro = 2

   ' Piece_a and Piece_d, read before the move, are what UnMakeMove uses to restore fils.
   Search.MakeMove(c_d, c_a, Piece_d, en_passant, Ro, Coul, depth_local)

   Search.tab_actuelle_variante_from(depth_local) = c_d
   Search.tab_actuelle_variante_to(depth_local) = c_a

   ' Alpha is never raised inside this loop, so no cutoff happens and every generated move is
   ' searched, which keeps ComptA a full leaf count.
   score = -Alpha_Beta_Perft(CByte(Adepth - 1), -Beta, -Alpha)

   Search.UnMakeMove(c_d, c_a, Piece_d, Piece_a, en_passant, Ro, Coul, depth_local)
   If score > Alpha_Beta_Perft Then
    Alpha_Beta_Perft = score

    ' This ply's row of the triangular table takes the move plus the child's row, only for a
    ' move that scores better than every earlier one.
    If Alpha_Beta_Perft > Alpha Then
     Search.tab_best_variante1_from(depth_local, depth_local) = c_d
     Search.tab_best_variante1_to(depth_local, depth_local) = c_a

     For y = depth_local + 1 To Search.depth_max - 1
      Search.tab_best_variante1_from(depth_local, y) = Search.tab_best_variante1_from(depth_local + 1, y)
      Search.tab_best_variante1_to(depth_local, y) = Search.tab_best_variante1_to(depth_local + 1, y)
     Next
    End If
   End If
  Next

  x = Alpha_Beta_Perft
  ' The result equals -(Infini - (depth_local + 1)) only when every child returned its check-flag
  ' value. If the side to move is not itself in check (roi 0), that case scores 0. With no
  ' generated moves the result stays -Infini.
  If x = -(Search.Infini - (depth_local + 1)) AndAlso roi = 0 Then x = 0

  Return x

 End Function

End Module
