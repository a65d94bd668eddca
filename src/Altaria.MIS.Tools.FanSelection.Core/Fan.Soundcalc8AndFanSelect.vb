' Estimates a fan's inlet sound power at its duty speed from tested sound data, and lists catalog
' fans whose resistance range covers a duty point. Soundcalc8 snaps the duty speed to a tested
' speed and scales the duty pressure to that speed and the reference diameter. It then
' interpolates the tested levels between two bracketing pressure rows and along a speed-normalised
' frequency axis, scales them back and merges each three bands into one output level. FanSelect
' queries candidate fans, loads each fan's curve into shared arrays, runs a spline fit and keeps
' the fans whose fitted width and speed pass its limits. Soundcalc8 reads the DIA and RefDia3
' fields that FanSelect sets for each fan it scans, so these must hold the chosen fan's values
' first.
Imports System.IO
Imports Altaria.MIS.Tools.FanSelection.Data
Imports Altaria.MIS.Tools.FanSelection.Data.Shared

Partial Public Class Fan
    ''' <summary>
    ''' Writes each merged level into SoundInformationInlet and PSWL from index 0 up; arrays are
    ''' reference types, so the caller sees these writes although the parameter is ByVal.
    ''' </summary>
    Sub Soundcalc8(DriveLetter As String, NCK As Single, FanType As String, SRef As Single, ByVal SoundInformationOutlet() As Object, ByVal SoundInformationInlet() As Object, Dia2 As Single, FSIZE As Single, Fan_Quantity As Single)
        Dim I As Integer
        Dim XX As Single
        Dim BW As Single
        Dim PWLC(30) As Object
        Dim PWLA(30) As Object
        Dim HF1(30) As Object
        Dim HF2(30) As Object
        Dim A1(30) As Double
        Dim B1(30) As Double
        Dim PSWLA(30) As Double
        Dim C1 As Single
        Dim D1 As Single
        ' Nc is the duty speed used by every speed term below.
        Nc = NCK
        Dim Px As Single
        Px = PS

        ' When the file exists it is overwritten with DriveLetter; otherwise only the local
        ' DriveLetter changes.
        If Trim(Dir$("C:\ACE\DATA\FILEPATH.FIL")) <> "" Then
            Call File.WriteAllText("C:\ACE\DATA\FILEPATH.FIL", DriveLetter)
        Else
            DriveLetter = "C"
        End If

        Dim OctavesRS As Recordset
        OctavesRS = GetRecordset("select * from [OCTAVES]")
        BW = 0.085
        Dim K As Integer = 1
        Dim IBL As Single
        Dim PS1 As Single
        Dim PS2 As Single
        Dim SNA2 As String
        Dim BladePassAdded As Integer
        Dim LowerRPM As Object = 0
        Dim TableRPM As Object
        Dim R1 As Single
        Dim XE As Single
        Dim R2 As Single
        Dim II As Integer
        Dim Y1 As Single
        Dim Y2 As Single
        Dim Y12 As Single
        Dim Y22 As Single
        Dim A2 As Single
        Dim B2 As Single
        Dim X2 As Single
        Dim YM As Single
        Dim BladePassFreq As Single
        Dim BladePassPoint As Single
        Dim BLADES As Integer

        ' Ascending order lets the scan below stop at the first tested speed above Nc.
        Dim rs As Recordset = GetRecordset("select distinct RPM from [OptilineHE_inlet-sound] where [Size] = '" & Trim(FSIZE) & "' order by RPM asc")

        ' LowerRPM keeps the last speed not above Nc; if no speed is above Nc, TableRPM ends as
        ' the highest.
        rs.MoveFirst()
        Do Until rs.Eof
            If rs("RPM") > Nc Then
                TableRPM = rs("rpm")
                Exit Do
            Else
                LowerRPM = rs("RPM")
                rs.MoveNext()
                If rs.Eof Then
                    rs.MovePrevious()
                    TableRPM = rs("rpm")
                    Exit Do
                End If
            End If
        Loop

        ' Keeps whichever tested speed is nearer to Nc; with tested speeds 800 and 1000 and Nc
        ' 950, 1000 is kept because 150 is not below 50. With none below Nc the lowest is kept.
        If Nc - LowerRPM < TableRPM - Nc AndAlso LowerRPM > 0 Then TableRPM = LowerRPM
        ' Pressure is scaled with the square of speed and of diameter; Px 2, TableRPM 1000, Nc 950
        ' and equal diameters give about 2.216.
        Px = Px * (TableRPM / Nc) ^ 2 * (RefDia3 / DIA) ^ 2
        rs = GetRecordset("select * from [OptilineHE_inlet-sound] where [Size] = '" & Trim(FSIZE) & "' and RPM = " & TableRPM & " order by PS asc")

        ' K counts rows passed; the scan stops at the first row whose PS is at least Px.
        rs.MoveFirst()
        Do Until rs.Eof
            If Px <= rs("PS") Then
                Exit Do
            End If
            K = K + 1
            rs.MoveNext()
            If rs.Eof Then
                Exit Do
            End If
        Loop
        ' After repositioning, the PS1 row is the one below the first PS at or above Px, or the
        ' first row when Px is at or below every PS; when Px is above every PS the last two rows
        ' are used and IBL extrapolates.
        If (rs.Eof) Then
            rs.MovePrevious()
        End If
        If K <> 1 Then
            rs.MovePrevious()
        End If
        PS1 = rs("PS")
        ' SPL gets SPL1 to SPL24 of the lower-pressure row; SPLA below gets those of the next row.
        I = 1
        Do
            SNA2 = "SPL" & Trim(Str(I))
            SPL(I) = rs(SNA2)
            I = I + 1
        Loop Until I > 24
        rs.MoveNext()
        PS2 = rs("PS")
        I = 1
        Do
            SNA2 = "SPL" & Trim(Str(I))
            SPLA(I) = rs(SNA2)
            I = I + 1
        Loop Until I > 24
        BLADES = rs("BLADES")
        ' Blade count and speed come from the upper row; 1200 RPM with 10 blades gives 200.
        BladePassFreq = rs("RPM") * BLADES / 60
        BladePassPoint = 10 * FNL(BladePassFreq / rs("RPM")) + 20
        BladePassAdded = 0
        I = 1
        II = 1
        OctavesRS.MoveFirst()
        Do Until OctavesRS.Eof
            ' XX depends on the band centre, BW and RefDia3; D1 below has the same form with DIA,
            ' so the two cancel when the diameters match.
            XX = 10 * FNL(1 + (1125 / (3.1416 * OctavesRS("CF") * BW * RefDia3)) ^ 1.88)
            ' The speed, size and bandwidth terms are removed so levels from the test can be
            ' placed on the speed-normalised HF1 axis.
            PWLC(II) = SPL(I) - 40 * FNL(rs("RPM") / 1000) - 70 * FNL(RefDia3 / 20) - 10 * FNL(OctavesRS("BW")) + XX
            PWLA(II) = SPLA(I) - 40 * FNL(rs("RPM") / 1000) - 70 * FNL(RefDia3 / 20) - 10 * FNL(OctavesRS("BW")) + XX
            ' The blade-pass point is added once, in the first band whose UF exceeds it, placed
            ' before or after the band centre to keep HF1 ascending; the extra slot copies the
            ' band's levels and II steps twice.
            If BladePassFreq < OctavesRS("UF") And BladePassAdded <> 1 Then
                If BladePassFreq < OctavesRS("CF") Then
                    HF1(II) = BladePassPoint
                    HF1(II + 1) = 10 * FNL(OctavesRS("CF") / rs("RPM")) + 20
                    PWLC(II + 1) = PWLC(II)
                    PWLA(II + 1) = PWLA(II)
                Else
                    HF1(II) = 10 * FNL(OctavesRS("CF") / rs("RPM")) + 20
                    HF1(II + 1) = BladePassPoint
                    PWLC(II + 1) = PWLC(II)
                    PWLA(II + 1) = PWLA(II)
                End If
                II = II + 1
                BladePassAdded = 1
            Else
                HF1(II) = 10 * FNL(OctavesRS("CF") / rs("RPM")) + 20
            End If
            II = II + 1
            I = I + 1
            OctavesRS.MoveNext()
        Loop
        Y1 = 0.0
        Y2 = 0.0
        Y12 = 0.0
        Y22 = 0.0
        Dim XQ As Integer
        Dim YY As Single
        Dim YD As Single
        ' Least-squares line through the last six points; x of 1 to 6 with y = 2x gives A2 = (147
        ' - 182) / (73.5 - 91) = 2 and B2 = 0.
        For XQ = II - 6 To II - 1
            Y1 = HF1(XQ) + Y1
            Y2 = PWLC(XQ) + Y2
            Y22 = HF1(XQ) ^ 2 + Y22
            Y12 = HF1(XQ) * PWLC(XQ) + Y12
        Next XQ
        A2 = ((Y1 * Y2 / 6) - Y12) / ((Y1 ^ 2 / 6) - Y22)
        X2 = Y1 / 6
        YM = Y2 / 6
        B2 = YM - (A2 * X2)
        ' The C curve is extended to where its trend line reaches zero level.
        HF1(II) = 0 - (B2 / A2)

        Y2 = 0.0
        Y12 = 0.0
        For XQ = II - 6 To II - 1
            Y2 = PWLA(XQ) + Y2
            Y12 = HF1(XQ) * PWLA(XQ) + Y12
        Next XQ
        A2 = ((Y1 * Y2 / 6) - Y12) / ((Y1 ^ 2 / 6) - Y22)
        B2 = Y2 / 6 - (A2 * X2)
        ' The A curve gets its own trend value at that same extended point, reusing the x sums.
        PWLA(II) = (HF1(II) * A2) + B2
        ' Point 0 sits at axis zero with the first point's levels, so positions below the first
        ' band read a flat level.
        HF1(0) = 0
        PWLC(0) = PWLC(1)
        PWLA(0) = PWLA(1)
        XQ = 0
        OctavesRS.MoveFirst()
        Do Until OctavesRS.Eof
            ' HF2 is the same axis at the duty speed Nc, indexed from 0.
            HF2(XQ) = 10 * FNL(OctavesRS("CF") / Nc) + 20
            XQ = XQ + 1
            OctavesRS.MoveNext()
        Loop
        ' Picks where the interpolation starts by comparing the first duty position with the first
        ' tested one.
        If HF2(0) > HF1(1) And HF2(1) < HF1(2) Then
            XQ = 2
            I = 0
        ElseIf HF2(0) > HF1(1) Then
            XQ = 1
            I = 0
            Do Until HF1(XQ) > HF2(0)
                XQ = XQ + 1
            Loop
        ElseIf HF2(0) = HF1(1) Then
            XQ = 0
            I = 0
        ElseIf HF2(0) < HF1(1) Then
            XQ = 2
            I = 0
            ' Duty positions below the first tested one copy the point-0 levels.
            Do Until HF2(I) > HF1(1)
                A1(I) = PWLC(0)
                B1(I) = PWLA(0)
                I = I + 1
            Loop
        End If
        ' For each duty position up to index 23, XQ moves forward to the segment with HF1(XQ - 1)
        ' < HF2(I) <= HF1(XQ) and both curves are read off the line through its ends; XQ is not
        ' reset because HF2 ascends, and YY 0 is replaced by 1 to avoid dividing by zero.
        Do Until I > 23
            Do Until XQ > 26
                If XQ > 0 Then
                    If HF1(XQ - 1) < HF2(I) And HF1(XQ) >= HF2(I) Then Exit Do
                End If
                XQ = XQ + 1
            Loop
            YY = HF1(XQ) - HF1(XQ - 1)
            If YY = 0 Then YY = 1
            YD = (PWLC(XQ) - PWLC(XQ - 1)) / YY
            XE = (PWLA(XQ) - PWLA(XQ - 1)) / YY
            R1 = PWLC(XQ) - (YD * HF1(XQ))
            R2 = PWLA(XQ) - (XE * HF1(XQ))
            A1(I) = (YD * HF2(I)) + R1
            B1(I) = (XE * HF2(I)) + R2
            I = I + 1
        Loop
        ' Fraction of the way from PS1 to PS2; PS1 2, PS2 4 and Px 3 give 0.5, so A1 80 and B1 90
        ' give C1 85.
        IBL = (PS1 - Px) / (PS1 - PS2)
        XQ = 0
        OctavesRS.MoveFirst()
        Do Until OctavesRS.Eof
            C1 = A1(XQ) - (IBL * (A1(XQ) - B1(XQ)))
            D1 = 10 * FNL(1 + (1125 / (3.1416 * OctavesRS("CF") * BW * DIA)) ^ 1.88)
            ' Adds back the speed and size terms using Nc and DIA, turning the reference-fan level
            ' into the duty fan's.
            PSWLA(XQ) = C1 + 40 * FNL(Nc / 1000) + 70 * FNL(DIA / 20) + 10 * FNL(OctavesRS("BW")) - D1
            'UPPER OCTAVES TRIPLED TO GIVE A BROADISH SPIKE
            If (XQ + 1) / 3 = Int((XQ + 1) / 3) Then
                Dim AS1 As Double
                Dim AS2 As Single
                ' Energy sum of the current band and the two before it, reached only at XQ 2, 5, 8
                ' and so on.
                AS1 = 10 * FNL(10 ^ (PSWLA(XQ) / 10) + 10 ^ (PSWLA(XQ - 1) / 10) + 10 ^ (PSWLA(XQ - 2) / 10))
                ' Rounds half up: 84.5 gives 85 and 84.49 gives 84.
                If (AS1 - Int(AS1) >= 0.5) Then
                    AS2 = Int(AS1) + 1
                Else
                    AS2 = Int(AS1)
                End If
                ' XQ 5 writes index (5 - 2) / 3 = 1.
                SoundInformationInlet((XQ - 2) / 3) = "   " & Int(Str(AS2))
                PSWL((XQ - 2) / 3) = Str(AS2)
            End If
            XQ = XQ + 1
            OctavesRS.MoveNext()
        Loop
    End Sub
    ''' <summary>
    ''' Writes one text row per listed fan into FanSelection and its details into the same row of
    ''' FanInformation, starting at index 0.
    ''' </summary>
    Sub FanSelect(DriveLetter As String, FanSelection As Object, ByVal FanInformation(,) As Object)
        Dim counter1 As Integer
        Dim IV As Integer = 0
        VIVMKR = 0
        Dim Absorbed As Single
        Dim rs As Recordset
        Dim rs2 As Recordset
        Dim Classi_rpm As Single, Classii_rpm As Single, Classiii_rpm As Single
        Dim SRMIN As Single, SRMAX As Single
        Dim DATPTS As Integer
        Dim FanSpeedClass As String
        Dim FanSpeedLimit As Object
        Dim QK As Single
        Dim SRCalc As Single
        ' CFM 4005, SP 1 and density 0.0749 give 1; the query keeps fans whose SR_Min to SR_Max
        ' range holds this value.
        SRCalc = (4005 / CFM) ^ 2 * SP * (0.0749 / density)
        SRA = ((4005 / CFM) ^ 2) * SP * (0.0749 / density)

        ' Single quotes in the fan type are doubled so the text stays inside its SQL literal.
        rs = GetRecordset(String.Format("select * from fandat_s where SR_Min<={0} and SR_Max>={1} and [model type] = '{2}' and Active='Yes' order by Dia asc", SRCalc, SRCalc, Replace(Trim(FanTypeGlobal), "'", "''")))

        'fan parameters will need to be read from the returned fan database records as follows

        If rs.Eof And rs.Bof Then
            ' With no match, nothing is written to either output.
            Exit Sub
        End If

        rs.MoveFirst()
        Do Until rs.Eof
            FSIZE = rs("FanSize")
            TESTRPM = rs("BaseRPM")
            SRMIN = rs("SR_min")
            SRMAX = rs("SR_max")
            DATPTS = rs("DataPoints")
            REF = rs("Ref")
            DIA = rs("Dia")
            RefDia = rs("RefDia")
            RefDia2 = rs("RefDia2")
            RefDia3 = rs("RefDia3")
            Classi_rpm = rs("ClassI_RPM")
            Classii_rpm = rs("ClassII_RPM")
            Classiii_rpm = rs("ClassIII_RPM")
            ' Curve points go into FanCFM, FanHP and FanSP from index 1 in descending CFM, and
            ' ARRCTR gets the number loaded.
            rs2 = GetRecordset("select * from fandat_d where Ref = " & REF & " and [model type] = '" & Replace(Trim(FanTypeGlobal), "'", "''") & "' order by CFM desc")
            counter1 = 1
            rs2.MoveFirst()
            Do Until rs2.Eof
                FanCFM(counter1) = rs2("CFM")
                FanHP(counter1) = rs2("BHP")
                FanSP(counter1) = rs2("SP")
                rs2.MoveNext()
                If rs2.Eof Then
                    Exit Do
                End If
                counter1 = counter1 + 1
            Loop
            ARRCTR = counter1
            ' PWV, FFAIL, Nc, HPa and SEa are read after this call.
            If DrMkr = 1 Then
                Call DDSpline()
            Else
                Call Spline()
            End If
            ' PWV above 105 skips this fan, below 50 ends the scan of all remaining fans, and 50
            ' to 105 goes on to the checks.
            If PWV > 105 Then
            ElseIf PWV < 50 Then
                Exit Do
            Else


                If FFAIL <> True Then

                    ' A speed above the Class III limit skips the fan through NextFan.
                    If Nc <= Classi_rpm Then
                        ' Limits 1000, 1400 and 1800 with Nc 1200 give class "2" and limit 1400.
                        FanSpeedClass = "1"
                        FanSpeedLimit = Classi_rpm
                    ElseIf Nc <= Classii_rpm Then
                        FanSpeedClass = "2"
                        FanSpeedLimit = Classii_rpm
                    ElseIf Nc <= Classiii_rpm Then
                        FanSpeedClass = "3"
                        FanSpeedLimit = Classiii_rpm
                    Else
                        GoTo NextFan
                    End If
                    ' Absorbed grows HPa by a fraction that depends only on HPa; HPa 1 gives QK
                    ' about 0.0947 and Absorbed about 1.095. HPa must be above zero for the
                    ' divisions and Log.
                    QK = 0.0393617 + (0.13309 / HPa) - (0.0778 / (HPa * Math.Sqrt(HPa))) - (0.0105 * (Math.Log(HPa) / HPa ^ 2))
                    Absorbed = (1 + QK) * HPa
                    Dim RPMText As Object
                    Dim HPText As Object
                    Dim SEText As Object

                    RPMText = Format(Nc, "#####")
                    HPText = Format(HPa, "####.00")
                    SEText = Format(SEa * 100, "###.0")
                    Dim DriveHP As Single
                    ' DriveHP is Single, so the formatted text is turned back into a number rounded
                    ' to two places.
                    DriveHP = Format(Val(Absorbed), "####.##")
                    Dim WorkRPM As String
                    WorkRPM = Trim(Str(RPMText))
                    Dim WorkHP As String
                    WorkHP = Trim(Str(HPText))
                    Dim WorkSE As String
                    WorkSE = Trim(Str(SEText))
                    Dim WorkMaxRPM As String
                    WorkMaxRPM = Trim(Str(FanSpeedLimit))
                    Dim WorkBHP As String
                    ' DrMkr 1 leaves the drive HP column blank.
                    If DrMkr = 1 Then
                        WorkBHP = "       "
                    Else
                        WorkBHP = Trim(Str(DriveHP))
                    End If
                    FSIZE = Trim(FSIZE)
                    Dim WorkWidth As String
                    WorkWidth = Format(Int(PWV), "###")
                    ' Fixed runs of spaces line the values up into columns.
                    FanSelection(IV) = " " & FSIZE & "     " & WorkRPM & "      " & WorkMaxRPM & "     " & WorkHP & "   " & WorkBHP & "   " & WorkSE & "      " & FanSpeedClass & "      " & WorkWidth
                    FanInformation(IV, 0) = rs("PK")
                    FanInformation(IV, 1) = FSIZE
                    ' Columns 2 and 3 both hold the formatted duty speed.
                    FanInformation(IV, 2) = RPMText
                    FanInformation(IV, 3) = RPMText
                    FanInformation(IV, 4) = FanSpeedClass
                    FanInformation(IV, 5) = FanSpeedLimit
                    FanInformation(IV, 6) = HPText
                    If Trim(DriveHP) = "" Then DriveHP = 0
                    FanInformation(IV, 7) = DriveHP
                    FanInformation(IV, 8) = SEText
                    FanInformation(IV, 9) = rs("type")
                    FanInformation(IV, 10) = WorkWidth
                    FanInformation(IV, 11) = rs("model")
                    ' IV counts only listed fans, so FanSelection and FanInformation need room for
                    ' every fan that passes.
                    IV = IV + 1
                End If
            End If
' Reached both by falling through and from a speed above every class limit.
NextFan:
            rs.MoveNext()
        Loop
    End Sub
    ''' <summary>
    ''' Every query in this class goes through the shared FanDataDb instance.
    ''' </summary>
    Private Shared Function GetRecordset(query As String) As Recordset
        Return FanDataDb.Instance.GetRecordset(query)
    End Function

End Class
