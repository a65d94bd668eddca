' Estimates a fan's sound power per octave band by scaling tabulated reference-fan spectra to the
' actual speed and diameter. Soundcalc1 reads a SOUND row pair bracketing the scaled pressure and
' walks the OCTAVES table of band centre, upper and bandwidth values. Each spectrum is normalised,
' extended by a straight-line fit, and resampled at the actual speed. The two results are blended
' by pressure and summed into octaves. It reads and writes shared ModFan state (Nc, PS, DIA,
' RefDia, SPL, SPLA, PSWL, PSWLOutlet), so ModFan must be populated before the call.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class Fan
#Region "*******Sound Calculation Methods*******"

    ''' <summary>
    ''' Results land in SoundInformationOutlet and ModFan.PSWL/PSWLOutlet at indexes 0 to 7. Both
    ''' SOUND rows must share Type and REF, and rows of one REF must run in ascending PS order for
    ''' the bracketing search to work.
    ''' </summary>
    Public Sub Soundcalc1(ByVal DriveLetter As String, ByVal NCK As Single, ByVal FanType As String, ByVal SRef As Single, ByVal SoundInformationOutlet As Object(), ByVal SoundInformationInlet As Object(), ByVal Dia2 As Single, ByVal FSIZE As Single, ByVal Fan_Quantity As Single)

        Dim K As Integer
        Dim M As Integer
        Dim i As Integer
        Dim J As Integer
        Dim mq As Integer
        Dim BandB As String
        Dim BLADENO As Integer
        Dim BPFreq As Single
        Dim BPFea As Single
        Dim CDN As Single
        Dim CDN1 As Single
        Dim SPW As Single
        Dim ALPHA As Single
        Dim PSK As Single
        Dim PS1 As Single
        Dim PS2 As Single
        Dim DR As Single
        Dim DR1 As Single
        Dim DR2 As Single
        Dim DR3 As Single
        Dim A7 As Single
        Dim A10 As Single
        Dim A11 As Single
        Dim SE As Single
        Dim SEA As Single
        Dim AM As Single
        Dim AMA As Single
        Dim DX As Single
        Dim DXX As Single
        Dim dk As Single
        Dim XX As Single
        Dim XX1 As Single
        Dim SL As Single
        Dim TQL As Double
        Dim TQLR As Single
        Dim TOA As Single

        ' Working curves: md holds normalised frequency, mr1 and mr12 the normalised levels of the
        ' lower and upper SOUND rows, DDN the target frequencies, PSL/QSL the resampled levels.
        Dim mr1(30) As Object
        Dim mr12(30) As Object
        Dim md(30) As Object
        Dim DDN(30) As Object
        Dim PSL(30) As Object
        Dim QSL(30) As Object
        Dim PWLK(30) As Object

        '-------------------------- SOUND POWER LEVELS Starts Here---------------------------------------

        ModFan.Nc = NCK
        SPW = ModFan.PS
        Dim RecSet As Altaria.MIS.Tools.FanSelection.Data.Shared.Recordset = GetRecordset("select * from [SOUND]")
        Dim RecSet1 As Altaria.MIS.Tools.FanSelection.Data.Shared.Recordset = GetRecordset("select * from OCTAVES")

        ' ALPHA feeds the CDN size correction; type codes are matched by substring, so the first
        ' matching branch wins.
        If InStr(FanType, "EL") <> 0 Then
            ALPHA = 0.085
        ElseIf InStr(FanType, "PL") <> 0 Then
            ALPHA = 0.085
        ElseIf InStr(FanType, "DW") <> 0 Then
            ALPHA = 0.0867
        ElseIf InStr(FanType, "Woods MX") <> 0 Then
            ALPHA = 0.0867
        End If

        J = 1

        RecSet.MoveFirst()
        Do While Not (RecSet.Eof = True)
            If RecSet("Type") = Trim(FanType) And RecSet("REF") = SRef Then
                Exit Do
            End If
            RecSet.MoveNext()
        Loop

        ' Fan-law scaling of the duty pressure onto the reference fan's speed and diameter, giving
        ' the pressure to look up in the table.
        PSK = SPW * (RecSet("RPM") / ModFan.Nc) ^ 2 * (ModFan.RefDia / ModFan.DIA) ^ 2

        ' Advances until the first row with PS at or above PSK; J counts the steps taken.
        Do While RecSet("REF") = SRef
            If PSK <= RecSet("PS") Then Exit Do
            J = J + 1
            RecSet.MoveNext()
            If RecSet.Eof Then Exit Do
        Loop
        ' The backing-up steps leave the cursor on the row just below the bracket, so it and the
        ' next row enclose PSK. When PSK exceeds every row, they fall back to the last two rows.
        If RecSet.Eof Then
            RecSet.MovePrevious()
        End If
        If RecSet("REF") <> SRef Then RecSet.MovePrevious()
        If J <> 1 Then RecSet.MovePrevious()

        PS2 = RecSet("PS")

        K = 1
        Do
            BandB = "SPL" & Trim(Str(K))
            ModFan.SPL(K) = RecSet(BandB)
            K = K + 1
        Loop Until K > 24

        RecSet.MoveNext()

        PS1 = RecSet("PS")

        K = 1
        Do
            BandB = "SPL" & Trim(Str(K))
            ModFan.SPLA(K) = RecSet(BandB)
            K = K + 1
        Loop Until K > 24

        BLADENO = RecSet("BLADES")
        ' Blade-pass frequency in hertz from the upper row's RPM and blade count; BPFea is its
        ' position on the normalised axis.
        BPFreq = RecSet("RPM") * BLADENO / 60
        BPFea = 10 * FNL(BPFreq / RecSet("RPM")) + 20

        mq = 0
        K = 1
        i = 1
        RecSet1.MoveFirst()
        Do While Not (RecSet1.EOF = True)
            CDN = 10 * FNL(1 + (1125 / (3.1416 * RecSet1("CF") * ALPHA * ModFan.RefDia)) ^ 1.88)
            ' Removes speed, diameter and bandwidth dependence from each tabulated level so the
            ' two rows become comparable curves against normalised frequency.
            mr1(K) = ModFan.SPL(i) - 40 * FNL(RecSet("RPM") / 1000) - 70 * FNL(ModFan.RefDia / 20) - 10 * FNL(RecSet1("BW")) + CDN
            mr12(K) = ModFan.SPLA(i) - 40 * FNL(RecSet("RPM") / 1000) - 70 * FNL(ModFan.RefDia / 20) - 10 * FNL(RecSet1("BW")) + CDN

            ' The blade-pass point is inserted once (mq), beside the first band whose upper
            ' frequency exceeds it, copying that band's level; K then advances twice that pass.
            If BPFreq < RecSet1("UF") And mq <> 1 Then
                If BPFreq < RecSet1("CF") Then
                    md(K) = BPFea
                    md(K + 1) = 10 * FNL(RecSet1("CF") / RecSet("RPM")) + 20
                    mr1(K + 1) = mr1(K)
                    mr12(K + 1) = mr12(K)
                Else
                    md(K) = 10 * FNL(RecSet1("CF") / RecSet("RPM")) + 20
                    md(K + 1) = BPFea
                    mr1(K + 1) = mr1(K)
                    mr12(K + 1) = mr12(K)
                End If
                K = K + 1
                mq = 1
            Else
                md(K) = 10 * FNL(RecSet1("CF") / RecSet("RPM")) + 20
            End If
            K = K + 1
            i = i + 1
            RecSet1.MoveNext()
        Loop

        DR = 0
        DR1 = 0
        DR2 = 0
        DR3 = 0

        ' Least-squares line through the last six points of the lower curve.
        For M = K - 6 To K - 1
            DR = DR + md(M)
            DR1 = DR1 + mr1(M)
            DR2 = DR2 + md(M) ^ 2
            DR3 = DR3 + md(M) * mr1(M)
        Next M

        A10 = (DR * DR1 / 6 - DR3) / ((DR ^ 2) / 6 - DR2)

        SE = DR / 6
        SEA = DR1 / 6

        AM = SEA - A10 * SE
        ' Extends the curve to where the fitted line crosses zero level.
        md(K) = -AM / A10

        DR1 = 0
        DR3 = 0

        For M = K - 6 To K - 1
            DR1 = DR1 + mr12(M)
            DR3 = DR3 + md(M) * mr12(M)
        Next M

        ' The upper curve reuses the x-sums DR and DR2, then is evaluated at the same end point
        ' md(K).
        A11 = (DR * DR1 / 6 - DR3) / ((DR ^ 2) / 6 - DR2)

        AMA = DR1 / 6 - A11 * SE

        mr12(K) = md(K) * A11 + AMA

        md(0) = 0
        ' Point 0 holds the first level flat down to zero frequency.
        mr1(0) = mr1(1)
        mr12(0) = mr12(1)

        M = 0
        RecSet1.MoveFirst()
        Do While Not (RecSet1.EOF = True)
            ' Band positions recomputed at the actual speed Nc, so shifts in speed slide the bands
            ' along the reference curve.
            DDN(M) = 10 * FNL(RecSet1("CF") / ModFan.Nc) + 20
            M = M + 1
            RecSet1.MoveNext()
        Loop

        If DDN(0) > md(1) And DDN(1) < md(2) Then
            M = 2
            i = 0
        ElseIf DDN(0) > md(1) Then
            M = 1
            i = 0
            Do Until md(M) > DDN(0)
                M = M + 1
            Loop
        ElseIf DDN(0) = md(1) Then
            M = 0
            i = 0
        ElseIf DDN(0) < md(1) Then
            M = 2
            i = 0
            ' Bands lying below the first data point take the flat level from point 0.
            Do Until DDN(i) > md(1)
                PSL(i) = mr1(0)
                QSL(i) = mr12(0)
                i = i + 1
            Loop
        End If

        For i = i To 23
            ' M is not reset per band; the search continues forward because DDN rises with each
            ' band.
            For M = M To 26
                If M > 0 Then
                    If md(M - 1) < DDN(i) And md(M) >= DDN(i) Then
                        Exit For
                    End If
                End If
            Next

            DX = md(M) - md(M - 1)
            ' Guards against division by zero where two points share a frequency, e.g. the
            ' inserted blade-pass point.
            If DX = 0 Then
                DX = 1
            End If
            DXX = (mr1(M) - mr1(M - 1)) / DX
            dk = (mr12(M) - mr12(M - 1)) / DX
            XX = mr1(M) - DXX * md(M)
            XX1 = mr12(M) - dk * md(M)

            PSL(i) = DXX * DDN(i) + XX
            QSL(i) = dk * DDN(i) + XX1
        Next

        ' Pressure blend weight: PSK equal to PS2 gives 0 (lower-row spectrum only), equal to PS1
        ' gives 1 (upper row only).
        A7 = (PS2 - PSK) / (PS2 - PS1)

        M = 0
        RecSet1.MoveFirst()
        Do While Not (RecSet1.EOF = True)
            SL = PSL(M) - A7 * (PSL(M) - QSL(M))
            CDN1 = 10 * FNL(1 + (1125 / (3.1416 * RecSet1("CF") * ALPHA * ModFan.DIA)) ^ 1.88)
            ' Restores the actual speed, diameter and bandwidth terms, reversing the
            ' normalisation.
            PWLK(M) = SL + 40 * FNL(ModFan.Nc / 1000) + 70 * FNL(ModFan.DIA / 20) + 10 * FNL(RecSet1("BW")) - CDN1

            ' Every third band (M = 2, 5, 8, and so on) closes an octave of three bands, whose
            ' powers are summed. M = 2 writes index 0; M = 23 writes index 7.
            If (M + 1) / 3 = Int((M + 1) / 3) Then

                TQL = 10 * FNL(10 ^ (PWLK(M) / 10) + 10 ^ (PWLK(M - 1) / 10) + 10 ^ (PWLK(M - 2) / 10))

                ' Rounds half up: 87.5 becomes 88, 87.49 becomes 87.
                If TQL - Int(TQL) >= 0.5 Then
                    TQLR = Int(TQL) + 1
                Else
                    TQLR = Int(TQL)
                End If
                TOA = TQLR

                SoundInformationOutlet((M - 2) / 3) = "   " + Str(TOA)
                ModFan.PSWL((M - 2) / 3) = Str(TOA)
                ModFan.PSWLOutlet((M - 2) / 3) = Int(Str(TOA))
            End If
            M = M + 1
            RecSet1.MoveNext()
        Loop

    End Sub


#End Region

End Class
