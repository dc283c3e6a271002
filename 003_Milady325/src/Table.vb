''' <summary>
''' Builds the lookup tables that describe a 10-column, 129-entry square index in which only squares
''' 22 to 99, with a last digit of 2 to 9, are playable. Init_tables fills column, row, 1-to-64
''' index and colour tables plus a distance table, resets the position through Init_Position, and
''' then fills the twelve per-square score tables. The tables ending in _n are vertical mirrors of
''' those ending in _b. It also sets the Search.Dep offset list and clears the Search history
''' arrays, so it must run before those shared arrays are used.
''' </summary>
Module Table
    ''' <summary>
    ''' Per-square scores indexed by square number. After Init_tables every playable entry has been
    ''' divided by 5, and each _n table holds its _b table flipped top to bottom. ReadOnly only
    ''' fixes the array reference, so the elements can still be written.
    ''' </summary>
    Public ReadOnly Cav_b(128), Cav_n(128), Fou_b(128), Fou_n(128), Tou_b(128), Tou_n(128), Dam_b(128), Dam_n(128), Roi_b(128), Roi_n(128), Pio_b(128), Pio_n(128) As Integer
    ''' <summary>
    ''' Ncol and Nlig give 1 to 8 for playable squares and 0 on the border columns. trc maps a
    ''' square to 1 to 64, Coul_case holds +1 or -1 in a checkerboard pattern, and Truc is indexed
    ''' by a squared distance rather than by a square.
    ''' </summary>
    Public ReadOnly Ncol(128), Nlig(128), trc(128), Truc(128), Coul_case(128) As Integer

    ''' <summary>
    ''' These are not assigned anywhere in this module.
    ''' </summary>
    Public Coeff_ControleCentre, Coeff_Mobilite, Coeff_Developpement, Coeff_SecuriteRoi As Integer

    Public Sub Init_tables()
        Dim i, j As Integer

        ' The column comes from the last digit: digits 2 to 9 give columns 1 to 8, and squares
        ' ending in 0 or 1 keep 0.
        For i = 22 To 99
            ' The Double quotient (/) equals the integer quotient (\) only when i - 2 is a
            ' multiple of 10. For example, i = 42 gives 4.0 = 4, so Ncol(42) = 1.
            If (i - 2) / 10 = (i - 2) \ 10 Then Ncol(i) = 1
            If (i - 3) / 10 = (i - 3) \ 10 Then Ncol(i) = 2
            If (i - 4) / 10 = (i - 4) \ 10 Then Ncol(i) = 3
            If (i - 5) / 10 = (i - 5) \ 10 Then Ncol(i) = 4
            If (i - 6) / 10 = (i - 6) \ 10 Then Ncol(i) = 5
            If (i - 7) / 10 = (i - 7) \ 10 Then Ncol(i) = 6
            If (i - 8) / 10 = (i - 8) \ 10 Then Ncol(i) = 7
            If (i - 9) / 10 = (i - 9) \ 10 Then Ncol(i) = 8
        Next

        ' The row comes from the tens digit: 22 to 30 give row 1 and 91 to 99 give row 8. Entry 30
        ' gets row 1 even though its column is 0.
        For i = 22 To 99
            If i > 20 AndAlso i < 31 Then Nlig(i) = 1
            If i > 30 AndAlso i < 41 Then Nlig(i) = 2
            If i > 40 AndAlso i < 51 Then Nlig(i) = 3
            If i > 50 AndAlso i < 61 Then Nlig(i) = 4
            If i > 60 AndAlso i < 71 Then Nlig(i) = 5
            If i > 70 AndAlso i < 81 Then Nlig(i) = 6
            If i > 80 AndAlso i < 91 Then Nlig(i) = 7
            If i > 90 AndAlso i < 100 Then Nlig(i) = 8
        Next

        ' This seeds the alternation. j starts at Nlig(21), which is never set and so is 0, which
        ' means the first square, 22, counts as a row change.
        Coul_case(21) = -1
        j = Nlig(21)

        For i = 22 To 99
            ' Example: square 45 has column 4 and row 3, so trc = 4 + 2 * 8 = 20. Border entries
            ' such as 30 get column 0 and so get a meaningless trc.
            trc(i) = Ncol(i) + (Nlig(i) - 1) * 8
            ' Each entry flips the sign of the previous one, and the extra flip when a new row
            ' starts keeps the same column alternating between rows. Trace: 22 gives -1 and 29
            ' gives +1; 30 gives -1; 31 flips to +1 and then, as row 2, back to -1; 32 gives +1.
            ' So 22 and 32 differ.
            Coul_case(i) = -1 * Coul_case(i - 1)
            If Nlig(i) > j Then
                j = Nlig(i)
                Coul_case(i) = -Coul_case(i)
            End If
        Next
        Dim d As Integer
        Dim e As Double
        For i = 0 To 7
            For j = 0 To 7
                d = 0
                ' The loop leaves d one past the largest integer not above e, so Truc stores the
                ' floor of the square root. Example: i = 3, j = 4 gives e = 5, d stops at 6, and
                ' Truc(25) = 5. The largest index is 49 + 49 = 98.
                e = (i * i + j * j) ^ 0.5
                Do
                    d += 1
                Loop While d <= e
                Truc(i * i + j * j) = d - 1
            Next
        Next
        ' These calls run before the score tables below are filled during this call.
        Init_Position()
        Evaluation.Init_cc()
        ' The _b score table for the first array, laid out row by row starting at row 1 (squares
        ' 22 to 29). The border entries between rows are left at their default of 0.
        Pio_b(22) = -50
        Pio_b(23) = -50
        Pio_b(24) = -50
        Pio_b(25) = -50
        Pio_b(26) = -50
        Pio_b(27) = -50
        Pio_b(28) = -50
        Pio_b(29) = -50
        Pio_b(32) = 0
        Pio_b(33) = 0
        Pio_b(34) = 0
        Pio_b(35) = 0
        Pio_b(36) = 0
        Pio_b(37) = 0
        Pio_b(38) = 0
        Pio_b(39) = 0
        Pio_b(42) = 5
        Pio_b(43) = 10
        Pio_b(44) = 15
        Pio_b(45) = 20
        Pio_b(46) = 20
        Pio_b(47) = -15
        Pio_b(48) = 5
        Pio_b(49) = 5
        Pio_b(52) = 5
        Pio_b(53) = 10
        Pio_b(54) = 20
        Pio_b(55) = 25
        Pio_b(56) = 25
        Pio_b(57) = 0
        Pio_b(58) = -5
        Pio_b(59) = 5
        Pio_b(62) = 5
        Pio_b(63) = 10
        Pio_b(64) = 20
        Pio_b(65) = 25
        Pio_b(66) = 25
        Pio_b(67) = 0
        Pio_b(68) = 0
        Pio_b(69) = -5
        Pio_b(72) = 5
        Pio_b(73) = 10
        Pio_b(74) = 20
        Pio_b(75) = 25
        Pio_b(76) = 25
        Pio_b(77) = 5
        Pio_b(78) = 5
        Pio_b(79) = 0
        Pio_b(82) = 10
        Pio_b(83) = 15
        Pio_b(84) = 25
        Pio_b(85) = 30
        Pio_b(86) = 30
        Pio_b(87) = 10
        Pio_b(88) = 10
        Pio_b(89) = 5
        Pio_b(92) = 15
        Pio_b(93) = 20
        Pio_b(94) = 20
        Pio_b(95) = 25
        Pio_b(96) = 35
        Pio_b(97) = 15
        Pio_b(98) = 15
        Pio_b(99) = 10
        ' Every value is a multiple of 5, so the integer division is exact. For example, 25
        ' becomes 5 and -50 becomes -10.
        For i = 22 To 99
            Pio_b(i) = Pio_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                ' The row is mirrored and the column is kept. With i = 1 and j = 3, source square
                ' 35 (row 2) is copied to 85 (row 7). With i = 0 and j = 0, square 22 is copied to
                ' 92.
                Pio_n(92 + j - i * 10) = Pio_b(22 + j + i * 10)
            Next
        Next

        ' Same scheme as above: eight rows of eight values, then division by 5, then the mirror
        ' into the _n table.
        Cav_b(22) = -20 : Cav_b(23) = -10 : Cav_b(24) = -5 : Cav_b(25) = -5 : Cav_b(26) = -5 : Cav_b(27) = -5 : Cav_b(28) = -10 : Cav_b(29) = -20
        Cav_b(32) = -10 : Cav_b(33) = -5 : Cav_b(34) = 5 : Cav_b(35) = 10 : Cav_b(36) = 5 : Cav_b(37) = 5 : Cav_b(38) = -5 : Cav_b(39) = -10
        Cav_b(42) = -15 : Cav_b(43) = 15 : Cav_b(44) = 15 : Cav_b(45) = 20 : Cav_b(46) = 20 : Cav_b(47) = 15 : Cav_b(48) = 15 : Cav_b(49) = -15
        Cav_b(52) = -5 : Cav_b(53) = -5 : Cav_b(54) = 20 : Cav_b(55) = 25 : Cav_b(56) = 25 : Cav_b(57) = 20 : Cav_b(58) = 0 : Cav_b(59) = -5
        Cav_b(62) = -5 : Cav_b(63) = 15 : Cav_b(64) = 20 : Cav_b(65) = 30 : Cav_b(66) = 30 : Cav_b(67) = 20 : Cav_b(68) = 15 : Cav_b(69) = -5
        Cav_b(72) = -5 : Cav_b(73) = 20 : Cav_b(74) = 30 : Cav_b(75) = 35 : Cav_b(76) = 35 : Cav_b(77) = 25 : Cav_b(78) = 20 : Cav_b(79) = -5
        Cav_b(82) = -5 : Cav_b(83) = 0 : Cav_b(84) = 15 : Cav_b(85) = 20 : Cav_b(86) = 20 : Cav_b(87) = 15 : Cav_b(88) = 0 : Cav_b(89) = -5
        Cav_b(92) = -20 : Cav_b(93) = -10 : Cav_b(94) = -5 : Cav_b(95) = -5 : Cav_b(96) = -5 : Cav_b(97) = -5 : Cav_b(98) = -10 : Cav_b(99) = -20
        For i = 22 To 99
            Cav_b(i) = Cav_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Cav_n(92 + j - i * 10) = Cav_b(22 + j + i * 10)
            Next
        Next

        Fou_b(22) = -10 : Fou_b(23) = -5 : Fou_b(24) = 5 : Fou_b(25) = -5 : Fou_b(26) = -5 : Fou_b(27) = -5 : Fou_b(28) = -10 : Fou_b(29) = -10
        Fou_b(32) = -5 : Fou_b(33) = 20 : Fou_b(34) = 5 : Fou_b(35) = 0 : Fou_b(36) = 15 : Fou_b(37) = 0 : Fou_b(38) = 15 : Fou_b(39) = -10
        Fou_b(42) = -5 : Fou_b(43) = 0 : Fou_b(44) = 0 : Fou_b(45) = 15 : Fou_b(46) = 15 : Fou_b(47) = 10 : Fou_b(48) = 5 : Fou_b(49) = 0
        Fou_b(52) = 10 : Fou_b(53) = -5 : Fou_b(54) = 20 : Fou_b(55) = 5 : Fou_b(56) = 10 : Fou_b(57) = 10 : Fou_b(58) = 5 : Fou_b(59) = 5
        Fou_b(62) = -5 : Fou_b(63) = 15 : Fou_b(64) = 0 : Fou_b(65) = 25 : Fou_b(66) = 5 : Fou_b(67) = 5 : Fou_b(68) = 15 : Fou_b(69) = 0
        Fou_b(72) = -5 : Fou_b(73) = 0 : Fou_b(74) = 10 : Fou_b(75) = 0 : Fou_b(76) = 10 : Fou_b(77) = 0 : Fou_b(78) = 10 : Fou_b(79) = 0
        Fou_b(82) = -5 : Fou_b(83) = 0 : Fou_b(84) = 5 : Fou_b(85) = 0 : Fou_b(86) = 0 : Fou_b(87) = 5 : Fou_b(88) = -5 : Fou_b(89) = 5
        Fou_b(92) = -20 : Fou_b(93) = -10 : Fou_b(94) = -5 : Fou_b(95) = -5 : Fou_b(96) = -5 : Fou_b(97) = -5 : Fou_b(98) = -10 : Fou_b(99) = -10
        For i = 22 To 99
            Fou_b(i) = Fou_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Fou_n(92 + j - i * 10) = Fou_b(22 + j + i * 10)
            Next
        Next

        Tou_b(22) = 20 : Tou_b(23) = 10 : Tou_b(24) = 20 : Tou_b(25) = 25 : Tou_b(26) = 25 : Tou_b(27) = 20 : Tou_b(28) = 10 : Tou_b(29) = 20
        Tou_b(32) = -5 : Tou_b(33) = 0 : Tou_b(34) = 5 : Tou_b(35) = 5 : Tou_b(36) = 5 : Tou_b(37) = 5 : Tou_b(38) = 0 : Tou_b(39) = -5
        Tou_b(42) = 0 : Tou_b(43) = 0 : Tou_b(44) = 0 : Tou_b(45) = 5 : Tou_b(46) = 5 : Tou_b(47) = 0 : Tou_b(48) = 0 : Tou_b(49) = 0
        Tou_b(52) = 0 : Tou_b(53) = 0 : Tou_b(54) = 0 : Tou_b(55) = 0 : Tou_b(56) = 0 : Tou_b(57) = 0 : Tou_b(58) = 0 : Tou_b(59) = 0
        Tou_b(62) = 0 : Tou_b(63) = 0 : Tou_b(64) = 0 : Tou_b(65) = 0 : Tou_b(66) = 0 : Tou_b(67) = 0 : Tou_b(68) = 0 : Tou_b(69) = 0
        Tou_b(72) = 0 : Tou_b(73) = 0 : Tou_b(74) = 0 : Tou_b(75) = 5 : Tou_b(76) = 5 : Tou_b(77) = 0 : Tou_b(78) = 0 : Tou_b(79) = 0
        Tou_b(82) = 10 : Tou_b(83) = 10 : Tou_b(84) = 10 : Tou_b(85) = 10 : Tou_b(86) = 10 : Tou_b(87) = 10 : Tou_b(88) = 10 : Tou_b(89) = 10
        Tou_b(92) = 5 : Tou_b(93) = 5 : Tou_b(94) = 5 : Tou_b(95) = 5 : Tou_b(96) = 5 : Tou_b(97) = 5 : Tou_b(98) = 5 : Tou_b(99) = 5
        For i = 22 To 99
            Tou_b(i) = Tou_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Tou_n(92 + j - i * 10) = Tou_b(22 + j + i * 10)
            Next
        Next

        Dam_b(22) = -10 : Dam_b(23) = 0 : Dam_b(24) = 5 : Dam_b(25) = 15 : Dam_b(26) = 5 : Dam_b(27) = 0 : Dam_b(28) = 0 : Dam_b(29) = -10
        Dam_b(32) = -5 : Dam_b(33) = 0 : Dam_b(34) = 10 : Dam_b(35) = 15 : Dam_b(36) = 15 : Dam_b(37) = 5 : Dam_b(38) = 0 : Dam_b(39) = -5
        Dam_b(42) = 0 : Dam_b(43) = 5 : Dam_b(44) = 0 : Dam_b(45) = 10 : Dam_b(46) = 5 : Dam_b(47) = 0 : Dam_b(48) = 5 : Dam_b(49) = 0
        Dam_b(52) = 10 : Dam_b(53) = 0 : Dam_b(54) = 0 : Dam_b(55) = 0 : Dam_b(56) = 0 : Dam_b(57) = 0 : Dam_b(58) = 0 : Dam_b(59) = 10
        Dam_b(62) = 0 : Dam_b(63) = 5 : Dam_b(64) = 0 : Dam_b(65) = 5 : Dam_b(66) = 5 : Dam_b(67) = 0 : Dam_b(68) = 5 : Dam_b(69) = 0
        Dam_b(72) = 0 : Dam_b(73) = 0 : Dam_b(74) = 0 : Dam_b(75) = 5 : Dam_b(76) = 5 : Dam_b(77) = 0 : Dam_b(78) = 0 : Dam_b(79) = 0
        Dam_b(82) = 5 : Dam_b(83) = 5 : Dam_b(84) = 5 : Dam_b(85) = 5 : Dam_b(86) = 5 : Dam_b(87) = 10 : Dam_b(88) = 10 : Dam_b(89) = 10
        Dam_b(92) = 5 : Dam_b(93) = 5 : Dam_b(94) = 5 : Dam_b(95) = 5 : Dam_b(96) = 5 : Dam_b(97) = 5 : Dam_b(98) = 5 : Dam_b(99) = 5
        For i = 22 To 99
            Dam_b(i) = Dam_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Dam_n(92 + j - i * 10) = Dam_b(22 + j + i * 10)
            Next
        Next

        ' Values shrink from at most 15 on row 1 down to -60 on row 8. After division by 5 they
        ' run from 3 down to -12.
        Roi_b(22) = -5 : Roi_b(23) = 15 : Roi_b(24) = 10 : Roi_b(25) = -5 : Roi_b(26) = -5 : Roi_b(27) = 0 : Roi_b(28) = 15 : Roi_b(29) = -5
        Roi_b(32) = -5 : Roi_b(33) = 0 : Roi_b(34) = -10 : Roi_b(35) = -15 : Roi_b(36) = -15 : Roi_b(37) = 0 : Roi_b(38) = 0 : Roi_b(39) = -5
        Roi_b(42) = -15 : Roi_b(43) = -15 : Roi_b(44) = -20 : Roi_b(45) = -25 : Roi_b(46) = -25 : Roi_b(47) = -20 : Roi_b(48) = -15 : Roi_b(49) = -15
        Roi_b(52) = -20 : Roi_b(53) = -20 : Roi_b(54) = -35 : Roi_b(55) = -40 : Roi_b(56) = -40 : Roi_b(57) = -35 : Roi_b(58) = -20 : Roi_b(59) = -20
        Roi_b(62) = -25 : Roi_b(63) = -25 : Roi_b(64) = -40 : Roi_b(65) = -45 : Roi_b(66) = -45 : Roi_b(67) = -40 : Roi_b(68) = -25 : Roi_b(69) = -25
        Roi_b(72) = -40 : Roi_b(73) = -40 : Roi_b(74) = -45 : Roi_b(75) = -50 : Roi_b(76) = -50 : Roi_b(77) = -45 : Roi_b(78) = -40 : Roi_b(79) = -40
        Roi_b(82) = -50 : Roi_b(83) = -50 : Roi_b(84) = -50 : Roi_b(85) = -55 : Roi_b(86) = -55 : Roi_b(87) = -50 : Roi_b(88) = -50 : Roi_b(89) = -50
        Roi_b(92) = -55 : Roi_b(93) = -55 : Roi_b(94) = -55 : Roi_b(95) = -60 : Roi_b(96) = -60 : Roi_b(97) = -55 : Roi_b(98) = -55 : Roi_b(99) = -55
        For i = 22 To 99
            Roi_b(i) = Roi_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Roi_n(92 + j - i * 10) = Roi_b(22 + j + i * 10)
            Next
        Next

        ' Offsets in the 10-wide index: ±1 moves one column and ±10 moves one row. Entries 13 to
        ' 20 combine one and two steps, for example 21 = two rows plus one column. Dep(1) and
        ' Dep(8) both hold 10.
        Search.Dep(1) = 10 : Search.Dep(2) = 20 : Search.Dep(3) = 9 : Search.Dep(4) = 11 : Search.Dep(5) = -9 : Search.Dep(6) = -11 : Search.Dep(7) = 1 : Search.Dep(8) = 10 : Search.Dep(9) = -1 : Search.Dep(10) = -10 : Search.Dep(11) = -2 : Search.Dep(12) = 2 : Search.Dep(13) = 19 : Search.Dep(14) = 21 : Search.Dep(15) = 8 : Search.Dep(16) = 12 : Search.Dep(17) = -19 : Search.Dep(18) = -21 : Search.Dep(19) = -8 : Search.Dep(20) = -12

        ' Only the first 300 elements of each history array are cleared.
        Array.Clear(Search.history, 0, 300)
        Array.Clear(Search.hist_bitboard, 0, 300)

    End Sub

    ''' <summary>
    ''' Resets Search.position to the starting layout. Playable squares hold signed values, with
    ''' positive values on rows 1 and 2 and negative values on rows 7 and 8; empty playable squares
    ''' hold 0, and every non-playable entry holds 1.
    ''' </summary>
    Public Sub Init_Position()
        ' This clears indices 0 to 127. Index 128 falls outside the cleared range and is set
        ' explicitly below.
        Array.Clear(Search.position, 0, 128)

        ' Two full rows of 1 below and above the board (0 to 21 and 100 to 128) mean that any
        ' offset from Search.Dep, up to ±21, lands on a marked entry rather than outside the array
        ' or on a wrapped playable square.
        Search.position(0) = 1 : Search.position(1) = 1 : Search.position(2) = 1 : Search.position(3) = 1 : Search.position(4) = 1 : Search.position(5) = 1 : Search.position(6) = 1 : Search.position(7) = 1 : Search.position(8) = 1 : Search.position(9) = 1
        Search.position(10) = 1 : Search.position(11) = 1 : Search.position(12) = 1 : Search.position(13) = 1 : Search.position(14) = 1 : Search.position(15) = 1 : Search.position(16) = 1 : Search.position(17) = 1 : Search.position(18) = 1 : Search.position(19) = 1
        Search.position(100) = 1 : Search.position(101) = 1 : Search.position(102) = 1 : Search.position(103) = 1 : Search.position(104) = 1 : Search.position(105) = 1 : Search.position(106) = 1 : Search.position(107) = 1 : Search.position(108) = 1 : Search.position(109) = 1
        Search.position(110) = 1 : Search.position(111) = 1 : Search.position(112) = 1 : Search.position(113) = 1 : Search.position(114) = 1 : Search.position(115) = 1 : Search.position(116) = 1 : Search.position(117) = 1 : Search.position(118) = 1 : Search.position(119) = 1
        Search.position(120) = 1 : Search.position(121) = 1 : Search.position(122) = 1 : Search.position(123) = 1 : Search.position(124) = 1 : Search.position(125) = 1 : Search.position(126) = 1 : Search.position(127) = 1 : Search.position(128) = 1
        ' Last digits 0 and 1 form a two-wide marked band between rows, so ±1 or ±2 from an edge
        ' column, such as 29 + 2 = 31, hits a 1 rather than the next row.
        Search.position(20) = 1 : Search.position(21) = 1 : Search.position(30) = 1 : Search.position(31) = 1 : Search.position(40) = 1 : Search.position(41) = 1 : Search.position(50) = 1 : Search.position(51) = 1 : Search.position(60) = 1 : Search.position(61) = 1 : Search.position(70) = 1 : Search.position(71) = 1 : Search.position(80) = 1 : Search.position(81) = 1 : Search.position(90) = 1 : Search.position(91) = 1

        ' Row 1 holds the positive starting values, mirrored in sign on row 8 below, and row 2
        ' holds 100 on each of its eight squares.
        Search.position(22) = 500 : Search.position(23) = 300 : Search.position(24) = 310 : Search.position(25) = 1000 : Search.position(26) = 10000 : Search.position(27) = 310 : Search.position(28) = 300 : Search.position(29) = 500
        Search.position(32) = 100 : Search.position(33) = 100 : Search.position(34) = 100 : Search.position(35) = 100 : Search.position(36) = 100 : Search.position(37) = 100 : Search.position(38) = 100 : Search.position(39) = 100
        ' Rows 7 and 8 are the negated copies of rows 2 and 1. Rows 3 to 6 stay 0 from the clear
        ' above.
        Search.position(82) = -100 : Search.position(83) = -100 : Search.position(84) = -100 : Search.position(85) = -100 : Search.position(86) = -100 : Search.position(87) = -100 : Search.position(88) = -100 : Search.position(89) = -100
        Search.position(92) = -500 : Search.position(93) = -300 : Search.position(94) = -310 : Search.position(95) = -1000 : Search.position(96) = -10000 : Search.position(97) = -310 : Search.position(98) = -300 : Search.position(99) = -500

    End Sub

End Module
