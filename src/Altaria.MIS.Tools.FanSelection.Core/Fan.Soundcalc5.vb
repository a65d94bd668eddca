' Estimates inlet sound levels for a fan at speed NCK by interpolating catalogue spectra from the
' [Elpf_inlet-sound] table, writing grouped results into SoundInformationInlet and PSWL.
' Soundcalc5 picks the catalogue speed nearest Nc, scales the fan pressure PS to that speed and to
' RefDia3, and takes the two catalogue rows that bracket that pressure. Each row's band levels are
' normalised against catalogue speed, diameter and [OCTAVES] bandwidth. They are placed on a
' frequency axis with an added blade-pass point and a fitted end point, then resampled at the band
' positions for speed Nc. The two resampled curves are blended by pressure, restored to speed Nc
' and diameter DIA, and summed three bands at a time.
Imports Altaria.MIS.Tools.FanSelection.Data.[Shared]
Imports System.Math
Partial Public Class Fan
    Public Sub Soundcalc5(ByVal DriveLetter As String, ByVal NCK As Single, ByVal FanType As String, ByVal SRef As Single, ByVal SoundInformationOutlet() As Object, ByVal SoundInformationInlet() As Object, ByVal Dia2 As Single, ByVal FSIZE As Single, ByVal Fan_Quantity As Single)
        Dim i As Integer
        Dim I_MASK As Integer
        Dim J As Integer
        Dim PS1(30), PS2(30), F1(30), F2(30) As Object
        Dim PSWL1(30), PSWL2(30), F3(30) As Double
        Dim PSfan As Single
        Dim FR, M_FR, Window_Correction As Single
        Dim sF As String
        Dim PSinlet1, LowerPS, HPS As Single
        Dim DELTX, DELTY1, DELTY2, AUX1, AUX2, RPMRel, SPLCalc As Single
        Dim SumX As Double
        Dim SPLXX As Single
        ' Setting the member Nc here feeds the speed search, the pressure scaling and the F2 band
        ' positions below.
        Nc = NCK 'for pressure reference
        PSfan = PS
        Dim rs As Recordset
        Dim rs200 As Recordset
        rs = GetRecordset("select * from [OCTAVES]")
        Dim RowNumber As Integer = 1
        ' The loop below needs this ascending order so it can stop at the first speed above Nc.
        rs200 = GetRecordset(String.Format("select distinct RPM from [Elpf_inlet-sound] where [Size] = '{0}' order by RPM asc", Trim(FSIZE)))
        rs200.MoveFirst()
        Dim TableRPM As Object

        Dim LowerRPM As Integer

        ' LowerRPM keeps the last catalogue speed not above Nc. TableRPM gets the first speed
        ' above Nc, or the highest speed when none is above.
        While rs200.Eof = False
            If rs200("RPM") > Nc Then
                TableRPM = rs200("rpm")
                Exit While
            Else
                LowerRPM = rs200("rpm")
                rs200.MoveNext()
                If rs200.Eof = True Then
                    rs200.MovePrevious()
                    TableRPM = rs200("rpm")
                    Exit While
                End If
            End If
        End While

        ' The nearer speed wins. When Nc is below every catalogue speed, LowerRPM stays 0 and
        ' the upper speed is kept.
        If Nc - LowerRPM < TableRPM - Nc Then
            If LowerRPM > 0 Then
                TableRPM = LowerRPM
            End If
        End If

        ' Pressure scales with the square of speed and of diameter. For example, PSfan 4,
        ' TableRPM 1000, Nc 2000 and equal diameters give 4 * 0.25 = 1.
        PSinlet1 = PSfan * (TableRPM / Nc) ^ 2 * (RefDia3 / DIA) ^ 2

        ' The rows at the chosen speed are sorted by PS, and the walk below counts rows in
        ' RowNumber until one has PS at or above PSinlet1.
        rs200 = GetRecordset("select * from [Elpf_inlet-sound] where [Size] = '" & Trim(FSIZE) & "' and RPM = " & TableRPM & " order by PS asc")

        While rs200.Eof = False
            If PSinlet1 <= rs200("PS") Then
                Exit While
            Else
                RowNumber = RowNumber + 1
                rs200.MoveNext()
                If rs200.Eof = True Then
                    Exit While
                End If
            End If
        End While

        ' Running past the end puts the cursor back on the last row, so a pressure above every row
        ' extrapolates from the last two rows.
        If rs200.Eof = True Then
            rs200.MovePrevious()
        End If

        ' Unless the match is the first row, the cursor steps back one row. With rows of PS 1, 2
        ' and 3 and PSinlet1 of 2.5, the walk stops on the third row, steps back, and gives
        ' LowerPS 2 and HPS 3.
        If RowNumber = 1 Then
        Else
            rs200.MovePrevious()
        End If
        LowerPS = rs200("PS")


        ' SPL gets the lower row's band columns SPL1 to SPL24, and SPLA below gets the upper
        ' row's.
        For i = 1 To 24
            sF = "SPL" & Trim(Str(i))
            SPL(i) = rs200(sF)
        Next

        ' The cursor stays on the upper row from here, so BLADES and RPM below come from that row.
        rs200.MoveNext()
        HPS = rs200("PS")
        For i = 1 To 24
            sF = "SPL" & Trim(Str(i))
            SPLA(i) = rs200(sF)
        Next


        Dim Blades As Integer
        Dim BladePassFreq As Single
        Dim BladePassPoint As Single
        Blades = rs200("BLADES")
        ' With 1200 RPM and 10 blades this is 200. BladePassPoint uses the same 10 * FNL(x / RPM)
        ' + 20 mapping as the band points, so it fits on the F1 axis.
        BladePassFreq = rs200("RPM") * Blades / 60
        BladePassPoint = 10 * FNL(BladePassFreq / rs200("RPM")) + 20
        Dim BladePassAdded As Integer

        BladePassAdded = 0
        i = 1
        I_MASK = 1
        rs.MoveFirst()

        While rs.Eof = False

            ' FR rises linearly with CF and DIA, and the correction it gives applies only while FR
            ' is below 3.832.
            FR = 6.2832 * rs("CF") / 1125 * (DIA / 12 / 2)
            If FR < 1 Then
                M_FR = Exp(-FR ^ 2 / 2) * (1 + FR ^ 4 / 6 * (Log(1 / (1.781 * FR)) + 1.5833333333333333))
            Else
                M_FR = Sqrt(3.1416 * FR) * Exp(-FR) * (1 + 0.09375 * (1 / FR ^ 2))
            End If

            If FR < 3.832 Then
                Window_Correction = Abs(10 * FNL(1 - M_FR ^ 2))
            Else
                Window_Correction = 0
            End If

            ' Levels are normalised by removing terms for catalogue speed, RefDia3 and band width
            ' and by adding the window correction. The F3 line later applies the same terms with
            ' Nc and DIA and with opposite signs. I_MASK indexes SPL and runs one behind i after
            ' the blade-pass insert.
            PS1(i) = SPL(I_MASK) - 40 * FNL(rs200("RPM") / 1000) - 70 * FNL(RefDia3 / 20) - 10 * FNL(rs("BW")) + Window_Correction
            PS2(i) = SPLA(I_MASK) - 40 * FNL(rs200("RPM") / 1000) - 70 * FNL(RefDia3 / 20) - 10 * FNL(rs("BW")) + Window_Correction

            ' Only once, at the first band whose UF exceeds BladePassFreq, the BladePassPoint is
            ' inserted beside the band point in CF order and given the same levels. i advances
            ' twice here, so F1 gains one extra entry.
            If BladePassFreq < rs("UF") And BladePassAdded <> 1 Then
                If BladePassFreq < rs("CF") Then
                    F1(i) = BladePassPoint
                    F1(i + 1) = 10 * FNL(rs("CF") / rs200("RPM")) + 20
                    PS1(i + 1) = PS1(i)
                    PS2(i + 1) = PS2(i)
                Else
                    F1(i) = 10 * FNL(rs("CF") / rs200("RPM")) + 20
                    F1(i + 1) = BladePassPoint
                    PS1(i + 1) = PS1(i)
                    PS2(i + 1) = PS2(i)
                End If
                i = i + 1
                BladePassAdded = 1
            Else
                F1(i) = 10 * FNL(rs("CF") / rs200("RPM")) + 20
            End If
            i = i + 1
            I_MASK = I_MASK + 1

            rs.MoveNext()
        End While

        Dim DELTH, FVTH, FVHTxx2T, FVHTxFVT, avgX, avgY, bI, aI As Single


        ' These sums give a least-squares line through the last six points, J = i - 6 to i - 1, of
        ' F1 against PS1. aI is the slope, and bI is the intercept through the means. F1(i) is
        ' where that line reaches zero.
        DELTH = 0
        FVTH = 0
        FVHTxx2T = 0
        FVHTxFVT = 0
        For J = i - 6 To i - 1
            DELTH = F1(J) + DELTH
            FVTH = PS1(J) + FVTH
            FVHTxx2T = F1(J) ^ 2 + FVHTxx2T
            FVHTxFVT = F1(J) * PS1(J) + FVHTxFVT
        Next J
        aI = (DELTH * FVTH / 6 - FVHTxFVT) / (DELTH ^ 2 / 6 - FVHTxx2T)
        avgX = DELTH / 6
        avgY = FVTH / 6
        bI = avgY - aI * avgX
        F1(i) = -bI / aI 'this point represent the interface between the sets of the curves.
        'end imperical graph analyse

        FVTH = 0
        ' Only the PS2 sums are rebuilt. The x values are the same six F1 points, so DELTH,
        ' FVHTxx2T and avgX are reused.
        FVHTxFVT = 0
        For J = i - 6 To i - 1
            FVTH = PS2(J) + FVTH
            FVHTxFVT = F1(J) * PS2(J) + FVHTxFVT
        Next J
        aI = (DELTH * FVTH / 6 - FVHTxFVT) / (DELTH ^ 2 / 6 - FVHTxx2T)
        avgY = FVTH / 6
        bI = avgY - aI * avgX
        PS2(i) = aI * F1(i) + bI

        'EMPIRICAL ANALYSE
        F1(0) = 0
        PS1(0) = PS1(1) 'this point is going to be fit a special point created by caculation.
        PS2(0) = PS2(1)
        J = 0
        rs.MoveFirst()
        While rs.Eof = False
            ' F2 holds each band's position on the F1 axis, but for speed Nc instead of the
            ' catalogue RPM.
            F2(J) = 10 * FNL(rs("CF") / Nc) + 20
            J = J + 1
            rs.MoveNext()
        End While

        ' This sets where interpolation starts. Bands below F1(1) take the flat level of PS1(0)
        ' and PS2(0), and the other cases begin J at or just past the first F1 point above F2(0).
        If F2(0) > F1(1) And F2(1) < F1(2) Then
            J = 2
            I_MASK = 0
        ElseIf F2(0) > F1(1) Then
            J = 1
            I_MASK = 0
            Do Until F1(J) > F2(0)
                J = J + 1
            Loop
        ElseIf F2(0) = F1(1) Then
            J = 0
            I_MASK = 0
        ElseIf F2(0) < F1(1) Then
            J = 2
            I_MASK = 0
            Do Until F2(I_MASK) > F1(1)
                PSWL1(I_MASK) = PS1(0)
                PSWL2(I_MASK) = PS2(0)
                I_MASK = I_MASK + 1
            Loop
        End If

        'These lines are responsible to fit the 24 octave's of frequencys on the curves.
        For I_MASK = I_MASK To 23
            ' J is not reset between bands because F2 rises. The search finds the segment where
            ' F1(J - 1) < F2 <= F1(J).
            For J = J To 26
                If J > 0 AndAlso (F1(J - 1) < F2(I_MASK) And F1(J) >= F2(I_MASK)) Then Exit For
            Next J
            DELTX = F1(J) - F1(J - 1)
            ' This keeps the division below defined when two F1 points coincide, as the blade-pass
            ' point can with a band point.
            If DELTX = 0 Then DELTX = 1
            DELTY1 = (PS1(J) - PS1(J - 1)) / DELTX
            DELTY2 = (PS2(J) - PS2(J - 1)) / DELTX
            AUX1 = PS1(J) - DELTY1 * F1(J)
            AUX2 = PS2(J) - DELTY2 * F1(J)
            ' This is straight-line interpolation. With F1 of 10 and 20 and PS1 of 50 and 60, a
            ' band at 15 gets 55.
            PSWL1(I_MASK) = DELTY1 * F2(I_MASK) + AUX1
            PSWL2(I_MASK) = DELTY2 * F2(I_MASK) + AUX2
        Next I_MASK


        ' This is the fraction of the way from the lower pressure row to the upper one. LowerPS 2,
        ' HPS 4 and PSinlet1 3 give 0.5, which puts SPLCalc midway between PSWL1 and PSWL2. Above
        ' HPS the fraction exceeds 1 and the blend extrapolates.
        RPMRel = (LowerPS - PSinlet1) / (LowerPS - HPS)
        J = 0

        rs.MoveFirst()
        While rs.Eof = False


            SPLCalc = PSWL1(J) - RPMRel * (PSWL1(J) - PSWL2(J))

            FR = 6.2832 * rs("CF") / 1125 * (DIA / 12 / 2)
            If FR < 1 Then
                M_FR = Exp(-FR ^ 2 / 2) * (1 + FR ^ 4 / 6 * (Log(1 / (1.781 * FR)) + 1.5833333333333333))
            Else
                M_FR = Sqrt(3.1416 * FR) * Exp(-FR) * (1 + 0.09375 * (1 / FR ^ 2))
            End If

            If FR < 3.832 Then
                Window_Correction = Abs(10 * FNL(1 - M_FR ^ 2))
            Else
                Window_Correction = 0
            End If


            F3(J) = SPLCalc + 40 * FNL(Nc / 1000) + 70 * FNL(DIA / 20) + 10 * FNL(rs("BW")) - Window_Correction


            ' Every third band, at J = 2, 5, 8 and so on, closes a group. The group's three levels
            ' are combined through 10 ^ (L / 10) terms and rounded half up, so 84.5 becomes 85.
            ' The result is stored at index (J - 2) / 3, so J = 5 fills index 1.
            If (J + 1) / 3 = Int((J + 1) / 3) Then
                SumX = 10 * FNL((10 ^ (F3(J) / 10) + 10 ^ (F3(J - 1) / 10) + 10 ^ (F3(J - 2) / 10)))
                If SumX - Int(SumX) >= 0.5 Then SPLXX = Int(SumX) + 1 Else SPLXX = Int(SumX)

                ' SoundInformationInlet gets the rounded value as text after three spaces, and
                ' PSWL gets the same value from Str.
                SoundInformationInlet(((J - 2) / 3)) = "   " & Int(Str(SPLXX))


                ''''Put the Sound Data in ModFan............................
                PSWL(((J - 2) / 3)) = Str(SPLXX)
            End If
            J = J + 1
            rs.MoveNext()
        End While

    End Sub

End Class
