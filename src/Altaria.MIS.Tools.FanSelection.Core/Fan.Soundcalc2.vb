' Estimates outlet sound power per octave for a fan at duty speed ModFan.nc and diameter
' ModFan.DIA from tabulated test spectra. It picks the tested speed nearest nc for the size and
' takes two adjacent pressure rows near the fan-law-scaled pressure. It normalizes their band
' levels onto a shared abscissa of the form 10·FNL(CF/RPM)+20, inserting a blade-passing point and
' a fitted end point. It then reads that curve at the duty-speed abscissae, blends the two rows by
' pressure, restores the speed, diameter and bandwidth terms, and combines each three bands into
' one rounded value. The OCTAVES recordset is walked three times and is indexed the same way on
' each pass.
Imports System.Math

Partial Public Class Fan

    '=====================================================================
    Sub Soundcalc2(ByVal DriveLetter As String, ByVal NCK As Single, ByVal FanType As String, ByVal SRef As Single, ByVal SoundInformationOutlet() As Object, ByVal SoundInformationInlet() As Object, ByVal Dia2 As Single, ByVal FSIZE As Single, ByVal Fan_Quantity As Single)

        Dim Fc As Single, SPLR(30) As Object
        Dim SPLL(30) As Object
        Dim SPLdi(30) As Object
        Dim SPLPTNL(30) As Object
        Dim SPLLV(30) As Double, SPLRV(30) As Double
        Dim SPLdiV(30) As Double, SPLPTNLV(30) As Double
        Dim ALPHA As Single, TL As Single
        Dim KA As Single, BW As Single, C As Single
        Dim AA As Double, ONn As Single, ONp As Single

        ModFan.nc = NCK
        Dim PS As Single
        PS = Core.ModFan.PS

        Dim RS2 As Data.Shared.Recordset, rs As Data.Shared.Recordset

        rs = Me.GetRecordset("select * from [OCTAVES]")
        Dim ck As Integer =1
        'RUN TO FIX ABSOLUTE RPM

        RS2 = Me.GetRecordset("select distinct RPM from [elpf_sound] where [Size] = '" & Trim(CStr(FSIZE)) & "' order by RPM asc")

        ' Takes the first tested speed above nc, or the last one if none is above, then switches
        ' to the speed just below when nc is closer to it. For example, speeds 900, 1200 and 1800
        ' with nc 1300 give 1200, and nc 2000 gives 1800.
        RS2.MoveFirst()
        Dim TableRPM As Object
        Dim LowerRPM As Integer
        While RS2.Eof <> True
            If RS2("RPM") > ModFan.nc Then
                TableRPM = RS2("rpm")
                Exit While
            Else 'couldn't find it.
                LowerRPM = RS2("RPM")
                RS2.MoveNext()
                If RS2.Eof = True Then
                    RS2.MovePrevious()
                    TableRPM = RS2("rpm")
                    Exit While
                End If
            End If
        End While
        ' LowerRPM stays 0 when the first tested speed is already above nc, so LowerRPM > 0 keeps
        ' that case on the speed above.
        If ModFan.nc - LowerRPM < TableRPM - ModFan.nc AndAlso LowerRPM > 0 Then TableRPM = LowerRPM
        Dim PS_max As Single
        PS_max = PS * ((TableRPM / ModFan.nc) ^ 2)
        PS_max = PS * ((TableRPM / ModFan.nc) ^ 2) * ((ModFan.RefDia2 / ModFan.dia) ^ 2)

        ' PS_max is the duty pressure scaled by fan laws to the tested speed and reference
        ' diameter. For example, PS 2, TableRPM 1800, nc 1200 and equal diameters give 2 × 1.5² =
        ' 4.5.
        RS2 = Me.GetRecordset("select * from [elpf_sound] where [Size] = '" & Trim(CStr(FSIZE)) & "' and RPM = " & TableRPM & " order by PS asc")
        RS2.MoveFirst()

        ' ck counts rows read before the first row whose PS reaches PS_max; rows are in ascending
        ' PS.
        Do Until RS2.EOF
            If PS_max <= RS2("PS") Then Exit Do
            ck = ck + 1
            RS2.MoveNext()
            If RS2.Eof Then
                Exit Do
            End If
        Loop

        ' Leaves the cursor on the row below the first row reaching PS_max, or on the first row,
        ' or on the second-last row when none reaches it. ModFan.SPL and ModFan.SPLA are then
        ' taken from that row and the next one, so at least two rows must exist.
        If RS2.EOF = True Then RS2.MovePrevious()
        If ck <> 1 Then RS2.MovePrevious()
        Dim PS2 As Single
        PS2 = RS2("PS") 'highest pressure

        Dim RNG As String, X As Integer
        For X = 1 To 24 'StatDBs
            RNG = "SPL" & Trim(Str(X))

            ModFan.SPL(X) = RS2(RNG)
        Next X
        RS2.MoveNext()
        Dim PS1 As Single
        PS1 = RS2("PS") 'low pressure
        For X = 1 To 24 'StatDBs
            RNG = "SPL" & Trim(Str(X))

            ModFan.SPLA(X) = RS2(RNG) ' spla = spl@ps_min
        Next X
        Dim NOB As Integer, BPF As Single
        Dim X1 As Single, X2 As Single, X3 As Single, X4 As Single, B As Single, a As Single
        Dim X1M As Single, X2M As Single

        NOB = RS2("BLADES")
        BPF = RS2("RPM") * NOB / 60 'blade passing frequency
        ' FC puts the blade passing frequency on the same abscissa scale as the bands so it can be
        ' slotted between them.
        FC = 10 * FNL(BPF / RS2("RPM")) + 20 'Fl = -10 log (CF/nc) + 20 'correlation freq/rpm


        Dim N As Integer, ZZ As Integer, Z As Integer
        N = 0
        X = 1

        ZZ = 1
        RS.MoveFirst()
        Do Until RS.EOF
            ' KA uses the reference diameter here, and the later pass uses ModFan.DIA, so the
            ' correction C that is removed and restored matches each diameter. C is only applied
            ' below KA 3.832.
            KA = 6.2832 * RS("CF") / 1125 * (ModFan.RefDia2 / 12 / 2)
            If KA < 1 Then
                BW = Exp(-KA ^ 2 / 2) * (1 + (KA ^ 4 / 6) * (Log(1 / (1.781 * KA)) + 19 / 12))
            Else
                BW = (Sqrt(3.1416 * KA) * Exp(-KA) * (1 + 3 / 32 * (1 / KA ^ 2)))
            End If
            If KA < 3.832 Then
                C = Abs(10 * FNL((1 - BW ^ 2)))
            Else
                C = 0
            End If
            ' Removes the speed, diameter and bandwidth terms so spectra from different conditions
            ' share one curve.
            SPLR(X) = ModFan.SPL(ZZ) - 40 * FNL(RS2("RPM") / 1000) - (70 * FNL(ModFan.RefDia2 / 20)) - 10 * FNL(RS("BW")) + C
            SPLL(X) = ModFan.SPLA(ZZ) - 40 * FNL(RS2("RPM") / 1000) - (70 * FNL(ModFan.RefDia2 / 20)) - 10 * FNL(RS("BW")) + C
            ' Only once (N), at the first band whose UF exceeds BPF, an extra point at FC is
            ' inserted with the band's own levels, keeping SPLdi ascending; X then skips one slot.
            If BPF < RS("UF") And N <> 1 Then
                If BPF < RS("CF") Then
                    SPLdi(X) = FC
                    SPLdi(X + 1) = (10 * FNL(RS("CF") / RS2("RPM"))) + 20
                    SPLR(X + 1) = SPLR(X)
                    SPLL(X + 1) = SPLL(X)
                Else
                    SPLdi(X) = (10 * FNL(RS("CF") / RS2("RPM"))) + 20
                    SPLdi(X + 1) = FC
                    SPLR(X + 1) = SPLR(X)
                    SPLL(X + 1) = SPLL(X)
                End If
                X = X + 1
                N = 1
            Else
                SPLdi(X) = (10 * FNL(RS("CF") / RS2("RPM"))) + 20
            End If
            X = X + 1
            ZZ = ZZ + 1

            RS.MoveNext()
        Loop
        X1 = 0
        X2 = 0
        X3 = 0
        X4 = 0

        ' Least-squares line through the last six points of SPLR against SPLdi.
        For Z = X - 6 To X - 1
            X1 = SPLdi(Z) + X1
            X2 = SPLR(Z) + X2
            X3 = SPLdi(Z) ^ 2 + X3
            X4 = SPLdi(Z) * SPLR(Z) + X4
        Next Z
        a = (X1 * X2 / 6 - X4) / (X1 ^ 2 / 6 - X3)
        X1M = X1 / 6
        X2M = X2 / 6
        B = X2M - a * X1M
        ' Adds an end point where the fitted SPLR line reaches zero level.
        SPLdi(X) = -B / a
        X2 = 0
        X4 = 0

        For Z = X - 6 To X - 1
            X2 = SPLL(Z) + X2
            X4 = SPLdi(Z) * SPLL(Z) + X4
        Next
        ' The SPLL line reuses X1 and X3 from the SPLR fit, because the six abscissae are the
        ' same, and is evaluated at the new end point.
        a = (X1 * X2 / 6 - X4) / (X1 ^ 2 / 6 - X3)
        B = X2 / 6 - a * X1M
        SPLL(X) = (SPLdi(X) * a) + B

        ' Index 0 gives a flat extension from abscissa zero at the first band's levels.
        SPLdi(0) = 0
        SPLR(0) = SPLR(1)
        SPLL(0) = SPLL(1)

        Z = 0
        rs.MoveFirst()
        Do Until rs.EOF
            ' Band abscissae at the duty speed, used as the points to read off the curve.
            SPLPTNL(Z) = (10 * FNL(rs("CF") / nc)) + 20
            Z = Z + 1
            rs.MoveNext()
        Loop
        ' Chooses the first curve segment and first band to interpolate. Duty bands below SPLdi(1)
        ' are filled with the flat index-0 levels.
        If SPLPTNL(0) > SPLdi(1) And SPLPTNL(1) < SPLdi(2) Then
            Z = 2
            ZZ = 0
        ElseIf SPLPTNL(0) > SPLdi(1) Then
            Z = 1
            ZZ = 0
            Do Until SPLdi(Z) > SPLPTNL(0)
                Z = Z + 1
            Loop
        ElseIf SPLPTNL(0) = SPLdi(1) Then
            Z = 0
            ZZ = 0
        ElseIf SPLPTNL(0) < SPLdi(1) Then
            Z = 2
            ZZ = 0
            Do Until SPLPTNL(ZZ) > SPLdi(1)
                SPLRV(ZZ) = SPLR(0)
                SPLLV(ZZ) = SPLL(0)
                ZZ = ZZ + 1
            Loop
        End If

        ' Z is not reset between bands, so the segment search relies on both abscissa lists
        ' ascending. For example, a segment from 20 to 23 with levels 80 to 74, read at 21, gives
        ' slope −2, intercept 120 and level 78.
        For ZZ = ZZ To 23
            For Z = Z To 26 'StatDBs
                If Z > 0 AndAlso (SPLdi(Z - 1) < SPLPTNL(ZZ) And SPLdi(Z) >= SPLPTNL(ZZ)) Then Exit For
            Next Z
            X1 = SPLdi(Z) - SPLdi(Z - 1)
            ' Guards against equal neighbouring abscissae, as when FC equals a band's abscissa.
            If X1 = 0 Then X1 = 1
            X2 = (SPLR(Z) - SPLR(Z - 1)) / X1
            X3 = (SPLL(Z) - SPLL(Z - 1)) / X1
            X4 = SPLR(Z) - (X2 * SPLdi(Z))
            B = SPLL(Z) - (X3 * SPLdi(Z))
            SPLRV(ZZ) = X2 * SPLPTNL(ZZ) + X4
            SPLLV(ZZ) = X3 * SPLPTNL(ZZ) + B

        Next ZZ

        ' ALPHA is 0 at PS2 and 1 at PS1. For example, PS2 4, PS1 5 and PS_max 4.5 give 0.5, so TL
        ' is halfway between the two rows.
        ALPHA = (PS2 - PS_max) / (PS2 - PS1)
        Z = 0
        rs.MoveFirst()
        Do Until rs.EOF
            TL = SPLRV(Z) - ALPHA * (SPLRV(Z) - SPLLV(Z))
            KA = 6.2832 * rs("CF") / 1125 * (ModFan.DIA / 12 / 2)
            If KA < 1 Then
                BW = Exp(-KA ^ 2 / 2) * (1 + (KA ^ 4 / 6) * (Log(1 / (1.781 * KA)) + 19 / 12))
            Else
                BW = (Sqrt(3.1416 * KA) * Exp(-KA) * (1 + 3 / 32 * (1 / KA ^ 2)))
            End If
            If KA < 3.832 Then
                c = Abs(10 * FNL((1 - BW ^ 2)))
            Else
                c = 0
            End If
            SPLdiV(Z) = TL + (40 * FNL(ModFan.nc / 1000)) + (70 * FNL(ModFan.DIA / 20)) + (10 * FNL(rs("BW"))) - c

            ' Fires at Z = 2, 5, 8 and so on, combining the current band and the two before it
            ' into output index (Z−2)/3, e.g. Z 5 gives index 1.
            If ((Z + 1) / 3) = Int((Z + 1) / 3) Then
                AA = 10 * FNL(((10 ^ (SPLdiV(Z) / 10)) + (10 ^ (SPLdiV(Z - 1) / 10)) + (10 ^ (SPLdiV(Z - 2) / 10))))
                ' Rounds half up, so 84.5 becomes 85 and 84.49 becomes 84.
                If (AA - Int(AA)) >= 0.5 Then
                    ONn = Int(AA) + 1
                Else
                    ONn = Int(AA)
                End If
                ONp = ONn


                SoundInformationOutlet(CInt((Z - 2) / 3)) = "   " & Int(Str(ONp))
                ModFan.PSWL(CInt((Z - 2) / 3)) = Str(ONp)
                ModFan.PSWLOutlet(CInt((Z - 2) / 3)) = Int(Str(ONp))

            End If
            Z = Z + 1
            rs.MoveNext()

        Loop

    End Sub

End Class
