''' <summary>
''' Builds the shared lookup tables for a 10-wide board whose playable squares run from 22 to 99,
''' with the tens digit giving the rank and the units digit 2..9 giving the file. Init_tables first
''' fills the file, rank and 1..64 index tables, then resets the board through Init_Position. After
''' that it fills the centre weights, the per-square bonus tables, the move offsets in Dep, the
''' on-board flags in cp and the bit masks. Each _b bonus table is typed in, divided by 5 and copied
''' rank-reversed into its _n twin. Every module-level array starts as zeros, so Init_tables must
''' run before these tables are read; Init_Position can also be called alone to reset only the
''' board.
''' </summary>
Module Table
    ''' <summary>
    ''' Indexed by square number 22..99: Ncol holds the file 1..8, Nlig the rank 1..8, and trc
    ''' combines them into a 1..64 index; entries outside the playable squares are mostly left at 0.
    ''' </summary>
    Public Ncol(128), Nlig(128), trc(128) As Integer
    ''' <summary>
    ''' Per-square bonus tables: each _b array is written directly by Init_tables, and each _n array
    ''' is its rank-mirrored copy, all scaled to one fifth of the typed values.
    ''' </summary>
    Public Pio_n(128), Pio_b(128), Roi_n(128), Roi_b(128), Dam_n(128), Dam_b(128), Fou_n(128), Fou_b( _
            128), Cav_n(128), Cav_b(128), Tou_n(128), Tou_b(128) As Integer
    ''' <summary>
    ''' Mask(i) holds the single bit 2^(i-1), built by doubling in Init_tables; index 0 is not
    ''' filled.
    ''' </summary>
    Public Mask(32) As Integer
    Public Coeff_Mobilite, Coeff_Developpement, Coeff_SecuriteRoi, Coeff_ControleCentre As _
            Integer
    ''' <summary>
    ''' Runs in dependency order: Ncol and Nlig come first because trc is computed from them, then
    ''' the board, then the independent tables. Calling it again also resets the board and clears
    ''' the history arrays.
    ''' </summary>
    Public Sub Init_tables()
        Dim col, i, j As Integer
        ' Comparing real division with integer division tests whether i-k is a multiple of 10,
        ' that is whether the units digit of i is k, and the file is that digit minus 1. Example:
        ' for i = 45, 45-5 = 40, so Ncol(45) = 4. Squares ending in 0 or 1 pass no test and keep
        ' Ncol 0.
        For i = 22 To 99
            If (((i - 2) / 10) = ((i - 2) \ 10)) Then Ncol(i) = 1
            If (((i - 3) / 10) = ((i - 3) \ 10)) Then Ncol(i) = 2
            If (((i - 4) / 10) = ((i - 4) \ 10)) Then Ncol(i) = 3
            If (((i - 5) / 10) = ((i - 5) \ 10)) Then Ncol(i) = 4
            If (((i - 6) / 10) = ((i - 6) \ 10)) Then Ncol(i) = 5
            If (((i - 7) / 10) = ((i - 7) \ 10)) Then Ncol(i) = 6
            If (((i - 8) / 10) = ((i - 8) \ 10)) Then Ncol(i) = 7
            If (((i - 9) / 10) = ((i - 9) \ 10)) Then Ncol(i) = 8
        Next
        ' The rank is the tens digit minus 1, so Nlig(45) = 3. Because each range starts at 21, 31
        ' and so on, a square ending in 0 takes the rank of the row below it, e.g. Nlig(30) = 1.
        For i = 22 To 99
            If ((i > 20) AndAlso (i < 31)) Then Nlig(i) = 1
            If ((i > 30) AndAlso (i < 41)) Then Nlig(i) = 2
            If ((i > 40) AndAlso (i < 51)) Then Nlig(i) = 3
            If ((i > 50) AndAlso (i < 61)) Then Nlig(i) = 4
            If ((i > 60) AndAlso (i < 71)) Then Nlig(i) = 5
            If ((i > 70) AndAlso (i < 81)) Then Nlig(i) = 6
            If ((i > 80) AndAlso (i < 91)) Then Nlig(i) = 7
            If ((i > 90) AndAlso (i < 100)) Then Nlig(i) = 8
        Next
        ' Row-major index over the playable squares: trc(22) = 1, trc(45) = 4 + 2*8 = 20, trc(99)
        ' = 8 + 7*8 = 64.
        For i = 22 To 99 'case matrice
            trc(i) = Ncol(i) + (Nlig(i) - 1) * 8
        Next
        ' The board is reset here, after the coordinate tables and before the weight tables; none
        ' of the later loops read position.
        Init_Position()
        ' Every cc entry is zeroed, then only the 4x4 block 44..77 gets weights: 3 on its outer
        ' ring and 5 on the four inner squares 55, 56, 65 and 66.
        For i = 1 To 128 'contact
            cc(i) = 0
        Next
        cc(44) = 3
        cc(45) = 3
        cc(46) = 3
        cc(47) = 3
        cc(54) = 3
        cc(55) = 5
        cc(56) = 5
        cc(57) = 3
        cc(64) = 3
        cc(65) = 5
        cc(66) = 5
        cc(67) = 3
        cc(74) = 3
        cc(75) = 3
        cc(76) = 3
        cc(77) = 3
        ' Values are typed per square from rank 1 (22..29) up to rank 8 (92..99), all as multiples
        ' of 5.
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
        ' Integer division by 5 shrinks the scale; because the inputs are multiples of 5 nothing
        ' is truncated, e.g. -50 becomes -10. Border squares such as 30 and 31 were never set and
        ' stay 0.
        For i = 22 To 99
            Pio_b(i) = Pio_b(i) \ 5
        Next
        ' Copies rank r of the _b table to rank 9-r of the _n table with the file unchanged: i =
        ' 2, j = 3 sends Pio_b(45) to Pio_n(75). It runs after the scaling loop, so the copy is
        ' already scaled; the same two steps repeat for each table below.
        For i = 0 To 7
            For j = 0 To 7
                Pio_n(92 + j - i * 10) = Pio_b(22 + j + i * 10)
            Next
        Next
        ' The edge ranks 1 and 8 hold identical values here, with -20 in the corners (-4 after
        ' scaling).
        Cav_b(22) = -20
        Cav_b(23) = -10
        Cav_b(24) = -5
        Cav_b(25) = -5
        Cav_b(26) = -5
        Cav_b(27) = -5
        Cav_b(28) = -10
        Cav_b(29) = -20
        Cav_b(32) = -10
        Cav_b(33) = -5
        Cav_b(34) = 5
        Cav_b(35) = 10
        Cav_b(36) = 5
        Cav_b(37) = 5
        Cav_b(38) = -5
        Cav_b(39) = -10
        Cav_b(42) = -15
        Cav_b(43) = 15
        Cav_b(44) = 15
        Cav_b(45) = 20
        Cav_b(46) = 20
        Cav_b(47) = 15
        Cav_b(48) = 15
        Cav_b(49) = -15
        Cav_b(52) = -5
        Cav_b(53) = -5
        Cav_b(54) = 20
        Cav_b(55) = 25
        Cav_b(56) = 25
        Cav_b(57) = 20
        Cav_b(58) = 0
        Cav_b(59) = -5
        Cav_b(62) = -5
        Cav_b(63) = 15
        Cav_b(64) = 20
        Cav_b(65) = 30
        Cav_b(66) = 30
        Cav_b(67) = 20
        Cav_b(68) = 15
        Cav_b(69) = -5
        Cav_b(72) = -5
        Cav_b(73) = 20
        Cav_b(74) = 30
        Cav_b(75) = 35
        Cav_b(76) = 35
        Cav_b(77) = 25
        Cav_b(78) = 20
        Cav_b(79) = -5
        Cav_b(82) = -5
        Cav_b(83) = 0
        Cav_b(84) = 15
        Cav_b(85) = 20
        Cav_b(86) = 20
        Cav_b(87) = 15
        Cav_b(88) = 0
        Cav_b(89) = -5
        Cav_b(92) = -20
        Cav_b(93) = -10
        Cav_b(94) = -5
        Cav_b(95) = -5
        Cav_b(96) = -5
        Cav_b(97) = -5
        Cav_b(98) = -10
        Cav_b(99) = -20
        For i = 22 To 99
            Cav_b(i) = Cav_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Cav_n(92 + j - i * 10) = Cav_b(22 + j + i * 10)
            Next
        Next
        Fou_b(22) = -10
        Fou_b(23) = -5
        Fou_b(24) = 5
        Fou_b(25) = -5
        Fou_b(26) = -5
        Fou_b(27) = -5
        Fou_b(28) = -10
        Fou_b(29) = -10
        Fou_b(32) = -5
        Fou_b(33) = 20
        Fou_b(34) = 5
        Fou_b(35) = 0
        Fou_b(36) = 15
        Fou_b(37) = 0
        Fou_b(38) = 15
        Fou_b(39) = -10
        Fou_b(42) = -5
        Fou_b(43) = 0
        Fou_b(44) = 0
        Fou_b(45) = 15
        Fou_b(46) = 15
        Fou_b(47) = 10
        Fou_b(48) = 5
        Fou_b(49) = 0
        Fou_b(52) = 10
        Fou_b(53) = -5
        Fou_b(54) = 20
        Fou_b(55) = 5
        Fou_b(56) = 10
        Fou_b(57) = 10
        Fou_b(58) = 5
        Fou_b(59) = 5
        Fou_b(62) = -5
        Fou_b(63) = 15
        Fou_b(64) = 0
        Fou_b(65) = 25
        Fou_b(66) = 5
        Fou_b(67) = 5
        Fou_b(68) = 15
        Fou_b(69) = 0
        Fou_b(72) = -5
        Fou_b(73) = 0
        Fou_b(74) = 10
        Fou_b(75) = 0
        Fou_b(76) = 10
        Fou_b(77) = 0
        Fou_b(78) = 10
        Fou_b(79) = 0
        Fou_b(82) = -5
        Fou_b(83) = 0
        Fou_b(84) = 5
        Fou_b(85) = 0
        Fou_b(86) = 0
        Fou_b(87) = 5
        Fou_b(88) = -5
        Fou_b(89) = 5
        Fou_b(92) = -20
        Fou_b(93) = -10
        Fou_b(94) = -5
        Fou_b(95) = -5
        Fou_b(96) = -5
        Fou_b(97) = -5
        Fou_b(98) = -10
        Fou_b(99) = -10
        For i = 22 To 99
            Fou_b(i) = Fou_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Fou_n(92 + j - i * 10) = Fou_b(22 + j + i * 10)
            Next
        Next
        ' The largest values sit on rank 1 and on rank 7 (82..89, all 10); most middle-rank
        ' squares are 0.
        Tou_b(22) = 20
        Tou_b(23) = 10
        Tou_b(24) = 20
        Tou_b(25) = 25
        Tou_b(26) = 25
        Tou_b(27) = 20
        Tou_b(28) = 10
        Tou_b(29) = 20
        Tou_b(32) = -5
        Tou_b(33) = 0
        Tou_b(34) = 5
        Tou_b(35) = 5
        Tou_b(36) = 5
        Tou_b(37) = 5
        Tou_b(38) = 0
        Tou_b(39) = -5
        Tou_b(42) = 0
        Tou_b(43) = 0
        Tou_b(44) = 0
        Tou_b(45) = 5
        Tou_b(46) = 5
        Tou_b(47) = 0
        Tou_b(48) = 0
        Tou_b(49) = 0
        Tou_b(52) = 0
        Tou_b(53) = 0
        Tou_b(54) = 0
        Tou_b(55) = 0
        Tou_b(56) = 0
        Tou_b(57) = 0
        Tou_b(58) = 0
        Tou_b(59) = 0
        Tou_b(62) = 0
        Tou_b(63) = 0
        Tou_b(64) = 0
        Tou_b(65) = 0
        Tou_b(66) = 0
        Tou_b(67) = 0
        Tou_b(68) = 0
        Tou_b(69) = 0
        Tou_b(72) = 0
        Tou_b(73) = 0
        Tou_b(74) = 0
        Tou_b(75) = 5
        Tou_b(76) = 5
        Tou_b(77) = 0
        Tou_b(78) = 0
        Tou_b(79) = 0
        Tou_b(82) = 10
        Tou_b(83) = 10
        Tou_b(84) = 10
        Tou_b(85) = 10
        Tou_b(86) = 10
        Tou_b(87) = 10
        Tou_b(88) = 10
        Tou_b(89) = 10
        Tou_b(92) = 5
        Tou_b(93) = 5
        Tou_b(94) = 5
        Tou_b(95) = 5
        Tou_b(96) = 5
        Tou_b(97) = 5
        Tou_b(98) = 5
        Tou_b(99) = 5
        For i = 22 To 99
            Tou_b(i) = Tou_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Tou_n(92 + j - i * 10) = Tou_b(22 + j + i * 10)
            Next
        Next
        Dam_b(22) = -10
        Dam_b(23) = 0
        Dam_b(24) = 5
        Dam_b(25) = 15
        Dam_b(26) = 5
        Dam_b(27) = 0
        Dam_b(28) = 0
        Dam_b(29) = -10
        Dam_b(32) = -5
        Dam_b(33) = 0
        Dam_b(34) = 10
        Dam_b(35) = 15
        Dam_b(36) = 15
        Dam_b(37) = 5
        Dam_b(38) = 0
        Dam_b(39) = -5
        Dam_b(42) = 0
        Dam_b(43) = 5
        Dam_b(44) = 0
        Dam_b(45) = 10
        Dam_b(46) = 5
        Dam_b(47) = 0
        Dam_b(48) = 5
        Dam_b(49) = 0
        Dam_b(52) = 10
        Dam_b(53) = 0
        Dam_b(54) = 0
        Dam_b(55) = 0
        Dam_b(56) = 0
        Dam_b(57) = 0
        Dam_b(58) = 0
        Dam_b(59) = 10
        Dam_b(62) = 0
        Dam_b(63) = 5
        Dam_b(64) = 0
        Dam_b(65) = 5
        Dam_b(66) = 5
        Dam_b(67) = 0
        Dam_b(68) = 5
        Dam_b(69) = 0
        Dam_b(72) = 0
        Dam_b(73) = 0
        Dam_b(74) = 0
        Dam_b(75) = 5
        Dam_b(76) = 5
        Dam_b(77) = 0
        Dam_b(78) = 0
        Dam_b(79) = 0
        Dam_b(82) = 5
        Dam_b(83) = 5
        Dam_b(84) = 5
        Dam_b(85) = 5
        Dam_b(86) = 5
        Dam_b(87) = 10
        Dam_b(88) = 10
        Dam_b(89) = 10
        Dam_b(92) = 5
        Dam_b(93) = 5
        Dam_b(94) = 5
        Dam_b(95) = 5
        Dam_b(96) = 5
        Dam_b(97) = 5
        Dam_b(98) = 5
        Dam_b(99) = 5
        For i = 22 To 99
            Dam_b(i) = Dam_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Dam_n(92 + j - i * 10) = Dam_b(22 + j + i * 10)
            Next
        Next
        ' Every entry from rank 2 upward is zero or negative and they fall toward rank 8, so only
        ' rank 1 carries positive values; after scaling rank 8 ends at -11 and -12.
        Roi_b(22) = -5
        Roi_b(23) = 15
        Roi_b(24) = 10
        Roi_b(25) = -5
        Roi_b(26) = -5
        Roi_b(27) = 0
        Roi_b(28) = 15
        Roi_b(29) = -5
        Roi_b(32) = -5
        Roi_b(33) = 0
        Roi_b(34) = -10
        Roi_b(35) = -15
        Roi_b(36) = -15
        Roi_b(37) = 0
        Roi_b(38) = 0
        Roi_b(39) = -5
        Roi_b(42) = -15
        Roi_b(43) = -15
        Roi_b(44) = -20
        Roi_b(45) = -25
        Roi_b(46) = -25
        Roi_b(47) = -20
        Roi_b(48) = -15
        Roi_b(49) = -15
        Roi_b(52) = -20
        Roi_b(53) = -20
        Roi_b(54) = -35
        Roi_b(55) = -40
        Roi_b(56) = -40
        Roi_b(57) = -35
        Roi_b(58) = -20
        Roi_b(59) = -20
        Roi_b(62) = -25
        Roi_b(63) = -25
        Roi_b(64) = -40
        Roi_b(65) = -45
        Roi_b(66) = -45
        Roi_b(67) = -40
        Roi_b(68) = -25
        Roi_b(69) = -25
        Roi_b(72) = -40
        Roi_b(73) = -40
        Roi_b(74) = -45
        Roi_b(75) = -50
        Roi_b(76) = -50
        Roi_b(77) = -45
        Roi_b(78) = -40
        Roi_b(79) = -40
        Roi_b(82) = -50
        Roi_b(83) = -50
        Roi_b(84) = -50
        Roi_b(85) = -55
        Roi_b(86) = -55
        Roi_b(87) = -50
        Roi_b(88) = -50
        Roi_b(89) = -50
        Roi_b(92) = -55
        Roi_b(93) = -55
        Roi_b(94) = -55
        Roi_b(95) = -60
        Roi_b(96) = -60
        Roi_b(97) = -55
        Roi_b(98) = -55
        Roi_b(99) = -55
        For i = 22 To 99
            Roi_b(i) = Roi_b(i) \ 5
        Next
        For i = 0 To 7
            For j = 0 To 7
                Roi_n(92 + j - i * 10) = Roi_b(22 + j + i * 10)
            Next
        Next
        ' Square offsets on the 10-wide board: ±10 is one rank, ±1 one file, ±9 and ±11 are
        ' diagonal steps, 20 is two ranks up, ±2 is two files sideways, and ±19, ±21, ±8, ±12 are
        ' L-shaped jumps. Dep(1) and Dep(8) both hold 10.
        Dep(1) = 10
        Dep(2) = 20
        Dep(3) = 9
        Dep(4) = 11
        Dep(5) = -9
        Dep(6) = -11
        Dep(7) = 1
        Dep(8) = 10
        Dep(9) = -1
        Dep(10) = -10
        Dep(11) = -2
        Dep(12) = 2
        Dep(13) = 19
        Dep(14) = 21
        Dep(15) = 8
        Dep(16) = 12
        Dep(17) = -19
        Dep(18) = -21
        Dep(19) = -8
        Dep(20) = -12
        ' cp is 1 only on the 64 playable squares (units digit 2..9 within rows 2..9) and 0 on
        ' border and out-of-range indices, so a square reached past the edge, e.g. 22 - 10 = 12,
        ' reads 0.
        For col = 1 To 128
            cp(col) = 0
            If ((col > 21) AndAlso (col <= 29)) Then cp(col) = 1
            If ((col > 31) AndAlso (col <= 39)) Then cp(col) = 1
            If ((col > 41) AndAlso (col <= 49)) Then cp(col) = 1
            If ((col > 51) AndAlso (col <= 59)) Then cp(col) = 1
            If ((col > 61) AndAlso (col <= 69)) Then cp(col) = 1
            If ((col > 71) AndAlso (col <= 79)) Then cp(col) = 1
            If ((col > 81) AndAlso (col <= 89)) Then cp(col) = 1
            If ((col > 91) AndAlso (col <= 99)) Then cp(col) = 1
        Next
        ' Doubling gives Mask(1) = 1, Mask(2) = 2, Mask(4) = 8, one bit per index.
        Mask(1) = 1
        For i = 2 To 32
            Mask(i) = Mask(i - 1) * 2
        Next
        ' Only the first 300 entries of each array are reset.
        Array.Clear(history, 0, 300)
        Array.Clear(hist_bitboard, 0, 300)
    End Sub
    ''' <summary>
    ''' Clears the 78 entries 22..99, then places signed values: positive on rows 22..39 and their
    ''' negatives on the mirrored rows 82..99, so square 25 holds 1000 and 95 holds -1000. Rows
    ''' 42..79 stay 0, and indices below 22 or above 99 are not touched.
    ''' </summary>
    Public Sub Init_Position()
        Array.Clear(position, 22, 78)
        position(22) = 500
        position(23) = 300
        position(24) = 310
        position(25) = 1000
        position(26) = 10000
        position(27) = 310
        position(28) = 300
        position(29) = 500
        position(32) = 100
        position(33) = 100
        position(34) = 100
        position(35) = 100
        position(36) = 100
        position(37) = 100
        position(38) = 100
        position(39) = 100
        position(82) = -100
        position(83) = -100
        position(84) = -100
        position(85) = -100
        position(86) = -100
        position(87) = -100
        position(88) = -100
        position(89) = -100
        position(92) = -500
        position(93) = -300
        position(94) = -310
        position(95) = -1000
        position(96) = -10000
        position(97) = -310
        position(98) = -300
        position(99) = -500
    End Sub
End Module
