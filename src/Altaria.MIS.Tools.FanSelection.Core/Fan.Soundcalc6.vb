' Estimates a fan's inlet sound level for each group of three bands. Tabulated test spectra are
' scaled to a reference speed and diameter, then scaled back to the working condition. Soundcalc6
' picks the two [QF_inlet-sound] rows that bracket the scaled pressure and normalises their 24 SPL
' columns against [OCTAVES]. It adds a blade-pass point, extends both curves by a six-point line
' fit, interpolates them at codes for the working speed Nc, and blends them by pressure. Rounded
' three-row sums go to SoundInformationInlet and PSWL.
Imports Altaria.MIS.Tools.FanSelection.Data.Shared

Partial Public Class Fan

    Public Sub Soundcalc6(DriveLetter As String, NCK As Single, FanType As String, SRef As Single, ByVal SoundInformationOutlet() As Object, ByVal SoundInformationInlet() As Object, ByVal Dia2 As Single, FSIZE As Single, Fan_Quantity As Single)

        'Dia2 - Diameter w/ fan blade size code ( i.e., 20 vs. 22 etc., )

        Dim m As Integer

        Dim x As Integer

        Dim i As Integer

        Dim Temp As String

        Dim Blades As Integer

        Dim PS, PS1, PS2, PQF As Single

        Dim BPF, Lf As Single

        Dim Q1, Q2 As Integer

        Dim A1 As Single

        Dim FQF1 As Single

        Dim FPS(30) As Object, FQPS(30) As Object, FPSX(30) As Object, FQPSX(30) As Object

        Dim XX(30) As Double, QX(30) As Double, SWL1(30) As Double, FSPLA1(30) As Double

        Dim ZX, ZPX, ZQX, VPX, VQX As Single

        Dim BX, FanOA As Single

        Dim x1, x11 As Single

        Dim OctavesRS As Recordset

        Dim Table As Recordset

        ' Nc is class state and must be set first, because the RPM search and the final scaling
        ' both read it.
        Nc = NCK

        PS = ModFan.PS
        OctavesRS = GetRecordset("select * from [OCTAVES]")
        A1 = 0.085
        Q1 = 1

        Table = GetRecordset("select distinct RPM from [QF_inlet-sound] where [Size] = '" & Trim(FSIZE) & "' order by RPM asc")
        Table.MoveFirst()

        Dim TableRPM As Object
        While Not Table.Eof
            ' Takes the first table speed above Nc. When none is higher, it steps back from the
            ' end and uses the highest; e.g. speeds 1000 and 2000 with Nc 2500 give 2000.
            If Table("RPM") > Nc Then
                TableRPM = Table("rpm")
                Exit While
            Else
                Table.MoveNext()
                If Table.Eof Then
                    Table.MovePrevious()
                    TableRPM = Table("rpm")
                    Exit While
                End If
            End If
        End While

        ' Scales the working pressure to the reference speed and diameter as speed squared times
        ' diameter squared; e.g. PS 2, TableRPM 2000, Nc 1000, equal diameters gives 8.
        PQF = PS * (TableRPM / Nc) ^ 2 * (RefDia3 / DIA) ^ 2

        Table = GetRecordset("select * from [QF_inlet-sound] where [Size] = '" & Trim(FSIZE) & "' and RPM = " & TableRPM & " order by PS asc")

        Table.MoveFirst()

        ' Q1 counts the rows passed, and the loop stops at the first row whose PS is at least PQF.
        While Not Table.Eof
            If PQF <= Table("PS") Then
                Exit While
            Else
                Q1 = Q1 + 1
                Table.MoveNext()
                If Table.Eof Then
                    Exit While
                End If
            End If
        End While

        If Table.Eof Then
            Table.MovePrevious()
        End If

        ' Stepping back leaves the row below PQF current, with the row above it next. Below the
        ' first PS the first two rows are used, and above the last PS the last two, so BX then
        ' extrapolates.
        If Q1 <> 1 Then
            Table.MovePrevious()
        End If

        PS1 = Table("PS")
        For m = 1 To 24
            Temp = "SPL" & Trim(Str(m))
            SPL(m) = Table(Temp)
        Next m

        Table.MoveNext()
        PS2 = Table("PS")

        For m = 1 To 24

            Temp = "SPL" & Trim(Str(m))
            SPLA(m) = Table(Temp)
        Next m

        Blades = Table("BLADES")

        ' Blade-pass frequency per second, e.g. 1200 RPM with 10 blades gives 200.
        BPF = (Table("RPM") * Blades) / 60

        Lf = 10 * FNL(BPF / Table("RPM")) + 20


        Q2 = 0

        m = 1
        i = 1

        OctavesRS.MoveFirst()
        While Not OctavesRS.Eof

            ' FQF1 is a per-band correction from the centre frequency CF. It is added here with
            ' RefDia3 and subtracted at the end with DIA.
            FQF1 = 10 * FNL(1 + (1125 / (3.1416 * OctavesRS("CF") * A1 * RefDia3)) ^ 1.88)

            ' FPS and FQPS hold the lower- and upper-pressure spectra with the speed, diameter and
            ' bandwidth terms removed. They are indexed by point m, while SPL and SPLA are indexed
            ' by band i.
            FPS(m) = SPL(i) - 40 * FNL(Table("RPM") / 1000) - 70 * FNL(RefDia3 / 20) - 10 * FNL(OctavesRS("BW")) + FQF1
            FQPS(m) = SPLA(i) - 40 * FNL(Table("RPM") / 1000) - 70 * FNL(RefDia3 / 20) - 10 * FNL(OctavesRS("BW")) + FQF1

            ' At the first band whose upper edge exceeds BPF, a point at Lf is inserted on the
            ' side of CF where BPF lies, copying the band's levels. Q2 blocks a second insertion,
            ' and m advances twice.
            If BPF < OctavesRS("UF") And Not Q2 = 1 Then

                If BPF < OctavesRS("CF") Then
                    FPSX(m) = Lf
                    FPSX(m + 1) = 10 * FNL(OctavesRS("CF") / Table("RPM")) + 20
                    FPS(m + 1) = FPS(m)
                    FQPS(m + 1) = FQPS(m)
                Else
                    FPSX(m) = 10 * FNL(OctavesRS("CF") / Table("RPM")) + 20
                    FPSX(m + 1) = Lf
                    FPS(m + 1) = FPS(m)
                    FQPS(m + 1) = FQPS(m)
                End If

                m = m + 1
                Q2 = 1
            Else
                FPSX(m) = 10 * FNL(OctavesRS("CF") / Table("RPM")) + 20
            End If

            m = m + 1
            i = i + 1

            OctavesRS.MoveNext()
        End While

        Dim SWL_Sum As Single = 0
        Dim spaq_sum As Single = 0
        Dim spaq_mul_Rx As Single = 0
        Dim Rx_square_Sum As Single = 0
        Dim delta As Single
        Dim spaq_mean As Single
        Dim Rx_mean As Single
        Dim slope_FPSx As Single
        Dim constant As Single
        Dim constant1 As Single

        ' Least-squares line through the last six points of FPS against FPSX. Here delta is the
        ' slope, spaq_mean the mean coordinate and Rx_mean the mean level.
        For x = m - 6 To m - 1
            SWL_Sum = SWL_Sum + FPSX(x)
            spaq_sum = spaq_sum + FPS(x)

            Rx_square_Sum = Rx_square_Sum + FPSX(x) ^ 2
            spaq_mul_Rx = spaq_mul_Rx + FPSX(x) * FPS(x)
        Next
        delta = (SWL_Sum * spaq_sum / 6 - spaq_mul_Rx) / (SWL_Sum ^ 2 / 6 - Rx_square_Sum)
        spaq_mean = SWL_Sum / 6
        Rx_mean = spaq_sum / 6
        constant = Rx_mean - delta * spaq_mean

        ' The appended end point is where the fitted FPS line reaches zero level.
        FPSX(m) = -constant / delta

        spaq_sum = 0

        spaq_mul_Rx = 0

        For x = m - 6 To m - 1
            spaq_sum = spaq_sum + FQPS(x)
            spaq_mul_Rx = spaq_mul_Rx + FPSX(x) * FQPS(x)
        Next
        slope_FPSx = (SWL_Sum * spaq_sum / 6 - spaq_mul_Rx) / (SWL_Sum ^ 2 / 6 - Rx_square_Sum)
        constant1 = spaq_sum / 6 - slope_FPSx * spaq_mean

        ' FQPS gets the same six-point fit on the same coordinates, evaluated at that end point.
        FQPS(m) = slope_FPSx * FPSX(m) + constant1

        ' Point 0 anchors both curves at coordinate 0 with the first levels, giving a flat start.
        FPSX(0) = 0
        FPS(0) = FPS(1)
        FQPS(0) = FQPS(1)

        ' The frequency code for the general equation for Fanpack
        x = 0
        OctavesRS.MoveFirst()
        While Not OctavesRS.Eof
            ' Target coordinates use the working speed Nc, while the tabulated coordinates use the
            ' table RPM.
            FQPSX(x) = 10 * FNL(OctavesRS("CF") / Nc) + 20
            x = x + 1
            OctavesRS.MoveNext()
        End While
        ' These branches choose the first target i and the segment x where scanning starts. In the
        ' last branch, targets below FPSX(1) take point 0's flat levels.
        If FQPSX(0) > FPSX(1) And FQPSX(1) < FPSX(2) Then
            x = 2
            i = 0
        ElseIf FQPSX(0) > FPSX(1) Then
            x = 1
            i = 0
            Do Until FPSX(x) > FQPSX(0)
                x = x + 1
            Loop
        ElseIf FQPSX(0) = FPSX(1) Then
            x = 0
            i = 0

        ElseIf FQPSX(0) < FPSX(1) Then
            x = 2
            i = 0
            Do Until FQPSX(i) > FPSX(1)
                XX(i) = FPS(0)
                QX(i) = FQPS(0)
                i = i + 1
            Loop
        End If
        For i = i To 23
            ' x is not reset between targets, so the scan only moves forward, relying on both
            ' coordinate lists rising. It stops at the segment where FPSX(x-1) < FQPSX(i) <=
            ' FPSX(x).
            For x = x To 26
                If x > 0 Then
                    If FPSX(x - 1) < FQPSX(i) And FPSX(x) >= FQPSX(i) Then
                        Exit For
                    End If
                End If
            Next
            ' The tailed part of General formula for Fanpack
            ZX = FPSX(x) - FPSX(x - 1)
            ' Equal neighbouring coordinates, as when BPF equals a band's CF, would otherwise
            ' divide by zero.
            If ZX = 0 Then ZX = 1
            ' Declare 2 variables: Zx (a), constant (b) for General formula for Fanpack
            ' calculated a & b from two known rotating speed of Fanpack

            'The general formular for Fanpack (a)
            ZPX = (FPS(x) - FPS(x - 1)) / ZX

            'The general formular for Fanpack ZQX
            ZQX = (FQPS(x) - FQPS(x - 1)) / ZX

            'The general formular for Fanpack (b)
            VPX = FPS(x) - (ZPX * FPSX(x))

            'The general formular for Fanpack (b)
            VQX = FQPS(x) - (ZQX * FPSX(x))

            'The general formular for Fanpack
            XX(i) = ZPX * FQPSX(i) + VPX
            'The general formular for Fanpack CQS
            QX(i) = ZQX * FQPSX(i) + VQX

        Next

        ' BX is PQF's fraction from PS1 toward PS2. E.g. PS1 1, PS2 2 and PQF 1.25 give 0.25, so
        ' FanOA lies a quarter of the way from XX to QX.
        BX = (PS1 - PQF) / (PS1 - PS2)

        x = 0
        OctavesRS.MoveFirst()

        While Not OctavesRS.Eof

            FanOA = XX(x) - BX * (XX(x) - QX(x))

            FQF1 = 10 * FNL(1 + (1125 / (3.1416 * OctavesRS("CF") * A1 * DIA)) ^ 1.88)

            ' Restores the working speed Nc and diameter DIA that were removed from the table
            ' levels.
            SWL1(x) = FanOA + 40 * FNL(Nc / 1000.0#) + 70 * FNL(DIA / 20.0#) + 10 * FNL(OctavesRS("BW")) - FQF1

            ' True at x = 2, 5, 8 and so on, so each group of three rows is combined once its last
            ' row exists.
            If (x + 1) / 3 = Int((x + 1) / 3) Then

                Dim sum1 As Double

                ' Sums the three levels as powers of ten before FNL, then rounds half up, e.g.
                ' 71.5 becomes 72.
                sum1 = 10 * FNL(10 ^ (SWL1(x) / 10) + 10 ^ (SWL1(x - 1) / 10) + 10 ^ (SWL1(x - 2) / 10))

                If sum1 - Int(sum1) >= 0.5 Then
                    x1 = Int(sum1) + 1
                Else
                    x1 = Int(sum1)
                End If

                x11 = x1

                ' (x - 2) / 3 maps x = 2 to slot 0 and x = 5 to slot 1.
                SoundInformationInlet((x - 2) / 3) = "   " & Int(Str(x11))
                PSWL((x - 2) / 3) = Str(x11)

            End If

            x = x + 1
            OctavesRS.MoveNext()
        End While

        ' the end code for the Inlet Sound
    End Sub

End Class
