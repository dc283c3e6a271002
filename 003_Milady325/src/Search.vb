''' <summary>
''' Runs a game-tree search over the shared mailbox board in fils, where each square holds 0 or a
''' signed piece value from Pio (100) to Roi (10000), and the sign gives the side. Alpha_Beta is a
''' recursive negamax with cache probing, null-move pruning, extensions, late-move reductions and
''' zero-window re-searches; when its depth budget runs out it hands over to Quiescence. Quiescence
''' searches the moves from Gen2_Q, or from Gen2_Q_Check when in check. Both searches play each move
''' with a make routine, recurse with the side flag negated and then call the matching unmake
''' routine, so fils, the two king squares and P_e_P must be exactly restored after every child.
''' UpdateBoard builds each child's position key into hist_bitboard, one slot per ply counted from
''' i_bouc; that key drives the repetition test and keys the MoveHashtable cache, while the
''' principal-variation, killer and null-move arrays are shared module state indexed by ply.
''' </summary>
Public Module Search

#Region "Variables de recherche"
    ''' <summary>
    ''' Sign of the computer's pieces: a piece p is the computer's when p * Comp is positive, and
    ''' Coul = CQJ * Comp turns the search's side flag into a piece sign.
    ''' </summary>
    Public Comp As Integer
    Public Comp_Tour As Integer
    Public Num_coup As Integer
    ''' <summary>
    ''' Node counter, raised once for each Alpha_Beta node that passes the legality test and printed
    ''' with each root line.
    ''' </summary>
    Public ComptA As Integer
    Public IsInBook As Boolean

    ''' <summary>
    ''' Base of the per-ply key slots: the key after a move at ply depth sits in
    ''' hist_bitboard(i_bouc - 1 + depth).
    ''' </summary>
    Public i_bouc As Integer
    ''' <summary>
    ''' Added to depth &gt;&gt; 1 to give how many earlier positions, two plies apart, the
    ''' repetition test scans.
    ''' </summary>
    Public min_bouc As Integer

    ''' <summary>
    ''' When off, nbc and reel_nbCoups are set to the move count, so the reduction gated on
    ''' reel_nbCoups cannot fire.
    ''' </summary>
    Public AllowLMR As Boolean
    Public AllowNullMove As Boolean
    Public AllowFullEval As Boolean
    ''' <summary>
    ''' Gates every cache probe and store in Alpha_Beta.
    ''' </summary>
    Public AllowHash As Boolean
    Public Debug As Boolean
    Public AllowExtensions As Boolean


    ''' <summary>
    ''' Iteration depth; a node's remaining depth is depth_max minus the ply, the reduced plies and
    ''' the null-move plies.
    ''' </summary>
    Public depth_max As Integer
    ''' <summary>
    ''' Ply limit: Quiescence returns Beta once depth exceeds it, and the move loop clears line and
    ''' key slots up to it.
    ''' </summary>
    Public max_d As Integer
    ''' <summary>
    ''' Alpha_Beta drops into quiescence at ply depth_term - 3, and the root prints its line up to
    ''' this ply.
    ''' </summary>
    Public depth_term As Integer


    Public deja_Groque_Blanc As Integer
    Public White_Can_LeftCastle As Integer
    Public White_Can_RightCastle As Integer
    Public Black_Can_LeftCastle As Integer
    Public Black_Can_RightCastle As Integer
    Public deja_Groque_Noir As Integer
    Public deja_Proque_Blanc As Integer
    Public deja_Proque_Noir As Integer


    Public TimePerMove As Integer
    Public SuccessHitHash As Long
    Public NonHitHash As Long


    ''' <summary>
    ''' King squares, kept current by the make and unmake routines; Echecs starts every ray and
    ''' lookup from them.
    ''' </summary>
    Public Position_Roi_Adver As Integer
    Public Position_Roi_Ordi As Integer


    ''' <summary>
    ''' Start time in DateTime.ToBinary units divided by 100000, subtracted when the root prints
    ''' elapsed time.
    ''' </summary>
    Public Tim1_dep As Long


    Public B_F_G As Integer
    Public Root_Value As Integer
    ''' <summary>
    ''' Index of the root move being searched, set at ply 1 only.
    ''' </summary>
    Public FlagDepth1 As Integer

    ''' <summary>
    ''' Count of keys added to the cache; AddMoveToHash stops adding new keys at 100000 but still
    ''' updates existing ones.
    ''' </summary>
    Public NumberHashElements As Long
#End Region

#Region "Quiescence Search"
    Public NbNbcQuies As Integer    'Nombre de noeuds visités en Quiescence search. 
    Public NbcQuies As Integer      'Nombre totals de coups testés lors qu'on est en Quiescence search
#End Region


#Region "Constantes"
    ''' <summary>
    ''' Piece values double as piece codes on fils, positive or negative by side, and Roi also
    ''' identifies kings in every king-square test.
    ''' </summary>
    Public Const Fou As Integer = 310
    Public Const Cav As Integer = 300
    Public Const Pio As Integer = 100
    Public Const Tou As Integer = 500
    Public Const Dam As Integer = 1000
    Public Const Roi As Integer = 10000
    ''' <summary>
    ''' Score bound; mate scores are Infini minus the ply, so nearer mates score higher, and the
    ''' cache shifts any score beyond Roi by the ply.
    ''' </summary>
    Public Const Infini As Integer = 20000
    ''' <summary>
    ''' Ends of the square range; 22 to 29 and 92 to 99 are the rows TestPromotion_fils and
    ''' UpdateBoard treat as promotion rows.
    ''' </summary>
    Public Const Cmin As Integer = 22
    Public Const Cmax As Integer = 99
    Public Const C10 As Integer = 10
    Public Const C20 As Integer = 20
    Public Const C9 As Integer = 9
    Public Const C11 As Integer = 11
    Public Const C1 As Integer = 1
    Public Const C21 As Integer = 21
    Public Const C19 As Integer = 19
    Public Const C8 As Integer = 8
    Public Const C12 As Integer = 12
    Public Const C2 As Integer = 2
    Public Const C3 As Integer = 3
    Public Const C4 As Integer = 4
    Public Const C5 As Integer = 5
    Public Const C7 As Integer = 7
    Public Const C14 As Integer = 14
    Public Const C15 As Integer = 15
    Public Const C30 As Integer = 30
    Public Const C40 As Integer = 40
    Public Const C50 As Integer = 50
    Public Const C70 As Integer = 70
    Public Const C150 As Integer = 150
    ''' <summary>
    ''' Plies cut from a reduced late move and extra null-move reduction; the cache also uses 2 as
    ''' the lower-bound type code.
    ''' </summary>
    Private Const R As Integer = 2

    ''' <summary>
    ''' Direction offsets: Echecs slides along Dep(3) to Dep(6) for queen or bishop, Dep(7) to
    ''' Dep(10) for queen or rook, jumps by Dep(13) to Dep(20) for knights, steps Dep(3) to Dep(10)
    ''' for the king and looks at Dep(3) and Dep(4) for pawns.
    ''' </summary>
    Public ReadOnly Dep(20) As Integer

#End Region


#Region "variables d'échequier"
    Public position(128) As Integer
    ''' <summary>
    ''' Working board the search plays on; ray scans stop only at a nonzero square, so every ray
    ''' must meet one before the array ends.
    ''' </summary>
    Public fils(128) As Integer
    Public ccc(128) As Integer ' couleur des blancs controlant une case de l'echequier
    Public cca(128) As Integer ' couleur des noirs controlant une case de l'echequier
    ''' <summary>
    ''' En passant square per ply: MakeMove sets P_e_P(depth) after a double push, and a move at ply
    ''' depth reads P_e_P(depth - 1); 0 means none.
    ''' </summary>
    Public P_e_P(32) As Integer
#End Region


#Region "varaiables rechrche"

    ' old varaiables rech
    Public tab_best_variante1_from(32, 32) As Integer         ' tab var1, tab 2D var1 from
    ''' <summary>
    ''' Row d holds the best line found from ply d, columns d onward; when alpha rises, a node
    ''' writes its own move and copies its child's row d + 1 behind it.
    ''' </summary>
    Public tab_best_variante1_to(32, 32) As Integer           ' tab var1, tab 2D var1 to
    ''' <summary>
    ''' Moves of the line now being searched, one per ply; entries past the current ply are zeroed
    ''' before each child search.
    ''' </summary>
    Public tab_actuelle_variante_from(32) As Integer          ' tab var1 0
    Public tab_actuelle_variante_to(32) As Integer             ' tab var1 0
    Public tab_best_move_from(32) As Integer
    Public old_best_move_from(32) As Integer
    Public tab_best_move_to(32) As Integer
    Public old_best_move_to(32) As Integer
    ''' <summary>
    ''' Four killer slots per ply; a match in any slot adds R to the move's extension before that
    ''' extension is recomputed.
    ''' </summary>
    Public tab_killer_from(C4, 32) As Integer
    Public tab_killer_to(C4, 32) As Integer


    Public history(512) As String
    ''' <summary>
    ''' Position keys by ply from i_bouc; the repetition test compares the newest key with keys an
    ''' even number of plies back.
    ''' </summary>
    Public hist_bitboard(512) As Long

    Public FillHash As Boolean = True
    ''' <summary>
    ''' Keys XORed into position keys by UpdateBoard, looked up by trc(square) + 10 * piece and by
    ''' the fixed indexes 65 and 66.
    ''' </summary>
    Public HashPos2 As New Dictionary(Of Integer, Long)(16)

    ''' <summary>
    ''' Cache entry: M_Adepth is the remaining depth searched, M_ValStored the score times the
    ''' storing side flag, M_TypeStored 0 exact, 1 upper or 2 lower bound, and M_c_d, M_c_a the move
    ''' to try first.
    ''' </summary>
    Public Structure Move
        Dim M_depth As Integer
        Dim M_Adepth As Integer
        Dim M_depth_max As Integer
        Dim M_ValStored As Integer
        Dim M_TypeStored As Integer
        Dim M_c_d As Integer
        Dim M_c_a As Integer
    End Structure

    ''' <summary>
    ''' Typed wrapper over DictionaryBase, keyed by the 64-bit position key.
    ''' </summary>
    Public Class MoveHashtable
        Inherits System.Collections.DictionaryBase

        Default Public Property Item(ByVal key As Long) As Move
            Get
                ' A missing key gives Nothing, which for the Move structure reads back as an entry
                ' with every field zero.
                Dim V As Object = Dictionary(key)
                If V Is Nothing Then Return Nothing
                Return DirectCast(V, Move)
            End Get

            Set(ByVal Value As Move)
                Dictionary(key) = Value
            End Set

        End Property

        Public Sub Add(ByVal key As Long, ByVal value As Search.Move)
            ' Hashtable Add throws on a key already present, so callers test Contains first.
            Dictionary.Add(key, value)
        End Sub

        Public Function Contains(ByVal key As Long) As Boolean
            Return Dictionary.Contains(key)
        End Function
    End Class

    ''' <summary>
    ''' The transposition cache, grown up to the NumberHashElements cap and emptied by CleanHash.
    ''' </summary>
    Private MyHash2 As New MoveHashtable

    ''' <summary>
    ''' Set to 1 at the ply making a null move while its subtree runs, so the next ply cannot
    ''' null-move in turn; deeper plies are cleared first.
    ''' </summary>
    Friend Null_depth(32) As Integer

#End Region


    ''' <summary>
    ''' Plays a move on fils and keeps the king squares, the castling rook, en passant state and
    ''' promotion in step; UnMakeMove with the same arguments plus the captured piece reverses it.
    ''' </summary>
    Friend Sub MakeMove(ByVal c_d As Integer, ByVal c_a As Integer, ByVal Piece_d As Integer, ByVal Ep As Boolean,
                        ByVal Ro As Integer, ByVal Coul As Integer, ByVal depth As Integer, ByRef TestPromo As Integer)

        fils(c_a) = Piece_d
        fils(c_d) = 0
        ' Clears this ply's en passant square, so one is set only right after a double push.
        P_e_P(depth) = 0
        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_a
            ' Ro 1 means the king moved two squares up and the rook jumps from c_a + 1 to c_a - 1;
            ' Ro 2 means two squares down, rook from c_a - 2 to c_a + 1. For a king going from 25
            ' to 27, the rook goes from 28 to 26.
            If Ro = 1 Then
                fils(c_a - 1) = fils(c_a + 1)
                fils(c_a + 1) = 0
            ElseIf Ro = 2 Then
                fils(c_a + 1) = fils(c_a - 2)
                fils(c_a - 2) = 0
            End If
        ElseIf Piece_d * Comp + Roi = 0 Then
            Position_Roi_Adver = c_a
            If Ro = 1 Then
                fils(c_a - 1) = fils(c_a + 1)
                fils(c_a + 1) = 0
            ElseIf Ro = 2 Then
                fils(c_a + 1) = fils(c_a - 2)
                fils(c_a - 2) = 0
            End If

        ElseIf Piece_d = Pio * Coul Then
            If Ep Then
                ' Removes the pawn taken en passant, one row behind the target: a Coul -1 push
                ' from 82 to 62 leaves P_e_P 72, and a Coul 1 capture onto 72 clears 62.
                fils(P_e_P(depth - C1) - C10 * Coul) = 0
            ElseIf c_a = C20 * Coul + c_d Then
                P_e_P(depth) = c_d + C10 * Coul
            Else
                ' Any other pawn move is tested for promotion after it lands; the pawn becomes a
                ' queen and TestPromo reports it to the caller.
                If TestPromotion_fils(c_a) Then
                    fils(c_a) = Coul * Dam
                    TestPromo = C1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lighter make for quiescence: no castling or en passant, only the king squares and queen
    ''' promotion; the to-square comes first in its arguments.
    ''' </summary>
    Private Sub MakeMoveQS2(ByVal c_a As Integer, ByVal c_d As Integer, ByVal Piece_d As Integer, ByVal Coul As Integer)
        fils(c_a) = Piece_d
        fils(c_d) = 0
        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_a
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_a
        ElseIf Piece_d = Pio * Coul Then
            If (TestPromotion_fils(c_a)) Then fils(c_a) = Coul * Dam
        End If
    End Sub

    ''' <summary>
    ''' Writing back both saved pieces also undoes a promotion, since Piece_d is still the pawn.
    ''' Castling puts the rook back from c_d + 1 to c_d + 3, or from c_d - 1 to c_d - 4, and en
    ''' passant restores an enemy pawn. P_e_P(depth) is left as it is until the next MakeMove at
    ''' this ply rewrites it.
    ''' </summary>
    Friend Sub UnMakeMove(ByVal c_d As Integer, ByVal c_a As Integer, ByVal Piece_d As Integer, ByVal Piece_a As Integer,
                          ByVal Ep As Boolean, ByVal Ro As Integer, ByVal Coul As Integer, ByVal depth As Integer)

        fils(c_a) = Piece_a
        fils(c_d) = Piece_d

        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_d
            If Ro = 1 Then
                fils(c_d + 3) = fils(c_d + C1)
                fils(c_d + C1) = 0
            ElseIf Ro = 2 Then
                fils(c_d - 4) = fils(c_d - C1)
                fils(c_d - C1) = 0
            End If
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_d
            If Ro = 1 Then
                fils(c_d + 3) = fils(c_d + C1)
                fils(c_d + C1) = 0
            ElseIf Ro = 2 Then
                fils(c_d - 4) = fils(c_d - C1)
                fils(c_d - C1) = 0
            End If
        Else
            If Ep Then
                fils(P_e_P(depth - C1) - C10 * Coul) = -Coul * Pio
            End If
        End If
    End Sub


    ''' <summary>
    ''' Reverses MakeMoveQS2 by writing back the saved pieces and the king square.
    ''' </summary>
    Private Sub UnMakeMoveQS2(ByVal c_a As Integer, ByVal c_d As Integer, ByVal Piece_d As Integer, ByVal Piece_a As Integer)
        If Piece_d * Comp = Roi Then
            Position_Roi_Ordi = c_d
        ElseIf Piece_d * Comp = -Roi Then
            Position_Roi_Adver = c_d
        End If
        fils(c_a) = Piece_a
        fils(c_d) = Piece_d
    End Sub

    ''' <summary>
    ''' True when square ii, already holding the moved pawn, lies on 22 to 29 with a -100 pawn or on
    ''' 92 to 99 with a +Pio pawn.
    ''' </summary>
    Private Function TestPromotion_fils(ByVal ii As Integer) As Boolean
        If ii >= Cmin AndAlso ii <= 29 AndAlso fils(ii) = -100 Then
            Return True
        ElseIf ii >= 92 AndAlso ii <= Cmax AndAlso fils(ii) = Pio Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the square of a piece attacking the king of side QuiJoue (1 for Position_Roi_Ordi,
    ''' otherwise Position_Roi_Adver), or 0 when none does, so any nonzero result means check.
    ''' Sliders are found by walking over empty squares to the first occupied one; knights, the king
    ''' and pawns are found by single lookups. The four branches differ only in which king they use
    ''' and which sign of attacker they test, as set by Comp.
    ''' </summary>
    Friend Function Echecs(ByVal QuiJoue As Integer) As Integer

        Dim w As Integer
        Dim i_Dep As Integer

        If QuiJoue = C1 Then
            If Comp = C1 Then
                i_Dep = C3

                ' Diagonal ray Dep(i_Dep) for a queen or bishop, then the orthogonal ray Dep(i_Dep
                ' + 4) for a queen or rook.
                Do
                    w = Position_Roi_Ordi + Dep(i_Dep)
                    Do While fils(w) = 0
                        w += Dep(i_Dep)
                    Loop
                    If fils(w) = -Dam OrElse fils(w) = -Fou Then Return w
                    w = Position_Roi_Ordi + Dep(i_Dep + 4)
                    Do While fils(w) = 0
                        w += Dep(i_Dep + 4)
                    Loop
                    If fils(w) = -Dam OrElse fils(w) = -Tou Then Return w
                    i_Dep += C1
                Loop While i_Dep <= 6
                i_Dep = C3
                Do
                    ' Knight jumps use Dep(13) to Dep(20), king steps Dep(3) to Dep(10).
                    If fils(Position_Roi_Ordi + Dep(i_Dep + C10)) = -Cav Then Return Position_Roi_Ordi + Dep(i_Dep + C10)
                    If fils(Position_Roi_Ordi + Dep(i_Dep)) = -Roi Then Return Position_Roi_Ordi + Dep(i_Dep)
                    i_Dep += C1
                Loop While i_Dep <= C10
                ' Negative pawns attack from king + Dep(3) or king + Dep(4); the positive-pawn
                ' branches subtract the same offsets.
                If fils(Position_Roi_Ordi + Dep(C3)) = -100 Then Return Position_Roi_Ordi + Dep(C3)
                If fils(Position_Roi_Ordi + Dep(C4)) = -100 Then Return Position_Roi_Ordi + Dep(C4)
                Return 0

            Else
                i_Dep = C3
                Do
                    w = Position_Roi_Ordi + Dep(i_Dep)
                    Do While fils(w) = 0
                        w += Dep(i_Dep)
                    Loop
                    If fils(w) = +Dam OrElse fils(w) = Fou Then Return w
                    w = Position_Roi_Ordi + Dep(i_Dep + 4)
                    Do While fils(w) = 0
                        w += Dep(i_Dep + 4)
                    Loop
                    If fils(w) = +Dam OrElse fils(w) = Tou Then Return w
                    i_Dep += C1
                Loop While i_Dep <= 6

                i_Dep = C3

                Do
                    If fils(Position_Roi_Ordi + Dep(i_Dep + C10)) = Cav Then Return Position_Roi_Ordi + Dep(i_Dep + C10)
                    If fils(Position_Roi_Ordi + Dep(i_Dep)) = Roi Then Return Position_Roi_Ordi + Dep(i_Dep)
                    i_Dep += C1
                Loop While i_Dep <= C10

                If fils(Position_Roi_Ordi - Dep(C3)) = Pio Then Return Position_Roi_Ordi - Dep(C3)
                If fils(Position_Roi_Ordi - Dep(C4)) = Pio Then Return Position_Roi_Ordi - Dep(C4)
                Return 0
            End If
        Else
            If Comp = 1 Then
                i_Dep = C3
                Do
                    w = Position_Roi_Adver + Dep(i_Dep)
                    Do While fils(w) = 0
                        w += Dep(i_Dep)
                    Loop
                    If fils(w) = +Dam OrElse fils(w) = Fou Then Return w
                    w = Position_Roi_Adver + Dep(i_Dep + 4)
                    Do While fils(w) = 0
                        w += Dep(i_Dep + 4)
                    Loop
                    If fils(w) = +Dam OrElse fils(w) = Tou Then Return w
                    i_Dep += C1
                Loop While i_Dep <= 6
                i_Dep = C3

                Do
                    If fils(Position_Roi_Adver + Dep(i_Dep + C10)) = +Cav Then Return Position_Roi_Adver + Dep(i_Dep + C10)
                    If fils(Position_Roi_Adver + Dep(i_Dep)) = Roi Then Return Position_Roi_Adver + Dep(i_Dep)
                    i_Dep += C1
                Loop While i_Dep <= C10

                If fils(Position_Roi_Adver - Dep(C3)) = Pio Then Return Position_Roi_Adver - Dep(C3)
                If fils(Position_Roi_Adver - Dep(C4)) = Pio Then Return Position_Roi_Adver - Dep(C4)
                Return 0

            Else

                i_Dep = C3
                Do
                    w = Position_Roi_Adver + Dep(i_Dep)
                    Do While fils(w) = 0
                        w += Dep(i_Dep)
                    Loop
                    If fils(w) = -Dam OrElse fils(w) = -Fou Then Return w
                    w = Position_Roi_Adver + Dep(i_Dep + 4)
                    Do While fils(w) = 0
                        w += Dep(i_Dep + 4)
                    Loop
                    If fils(w) = -Dam OrElse fils(w) = -Tou Then Return w
                    i_Dep += C1
                Loop While i_Dep <= 6
                i_Dep = C3
                Do
                    If fils(Position_Roi_Adver + Dep(i_Dep + C10)) = -Cav Then Return Position_Roi_Adver + Dep(i_Dep + C10)
                    If fils(Position_Roi_Adver + Dep(i_Dep)) = -Roi Then Return Position_Roi_Adver + Dep(i_Dep)
                    i_Dep += C1
                Loop While i_Dep <= C10
                If fils(Position_Roi_Adver + Dep(C3)) = -100 Then Return Position_Roi_Adver + Dep(C3)
                If fils(Position_Roi_Adver + Dep(C4)) = -100 Then Return Position_Roi_Adver + Dep(C4)
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Negamax for side CQJ at ply depth within (Alpha, Beta), returning the score from that side's
    ''' view. TacTic accumulates extension credit, Total_Depth_reduced and TotalNullMove accumulate
    ''' plies removed by reductions and null moves, Board is this position's key and GivesCheck the
    ''' attacker square for the side to move. The node tests legality, probes the cache, may drop to
    ''' Quiescence or try a null move, and then scores moves by make, recursion and unmake, updating
    ''' the cache and the line.
    ''' </summary>
    Friend Function Alpha_Beta(ByVal CQJ As Integer, ByVal depth As Integer, ByVal Alpha As Integer, ByVal Beta As Integer,
                               ByVal TacTic As Integer, ByVal Total_Depth_reduced As Integer, ByVal NullMove As Integer,
                               ByVal TotalNullMove As Integer, ByVal Board As Long, ByVal GivesCheck As Integer) As Integer

        'Rechercher le meilleur coups
        Dim c_d As Integer
        Dim c_a As Integer
        Dim meilleur_d, meilleur_a, BestMove_index As Integer
        ' Remaining depth: depth_max 8 at ply 3, with 2 reduced and 2 null plies, gives 8 - 2 - 3
        ' - 2 = 1.
        Dim Adepth As Integer = depth_max - Total_Depth_reduced - depth - TotalNullMove
        Dim Val_Stored As Integer
        Dim extension As Integer
        Dim Check_In As Integer
        Dim evaluation, LePoid_Piece_evaluation As Integer

        Dim Ep As Boolean
        Dim Ro As Integer
        Dim Piece_a, Piece_d As Integer
        Dim Coul As Integer
        Dim Table_Mvt_LE() As Integer, temp As Integer
        Dim valeur As Integer
        Dim bestscore As Integer
        Dim i As Integer
        Dim legalmove As Integer
        Dim td_liste_c_d(), td_liste_c_a() As Integer
        Dim nb_moves_not_reduced As Integer
        Dim l, gain_Coup_en_cours_de_evaluation As Integer
        Dim extendable As Integer
        Dim reel_nbCoups As Integer
        Dim mm As Integer
        Dim ExtendVariation As Integer
        Dim Tactic_Depth As Integer
        Dim Gen_Count1, Gen_Count2 As Integer
        Dim Gen_Count3 As Integer = 0

        ' The side that just moved left its own king attacked; the parent negates this into a
        ' score below that of any legal move.
        If Echecs(-CQJ) <> 0 Then
            Return Infini - depth
        End If
        ComptA += C1
        ' The root has no parent to pass in its check state, so it computes it here.
        If depth = C1 Then GivesCheck = Echecs(CQJ)

        ' 1 when GivesCheck is a positive square, 0 when it is 0: for 45, -45 >> 31 is -1, and -1
        ' And 1 is 1.
        Check_In = -GivesCheck >> 31 And C1
        ' The -20000 sentinel stays only while no probe has run; the null-move test below requires
        ' it.
        Alpha_Beta = -20000
        ' In check, the node gains depth - 1 plies of extension credit.
        extension = Check_In * (depth - C1)
        TacTic += extension

        If AllowHash Then
            ' The probe code lands in Alpha_Beta: 0 exact score, 1 upper bound at or below Alpha,
            ' 2 lower bound at or above Beta, -1 no usable entry. Only 0 and 1 end the node, and
            ' never the root, whose moves must all be scored. Otherwise the search goes on with the
            ' stored move tried first.
            Alpha_Beta = ProbeHashMove(CQJ, Board, depth, Adepth - Total_Depth_reduced, Alpha, Beta, Val_Stored, meilleur_d, meilleur_a)
            If Alpha_Beta >= 0 AndAlso depth > C1 Then
                If Alpha_Beta = 0 Then
                    Return Val_Stored
                ElseIf Alpha_Beta = C1 Then
                    Return Alpha
                End If
            End If
        End If


        ' Extension credit per ply, scaled by two thirds: TacTic 12 at ply 3 gives ((12 \ 4) << 1)
        ' \ 3 = 2.
        Tactic_Depth = (TacTic \ (depth + C1) << C1) \ C3
        ExtendVariation = (depth_max >> C3)

        ' Quiescence is taken when depth is used up and extensions are off, at ply depth_term - 3,
        ' or when remaining depth is at or below -Tactic_Depth outside check; with Tactic_Depth 2,
        ' Adepth -1 keeps searching and Adepth -2 stops.
        If Adepth <= 0 AndAlso Not AllowExtensions OrElse Not (depth <> depth_term - C3 AndAlso (Adepth > -Tactic_Depth OrElse Check_In <> 0)) Then

            Alpha_Beta = Quiescence(CQJ, depth, Alpha, Beta, Total_Depth_reduced, TotalNullMove, True)
            ' Hash stores here and below are limited to depth < 12 and kept out of null-move
            ' lines. The score is this node's, a bound when it falls outside the window.
            If AllowHash AndAlso depth < C12 AndAlso TotalNullMove = 0 Then _
                AddMoveToHash(CQJ, Board, depth, Adepth - Total_Depth_reduced, Alpha_Beta, If(Alpha_Beta <= Alpha, C1, If(Alpha_Beta >= Beta, R, 0)), tab_actuelle_variante_from(depth - C1), tab_actuelle_variante_to(depth - C1))
            Return Alpha_Beta

        End If

        Coul = CQJ * Comp
        ' Move lists are 1-based, with a sort score per move in Table_Mvt_LE.
        ReDim Table_Mvt_LE(128) : ReDim td_liste_c_d(128), td_liste_c_a(128)

        ' From depth_max 3 on, the root takes its move list from Restore_Liste_Tactique instead of
        ' generating it.
        If depth_max > C2 AndAlso depth = C1 Then
            Call Restore_Liste_Tactique(legalmove, td_liste_c_d, td_liste_c_a, Table_Mvt_LE)
        Else
            If Check_In <> 0 Then
                Call Coup_Check(CQJ, depth, legalmove, TotalNullMove, GivesCheck)
                ' In check, if two or fewer replies are counted after Coup_Check, the node gets
                ' depth more plies of extension.
                If legalmove <= C2 Then extension += depth * Check_In
            End If
            Gen_Count1 = 0
            Gen_Count2 = 0
            ' The generator's NullMove is the count of null moves on the way here, TotalNullMove:
            ' en passant is left out of null-move lines, as in the move loop below.
            Call Gen2(Alpha, CQJ, depth, legalmove, td_liste_c_d, td_liste_c_a, Table_Mvt_LE, Gen_Count1, Gen_Count2, Gen_Count3, TotalNullMove)
        End If

        If legalmove = 0 Then
            ' No legal move: when in check, a mate score that counts shorter mates more (-19995 at
            ' ply 4); otherwise 0 for stalemate.
            Return -Check_In * (Infini - depth - C1)
        End If

        ' Mover's EvalPieces figure. The null-move test below needs it above Dam, plus the -20000
        ' sentinel (so AllowHash off), over nine moves, a ply beyond 1 + TotalNullMove, no null
        ' move at the parent ply, no check, a window clear of mate scores and enough remaining
        ' depth.
        evaluation = EvalPieces(Coul)

        ' Null Move pruning
        If Alpha_Beta = -20000 AndAlso evaluation > Dam AndAlso legalmove > C9 AndAlso depth > C1 + TotalNullMove AndAlso
           Null_depth(depth - C1) = 0 AndAlso AllowNullMove AndAlso Check_In = 0 AndAlso
           Alpha > -Infini + depth - C1 AndAlso Beta < Infini - depth AndAlso
           Alpha < +Infini - depth + C1 AndAlso Beta > -Infini + depth AndAlso Adepth > C3 - (Tactic_Depth >> C2) Then

            ' Adapt adds R more plies of null-move reduction when Alpha already exceeds a pawn and
            ' more than 8 plies remain.
            Dim Adapt As Integer = 0
            ' Si on est en leaf node dans l'iteration precedente alors on 
            'affecte depth+1 a Null_depth un indicateur pour interdire les
            'null moves pruning sur les variations successives(on convient une seule
            'variation sans null move avec depth < depth_term).
            Null_depth(depth) = C1
            For i = depth + C1 To depth_term
                Null_depth(i) = 0
            Next
            If Alpha > Pio AndAlso Adepth > C8 Then
                Adapt = R
            End If

            ' R est la valeur de reduction de variation pour le null move pruning
            ' TotalNullMove est une sauvgarde du compteur de null moves pour les restituer apres l'appel a alpha_beta.

            TotalNullMove = TotalNullMove + 2 + Adapt

            ' sauvegarde de la prise en passant au cas ou on fait un null move
            temp = P_e_P(depth - C1)
            ' The parent ply's en passant square is blanked for the null-move search and restored
            ' from temp afterward.
            P_e_P(depth - C1) = 0

            ' sauvegarde du board
            Dim old_board As Long
            old_board = Board

            ' il reste Adepth-3 profondeurs de recherche & TotalNullMove reprsente le total des null moves en chemin.

            If Adepth >= C2 + Adapt + C1 - (Tactic_Depth >> C2) Then
                ' The opponent moves again from the same position with a zero window at Beta. The
                ' larger TotalNullMove shrinks its remaining depth, and while it is nonzero the
                ' subtree makes no key updates, en passant captures, repetition tests or cache
                ' stores.
                valeur = -Alpha_Beta(-CQJ, depth + C1, -Beta, -Beta + C1, TacTic, Total_Depth_reduced, NullMove, TotalNullMove, Board, 0)
            Else
                ' Too little depth is left for a full node, so the null move is answered by
                ' quiescence.
                valeur = -Quiescence(-CQJ, depth + C1, -Beta, -Beta + C1, Total_Depth_reduced, TotalNullMove, True)
            End If

            Null_depth(depth) = 0

            'comme ca on reste sur une meme variation unique le Board ,P_e_P  sont restaures par avec

            Board = old_board
            P_e_P(depth - C1) = temp
            TotalNullMove = TotalNullMove - 2 - Adapt

            ' The side stays at or above Beta even after passing, so the node is cut.
            If valeur >= Beta Then
                Return valeur
            End If

            ' on continue avec valeur= alpha ,si cette valeur est considere comme une menace par la fonction (-Infini+depth+1)
            If valeur <= -Infini + depth + C1 Then
                ' Passing loses to mate: the parent's move gets history credit, and this node is
                ' extended by depth with full tactical credit.
                Call HH_new(tab_actuelle_variante_from(depth - C1), tab_actuelle_variante_to(depth - C1), depth - C1, -valeur)
                extension = depth
                TacTic = depth * (depth + C1)
            End If

            ' A null move that fails below Alpha still earns one ply of extension.
            If extension = 0 AndAlso valeur <= Alpha - C1 Then extension = C1

        End If


        Dim nbc As Integer
        If AllowLMR Then

            ' LMR = feu vert pour le LMR sans garantie pour autant de realiser une quadro
            ' nbc = nb de coups potentiellement reduits a découvrir au cours de la recherche sur cette position.

            nbc = (Pio \ legalmove + TacTic \ depth)
            ' nbc is the move count searched before reductions start: 25 moves with TacTic 6 at
            ' ply 3 give 100 \ 25 + 6 \ 3 = 6.
            reel_nbCoups = reel_nbCoups + nbc

        Else
            ' The reduction gated on nbc \ nb_moves_not_reduced can still fire here, once two
            ' moves have raised alpha.
            nbc = legalmove
            reel_nbCoups = legalmove
        End If

        ' extendable keeps the node-level extension, and each move starts from it.
        extendable = extension
        nb_moves_not_reduced = 0
        bestscore = -Infini
        ' Opponent's EvalPieces figure, used by the endgame and passed-pawn extensions.
        LePoid_Piece_evaluation = EvalPieces(-Coul)


        For i = C1 To legalmove
            If depth = C1 Then FlagDepth1 = i
            extension = extendable

            BestMove_index = i


            ' The first move is the cache move when the probe code is 0 or more and the move is
            ' nonzero; take_Hash_Move finds its slot in the list.
            If AllowHash AndAlso i = C1 AndAlso Alpha_Beta >= 0 AndAlso
                meilleur_d <> 0 AndAlso meilleur_a <> 0 Then
                Call take_Hash_Move(meilleur_d, meilleur_a, legalmove, td_liste_c_d, td_liste_c_a, BestMove_index)
            Else
                ' Otherwise take_Next_Move sets BestMove_index to the slot to try.
                Call take_Next_Move(i, legalmove, Table_Mvt_LE, BestMove_index)
            End If
            c_d = td_liste_c_d(BestMove_index)
            c_a = td_liste_c_a(BestMove_index)
            Piece_a = fils(c_a)
            Piece_d = fils(c_d)

            ' En passant applies only outside null-move lines, for an own pawn moving to the empty
            ' square left by the parent's double push.
            If TotalNullMove <> 0 OrElse Not (P_e_P(depth - C1) = c_a AndAlso Piece_d = Pio * Coul AndAlso Piece_a = 0) Then
                Ep = False
            Else
                Ep = True
            End If
            Ro = 0
            ' A king moving two squares up is Ro 1; two squares down is Ro 2.
            If Piece_d = Roi * Comp OrElse Piece_d = -Roi * Comp Then
                If (c_a - c_d = C2) Then
                    Ro = C1
                End If
            End If
            If Piece_d = Roi * Comp OrElse Piece_d = -Roi * Comp Then
                If (c_d - c_a = C2) Then
                    Ro = C2
                End If
            End If

            gain_Coup_en_cours_de_evaluation = C1
            ' The child's key goes into hist_bitboard(i_bouc - 1 + depth) before the move is made,
            ' and the same slot is passed to the child as its Board.
            If TotalNullMove = 0 Then
                Call UpdateBoard(Board, depth, c_d, c_a, Piece_d, Piece_a, Ep, Ro, Coul)
            End If

            ' Repetition test for quiet moves: each key two, four or more plies back that equals
            ' the new key adds 1, so a total of 2 or more means the position occurred before.
            If Piece_a = 0 AndAlso TotalNullMove = 0 Then
                For l = C1 To min_bouc + (depth >> C1)
                    'eviter la repetition
                    If hist_bitboard(i_bouc - C1 + depth) = hist_bitboard((i_bouc - C1 + depth) - l - l) Then
                        gain_Coup_en_cours_de_evaluation = gain_Coup_en_cours_de_evaluation + C1
                    End If
                Next l
            End If

            Dim TestPromo As Integer = 0

            ' Make move
            Call MakeMove(c_d, c_a, Piece_d, Ep, Ro, Coul, depth, TestPromo)
            tab_actuelle_variante_from(depth) = c_d
            tab_actuelle_variante_to(depth) = c_a


            ' Clears deeper plies of the current line and their key slots, so later repetition
            ' tests and line copies see no stale entries.
            For l = depth + C1 To max_d
                tab_actuelle_variante_from(l) = 0
                tab_actuelle_variante_to(l) = 0
                hist_bitboard(i_bouc - C1 + l) = 0
            Next

            'LMR et tout ca

            If gain_Coup_en_cours_de_evaluation >= C2 AndAlso TotalNullMove = 0 Then

                ' A repeated position is scored without search, as +1 when bestscore is 0 or more
                ' and -1 otherwise.
                If bestscore >= 0 Then
                    valeur = C1
                Else
                    valeur = -C1
                End If

            Else

                ' Extension rules run only with depth left and TacTic below depth*(depth+1)\3, for
                ' example below 4 at ply 3.
                If Adepth > 0 AndAlso TacTic < ((depth * (depth + C1)) \ C3) Then
                    l = C1
                    Do

                        If (c_d = tab_killer_from(l, depth) AndAlso c_a = tab_killer_to(l, depth)) Then extension += R


                        l += C1
                    Loop While l <= C4
                    ' A quiet move with no killer match that is not a promotion, en passant
                    ' capture or castle stays at 0; any other move is reset to extendable.
                    If extension = 0 AndAlso Piece_a = 0 AndAlso TestPromo = 0 AndAlso Not Ep AndAlso Ro = 0 Then
                        extension = 0
                    Else
                        extension = extendable
                    End If
                    ' Distance_Roi returns 0 unless the mover out-controls c_a, and 0 passes this
                    ' test, so a capture gets R unless the mover holds c_a and the enemy king is
                    ' over 2 away.
                    If Piece_a <> 0 AndAlso _
                        Distance_Roi(c_a, CQJ) <= R Then extension = R

                    ' Capturing the piece worth -Dam * Comp extends by depth.
                    If extension = 0 AndAlso Piece_a * Comp = -Dam Then extension = depth

                    ' A pawn that now attacks an enemy piece worth more than a pawn on either
                    ' forward diagonal gains one ply.
                    If extension = 0 AndAlso Piece_d * Coul = Pio Then
                        If fils(c_a + Coul * C11) * Coul < -100 OrElse _
                           fils(c_a + Coul * C9) * Coul < -100 Then

                            extension = C1
                        End If
                    End If

                End If


                ' Both figures are at Dam or below and the capture takes Cav or more. The mover
                ' gains 3 × depth when its own figure is 0 and the capture takes all of the
                ' opponent's figure, and depth more when it has at most Tou and the opponent keeps
                ' between Cav and Tou.
                If evaluation <= Dam AndAlso LePoid_Piece_evaluation <= Dam AndAlso
                   -Piece_a * Coul >= Cav Then
                    If evaluation = 0 AndAlso LePoid_Piece_evaluation = -Piece_a * Coul Then

                        extension += depth + depth + depth

                    End If
                    If evaluation <= Tou AndAlso LePoid_Piece_evaluation + Piece_a * Coul >= Cav AndAlso _
                       LePoid_Piece_evaluation + Piece_a * Coul <= Tou Then
                        extension += depth
                    End If
                End If


                ' A pawn reaching Nlig 7 for Coul 1, or Nlig 2 for Coul -1, with both figures at
                ' Dam or below gains depth more.
                If Piece_d * Coul = Pio Then
                    If (Coul = C1 AndAlso Nlig(c_a) = C7 OrElse Coul = -C1 AndAlso Nlig(c_a) = C2) Then
                        If evaluation <= Dam AndAlso LePoid_Piece_evaluation <= Dam Then

                            extension += depth

                        End If
                    End If

                End If

                ' A passed pawn, as judged by IsPassedPawn, gains 2 × depth when the opponent's
                ' figure is at most Tou.
                If LePoid_Piece_evaluation <= Tou AndAlso Piece_d * Coul = Pio AndAlso IsPassedPawn(Coul, c_a) Then
                    extension += depth + depth
                End If

                ' Whether this move checks the opponent; it is passed down as the child's
                ' GivesCheck and it bars reduction.
                GivesCheck = Echecs(-CQJ)

                ' Once a move has raised Alpha, later moves get a zero window, reduced by R when
                ' quiet, unextended, outside check and past nbc \ nb_moves_not_reduced (past move
                ' 3 for nbc 6 after two raises).
                If nb_moves_not_reduced > 0 Then

                    If extension = 0 AndAlso Check_In = 0 AndAlso _
                       depth > Total_Depth_reduced AndAlso
                       depth > TotalNullMove AndAlso
                       Alpha > -Infini AndAlso GivesCheck = 0 AndAlso
                       TacTic < (depth * (depth - C1)) AndAlso i > nbc \ nb_moves_not_reduced Then

                        valeur = -Alpha_Beta(-CQJ, depth + C1, -Alpha - C1, -Alpha, TacTic + extension,
                                             Total_Depth_reduced + R, NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth), GivesCheck)

                    Else
                        valeur = -Alpha_Beta(-CQJ, depth + C1, -Alpha - C1, -Alpha, TacTic + extension, Total_Depth_reduced, _
                               NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth), GivesCheck)
                    End If

                    ' The zero window only shows the move beats Alpha; a score inside (Alpha,
                    ' Beta) is searched again, unreduced and with the full window.
                    If valeur > Alpha AndAlso valeur < Beta Then
                        valeur = -Alpha_Beta(-CQJ, depth + C1, -Beta, -Alpha, TacTic + extension, Total_Depth_reduced, _
                             NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth), GivesCheck)

                    End If
                Else

                    ' Before any raise, moves past reel_nbCoups that meet the same rules get the
                    ' full window R plies shallower, then another unreduced search if they beat
                    ' bestscore.
                    If i > reel_nbCoups AndAlso extension = 0 AndAlso Check_In = 0 AndAlso _
                       depth > Total_Depth_reduced AndAlso
                       depth > TotalNullMove AndAlso
                       Alpha > -Infini AndAlso GivesCheck = 0 AndAlso
                       TacTic < (depth * (depth - C1)) Then

                        valeur = -Alpha_Beta(-CQJ, depth + C1, -Beta, -Alpha, TacTic + extension,
                                             Total_Depth_reduced + R, NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth), GivesCheck)


                        If valeur > bestscore Then
                            valeur = -Alpha_Beta(-CQJ, depth + C1, -Beta, -Alpha, TacTic + extension, Total_Depth_reduced, _
                                                 NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth), GivesCheck)

                        End If

                    Else
                        valeur = -Alpha_Beta(-CQJ, depth + C1, -Beta, -Alpha, TacTic + extension, Total_Depth_reduced, _
                                   NullMove, TotalNullMove, hist_bitboard(i_bouc - C1 + depth), GivesCheck)

                    End If


                End If

            End If

            ' undo move
            Call UnMakeMove(c_d, c_a, Piece_d, Piece_a, Ep, Ro, Coul, depth)

            ' CopyScore records each root move's score.
            If depth = C1 Then
                Call CopyScore(i, BestMove_index, td_liste_c_d, td_liste_c_a, valeur)
            End If

            ' History credit grows with the number of alpha raises so far, 100 per raise.
            If valeur > bestscore Then
                bestscore = valeur
                Call HH_new(c_d, c_a, depth, valeur + (nb_moves_not_reduced * Pio))
            End If

            If bestscore > Alpha Then
                If bestscore >= Beta Then
                    ' In a null-move line a cutoff just ends the loop, with no history, cache or
                    ' killer updates.
                    If TotalNullMove <> 0 Then
                        Exit For
                    Else
                        Call HH_new(c_d, c_a, depth, valeur)
                        ' Beta is stored as a lower bound with type R.
                        If AllowHash AndAlso depth < C12 Then _
                            AddMoveToHash(CQJ, Board, depth, Adepth - Total_Depth_reduced, Beta, R, c_d, c_a)

                        If Piece_a = 0 Then
                            ' Quiet cutoffs get more history, weighted by how late the move came:
                            ' i * 1000 \ legalmove gives 400 for move 10 of 25.
                            Call HH_new(c_d, c_a, depth, valeur + (i * Dam \ legalmove))

                            ' on maintient ici une liste des 4 derniers coups provoquants une coupure .
                            ' cette liste est equivalente aux kilers moves
                            If bestscore > 19000 OrElse bestscore < -19000 Then
                                ' Killers change only on cutoffs with a mate-range score beyond
                                ' ±19000; the For leaves mm at 5 when slots 2 to 4 lack the move.
                                For mm = R To C4
                                    If c_d = tab_killer_from(mm, depth) AndAlso c_a = tab_killer_to(mm, depth) Then Exit For
                                Next
                                ' If the move was found in slot mm it swaps one slot up; otherwise
                                ' it overwrites slot 4.
                                If mm < C5 Then
                                    Dim tempo As Integer
                                    tempo = tab_killer_from(mm, depth)
                                    tab_killer_from(mm, depth) = tab_killer_from(mm - C1, depth)
                                    tab_killer_from(mm - C1, depth) = tempo
                                    tempo = tab_killer_to(mm, depth)
                                    tab_killer_to(mm, depth) = tab_killer_to(mm - C1, depth)
                                    tab_killer_to(mm - C1, depth) = tempo
                                Else
                                    tab_killer_from(C4, depth) = c_d
                                    tab_killer_to(C4, depth) = c_a
                                End If
                            End If

                        End If

                        Exit For
                    End If
                Else
                    ' Alpha raised: the raise is counted, the bound is kept and an exact entry is
                    ' stored for this move.
                    nb_moves_not_reduced = nb_moves_not_reduced + C1
                    Alpha = bestscore

                    If AllowHash AndAlso depth < C12 AndAlso TotalNullMove = 0 Then _
                        AddMoveToHash(CQJ, Board, depth, Adepth - Total_Depth_reduced, Alpha, 0, c_d, c_a)


                    'conditions pour remplir la pv
                    If TotalNullMove = 0 Then
                        ' Line update: the node's own move goes on the diagonal, then the child's
                        ' row is copied behind it, or zeros are written when the move was a
                        ' repetition and no child ran.
                        tab_best_variante1_from(depth, depth) = c_d
                        tab_best_variante1_to(depth, depth) = c_a

                        If gain_Coup_en_cours_de_evaluation < C2 Then


                            For l = depth + C1 To depth_max - C1 + Tactic_Depth - Total_Depth_reduced - TotalNullMove
                                tab_best_variante1_from(depth, l) = tab_best_variante1_from(depth + C1, l)
                                tab_best_variante1_to(depth, l) = tab_best_variante1_to(depth + C1, l)

                            Next
                        Else

                            For l = depth + C1 To depth_max - C1 + Tactic_Depth - Total_Depth_reduced - TotalNullMove
                                tab_best_variante1_from(depth, l) = 0
                                tab_best_variante1_to(depth, l) = 0
                            Next
                        End If


                        'affichage de la PV
                        If depth = C1 Then
                            ' At the root, prints depth_max - 1, the score, the elapsed time since
                            ' Tim1_dep, ComptA and the line in Num2Alpha notation.
                            Dim var As String = ""
                            For l = C1 To depth_term
                                c_d = tab_best_variante1_from(C1, l)
                                c_a = tab_best_variante1_to(C1, l)
                                var = var + " " + Num2Alpha(c_d) + Num2Alpha(c_a)
                            Next

                            Console.Write(depth_max - C1 & " " & bestscore & " " & CInt(DateTime.Now.ToBinary \ 100000L - Tim1_dep) & " " & ComptA & " " & var & vbLf)
                        End If
                        'end affichage de la PV-------------------------------------------------------------------------------------
                    End If

                End If
            End If
            ' end FailLow FailHigh

            td_liste_c_d(BestMove_index) = td_liste_c_d(i)
            ' The slot just tried is overwritten by entry i before the next pick.
            td_liste_c_a(BestMove_index) = td_liste_c_a(i)
            Table_Mvt_LE(BestMove_index) = Table_Mvt_LE(i)

        Next


        If depth = C1 Then
            ' After the root loop, the scored root list goes through Classe_Liste_Coups and
            ' Copy_Liste_Coups.
            Call Classe_Liste_Coups()
            Call Copy_Liste_Coups()
        End If

        Val_Stored = bestscore
        ' If the best score equals the value returned for an illegal child (-19996 at ply 3) and
        ' the side is not in check, the node is scored as stalemate, 0.
        If Val_Stored = -(Infini - (depth + C1)) AndAlso Check_In = 0 Then Val_Stored = 0
        ' Add Move To hash Table, unless a cutoff stored its lower bound above.
        If AllowHash AndAlso depth < C12 AndAlso TotalNullMove = 0 AndAlso bestscore < Beta Then
            ' With no raise the score is stored as an upper bound (type 1); otherwise it is stored
            ' as exact (type 0) with the head move of this ply's line.
            If nb_moves_not_reduced = 0 Then
                AddMoveToHash(CQJ, Board, depth, Adepth - Total_Depth_reduced, Val_Stored, C1, tab_best_variante1_from(depth, depth), tab_best_variante1_to(depth, depth))
            Else
                AddMoveToHash(CQJ, Board, depth, Adepth - Total_Depth_reduced, Val_Stored, 0, tab_best_variante1_from(depth, depth), tab_best_variante1_to(depth, depth))
            End If
        End If

        Return Val_Stored

    End Function


    ' recherche approfondie de fin de jeu

    Friend Function Quiescence(ByVal CQJ As Integer, ByVal depth As Integer, ByVal Alpha As Integer, ByVal Beta As Integer,
                               ByVal Total_Depth_reduced As Integer, ByVal TotalNullMove As Integer,
                               ByVal EnterToQuiescence As Boolean) As Integer
        ' Quiescence for side CQJ at ply depth: stands pat on a static score, may try a null move,
        ' then searches the Gen2_Q moves, or the Gen2_Q_Check moves when in check, using zero
        ' windows after the first alpha raise.
        Dim c_d, c_a As Integer
        Dim Adepth As Integer = depth_max - Total_Depth_reduced - depth - TotalNullMove
        Dim Piece_a, Piece_d As Integer
        Dim pre_eval As Integer
        Dim Coul As Integer
        Dim Td_liste_coup_c_d(), Td_liste_coup_c_a(), Table_Mvt() As Integer
        Dim Val As Integer
        Dim legalmove As Integer
        Dim i, BestMove_index, Violent_nbCoups As Integer
        Dim Qsearched As Boolean

        ' Entered from Alpha_Beta, the same position was already tested for legality there; from a
        ' quiescence parent, the last move is tested here.
        If Not EnterToQuiescence Then
            If Echecs(-CQJ) Then
                Return Infini - depth
            End If
        End If

        ' Standing Pat
        If (AllowFullEval) Then
            ' The static score is rounded toward zero to a multiple of 5: 137 gives 135 and -7
            ' gives -5.
            Val = (New_eval(CQJ, Alpha, Beta) \ C5) * C5

        Else
            Val = Eval_Simp() * CQJ
        End If

        ' 1 when the side to move is in check and 0 otherwise, computed as Check_In is in
        ' Alpha_Beta.
        Dim test_check As Integer = -Echecs(CQJ) >> 31 And C1

        ' Stand pat cuts only outside check, but past ply max_d Beta is returned even in check.
        If test_check = 0 AndAlso Val >= Beta OrElse depth > max_d Then
            Return Beta
        End If

        ' Stand pat raises Alpha even in check.
        If Val > Alpha Then
            Alpha = Val
        End If

        ' Capture lists get 32 slots; the lists used in check get 128.
        ReDim Table_Mvt(32) : ReDim Td_liste_coup_c_d(32), Td_liste_coup_c_a(32)

        Coul = CQJ * Comp
        If test_check = 0 Then
            Call Gen2_Q(CQJ, legalmove, Td_liste_coup_c_d, Td_liste_coup_c_a, Table_Mvt, Val, Alpha, Beta, depth)
        Else
            ReDim Table_Mvt(128) : ReDim Td_liste_coup_c_d(128), Td_liste_coup_c_a(128)
            Call Gen2_Q_Check(CQJ, legalmove, Td_liste_coup_c_d, Td_liste_coup_c_a, Table_Mvt)
        End If

        ' Si on est en echecs , on a genere tous les coups legaux , 
        ' on verifie donc s'il y en a aucun . a ce moment on retourne la valeur m- correspondante
        'sinon la valeur Beta & on prend : Alpha= max(alpha , score)comme note

        If legalmove = 0 Then
            ' With no moves, a mate score is returned when in check; otherwise Alpha, which
            ' already holds the stand pat.
            If test_check Then
                Return -(Infini - depth - C1)
            End If

            Return Alpha
        End If

        pre_eval = EvalPieces(Coul)

        ' Null move as in Alpha_Beta, but with no sentinel or depth test: fils is saved whole in
        ' saveswp, TotalNullMove rises by 2 and the child tests legality itself.
        If legalmove > C9 AndAlso pre_eval > Dam AndAlso
           depth > C1 + TotalNullMove AndAlso Null_depth(depth - C1) = 0 AndAlso _
                AllowNullMove AndAlso test_check = 0 AndAlso _
                Alpha > -Infini + depth - C1 AndAlso Beta < Infini - depth AndAlso _
                Alpha < +Infini - depth + C1 AndAlso Beta > -Infini + depth Then
            Dim i2 As Integer
            Dim saveswp(128) As Integer
            Dim scoreNullMode As Integer
            Null_depth(depth) = C1
            For i2 = depth + C1 To depth_term
                Null_depth(i2) = 0
            Next
            TotalNullMove = TotalNullMove + C2
            fils.CopyTo(saveswp, 0)
            scoreNullMode = -Quiescence(-CQJ, depth + C1, -Beta, -Beta + C1, Total_Depth_reduced, TotalNullMove, False)
            Null_depth(depth) = 0
            saveswp.CopyTo(fils, 0)
            TotalNullMove = TotalNullMove - C2
            If scoreNullMode >= Beta Then
                Return scoreNullMode
            End If
            If scoreNullMode <= Alpha - C1 Then
                BestMove_index = C1
            End If

        End If

        NbNbcQuies += C1
        NbcQuies += legalmove

        ' Average moves per quiescence node, doubled in check: 500 moves over 100 nodes gives 500
        ' \ 101 = 4, so with Beta = Infini, Alpha above -Infini and no check the loop stops after
        ' move 4.
        Violent_nbCoups = (NbcQuies * (test_check + C1)) \ (NbNbcQuies + C1)

        Qsearched = False

        For i = C1 To legalmove

            If i > Violent_nbCoups AndAlso Beta = Infini AndAlso Alpha > -Infini AndAlso test_check = 0 Then Exit For

            BestMove_index = i
            ' take_Next_MoveQS picks the slot; a score of -Infini marks a move that is skipped.
            Call take_Next_MoveQS(i, legalmove, Table_Mvt, BestMove_index)

            If Table_Mvt(BestMove_index) <> -Infini Then

                c_d = Td_liste_coup_c_d(BestMove_index)
                c_a = Td_liste_coup_c_a(BestMove_index)
                Piece_a = fils(c_a)
                Piece_d = fils(c_d)

                Call MakeMoveQS2(c_a, c_d, Piece_d, Coul)

                If Qsearched Then
                    ' On lance une premiere recherche avec une fenetre reduite a l'intervalle [a,a+1] pour le couls ou  qsearch=true c-à-d pour tout les coups sauf le premier

                    Val = -Quiescence(-CQJ, depth + C1, -Alpha - C1, -Alpha, Total_Depth_reduced, TotalNullMove, False)
                    'Cette condition est toute fois possible si alpha + 1 < Beta 
                    'sinon il est inutil de lancer cette recherche vu qu'elle retournera toujours
                    If Val > Alpha AndAlso Val < Beta Then
                        Val = -Quiescence(-CQJ, depth + C1, -Beta, -Alpha, Total_Depth_reduced, TotalNullMove, False)
                    End If

                Else
                    Val = -Quiescence(-CQJ, depth + C1, -Beta, -Alpha, Total_Depth_reduced, TotalNullMove, False)
                End If
                ' Undo comes before the bound tests, so fils is restored even on a cutoff return.
                Call UnMakeMoveQS2(c_a, c_d, Piece_d, Piece_a)
                If Val > Alpha Then
                    If Val >= Beta Then
                        Return Val
                    Else
                        Qsearched = True
                        Alpha = Val

                    End If

                End If
            End If
            ' Entry i overwrites the tried slot, as in Alpha_Beta.
            Td_liste_coup_c_d(BestMove_index) = Td_liste_coup_c_d(i)
            Td_liste_coup_c_a(BestMove_index) = Td_liste_coup_c_a(i)
            Table_Mvt(BestMove_index) = Table_Mvt(i)

        Next
        Return Alpha

    End Function


#Region "cache des transpositions"

    ''' <summary>
    ''' Stores a result under key Board, with the score kept times CQJ. Scores beyond ±Roi are
    ''' pushed away from zero by the ply, so 19995 stored at ply 4 is kept as 19999 and read back at
    ''' ply 6 as 19993. New keys are added only while fewer than 100000 have been added.
    ''' </summary>
    Public Sub AddMoveToHash(ByVal CQJ As Integer, ByVal Board As Long, ByVal depth As Integer, ByVal Adepth As Integer, _
                             ByVal Val_Stored As Integer, ByVal Type_Stored As Integer, ByVal c_d As Integer, ByVal c_a As Integer)


        If Val_Stored > Roi Then Val_Stored += depth
        If Val_Stored < -Roi Then Val_Stored -= depth
        If MyHash2.Contains(Board) Then


            Dim Hashed_move As Search.Move
            Hashed_move = New Move()
            Hashed_move = MyHash2(Board)
            Dim meilleur_depth As Integer = Hashed_move.M_depth
            Dim highest_depth As Integer = Hashed_move.M_Adepth
            Dim highest_depth_max As Integer = Hashed_move.M_depth_max
            ' An existing entry is replaced only by a search of equal or greater remaining depth.
            If Adepth >= highest_depth Then
                Hashed_move.M_Adepth = Adepth
                Hashed_move.M_depth = depth
                Hashed_move.M_depth_max = depth_max
                Hashed_move.M_ValStored = Val_Stored * CQJ
                Hashed_move.M_TypeStored = Type_Stored
                Hashed_move.M_c_d = c_d
                Hashed_move.M_c_a = c_a
                MyHash2(Board) = Hashed_move

            End If

        Else
            If NumberHashElements < 100000L Then
                Dim Hashed_move As New Move()
                Hashed_move.M_Adepth = Adepth
                Hashed_move.M_depth = depth
                Hashed_move.M_ValStored = Val_Stored * CQJ
                Hashed_move.M_TypeStored = Type_Stored
                Hashed_move.M_depth_max = depth_max
                Hashed_move.M_c_d = c_d
                Hashed_move.M_c_a = c_a
                MyHash2.Add(Board, Hashed_move)
                NumberHashElements += C1
            End If
        End If


    End Sub

    ''' <summary>
    ''' Empties the cache table; NumberHashElements and the hit counters keep their values.
    ''' </summary>
    Public Sub CleanHash(ByVal Num1 As Integer)
        MyHash2.Clear()
    End Sub


    ''' <summary>
    ''' Counts hits in SuccessHitHash and misses in NonHitHash. An entry is used only when its
    ''' stored remaining depth covers Adepth; the score is then turned back to CQJ's view, mate
    ''' scores are pulled toward zero by the ply, and the ByRef outputs are filled before the bound
    ''' test.
    ''' </summary>
    Public Function ProbeHashMove(ByVal CQJ As Integer, ByVal Board As Long, ByVal depth As Integer, _
                           ByVal Adepth As Integer, ByVal Alpha As Integer, ByVal Beta As Integer _
                           , ByRef Val_Stored As Integer, ByRef c_d As Integer, ByRef c_a As Integer) As Integer

        Dim meilleur_depth As Integer
        Dim highest_depth As Integer
        Dim highest_depth_max As Integer
        Dim Hashed_move As New Move()

        If MyHash2.Contains(Board) Then

            SuccessHitHash += C1
            Hashed_move = MyHash2(Board)
            meilleur_depth = Hashed_move.M_depth
            highest_depth = Hashed_move.M_Adepth
            highest_depth_max = Hashed_move.M_depth_max
            If (Adepth <= highest_depth) Then
                Dim Type_Stored As Integer = Hashed_move.M_TypeStored
                Val_Stored = Hashed_move.M_ValStored
                Val_Stored = Val_Stored * CQJ
                If Val_Stored > Roi Then
                    ' Correction du score par rapport a la profondeur de recherche. 
                    Val_Stored = Val_Stored - depth
                End If


                ' Same ply correction for scores below -Roi.
                If Val_Stored < -Roi Then
                    Val_Stored = Val_Stored + depth
                End If

                c_d = Hashed_move.M_c_d
                c_a = Hashed_move.M_c_a
                ' Exact scores count only strictly inside the window: a stored 50 with window
                ' (-50, 50) falls through to -1.
                If Type_Stored = 0 AndAlso Val_Stored < Beta AndAlso Val_Stored > Alpha Then
                    Return 0
                ElseIf Type_Stored = C1 AndAlso Val_Stored <= Alpha Then
                    Return C1
                ElseIf Type_Stored = R AndAlso Val_Stored >= Beta Then
                    Return R
                End If

            End If
        Else
            NonHitHash += C1
        End If


        Return -C1

    End Function

    ''' <summary>
    ''' Builds the key after a move by XORing HashPos2 keys, indexed by trc(square) + 10 * piece,
    ''' into Board. The mover leaves c_d and enters c_a, a captured piece leaves c_a, and a castling
    ''' rook or en passant pawn is moved or removed; keys 65 and 66 are folded in on every move, and
    ''' the result lands in hist_bitboard(i_bouc - 1 + depth).
    ''' </summary>
    Friend Sub UpdateBoard(ByVal Board As Long, ByVal depth As Integer, ByVal c_d As Integer, ByVal c_a As Integer,
                           ByVal Pi_fr As Integer, ByVal Pi_to As Integer, ByVal Ep As Boolean, ByVal Ro As Integer, ByVal Coul As Integer)

        If Pi_to = 0 Then
            hist_bitboard(i_bouc - C1 + depth) = Board Xor HashPos2(trc(c_a) + C10 * Pi_fr) Xor HashPos2(trc(c_d) + C10 * Pi_fr) Xor HashPos2(65) Xor HashPos2(66)
            If Ro = 1 Then
                ' Ro 1 rook: out of c_a + 1 and into c_a - 1, keyed with its value from fils(c_a +
                ' 1).
                hist_bitboard(i_bouc - C1 + depth) = hist_bitboard(i_bouc - C1 + depth) Xor HashPos2(trc(c_a + 1) + C10 * fils(c_a + 1)) Xor HashPos2(trc(c_a - 1) + C10 * fils(c_a + 1))
            End If
            If Ro = 2 Then
                ' Ro 2 rook: out of c_a - 2 and into c_a + 1.
                hist_bitboard(i_bouc - C1 + depth) = hist_bitboard(i_bouc - C1 + depth) Xor HashPos2(trc(c_a - 2) + C10 * fils(c_a - 2)) Xor HashPos2(trc(c_a + 1) + C10 * fils(c_a - 2))
            End If
            If Ep Then
                hist_bitboard(i_bouc - C1 + depth) = hist_bitboard(i_bouc - C1 + depth) Xor HashPos2(trc(P_e_P(depth - C1) - C10 * Coul) + C10 * fils(P_e_P(depth - C1) - C10 * Coul))
            End If
        Else
            hist_bitboard(i_bouc - C1 + depth) = Board Xor HashPos2(trc(c_a) + C10 * Pi_to) Xor HashPos2(trc(c_d) + C10 * Pi_fr) Xor HashPos2(trc(c_a) + C10 * Pi_fr) Xor HashPos2(65) Xor HashPos2(66)
        End If

        ' fils still holds the board before the move, so the mover tells a promotion.
        If Math.Abs(Pi_fr) = Pio AndAlso (c_a <= Cmin + C7 OrElse c_a >= Cmax - C7) Then
            ' A pawn arriving on 29 or below, or on 92 or above, XORs two more keys, at trc(c_a) +
            ' Roi * Coul and trc(c_a) + Dam * Coul.
            hist_bitboard(i_bouc - C1 + depth) = hist_bitboard(i_bouc - C1 + depth) Xor HashPos2(trc(c_a) + Roi * Coul) Xor HashPos2(trc(c_a) + Dam * Coul)
        End If
    End Sub

    ''' <summary>
    ''' For CQJ 1, measures from c_a to Position_Roi_Adver when ccc(c_a) &gt; cca(c_a); otherwise
    ''' measures to Position_Roi_Ordi when cca(c_a) &gt; ccc(c_a). It returns 0 when that control
    ''' test fails.
    ''' </summary>
    Private Function Distance_Roi(ByVal c_a As Integer, ByVal CQJ As Integer) As Integer
        Dim c_r As Integer

        If CQJ = C1 Then
            c_r = Position_Roi_Adver
            If ccc(c_a) > cca(c_a) Then
                Return Evaluation.Distance(c_a, c_r, 0)
            End If
            Return 0

        End If
        c_r = Position_Roi_Ordi
        If cca(c_a) > ccc(c_a) Then
            Return Evaluation.Distance(c_a, c_r, 0)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' True when the squares ahead of the pawn, up to three rows, are empty and one of them is on
    ''' 92 to 99 for Coul 1 or 22 to 29 for Coul -1; a pawn on 65 needs 75, 85 and 95 empty. A pawn
    ''' below 60 for Coul 1, above 59 for Coul -1, or more than three rows away gives False.
    ''' </summary>
    Private Function IsPassedPawn(ByVal Coul As Integer, ByVal c_a As Integer) As Boolean
        Dim k As Integer
        If Coul = C1 Then
            If c_a < 60 Then
                Return False
            End If
            k = C10
            Do
                If fils(c_a + k) = C1 Then
                    Return False
                End If
                ' Any nonzero square ahead, of either side, blocks the pawn.
                If fils(c_a + k) Then
                    Return False
                End If
                If c_a + k > 91 AndAlso c_a + k < Pio Then
                    Return True
                End If
                k += C10
            Loop While k <= C30
            Return False
        Else
            If c_a > 59 Then
                Return False
            End If
            k = C10

            Do
                If fils(c_a - k) = C1 Then
                    Return False
                End If
                If fils(c_a - k) Then
                    Return False
                End If
                If c_a - k < C30 AndAlso c_a - k > C21 Then
                    Return True
                End If
                k += C10
            Loop While k <= C30
            Return False
        End If

    End Function
#End Region
End Module
