' Builds the shared lookup tables and the starting position for a chess search on a 10-column
' board array, where square 10*(row+1)+(column+1) holds a piece, so the 64 playable squares run
' from 22 to 99 with units digits 2 to 9. Init_tables first derives column, row and 1-to-64 index
' tables and resets the position through Init_Position. It then fills tables held in Search
' (centre weights, development weights, move offsets, on-board flags, alternating signs, half
' depths, history) and the per-side square bonus tables declared here. Each bonus table is written
' for white, divided by 5 and flipped top to bottom to give black's. Every table is a module-level
' or Search array, so it holds zeros until Init_tables has run.
Option Explicit On
Option Strict On

Module Table

    ' ===========
    ' Coefficient
    ' ===========
    Public Coeff_ControleCentre As Byte
    ''' <summary>
    ''' Like Coeff_ControleCentre above, these weights are Bytes and so hold only 0 to 255; neither
    ''' Init_tables nor Init_Position assigns them.
    ''' </summary>
    Public Coeff_Mobilite As Byte
    Public Coeff_Developpement As Byte
    Public Coeff_SecuriteRoi As Byte

    ' ======================
    ' Tables d'Evaluation ...
    ' ======================

    Public Cav_b(128), Cav_n(128) As Short
    ''' <summary>
    ''' With Cav_b and Cav_n above, each pair holds a bonus per square index: the _b table is
    ''' written value by value and the _n table is derived from it by a row flip. Dim x(128) gives
    ''' indices 0 to 128, but only 22 to 99 are filled and the rest stay 0.
    ''' </summary>
    Public Fou_b(128), Fou_n(128) As Short
    Public Tou_b(128), Tou_n(128) As Short
    Public Dam_b(128), Dam_n(128) As Short
    Public Roi_b(128), Roi_n(128) As Short
    Public Pio_b(128), Pio_n(128) As Short

    ''' <summary>
    ''' Ncol and Nlig give the 1-to-8 column and row of a square, and trc packs them into 1 to 64 as
    ''' column + 8*(row-1); all three are filled only for indices 22 to 99.
    ''' </summary>
    Public Ncol(128), Nlig(128), trc(128) As Byte

    ''' <summary>
    ''' Mask(n) ends up as 2^(n-1) for n from 1 to 32, while Mask(0) stays 0.
    ''' </summary>
    Public Mask(32) As Integer

    ''' <summary>
    ''' Order matters inside this routine: Ncol and Nlig must be built before trc, which reads both,
    ''' and each _b table is scaled before it is mirrored, so the _n copies receive the already
    ''' scaled values.
    ''' </summary>
    Public Sub Init_tables()

        Dim i, j As Byte

        ' A square's column is its units digit minus 1: (i-2)/10 equals (i-2)\10 only when i-2 is
        ' a multiple of 10, so units digit 2 gives column 1, up to digit 9 giving column 8. For
        ' 45, only 45-5=40 divides evenly, so Ncol(45)=4. Indices ending in 0 or 1 keep Ncol 0.
        For i = 22 To 99
            If (i - 2) / 10 = (i - 2) \ 10 Then Ncol(i) = 1
            If (i - 3) / 10 = (i - 3) \ 10 Then Ncol(i) = 2
            If (i - 4) / 10 = (i - 4) \ 10 Then Ncol(i) = 3
            If (i - 5) / 10 = (i - 5) \ 10 Then Ncol(i) = 4
            If (i - 6) / 10 = (i - 6) \ 10 Then Ncol(i) = 5
            If (i - 7) / 10 = (i - 7) \ 10 Then Ncol(i) = 6
            If (i - 8) / 10 = (i - 8) \ 10 Then Ncol(i) = 7
            If (i - 9) / 10 = (i - 9) \ 10 Then Ncol(i) = 8
        Next i

        ' Row is the tens digit minus 1, e.g. 45 falls in 41..50, so Nlig(45)=3.
        For i = 22 To 99
            If i > 20 And i < 31 Then Nlig(i) = 1
            If i > 30 And i < 41 Then Nlig(i) = 2
            If i > 40 And i < 51 Then Nlig(i) = 3
            If i > 50 And i < 61 Then Nlig(i) = 4
            If i > 60 And i < 71 Then Nlig(i) = 5
            If i > 70 And i < 81 Then Nlig(i) = 6
            If i > 80 And i < 91 Then Nlig(i) = 7
            If i > 90 And i < 100 Then Nlig(i) = 8
        Next i

        For i = 22 To 99
            ' Example for 45: 4 + ((3-1)<<3) = 4+16 = 20; square 22 maps to 1 and 99 to 8+56 = 64.
            ' Nlig is at least 1 across 22..99, so the shifted term is never negative.
            trc(i) = CByte(Ncol(i) + ((Nlig(i) - 1) << 3))
        Next


        ' Called here so that every table build also resets the board to the starting position.
        Init_Position()

        ' Centre weights are cleared for indices 1 to 128. A 4x4 block covering columns 3 to 6 and
        ' rows 3 to 6 is then set: 3 on its outer ring and 5 on the inner squares 55, 56, 65 and
        ' 66.
        For i = 1 To 128
            Search.cc(i) = 0
        Next i

        Search.cc(44) = 3
        Search.cc(45) = 3
        Search.cc(46) = 3
        Search.cc(47) = 3

        Search.cc(54) = 3
        Search.cc(55) = 5
        Search.cc(56) = 5
        Search.cc(57) = 3

        Search.cc(64) = 3
        Search.cc(65) = 5
        Search.cc(66) = 5
        Search.cc(67) = 3

        Search.cc(74) = 3
        Search.cc(75) = 3
        Search.cc(76) = 3
        Search.cc(77) = 3

        ' Development weights stay zero everywhere except on rows 1, 2, 7 and 8. The row-8 and
        ' row-7 entries repeat the row-1 and row-2 entries column for column, so both sides get
        ' the same values on their own back rows.
        For i = 1 To 128
            Search.developpement(i) = 0
        Next i

        Search.developpement(23) = -6
        Search.developpement(24) = -6
        Search.developpement(25) = 60
        Search.developpement(26) = 60
        Search.developpement(27) = -6
        Search.developpement(28) = -6

        Search.developpement(34) = -2
        Search.developpement(35) = -6
        Search.developpement(36) = -6
        Search.developpement(84) = -2
        Search.developpement(85) = -6
        Search.developpement(86) = -6

        Search.developpement(93) = -6
        Search.developpement(94) = -6
        Search.developpement(95) = 60
        Search.developpement(96) = 60
        Search.developpement(97) = -6
        Search.developpement(98) = -6

        ' White pawn bonuses are given row by row, from row 1 (22..29) up to row 8 (92..99), and
        ' every entry is a multiple of 5.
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

        ' Integer division by 5 rescales each entry. Since every entry is a multiple of 5, nothing
        ' is lost: -50 becomes -10 and 35 becomes 7.
        For i = 22 To 99
            Pio_b(i) = CShort(Pio_b(i) \ 5)
        Next i


        ' Black's table is white's reflected top to bottom with the column kept, so white row i+1
        ' goes to row 8-i. For i=0, j=3 this sets Pio_n(95) = Pio_b(25); for i=7, j=0 it sets
        ' Pio_n(22) = Pio_b(92). For i and j in 0..7 the target index stays within 22 to 99.
        For i = 0 To 7
            For j = 0 To 7
                Pio_n(92 + j - i * 10) = Pio_b(22 + j + i * 10)
            Next j
        Next i

        ' Same three steps as the pawn table: white values, division by 5, then the row flip into
        ' Cav_n.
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
            Cav_b(i) = CShort(Cav_b(i) \ 5)
        Next i

        For i = 0 To 7
            For j = 0 To 7
                Cav_n(92 + j - i * 10) = Cav_b(22 + j + i * 10)
            Next j
        Next i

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
            Fou_b(i) = CShort(Fou_b(i) \ 5)
        Next i

        For i = 0 To 7
            For j = 0 To 7
                Fou_n(92 + j - i * 10) = Fou_b(22 + j + i * 10)
            Next j
        Next i

        ' Here the largest values sit on row 1 (25 on squares 25 and 26) and rows 4 and 5 are all
        ' 0. After division, row 7's 10 becomes 2.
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
            Tou_b(i) = CShort(Tou_b(i) \ 5)
        Next i

        For i = 0 To 7
            For j = 0 To 7
                Tou_n(92 + j - i * 10) = Tou_b(22 + j + i * 10)
            Next j
        Next i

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
            Dam_b(i) = CShort(Dam_b(i) \ 5)
        Next i

        For i = 0 To 7
            For j = 0 To 7
                Dam_n(92 + j - i * 10) = Dam_b(22 + j + i * 10)
            Next j
        Next i


        ' Values fall from at most 15 on row 1 down to -60 on squares 95 and 96, which gives a
        ' range of 3 to -12 after division by 5.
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
            Roi_b(i) = CShort(Roi_b(i) \ 5)
        Next i

        For i = 0 To 7
            For j = 0 To 7
                Roi_n(92 + j - i * 10) = Roi_b(22 + j + i * 10)
            Next j
        Next i

        ' Dep holds square offsets, where +1 moves one column right and +10 one row up. Entries 1
        ' and 2 step one and two rows up. Entries 3 to 10 are the eight single steps: diagonals 9,
        ' 11, -9, -11, then straight 1, 10, -1, -10. Entries 11 and 12 step two columns left and
        ' right. Entries 13 to 20 are jumps of two rows and one column, or one row and two
        ' columns, e.g. 21 is two rows up and one column right.
        Search.Dep(1) = 10
        Search.Dep(2) = 20
        Search.Dep(3) = 9
        Search.Dep(4) = 11
        Search.Dep(5) = -9
        Search.Dep(6) = -11
        Search.Dep(7) = 1
        Search.Dep(8) = 10
        Search.Dep(9) = -1
        Search.Dep(10) = -10
        Search.Dep(11) = -2
        Search.Dep(12) = 2
        Search.Dep(13) = 19
        Search.Dep(14) = 21
        Search.Dep(15) = 8
        Search.Dep(16) = 12
        Search.Dep(17) = -19
        Search.Dep(18) = -21
        Search.Dep(19) = -8
        Search.Dep(20) = -12

        ' cp is 1 only on the 64 playable squares (tens and units digits both 2 to 9). Any Dep
        ' step from a playable square stays within 1 to 120 and lands on a 0 whenever it leaves
        ' the 8x8 area: 29+1 gives 30, 99+21 gives 120, and 22-21 gives 1.
        For i = 1 To 128
            Search.cp(i) = 0
            If i > 21 AndAlso i <= 29 Then Search.cp(i) = 1
            If i > 31 AndAlso i <= 39 Then Search.cp(i) = 1
            If i > 41 AndAlso i <= 49 Then Search.cp(i) = 1
            If i > 51 AndAlso i <= 59 Then Search.cp(i) = 1
            If i > 61 AndAlso i <= 69 Then Search.cp(i) = 1
            If i > 71 AndAlso i <= 79 Then Search.cp(i) = 1
            If i > 81 AndAlso i <= 89 Then Search.cp(i) = 1
            If i > 91 AndAlso i <= 99 Then Search.cp(i) = 1
        Next i

        ' The power is computed as a Double and then converted, giving 1 for odd i and -1 for even
        ' i, e.g. CQJ(1)=1 and CQJ(2)=-1.
        For i = 1 To 20
            Search.CQJ(i) = CShort((-1) ^ (i + 1))
        Next i

        ' The shift halves and rounds down: mi_depth(1)=0, mi_depth(5)=2, mi_depth(16)=8.
        For i = 1 To 16
            Search.mi_depth(i) = CByte((i >> 1))
        Next i

        ' Doubling by shift gives Mask(i) = 2^(i-1). Mask(32) is 1<<31, which is the sign bit of a
        ' 32-bit Integer, so it holds -2147483648.
        Mask(1) = 1
        For i = 2 To 32
            Mask(i) = Mask(i - 1) << 1
        Next i


        ' Zeroes elements 0 to 299 of both history arrays.
        Array.Clear(Search.history, 0, 300)
        Array.Clear(Search.hist_bitboard, 0, 300)

    End Sub

    ''' <summary>
    ''' Clears the 78 elements starting at index 22 (that is, 22 to 99) and then fills rows 1, 2, 7
    ''' and 8. Rows 3 to 6 end up as 0 (empty), and indices outside 22..99 keep whatever they held.
    ''' </summary>
    Public Sub Init_Position()

        ' Vide de l'échiquier
        Array.Clear(Search.position, 22, 78)

        ' Blanc   
        Search.position(22) = 500
        ' White codes are positive and black's are the same codes negated on the mirrored rows, so
        ' a square's sign tells its side.
        Search.position(23) = 310
        Search.position(24) = 320
        Search.position(25) = 1000
        Search.position(26) = 10000
        Search.position(27) = 320
        Search.position(28) = 310
        Search.position(29) = 500
        Search.position(32) = 100
        Search.position(33) = 100
        Search.position(34) = 100
        Search.position(35) = 100
        Search.position(36) = 100
        Search.position(37) = 100
        Search.position(38) = 100
        Search.position(39) = 100

        ' noir  
        Search.position(82) = -100
        ' Row 7 holds -100 on every square, and row 8 repeats row 1's codes negated in the same
        ' columns, e.g. 25 holds 1000 and 95 holds -1000.
        Search.position(83) = -100
        Search.position(84) = -100
        Search.position(85) = -100
        Search.position(86) = -100
        Search.position(87) = -100
        Search.position(88) = -100
        Search.position(89) = -100
        Search.position(92) = -500
        Search.position(93) = -310
        Search.position(94) = -320
        Search.position(95) = -1000
        Search.position(96) = -10000
        Search.position(97) = -320
        Search.position(98) = -310
        Search.position(99) = -500

    End Sub


End Module
