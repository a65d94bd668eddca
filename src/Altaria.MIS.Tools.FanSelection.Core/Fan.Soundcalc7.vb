' Estimates a fan's sound spectrum from tabulated data for its size and writes eight rounded band
' values into the caller's outlet array and PSWL. Soundcalc7 picks a table speed near the field Nc
' and scales the power PS to that speed and RefDia2. It then takes the two table rows whose PS
' values straddle the scaled power. Each row's 24 band levels are normalised and placed on a
' speed-relative frequency axis, then resampled at the band positions for the actual speed. The
' two rows are blended by where the power falls between them, restored to Nc and DIA, and grouped
' in threes.
Option Strict Off
Option Explicit On

Partial Public Class Fan

    Public Sub Soundcalc7(ByVal DriveLetter As String, ByVal NCK As Single, ByVal FanType As String, ByVal SRef As Single, ByVal SoundInformationOutlet() As Object, ByVal SoundInformationInlet() As Object, ByVal Dia2 As Single, ByVal FSIZE As Single, ByVal Fan_Quantity As Single)
        '=======================================================================
        '  Dim variables to be used by program

        Dim i, J, k As Integer
        Dim oct_tot As Single
        ' SOUND, SPL3 and x7 hold a flat start point at index 0, one point per octave row, an
        ' inserted blade-pass point and an extrapolated end point; y7 holds the target positions
        ' for the actual speed.
        Dim SOUND(30) As Object
        Dim SPL3(30) As Object
        Dim x7(30) As Object
        Dim y7(30) As Object
        Dim SOUND2(30) As Double
        Dim SPLA3(30) As Double
        Dim SOUND3(30) As Double
        '  Determine speed of unit

        Nc = NCK

        Dim PowerInfo As Single
        PowerInfo = PS
        '-----------------------------------------------------------------------

        Dim SoundRS As Altaria.MIS.Tools.FanSelection.Data.Shared.Recordset
        Dim OCTAVE As Altaria.MIS.Tools.FanSelection.Data.Shared.Recordset
        OCTAVE = GetRecordset("select * from [OCTAVES]")

        Dim BW As Single = 0.085
        Dim rowj As Integer = 1


        '-----------------------------------------------------------------------c
        'Determine Speed of fan

        SoundRS = GetRecordset("select distinct RPM from [OptilineHE_sound] where [Size] = '" & Trim(FSIZE) & "' order by RPM asc")
        ' Takes the lowest table speed strictly above Nc; if none is above, the cursor steps back
        ' from the end and the highest speed is used. With speeds 900, 1200 and 1500, Nc = 1000
        ' gives 1200, and Nc = 1600 gives 1500.
        SoundRS.MoveFirst()
        Dim TableRPM As Object = Nothing
        Do While Not SoundRS.Eof
            If SoundRS.Item("RPM") > Nc Then
                TableRPM = SoundRS.Item("rpm")
                Exit Do
            Else
                SoundRS.MoveNext()
                If SoundRS.Eof() Then
                    SoundRS.MovePrevious()
                    TableRPM = SoundRS.Item("rpm")
                    Exit Do
                End If
            End If
        Loop

        '       Find Power Column in Table
        Dim PSL As Single
        ' Scales the operating power to the chosen table speed and to RefDia2 so it can be
        ' compared with the table's PS column.
        PSL = PowerInfo * (TableRPM / Nc) ^ 2 * (RefDia2 / DIA) ^ 2

        SoundRS = GetRecordset("select * from [OptilineHE_sound] where [Size] = '" & Trim(FSIZE) & "' and RPM = " & TableRPM & " order by PS asc")
        SoundRS.MoveFirst()

        ' rowj counts rows passed; the loop stops at the first row with PS at or above PSL.
        Do While Not SoundRS.Eof
            If PSL <= SoundRS.Item("PS") Then
                Exit Do
            Else
                rowj = rowj + 1
                SoundRS.MoveNext()
                If SoundRS.Eof() Then
                    Exit Do
                End If
            End If
        Loop

        ' Leaves the cursor on the lower of two rows bracketing PSL. That is one row back from the
        ' stop, or the first row if PSL is at or below the first PS. Past the end, the last two
        ' rows are used. With PS 10, 20 and 30 and PSL = 14, rows 10 and 20 are taken.
        If SoundRS.Eof() Then
            SoundRS.MovePrevious()
        End If
        If rowj <> 1 Then
            SoundRS.MovePrevious()
        End If
        Dim PSnext As Single
        PSnext = SoundRS.Item("PS")
        '       SPL Table
        Dim str1 As String
        For J = 1 To 24
            str1 = "SPL" & Trim(Str(J))
            SPL(J) = SoundRS.Item(str1)
        Next
        ' SPLA receives the upper row's spectrum; SPL already holds the lower row's.
        SoundRS.MoveNext()
        Dim PSNext2 As Single
        PSNext2 = SoundRS.Item("PS")
        For J = 1 To 24
            str1 = "SPL" & Trim(Str(J))
            SPLA(J) = SoundRS.Item(str1)
        Next
        '-----------------------------------------------------------------------
        Dim Blades As Integer
        Dim blade_pass_fan As Single
        Dim spl_freq As Single
        Blades = SoundRS.Item("BLADES")
        ' Blade-pass frequency in hertz from the upper row's speed; spl_freq puts it on the same
        ' speed-relative axis as each band's x7.
        blade_pass_fan = SoundRS.Item("RPM") * Blades / 60
        spl_freq = 10 * FNL(blade_pass_fan / SoundRS.Item("RPM")) + 20
        '-----------------------------------------------------------------------
        Dim BladePassAdded As Integer
        BladePassAdded = 0
        J = 1
        i = 1
        OCTAVE.MoveFirst()
        Do While Not OCTAVE.Eof
            ' Each band's table level is normalised to 1000 rpm, a diameter ratio of 20 and unit
            ' bandwidth; the output loop below reverses this with the actual speed and DIA.
            oct_tot = 10 * FNL(1 + (1125 / (3.1416 * OCTAVE.Item("CF") * BW * RefDia2)) ^ (1.88))
            SOUND(J) = SPL(i) - (40 * FNL(SoundRS.Item("RPM") / 1000)) - (70 * FNL(RefDia2 / 20)) - (10 * FNL(OCTAVE.Item("BW"))) + oct_tot
            SPL3(J) = SPLA(i) - (40 * FNL(SoundRS.Item("RPM") / 1000)) - (70 * FNL(RefDia2 / 20)) - (10 * FNL(OCTAVE.Item("BW"))) + (oct_tot)
            ' The blade-pass point is inserted once, in the first band whose UF exceeds it. It is
            ' an extra point with the band's levels, placed before or after the band centre by
            ' frequency, so J then runs one ahead of i.
            If blade_pass_fan < OCTAVE.Item("UF") And BladePassAdded <> 1 Then
                If blade_pass_fan < OCTAVE.Item("CF") Then
                    x7(J) = spl_freq
                    x7(J + 1) = (10 * FNL(OCTAVE.Item("CF") / SoundRS.Item("RPM"))) + 20
                    SOUND(J + 1) = SOUND(J)
                    SPL3(J + 1) = SPL3(J)
                Else
                    x7(J) = (10 * FNL(OCTAVE.Item("CF") / SoundRS.Item("RPM"))) + 20
                    x7(J + 1) = spl_freq
                    SOUND(J + 1) = SOUND(J)
                    SPL3(J + 1) = SPL3(J)
                End If
                J = J + 1
                BladePassAdded = 1
            Else
                x7(J) = (10 * FNL(OCTAVE.Item("CF") / SoundRS.Item("RPM"))) + 20
            End If
            J = J + 1

            i = i + 1
            OCTAVE.MoveNext()
        Loop

        '-----------------------------------------------------------------------
        ''' *********************   SOUND TRENDS   *********************
        '''
        '''        X7 = CENTER FREQENCY IN OCTAVE
        '''        Sound = SOUND PRESSURE LEVEL IN DB
        '''        SPL3 = FLOW CORRECTED SPL (FOR FCV)
        ''''-----------------------------------------------------------------------

        Dim sx1, SY1, sx2, sxy, a1, a0, slope1, slop0 As Single
        sx1 = 0
        SY1 = 0
        sx2 = 0
        sxy = 0

        ' Least-squares line through the last six points of SOUND against x7; x7(J) becomes where
        ' that line reaches zero, giving an upper end point for interpolation.
        For k = J - 6 To J - 1
            sx1 = sx1 + x7(k)
            SY1 = SY1 + SOUND(k)
            sx2 = sx2 + x7(k) ^ 2
            sxy = sxy + x7(k) * SOUND(k)
        Next k

        a1 = (sx1 * SY1 / 6 - sxy) / (sx1 ^ 2 / 6 - sx2)
        slope1 = sx1 / 6
        slop0 = SY1 / 6
        a0 = slop0 - a1 * slope1
        x7(J) = -a0 / a1
        SY1 = 0
        sxy = 0

        ' The x7 sums are reused to fit SPL3, and its fitted value at the new end point fills
        ' SPL3(J).
        For k = J - 6 To J - 1
            SY1 = SY1 + SPL3(k)
            sxy = sxy + x7(k) * SPL3(k)
        Next k

        Dim a13, a03 As Single
        a13 = (sx1 * SY1 / 6 - sxy) / (sx1 ^ 2 / 6 - sx2)
        a03 = SY1 / 6 - a13 * slope1
        SPL3(J) = x7(J) * a13 + a03

        ' Point 0 at x = 0 copies the first band's levels, so targets below x7(1) get a flat
        ' level.
        x7(0) = 0
        SOUND(0) = SOUND(1)
        SPL3(0) = SPL3(1)

        k = 0
        OCTAVE.MoveFirst()
        Do While Not OCTAVE.Eof
            ' Target positions use the same axis as x7 but with the actual speed Nc instead of the
            ' table speed, so the spectrum shifts with speed.
            y7(k) = 10 * FNL(OCTAVE.Item("CF") / Nc) + 20
            k = k + 1
            OCTAVE.MoveNext()
        Loop
        ' Chooses the starting band i and segment k for resampling; in the last case, bands below
        ' x7(1) are first filled with the flat level of point 0.
        If y7(0) > x7(1) And y7(1) < x7(2) Then
            k = 2
            i = 0
        ElseIf y7(0) > x7(1) Then
            k = 1
            i = 0
            Do While Not x7(k) > y7(0)
                k = k + 1
            Loop
        ElseIf y7(0) = x7(1) Then
            k = 0
            i = 0
        ElseIf y7(0) < x7(1) Then
            k = 2
            i = 0
            Do While Not y7(i) > x7(1)
                SOUND2(i) = SOUND(0)
                SPLA3(i) = SPL3(0)
                i = i + 1
            Loop
        End If

        Dim slope2, slope3, A4, A04 As Single
        ' The inner For k = k resumes from the previous segment, so the search only moves upward.
        ' It stops where x7(k-1) < y7(i) <= x7(k), and each of the 24 bands is linearly
        ' interpolated there. A zero-width segment uses width 1.
        For i = i To 23
            For k = k To 26
                If k > 0 Then
                    If x7(k - 1) < y7(i) And x7(k) >= y7(i) Then Exit For
                End If
            Next k
            slope1 = x7(k) - x7(k - 1)
            If slope1 = 0 Then slope1 = 1
            slope2 = (SOUND(k) - SOUND(k - 1)) / slope1
            slope3 = (SPL3(k) - SPL3(k - 1)) / slope1
            A4 = SOUND(k) - (slope2 * x7(k))
            A04 = SPL3(k) - (slope3 * x7(k))
            SOUND2(i) = slope2 * y7(i) + A4
            SPLA3(i) = slope3 * y7(i) + A04
        Next i

        Dim nck2, FN As Single
        Dim oct_tot2 As Single
        Dim n4 As Double
        Dim n5 As Single

        ' Fraction of the way PSL lies from the lower row's PS to the upper's. With PS 10 and 20
        ' and PSL 14 it is 0.4, so FN is 0.6 of the lower level plus 0.4 of the upper.
        nck2 = (PSnext - PSL) / (PSnext - PSNext2)
        k = 0
        OCTAVE.MoveFirst()
        Do While Not OCTAVE.Eof
            FN = SOUND2(k) - (nck2 * (SOUND2(k) - SPLA3(k)))
            oct_tot2 = 10 * FNL(1 + (1125 / (3.1416 * OCTAVE.Item("CF") * BW * DIA)) ^ (1.88))
            ' Reverses the table normalisation using the actual speed Nc and diameter DIA.
            SOUND3(k) = FN + (40 * FNL(Nc / 1000)) + (70 * FNL(DIA / 20)) + (10 * FNL(OCTAVE.Item("BW"))) - oct_tot2
            ' At k = 2, 5, ... 23 the last three bands are combined into one value, rounded half
            ' up (87.5 gives 88), and stored at index (k - 2) / 3, so indices 0 to 7. Writing into
            ' SoundInformationOutlet changes the caller's array, since an array passed ByVal still
            ' refers to the same elements.
            If ((k + 1) / 3) = Int(((k + 1) / 3)) Then
                n4 = 10 * FNL((10 ^ (SOUND3(k) / 10)) + (10 ^ (SOUND3(k - 1) / 10)) + (10 ^ (SOUND3(k - 2) / 10)))
                If n4 - Int(n4) >= 0.5 Then
                    n5 = Int(n4) + 1
                Else
                    n5 = Int(n4)
                End If
                SoundInformationOutlet((k - 2) / 3) = "   " & Int(Str(n5))
                PSWL(((k - 2) / 3)) = Str(n5)
            End If
            k = k + 1
            OCTAVE.MoveNext()
        Loop

    End Sub

End Class
