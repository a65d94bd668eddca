' Estimates octave-band sound levels for a fan at its operating speed and pressure from the band
' data tabulated in qf_sound. Soundcalc4 picks a table speed for the fan size, scales the
' operating pressure to it, and takes the two table rows whose PS values bracket the scaled
' pressure. It normalises each row's 24 band levels against speed, reference diameter and
' bandwidth, inserts a blade-pass point and extends the curves with a six-point straight-line fit.
' It then re-reads both curves at the operating speed's band positions, blends them by pressure,
' restores actual speed and diameter, and sums groups of three bands into rounded values for
' SoundInformationOutlet, ModFan.PSWL and ModFan.PSWLOutlet. It reads ModFan.PS, RefDia2 and DIA
' and overwrites ModFan.Nc, SPL and SPLA.
Partial Public Class Fan


    Public Sub Soundcalc4(ByVal DriveLetter As String, ByVal NCK As Single, ByVal FanType As String, ByVal SRef As Single, ByVal SoundInformationOutlet() As Object, ByVal SoundInformationInlet() As Object, ByVal Dia2 As Single, ByVal FSIZE As Single, ByVal Fan_Quantity As Single)

        Dim INoiseFactor As Single
        Dim BladeUF() As Object
        Dim BladeLF() As Object
        Dim Y1() As Object
        Dim BP() As Object
        Dim TotalSPL() As Double
        Dim ULF() As Double
        Dim SplP() As Double
        Dim SPLCT() As Double

        ReDim BladeUF(0 To 30)
        ReDim BladeLF(0 To 30)
        ReDim Y1(0 To 30)
        ReDim BP(0 To 30)
        ReDim TotalSPL(0 To 30)
        ReDim ULF(0 To 30)
        ReDim SplP(0 To 30)
        ReDim SPLCT(0 To 30)

        Dim IOct As Integer
        Dim Used As Integer
        Dim SoundInformation As String
        Dim Amplification_DB As Double
        Dim psp As Single

        ' Nc is stored first because the RPM search, the scaling of PSL and the final correction
        ' all read it from ModFan.
        ModFan.Nc = NCK

        psp = ModFan.PS

        Dim SoundRS As Altaria.MIS.Tools.FanSelection.Data.[Shared].Recordset

        Dim OCTAVES As Altaria.MIS.Tools.FanSelection.Data.[Shared].Recordset

        Dim SQL As String
        Dim OctaveCorrection As Single
        Dim Q As Integer
        Dim PS3 As Single
        Dim PS4 As Single
        Dim PSL As Single
        Dim BladePassFreq As Single
        Dim BF As Single
        Dim C As Integer
        Dim BLADES As Integer
        Dim B11 As Single
        Dim B12 As Single
        Dim B22 As Single
        Dim B21 As Single
        Dim A1 As Single
        Dim A2 As Single
        Dim B2 As Single
        Dim B3 As Single
        Dim X2 As Single
        Dim Y2 As Single
        Dim DMY As Single
        Dim X33 As Single
        Dim X44 As Single
        Dim UNDER_FLOW As Single
        Dim CF_Q2 As Single
        Dim SOUND_VALUE As Single
        Dim XN As Single
        Dim YN As Single

        INoiseFactor = 0.085

        Dim rstemp_rpm As Altaria.MIS.Tools.FanSelection.Data.[Shared].Recordset

        SQL = "select * from [OCTAVES]"
        OCTAVES = GetRecordset(SQL)

        Q = 1
        rstemp_rpm = GetRecordset("select distinct RPM from [qf_sound] where [Size] = '" + Trim(FSIZE) + "' order by RPM asc")
        rstemp_rpm.MoveFirst()
        Dim TableRPM As Object

        ' Takes the first table speed above Nc, or the highest listed speed if none is higher. For
        ' example, with speeds 1000, 1500 and 2000, Nc 1700 gives 2000 and Nc 2500 also gives
        ' 2000.
        Do While rstemp_rpm.Eof = False
            If rstemp_rpm("RPM") > ModFan.Nc Then
                TableRPM = rstemp_rpm("rpm")
                Exit Do
            Else
                rstemp_rpm.MoveNext()
                If rstemp_rpm.Eof = True Then
                    rstemp_rpm.MovePrevious()
                    TableRPM = rstemp_rpm("rpm")
                    Exit Do
                End If
            End If
        Loop

        ' Scales the operating pressure to table conditions by the squares of the speed ratio and
        ' of RefDia2/DIA. For example, Nc 1700, TableRPM 2000 and equal diameters give PSL = psp ×
        ' 1.384.
        PSL = psp * (TableRPM / ModFan.Nc) ^ 2 * (Math.Pow(ModFan.RefDia2 / ModFan.DIA, 2))
        SoundRS = GetRecordset("select * from [qf_sound] where [Size] = '" + Trim(FSIZE) + "' and RPM = " & TableRPM & " order by PS asc")
        SoundRS.MoveFirst()
        ' Walks rows in ascending PS until one reaches PSL, counting passed rows in Q. Afterwards
        ' the cursor steps back one row unless the first row matched, and twice at end of file.
        ' The current row and the next then bracket PSL, or form the nearest end pair when PSL
        ' lies outside the table.
        Do While SoundRS.Eof = False
            If PSL <= SoundRS("PS") Then
                Exit Do
            Else
                Q = Q + 1
                SoundRS.MoveNext()
                If SoundRS.Eof = True Then Exit Do
            End If
        Loop
        If SoundRS.Eof = True Then SoundRS.MovePrevious()
        If Q <> 1 Then
            SoundRS.MovePrevious()
        End If
        PS3 = SoundRS("PS")

        ' Loads the lower-pressure row's columns SPL1 to SPL24 into ModFan.SPL; the following row
        ' goes into SPLA.
        For Q = 1 To 24
            SoundInformation = "SPL" + Trim(Str(Q))
            ModFan.SPL(Q) = SoundRS(SoundInformation)
        Next
        SoundRS.MoveNext()

        PS4 = SoundRS("PS")
        For Q = 1 To 24
            SoundInformation = "SPL" + Trim(Str(Q))
            ModFan.SPLA(Q) = SoundRS(SoundInformation)
        Next

        BLADES = SoundRS("BLADES")
        ' Blade-pass frequency in hertz. BF places it on the same 10·FNL(f/RPM)+20 axis used for
        ' the band centres.
        BladePassFreq = (SoundRS("RPM") * BLADES / 60)
        BF = 10 * (FNL(BladePassFreq / (SoundRS("RPM")))) + 20

        C = 0

        IOct = 1
        Used = 1
        OCTAVES.MoveFirst()

        ' Y1 holds each point's position on that axis, while BladeUF and BladeLF hold the two
        ' rows' levels with their speed, diameter and bandwidth terms removed. IOct indexes points
        ' and Used indexes bands, so the two differ by one after the blade-pass point is inserted.
        Do While OCTAVES.Eof = False
            OctaveCorrection = (10 * (FNL(1 + ((1125 / (3.1416 * OCTAVES("CF") * INoiseFactor * ModFan.RefDia2)) ^ 1.88))))
            BladeUF(IOct) = ModFan.SPL(Used) - 40 * FNL(SoundRS("RPM") / 1000) - 70 * FNL(ModFan.RefDia2 / 20) - 10 * FNL(OCTAVES("BW")) + OctaveCorrection 'SPL correction term
            BladeLF(IOct) = ModFan.SPLA(Used) - 40 * FNL(SoundRS("RPM") / 1000) - 70 * FNL(ModFan.RefDia2 / 20) - 10 * FNL(OCTAVES("BW")) + OctaveCorrection 'SPL correction term

            ' The first band whose upper frequency exceeds the blade-pass frequency gets an extra
            ' point at BF, and C stops a second insertion. The band's levels are copied into the
            ' extra slot, and the two positions are ordered so that Y1 keeps rising.
            If BladePassFreq < OCTAVES("UF") And C <> 1 Then
                If BladePassFreq < OCTAVES("CF") Then
                    Y1(IOct) = BF
                    Y1(IOct + 1) = (10 * (FNL(OCTAVES("CF") / (SoundRS("RPM"))))) + 20
                    BladeUF(IOct + 1) = BladeUF(IOct)
                    BladeLF(IOct + 1) = BladeLF(IOct)
                    IOct = IOct + 1
                    C = 1
                Else
                    Y1(IOct) = (10 * (FNL(OCTAVES("CF") / (SoundRS("RPM"))))) + 20
                    Y1(IOct + 1) = BF
                    BladeUF(IOct + 1) = BladeUF(IOct)
                    BladeLF(IOct + 1) = BladeLF(IOct)
                    IOct = IOct + 1
                    C = 1
                End If
            Else
                Y1(IOct) = (10 * (FNL(OCTAVES("CF") / (SoundRS("RPM"))))) + 20
            End If
            IOct = IOct + 1
            Used = Used + 1
            OCTAVES.MoveNext()
        Loop

        B12 = 0
        B22 = 0
        B11 = 0
        B21 = 0

        ' Least-squares sums over the last six points: B12 adds the positions, B22 the upper
        ' levels, B21 the squared positions and B11 the products.
        For C = IOct - 6 To IOct - 1
            B12 = Y1(C) + B12
            B22 = BladeUF(C) + B22
            B21 = Y1(C) ^ 2 + B21
            B11 = Y1(C) * BladeUF(C) + B11
        Next

        'Used for Upper & spl correction term
        A1 = (B12 * B22 / 6 - B11) / (B12 ^ 2 / 6 - B21)
        X2 = B12 / 6
        Y2 = B22 / 6
        B2 = Y2 - A1 * X2
        ' Slope A1 and intercept B2 give the position where the fitted upper line reaches zero,
        ' which becomes the curve's final point.
        Y1(IOct) = -B2 / A1

        'used for BF & lower

        B22 = 0
        B11 = 0
        For C = IOct - 6 To IOct - 1
            B22 = BladeLF(C) + B22
            B11 = Y1(C) * BladeLF(C) + B11
        Next

        ' Fits the lower row over the same positions, reusing B12 and B21, and evaluates it at
        ' that end position.
        A2 = (B12 * B22 / 6 - B11) / (B12 ^ 2 / 6 - B21)
        B3 = B22 / 6 - A2 * X2
        BladeLF(IOct) = A2 * Y1(IOct) + B3

        ' Index 0 extends both curves flat from position 0 to the first band.
        Y1(0) = 0

        BladeUF(0) = BladeUF(1)
        BladeLF(0) = BladeLF(1)
        Q = 0
        OCTAVES.MoveFirst()

        Do While OCTAVES.Eof = False
            ' BP places each band at the operating speed Nc rather than the table speed, so it is
            ' shifted relative to Y1.
            BP(Q) = 10 * (FNL(OCTAVES("CF") / ModFan.Nc)) + 20
            Q = Q + 1
            OCTAVES.MoveNext()
        Loop

        ' Sets the starting segment Q and band Used. When BP(0) lies left of Y1(1), the leading
        ' bands take the flat index-0 levels until BP passes Y1(1).
        If BP(0) > Y1(1) And BP(1) < Y1(2) Then
            Q = 2
            Used = 0
        ElseIf BP(0) > Y1(1) Then
            Q = 1
            Used = 0
            Do Until Y1(Q) > BP(0)
                Q = Q + 1
            Loop 'q

        ElseIf BP(0) = Y1(1) Then
            Q = 0
            Used = 0
        ElseIf BP(0) < Y1(1) Then
            Q = 2
            Used = 0
            Do Until BP(Used) > Y1(1)
                TotalSPL(Used) = BladeUF(0)
                ULF(Used) = BladeLF(0)
                Used = Used + 1
            Loop
        End If

        'Calculate the TotalSPL Octave
        ' Q =  Between octaves
        For Used = Used To 23
            ' Q is not reset between bands, so the segment search only moves forward and relies on
            ' BP rising with each OCTAVES row. The Q > 0 test keeps Y1(Q - 1) in range when Q
            ' starts at 0.
            For Q = Q To 26
                If Q > 0 AndAlso (Y1(Q - 1) < BP(Used) And Y1(Q) >= BP(Used)) Then
                    Exit For
                End If
            Next 'q

            DMY = Y1(Q) - Y1(Q - 1)
            ' A zero-width segment uses a divisor of 1, so interpolation between points Q-1 and Q
            ' never divides by zero.
            If DMY = 0 Then DMY = 1

            XN = (BladeUF(Q) - BladeUF(Q - 1)) / (DMY)
            YN = (BladeLF(Q) - BladeLF(Q - 1)) / (DMY)
            X33 = BladeUF(Q) - XN * Y1(Q)
            X44 = BladeLF(Q) - YN * Y1(Q)
            TotalSPL(Used) = XN * BP(Used) + X33
            ULF(Used) = YN * BP(Used) + X44
        Next 'used

        ' Fraction of the way from PS3 to PS4. For example, PS3 2, PS4 3 and PSL 2.5 give 0.5, so
        ' each band below becomes the midpoint of the two levels; values outside 0 to 1
        ' extrapolate.
        UNDER_FLOW = (PS3 - PSL) / (PS3 - PS4)

        Dim SPLP4 As Single

        Q = 0
        OCTAVES.MoveFirst()
        Do While OCTAVES.Eof = False
            CF_Q2 = TotalSPL(Q) - UNDER_FLOW * (TotalSPL(Q) - ULF(Q))
            SOUND_VALUE = 10 * FNL(1 + ((1125 / (3.1416 * OCTAVES("CF") * INoiseFactor * ModFan.DIA)) ^ 1.88))
            ' Reverses the normalisation using actual speed Nc and diameter DIA in place of the
            ' table speed and RefDia2.
            SplP(Q) = CF_Q2 + 40 * FNL(ModFan.Nc / 1000) + 70 * FNL(ModFan.DIA / 20) + 10 * FNL(OCTAVES("BW")) - SOUND_VALUE

            ' Every third band (Q = 2, 5, 8…) is combined with the two bands before it by summing
            ' 10^(L/10) and applying 10·FNL, then rounded half up, so 83.5 gives 84. Slot (Q-2)/3
            ' maps Q 2 to 0 and Q 5 to 1.
            If (Q + 1) / 3 = Int((Q + 1) / 3) Then
                Amplification_DB = 10 * FNL(Math.Pow(10, SplP(Q) / 10) + Math.Pow(10, SplP(Q - 1) / 10) + Math.Pow(10, SplP(Q - 2) / 10))
                If Amplification_DB - Int(Amplification_DB) >= 0.5 Then
                    SPLP4 = Int(Amplification_DB) + 1
                Else
                    SPLP4 = Int(Amplification_DB)
                End If
                SoundInformationOutlet((Q - 2) / 3) = "   " + Str(SPLP4)
                ModFan.PSWL((Q - 2) / 3) = Str(SPLP4)
                ModFan.PSWLOutlet((Q - 2) / 3) = Int(Str(SPLP4))
            End If
            Q = Q + 1
            OCTAVES.MoveNext()
        Loop

    End Sub

End Class
