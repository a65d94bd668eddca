' Sizes and rates a fan for a given airflow, static pressure, altitude and temperature, and
' dispatches sound calculations by fan type. FAN is the entry point: it copies its inputs into
' class fields, derives air density, percent width and per-fan CFM, reports range problems through
' ShowMessage without stopping, and fixes a speed. It then hands a 201-element result array to
' FanSelect or FanRate. FanRate reads the size's limits from fandat_s, loads curve points from
' fandat_d into FanCFM, FanHP and FanSP, calls DDSpline or Spline, and writes one formatted row
' into FanSelection(0) and row 0 of FanInformation. Most values pass between methods through
' shared class fields rather than parameters, so FAN must run before FanRate.
Imports System.Math
Imports Altaria.MIS.Tools.FanSelection.Data

Partial Public Class Fan

    ''' <summary>
    ''' When True, which is the default, validation messages are written to the console instead of a
    ''' message box, so no dialog appears.
    ''' </summary>
    Public Property SkipMessages As Boolean = True

    Private Sub ShowMessage(message As String, style As MsgBoxStyle, title As String)
        If Not SkipMessages Then
            MsgBox(message, style, title)
        Else
            System.Console.WriteLine($"Fan Validation: {message}")
        End If
    End Sub
    ''' <summary>
    ''' Integer codes such as vbCritical convert to MsgBoxStyle, and the title is fixed.
    ''' </summary>
    Private Sub ShowMessage(message As String, code As Integer)
        ShowMessage(message, code, "ELI Fan Selection")
    End Sub

    ''' <summary>
    ''' Leaves FanSelection and FanInformation untouched if the size is not found, the ratio is out
    ''' of range, the width is outside 50 to 105 or the speed exceeds class III. DriveLetter is not
    ''' read here.
    ''' </summary>
    Public Sub FanRate(DriveLetter As String, FanSelection As Object, FanInformation As Object(,))
        Dir("C:\ACE\DATA\FILEPATH.FIL", vbNormal)
        Dim rst As [Shared].Recordset = GetRecordset("select * from fandat_s")
        Dim SRMIN As Single, SRMAX As Single
        ' VIVMKR is 1 only for the exact, case-sensitive text "Yes".
        If (String.Format("{0}", InletVanesGlobal) = "Yes") Then
            VIVMKR = 1
        Else
            VIVMKR = 0
        End If
        Dim DATPTS As Integer
        Dim SizeFound As Integer = 0
        rst.MoveFirst()
        Dim RC1 As Single
        Dim RC2 As Single
        Dim RC3 As Single
        While (Not rst.Eof)
            ' The first row matching both size and type wins. If none match, SizeFound stays 0
            ' and nothing is reported.
            If rst.Item("FanSize") = Trim(FanSizeGlobal) And rst.Item("model type") = Trim(FanTypeGlobal) Then
                TESTRPM = rst.Item("BaseRPM")
                SRMIN = rst.Item("SR_min")
                SRMAX = rst.Item("SR_max")
                DATPTS = rst.Item("DataPoints")
                REF = rst.Item("Ref")
                DIA = rst.Item("Dia")
                RefDia = rst.Item("RefDia")
                RefDia2 = rst.Item("RefDia2")
                RefDia3 = rst.Item("RefDia3")
                RC1 = rst.Item("ClassI_RPM")
                RC2 = rst.Item("ClassII_RPM")
                RC3 = rst.Item("ClassIII_RPM")
                FSIZE = rst.Item("FanSize")
                SizeFound = 1
                ' Leaving the loop keeps rst on the matched row, and the PK, type and model reads
                ' further down depend on that.
                Exit While
            End If
            rst.MoveNext()
        End While

        Dim SRCalc As Single
        ' The ratio is normalised to 4005 CFM, 1 inWC and standard density. For example, 8010 CFM
        ' at SP 2 with Density 0.0749 gives (0.5)^2 × 2 × 1 = 0.5.
        SRCalc = ((4005 / CFM) ^ 2 * SP * (0.0749 / Density))
        Dim FC As Integer
        Dim FanSpeedClass As String
        Dim FanSpeedLimit As Object
        Dim Absorbed As Single
        Dim RPMText As Object
        Dim HPText As Object
        Dim SEText As Object
        Dim DriveHP As Single
        ' SRA holds the same ratio in a class field, while SRCalc is the copy tested against
        ' SR_min and SR_max.
        SRA = ((4005 / CFM) ^ 2 * SP * (0.0749 / Density))
        If SizeFound <> 0 Then
            ' Both bounds are inclusive. Outside them the sub ends without a message and
            ' FanSelection stays empty.
            If Not (SRMIN > SRCalc Or SRMAX < SRCalc) Then
                ' Reads the curve points for the matched Ref, highest CFM first, and doubles any
                ' quotes in the type so it stays a valid SQL literal.
                Dim rst1 As [Shared].Recordset = GetRecordset($"select * from fandat_d where [Model type] ='{Replace(Trim(FanTypeGlobal), "'", "''")}' and Ref = {REF} order by CFM desc")
                FC = 1
                rst1.MoveFirst()
                While (Not rst1.Eof)
                    FanCFM(FC) = rst1.Item("CFM")
                    FanHP(FC) = rst1.Item("BHP")
                    FanSP(FC) = rst1.Item("SP")
                    rst1.MoveNext()
                    ' Exiting before the increment leaves FC equal to the number of rows read, so
                    ' 12 rows give FC = 12 and ARRCTR is the point count.
                    If rst1.Eof Then
                        Exit While
                    End If
                    FC = FC + 1
                End While

                ARRCTR = FC
                ' DrMkr is 1 when FAN chose a fixed speed. Otherwise FAN set Nc to 0, and Nc is
                ' read again after Spline.
                If DrMkr = 1 Then
                    DDSpline()
                Else
                    Spline()
                End If

                If FFAIL = True Then
                    ShowMessage("Convergence error - check inputs", vbCritical)
                    Exit Sub
                End If
                If Not (PWV > 105 Or PWV < 50) Then
                    ' Picks the first class whose RPM limit is at or above Nc. With RC1 1000, RC2
                    ' 1400 and Nc 1175, the class is "2" and the limit is 1400.
                    If Nc <= RC1 Then
                        FanSpeedClass = "1"
                        FanSpeedLimit = RC1
                    ElseIf Nc <= RC2 Then
                        FanSpeedClass = "2"
                        FanSpeedLimit = RC2
                    ElseIf Nc <= RC3 Then
                        FanSpeedClass = "3"
                        FanSpeedLimit = RC3
                    Else
                        ShowMessage("Fan speed exceeds maximum class limits. Please select a larger size.", vbCritical)
                        Exit Sub
                    End If

                    Dim QK As Single
                    ' This is a loss factor on HPa. HPa must be positive for the division and for
                    ' Log, which is the natural log from System.Math. For HPa 10 it gives 0.03936
                    ' + 0.01331 − 0.00246 − 0.00024 ≈ 0.0500, so Absorbed ≈ 10.50.
                    QK = 0.0393617 + 0.13309 / HPa - 0.0778 / (HPa * Sqrt(HPa)) - 0.0105 * (Log(HPa) / (HPa ^ 2))

                    Absorbed = (1 + QK) * HPa
                    RPMText = Format(Nc, "#####")
                    HPText = Format(HPa, "####.00")
                    SEText = Format(SEa * 100, "###.0")
                    ' Format rounds to two decimals, and the text converts back into the Single.
                    DriveHP = Format(Val(Absorbed), "####.##")

                    Dim WorkRPM As String = Trim(Str(RPMText))
                    Dim WorkHP As String = Trim(Str(HPText))
                    Dim WorkSE As String = Trim(Str(SEText))
                    Dim WorkMaxRPM As String = Trim(Str(FanSpeedLimit))
                    Dim WorkBHP As String
                    ' Fixed-speed selections leave the drive horsepower column blank in the row
                    ' text.
                    If DrMkr = 1 Then
                        WorkBHP = "       "
                    Else
                        WorkBHP = Trim(Str(DriveHP))
                    End If
                    Dim WorkWidth As String = Format(Int(PWV), "###")
                    ' The row is built by concatenation with literal spaces, so column positions
                    ' depend on the length of each field.
                    FanSelection(0) = " " & FSIZE & "     " & WorkRPM & "      " & WorkMaxRPM & "     " & WorkHP & "   " & WorkBHP & "   " & WorkSE & "      " & FanSpeedClass & "      " & WorkWidth
                    ' rst is still on the fandat_s row matched above.
                    FanInformation(0, 0) = rst.Item("PK")
                    FanInformation(0, 1) = FSIZE
                    FanInformation(0, 2) = RPMText
                    FanInformation(0, 3) = RPMText
                    FanInformation(0, 4) = FanSpeedClass
                    FanInformation(0, 5) = FanSpeedLimit
                    FanInformation(0, 6) = HPText
                    If Trim(DriveHP) = "" Then DriveHP = 0
                    FanInformation(0, 7) = DriveHP
                    FanInformation(0, 8) = SEText
                    FanInformation(0, 9) = rst.Item("type")
                    FanInformation(0, 10) = WorkWidth
                    FanInformation(0, 11) = rst.Item("model")
                    ' Static pressure is scaled to standard air. At 0 ft and 70 °F the density
                    ' ratio is about 1.
                    FanInformation(0, 12) = Format((PS * (0.0749 / Density)), "##.00")
                    ' WorkHP is text holding HPa; the product relies on VB's implicit
                    ' string-to-number conversion.
                    FanInformation(0, 13) = Format((WorkHP * (0.0749 / Density)), "##.00")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the FanSelection array, indices 0 to 200, after FanSelect or FanRate fills it. Range
    ''' checks only report and never stop the run.
    ''' </summary>
    Public Function FAN(DriveLetter As String, CFMInput As Single, TSPInput As Single, OperatingTempInput As Single, AltitudeInput As Single, WheelMatInput As String, FanTypeInput As String, FanModelInput As String, FanSpeedInput As String, PerWidthInput As String, InletVanesInput As String, SoundInput As String, FanInformation As Object(,), FanQty As Single) As Object
        Dim FanSelection(200) As Object
        PS = TSPInput
        SP = TSPInput
        Temperature = OperatingTempInput
        Altitude = AltitudeInput
        InletVanesGlobal = InletVanesInput
        FanTypeGlobal = FanTypeInput
        FanSizeGlobal = FanModelInput

        ' These class fields are cleared so that results from an earlier call are not reused.
        FSC = Nothing
        NCC = Nothing
        NCK = Nothing
        FCC = Nothing
        MSC = Nothing
        HPQ = Nothing
        HPD = Nothing
        SEC = Nothing
        BTP = Nothing
        PWC = Nothing
        MDL = Nothing

        Dim PSM As Double
        ' Computes pressure in psia from altitude in feet; Density then follows from the gas law
        ' with °F + 459.7. At 0 ft and 70 °F, 2.036 × 14.697 / (0.7543 × 529.7) ≈ 0.0749, which is
        ' the standard value the ratios in FanRate divide by.
        PSM = 14.69692 - 0.0005316661 * Altitude + 0.000000007489689 * Altitude ^ 2
        Density = 2.036 * PSM / (0.7543 * (Temperature + 459.7))
        PWV = PerWidthInput
        ' Rounds half up to a whole percent, so 72.4 becomes 72 and 72.5 becomes 73.
        If Int(PWV) <> PWV Then
            If PWV - Int(PWV) < 0.5 Then
                PWV = Int(PWV)
            Else
                PWV = Int(PWV + 1)
            End If
        End If
        ' This is CFM per 100% width: 20000 CFM at 80% width gives 25000.
        CFM = CFMInput * 100 / PWV
        SCF = 1.05 - (0.0005 * PWV)

        ' Only the first failing check of this nested chain of pressure, CFM, altitude and
        ' temperature is reported.
        If PS > 10 Or PS < 0.1 Then
            ShowMessage("Static Pressure must be between .1 and 10 inWC", vbCritical)
        Else
            If (CFM > 100000) Or (CFM < 500) Then
                ShowMessage("CFM must be between 500 and 100,000", vbCritical)
            Else
                If (Altitude > 10000) Or (Altitude < -500) Then
                    ShowMessage("Altitude must be between -500 and 10,000 feet", vbCritical)
                Else
                    If Temperature > 200 Or Temperature < 0 Then
                        ShowMessage("Temperature must be between 0 and 200 deg. F", vbCritical)
                    End If
                End If
            End If
        End If

        If FanModelInput = "" Then
            ShowMessage("Please enter a fan type", vbCritical)
        End If

        If WheelMatInput = "Steel" And FanTypeInput = "ELPF" Then
            ShowMessage("ELPF fans are available in aluminum only", vbCritical)
        End If

        ' Any type containing "DW" is reported when the width is anything other than exactly 100.
        If (PWV <> 100 And InStr(FanTypeInput, "DW") <> 0) Then
            ShowMessage("HOUSED FANS MUST HAVE FULL WIDTH WHEEL", vbCritical)
        End If

        If (PWV > 105 Or PWV < 50) Then
            ShowMessage("BLADE WIDTH MUST BE A NUMBER BETWEEN 50 AND 105!", vbCritical)
        End If

        ' Speed is matched by substring, so text such as "1775 RPM" works. Anything else gives Nc
        ' 0 and DrMkr 0.
        If InStr(FanSpeedInput, "1775") <> 0 Then
            Nc = 1775
            DrMkr = 1
        Else
            If InStr(FanSpeedInput, "1175") <> 0 Then
                Nc = 1175
                DrMkr = 1
            Else
                If InStr(FanSpeedInput, "875") <> 0 Then
                    Nc = 875
                    DrMkr = 1
                Else
                    If InStr(FanSpeedInput, "3550") <> 0 Then
                        Nc = 3550
                        DrMkr = 1
                    Else
                        Nc = 0
                        DrMkr = 0
                    End If
                End If
            End If
        End If

        ' CFM is recomputed per fan here, replacing the value set above; the range check
        ' above ran on the total before this split. FanQty must be nonzero.
        CFM = ((Val(CFMInput) / Val(FanQty)) * 100 / PWV)
        SCF = 1.05 - (0.0005 * PWV)
        ' The comparison ignores case and surrounding spaces.
        If Trim(UCase(FanModelInput)) = "SELECT" Then
            Call FanSelect(DriveLetter, FanSelection, FanInformation)
            FAN = FanSelection
        Else
            Call FanRate(DriveLetter, FanSelection, FanInformation)
            FAN = FanSelection
        End If
    End Function

    ''' <summary>
    ''' Returns the base-10 logarithm, so X must be positive.
    ''' </summary>
    Public Function FNL(X As Object) As Object
        FNL = Log(X) / Log(10)
    End Function

    ''' <summary>
    ''' Copies the diameters and size into class fields, then picks the outlet routine by type, and
    ''' an unrecognised type computes nothing. The NCK parameter hides the class field of that name
    ''' inside this sub.
    ''' </summary>
    Public Sub SoundCalc(DriveLetter As String, InletSound As String, NCK As Single, FanType As String, SRef As Single,
                          SI_Outlet() As Object, SI_Inlet() As Object, Dia2 As Single, Fan_Size As Single,
                          RefDiaElite As Single, RefDiaElite2 As Single, RefDiaElite3 As Single, Fan_Quantity As Single)

        RefDia = RefDiaElite
        RefDia2 = RefDiaElite2
        RefDia3 = RefDiaElite3

        DIA = Dia2
        FSIZE = Fan_Size

        ' ELPF and QF match here ignoring case, but Optiline HE only matches exactly. The inlet
        ' branch below compares all three case-sensitively, so "elpf" gets outlet values only.
        If UCase(Trim(FanType)) = "ELPF" Then
            Call Soundcalc2(DriveLetter, NCK, FanType, SRef, SI_Outlet, SI_Inlet, Dia2, Fan_Size, Fan_Quantity)
        ElseIf UCase(Trim(FanType)) = "QF" Then
            Call Soundcalc4(DriveLetter, NCK, FanType, SRef, SI_Outlet, SI_Inlet, Dia2, Fan_Size, Fan_Quantity)
        ElseIf Trim(FanType) = "Optiline HE" Then
            Call Soundcalc7(DriveLetter, NCK, FanType, SRef, SI_Outlet, SI_Inlet, Dia2, Fan_Size, Fan_Quantity)
        End If
        ' InletSound must be exactly "YES". Optiline HE inlet sound reads its own table.
        If InletSound = "YES" Then
            If Trim(FanType) = "ELPF" Then
                If Trim(FanType) = "ELPF" Then
                    Call Soundcalc5(DriveLetter, NCK, FanType, SRef, SI_Outlet, SI_Inlet, Dia2, Fan_Size, Fan_Quantity)
                Else
                    Call Soundcalc3(DriveLetter, NCK, FanType, SRef, SI_Outlet, SI_Inlet, Dia2, Fan_Size, Fan_Quantity)
                End If
            ElseIf Trim(FanType) = "QF" Then
                Call Soundcalc6(DriveLetter, NCK, FanType, SRef, SI_Outlet, SI_Inlet, Dia2, Fan_Size, Fan_Quantity)
            ElseIf Trim(FanType) = "Optiline HE" Then
                Call Soundcalc8(DriveLetter, NCK, FanType, SRef, SI_Outlet, SI_Inlet, Dia2, Fan_Size, Fan_Quantity)
            End If
        End If
    End Sub

End Class
