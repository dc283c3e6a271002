Imports Xunit

''' <summary>
''' The rules that every part rests on alike, through the part's own modules in this process (see
''' Engine.InProcess). Each part's RuleTests inherits them and starts the engine in its constructor.
''' </summary>
Public MustInherit Class EngineRules

    ''' <summary>
    ''' Plays the moves through Coup_Adverse, each as the opponent's move, as force moves are
    ''' played: i_bouc counts them and Comp changes sides after each.
    ''' </summary>
    Protected Shared Sub Play(ByVal Moves As String)
        For Each Move As String In Split(Moves)
            i_bouc += 1
            Think.Coup_Adverse(Move)
            Comp = -Comp
        Next
    End Sub

    ' The record of Personnalites.txt named from column 16, or Default for an unknown name.
    <Theory>
    <InlineData("Personnalite : Attaque", 2, 3, 1, 1)>
    <InlineData("Personnalite : Nobody", 1, 1, 1, 1)>
    Public Sub SetPersoLoadsTheRecord(ByVal Line As String, ByVal Centre As Integer, ByVal Mobilite As Integer, ByVal Developpement As Integer, ByVal Securite As Integer)
        Engine.OnEngine(
            Sub()
                SetPerso(Line)
                Assert.Equal({Centre, Mobilite, Developpement, Securite}, {CInt(Coeff_ControleCentre), CInt(Coeff_Mobilite), CInt(Coeff_Developpement), CInt(Coeff_SecuriteRoi)})
            End Sub)
    End Sub

    ' The opening book: white's first move is one that Milady.book holds.
    <Fact>
    Public Sub NewReadBookPlaysABookMove()
        Engine.OnEngine(
            Sub()
                Dim c_d, c_a As Integer
                Initialisation_Milady()
                ' As go leaves them for white's first move.
                Comp = 1
                Comp_Tour = 1
                i_bouc = 1
                NewReadBook(c_d, c_a)
                Assert.True(IsInBook)
                Assert.Contains(Num2Alpha(c_d) & Num2Alpha(c_a), {"e2e4", "d2d4"})
            End Sub)
    End Sub

End Class
