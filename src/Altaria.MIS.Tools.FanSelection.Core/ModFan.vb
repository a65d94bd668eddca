' Fits cubic splines through a fan's tested pressure and power curves, after scaling them by fan
' laws to a target diameter. It then searches along the pressure curve for the point whose
' pressure-to-flow-squared ratio matches the duty. All inputs and outputs pass through the
' module's public fields, so callers must fill FanCFM, FanSP, FanHP, ARRCTR, DIA, RefDia, TESTRPM,
' CFM, SP, PS and Density before calling. DDSpline takes a fixed speed Nc and solves for PWV, SCF,
' power and efficiency. Spline takes PWV, SCF and SRA as given and solves for Nc. Both set FFAIL
' when the search does not settle within 50 steps.
Imports System.Math
Module ModFan
    ''' <summary>
    ''' X, FX and GX hold the diameter-scaled curve in reversed order. E, F and G are the sub-, main
    ''' and super-diagonals of the spline's tridiagonal system, and elimination overwrites them in
    ''' place.
    ''' </summary>
    Public X(20), FX(20), GX(20), E(20), F(20), G(20) As Double
    ''' <summary>
    ''' R and RH are the right-hand sides for pressure and power. AN and ANH receive the solved
    ''' spline coefficients that the evaluation terms read.
    ''' </summary>
    Public H(20), R(20), RH(20), AN(20), ANH(20) As Double
    Public FSC(20) As String
    Public NCC(20), NCK(20) As Double
    Public FCC(20) As String
    Public MSC(20), HPQ(20), HPD(20), SEC(20), PSS(20), SPL(24), SPLA(24) As Double
    Public PSWL(10), PSWLOutlet(10) As Double
    Public BTP(20) As Object
    Public PWC(10), MDL(10) As String
    Public Temperature, Altitude, SP, SRA, SCF, PWV As Double
    Public FSIZE, FTYPE As String
    Public FanTypeGlobal, InletVanesGlobal, FanSizeGlobal As Object
    Public GlobalReturnString, GlobalReturnFanSize, GlobalReturnNCS, GlobalReturnNCA, GlobalReturnClass As Object
    Public GlobalreturnMaxrpm, GlobalreturnHPS, GlobalreturnDr_Hp, GlobalreturnSES, GlobalreturnType As Object
    Public GlobalreturnPWVST, GlobalreturnModel As Object
    Public REF, SRef As Integer
    Public DIA, RefDia, RefDia2, RefDia3 As Double
    Public VIVMKR As Integer
    Public VER, MFR As String
    Public AmcaCert As Boolean
    Public HPa, SEa, PS, CFM As Double
    ''' <summary>
    ''' Index of the last curve point. The arrays hold 21 entries, so it can be at most 20, and
    ''' G(ARRCTR - 2) needs it to be at least 2.
    ''' </summary>
    Public ARRCTR As Integer
    Public Density As Double
    Public MINCFM As Object
    Public xl(100), YL(100), ZL(100) As Double
    ''' <summary>
    ''' Tested curve at RefDia and TESTRPM, indexed 0 to ARRCTR. The splines read it in reverse, so
    ''' index ARRCTR becomes X(0).
    ''' </summary>
    Public FanCFM(20), FanHP(20), FanSP(20) As Double
    Public GRAPH_Q(50), GRAPH_Ps(50), GRAPH_HP(50) As Double
    Public TESTRPM, HP, Nc As Double
    ''' <summary>
    ''' Set True when a search runs past 50 steps. HP, HPa and SEa are then left as they were.
    ''' </summary>
    Public FFAIL As Boolean
    Public DrMkr As Integer
    Public DRV As String

    ''' <summary>
    ''' Expects Nc to be set already, and derives PWV from each trial flow instead of reading it.
    ''' </summary>
    Sub DDSpline()
        Dim J As Integer
        Dim minindex, leftindex As Integer
        Dim loopexit As Integer
        Dim X1 As Double
        Dim f1l, f1r, RHS As Double
        Dim t3r, t3l, t4r, t4l As Double
        Dim tpl, tpr As Double
        Dim SU, SL As Double
        Dim Y, flag, SPfan As Double

        FFAIL = False
        ' Fan laws scale the curve to DIA: flow by the cube, pressure by the square and power by
        ' the fifth power of the diameter ratio. With DIA/RefDia = 2, a point of 1000 CFM, 1.5
        ' pressure and 2 HP becomes 8000, 6 and 64.
        For J = 0 To ARRCTR
            X(ARRCTR - J) = FanCFM(J) * (DIA / RefDia) ^ 3
            FX(ARRCTR - J) = FanSP(J) * (DIA / RefDia) ^ 2
            GX(ARRCTR - J) = FanHP(J) * (DIA / RefDia) ^ 5
        Next J

        ' Builds one row per interior point J. The gaps on each side go off the diagonal and twice
        ' their sum goes on it. Six times the difference of the neighbouring slopes goes on the
        ' right, for pressure and power alike.
        For J = 1 To ARRCTR - 1
            E(J - 1) = X(J) - X(J - 1)
            F(J - 1) = 2 * (X(J + 1) - X(J - 1))
            G(J - 1) = X(J + 1) - X(J)
            f1l = 6 / (X(J + 1) - X(J)) * (FX(J + 1) - FX(J)) : f1r = 6 / (X(J) - X(J - 1)) * (FX(J - 1) - FX(J))
            R(J - 1) = f1l + f1r
            tpl = 6 / (X(J + 1) - X(J)) * (GX(J + 1) - GX(J)) : tpr = 6 / (X(J) - X(J - 1)) * (GX(J - 1) - GX(J))
            RH(J - 1) = tpl + tpr
        Next J

        ' Zeroing the outer off-diagonal entries closes the system at both ends.
        E(0) = 0 : G(ARRCTR - 2) = 0
        ' Forward elimination turns each sub-diagonal entry into a multiplier and reduces the next
        ' diagonal. R and RH are reduced with these same multipliers below, so this loop must run
        ' first.
        For J = 1 To ARRCTR - 1
            E(J) = E(J) / F(J - 1)
            F(J) = F(J) - E(J) * G(J - 1)
        Next J

        For J = 1 To ARRCTR - 1
            R(J) = R(J) - E(J) * R(J - 1)
        Next J

        For J = 1 To ARRCTR - 1
            RH(J) = RH(J) - E(J) * RH(J - 1)
        Next J

        AN(ARRCTR - 2) = R(ARRCTR - 2) / F(ARRCTR - 2)

        ' Back substitution from the last row yields the coefficients. ANH repeats it with the
        ' power right-hand side.
        For J = ARRCTR - 2 To 0 Step -1
            AN(J) = (R(J) - G(J) * AN(J + 1)) / F(J)
        Next J
        ANH(ARRCTR - 2) = RH(ARRCTR - 2) / F(ARRCTR - 2)
        For J = ARRCTR - 2 To 0 Step -1
            ANH(J) = (RH(J) - G(J) * ANH(J + 1)) / F(J)
        Next J


        ' Bisection state: SL is the upper bound, just below the second-to-last curve flow. Y is
        ' the last point taken on the SU side, and it starts with X1 at 20% of FanCFM(1).
        SU = 1 : SL = X(ARRCTR - 1) - 1
        Y = FanCFM(1) * 0.2
        X1 = FanCFM(1) * 0.2
        loopexit = 0
        Do While True
            ' Finds the interval holding X1. If no interval does, minindex keeps its previous
            ' value, which is 0 on the first pass.
            For J = 0 To ARRCTR - 1
                If (X1 >= X(J)) And (X1 < X(J + 1)) Then
                    minindex = J
                    Exit For
                End If
            Next J

            If minindex = 0 Then
                leftindex = 0
            Else
                leftindex = minindex - 1
            End If
            ' Cubic spline evaluation on [X(minindex), X(minindex+1)]: two cubic terms weighted by
            ' the coefficients, plus two linear terms that restore the end values.
            t3l = AN(leftindex) / (6 * (X(minindex + 1) - X(minindex))) *
               (X(minindex + 1) - X1) ^ 3
            t3r = AN(minindex) / (6 * (X(minindex + 1) - X(minindex))) *
             (X1 - X(minindex)) ^ 3
            t4l = (FX(minindex) / (X(minindex + 1) - X(minindex)) -
                 AN(leftindex) * (X(minindex + 1) - X(minindex)) / 6) *
                 (X(minindex + 1) - X1)
            t4r = (FX(minindex + 1) / (X(minindex + 1) - X(minindex)) -
                 AN(minindex) * (X(minindex + 1) - X(minindex)) / 6) *
                 (X1 - X(minindex))
            RHS = t3l + t3r + t4l + t4r
            ' Pressure over flow squared, scaled by 4005 squared, stays constant along a system
            ' curve. Matching it against SRA finds where the duty's system curve crosses the fan
            ' curve.
            SPfan = (4005 / X1) ^ 2 * RHS
            ' At fixed speed Nc, PWV is the percentage linking X1 to CFM. For example, Nc 1250, X1
            ' 8000, TESTRPM 1000 and CFM 10000 give 0.01, which inverts to 100.
            PWV = (Nc * X1 / (TESTRPM * CFM * 100.0)) ^ -1
            ' Duty ratio, with PWV scaling the flow and pressure corrected from Density to 0.0749.
            SRA = (4005 * PWV / (CFM * 100)) ^ 2 * SP * (0.0749 / Density)
            flag = SPfan - SRA
            loopexit = loopexit + 1
            If loopexit > 50 Then GoTo ConvergenceFailed
            If Not (Abs(flag) > 0.0001) Then
                Exit Do
            End If

            ' A residual with the opposite sign to SU halves X1 back toward Y. Otherwise X1 is
            ' recorded as Y and halved toward SL.
            If flag * SU < 0 Then
                SL = X1
                X1 = (X1 + Y) / 2
            Else
                Y = X1
                X1 = (X1 + SL) / 2
                SU = flag
            End If

        Loop
        If minindex = 0 Then
            leftindex = 0
        Else
            leftindex = minindex - 1
        End If
        ' Evaluates the same spline on the power curve at the converged X1, reusing the interval
        ' found in the last pass.
        tpl = ANH(leftindex) / (6 * (X(minindex + 1) - X(minindex))) *
    (X(minindex + 1) - X1) ^ 3
        tpr = ANH(minindex) / (6 * (X(minindex + 1) - X(minindex))) *
        (X1 - X(minindex)) ^ 3
        t4l = (GX(minindex) / (X(minindex + 1) - X(minindex)) -
            ANH(leftindex) * (X(minindex + 1) - X(minindex)) / 6) *
            (X(minindex + 1) - X1)
        t4r = (GX(minindex + 1) / (X(minindex + 1) - X(minindex)) -
            ANH(minindex) * (X(minindex + 1) - X(minindex)) / 6) *
            (X1 - X(minindex))

        ' For example, PWV 100 gives an SCF of 1.0, and PWV 50 gives 1.025.
        SCF = 1.05 - 0.0005 * PWV
        HP = tpl + tpr + t4l + t4r
        ' Power scales by speed ratio cubed, and by Density over 0.0749.
        HPa = ((Nc / TESTRPM) ^ 3) *
           (Density / 0.0749) * HP * (SCF ^ 3) * (PWV / 100.0)
        ' 6356 is the usual constant relating CFM times inches of water to horsepower, so SEa is a
        ' fractional static efficiency.
        SEa = CFM * PS / (6356.0 * HPa)
        Exit Sub
ConvergenceFailed:
        FFAIL = True


        Exit Sub
    End Sub
    ''' <summary>
    ''' Runs the same fit and search as DDSpline, but PWV, SCF and SRA must already be set. Here the
    ''' speed Nc is the output rather than an input.
    ''' </summary>
    Sub Spline()
        Dim J As Integer
        Dim minindex, leftindex As Integer
        Dim loopexit As Integer
        Dim X1 As Double
        Dim f1l, f1r, RHS As Double
        Dim t3r, t3l, t4r, t4l As Double
        Dim tpl, tpr As Double
        Dim SU, SL As Double
        Dim Y, flag As Double

        FFAIL = False
        ' Nc is reset first, so a failed search leaves it 0 rather than a previous result.
        Nc = 0
        For J = 0 To ARRCTR
            X(ARRCTR - J) = FanCFM(J) * (DIA / RefDia) ^ 3
            FX(ARRCTR - J) = FanSP(J) * (DIA / RefDia) ^ 2
            GX(ARRCTR - J) = FanHP(J) * (DIA / RefDia) ^ 5
        Next J

        For J = 1 To ARRCTR - 1
            E(J - 1) = X(J) - X(J - 1)
            F(J - 1) = 2 * (X(J + 1) - X(J - 1))
            G(J - 1) = X(J + 1) - X(J)
            f1l = 6 / (X(J + 1) - X(J)) * (FX(J + 1) - FX(J)) : f1r = 6 / (X(J) - X(J - 1)) * (FX(J - 1) - FX(J))
            R(J - 1) = f1l + f1r
            tpl = 6 / (X(J + 1) - X(J)) * (GX(J + 1) - GX(J)) : tpr = 6 / (X(J) - X(J - 1)) * (GX(J - 1) - GX(J))
            RH(J - 1) = tpl + tpr
        Next J

        E(0) = 0 : G(ARRCTR - 2) = 0

        For J = 1 To ARRCTR - 1
            E(J) = E(J) / F(J - 1)
            F(J) = F(J) - E(J) * G(J - 1)
        Next J

        For J = 1 To ARRCTR - 1
            R(J) = R(J) - E(J) * R(J - 1)
        Next J

        For J = 1 To ARRCTR - 1
            RH(J) = RH(J) - E(J) * RH(J - 1)

        Next J

        AN(ARRCTR - 2) = R(ARRCTR - 2) / F(ARRCTR - 2)

        For J = ARRCTR - 2 To 0 Step -1
            AN(J) = (R(J) - G(J) * AN(J + 1)) / F(J)
        Next J

        ANH(ARRCTR - 2) = RH(ARRCTR - 2) / F(ARRCTR - 2)
        For J = ARRCTR - 2 To 0 Step -1
            ANH(J) = (RH(J) - G(J) * ANH(J + 1)) / F(J)
        Next J
        SU = 1 : SL = X(ARRCTR - 1) - 1
        Y = FanCFM(1) * 0.2
        X1 = FanCFM(1) * 0.2
        loopexit = 0
        Do While True
            For J = 0 To ARRCTR - 1
                If (X1 >= X(J)) And (X1 < X(J + 1)) Then
                    minindex = J
                    Exit For
                End If
            Next J
            If minindex = 0 Then
                leftindex = 0
            Else
                leftindex = minindex - 1
            End If
            t3l = AN(leftindex) / (6 * (X(minindex + 1) - X(minindex))) *
               (X(minindex + 1) - X1) ^ 3
            t3r = AN(minindex) / (6 * (X(minindex + 1) - X(minindex))) *
             (X1 - X(minindex)) ^ 3
            t4l = (FX(minindex) / (X(minindex + 1) - X(minindex)) -
                 AN(leftindex) * (X(minindex + 1) - X(minindex)) / 6) *
                 (X(minindex + 1) - X1)
            t4r = (FX(minindex + 1) / (X(minindex + 1) - X(minindex)) -
                 AN(minindex) * (X(minindex + 1) - X(minindex)) / 6) *
                 (X1 - X(minindex))
            RHS = t3l + t3r + t4l + t4r
            ' SRA is read as set by the caller and never changes during the search.
            flag = (4005 / X1) ^ 2 * RHS - SRA
            loopexit = loopexit + 1
            If loopexit > 50 Then GoTo ConvergenceFailed
            If Not (Abs(flag) > 0.0001) Then
                Exit Do
            End If
            If flag * SU < 0 Then
                SL = X1
                X1 = (X1 + Y) / 2
            Else
                Y = X1
                X1 = (X1 + SL) / 2
                SU = flag
            End If
        Loop
        If minindex = 0 Then
            leftindex = 0
        Else
            leftindex = minindex - 1
        End If
        tpl = ANH(leftindex) / (6 * (X(minindex + 1) - X(minindex))) *
        (X(minindex + 1) - X1) ^ 3
        tpr = ANH(minindex) / (6 * (X(minindex + 1) - X(minindex))) *
        (X1 - X(minindex)) ^ 3
        t4l = (GX(minindex) / (X(minindex + 1) - X(minindex)) -
            ANH(leftindex) * (X(minindex + 1) - X(minindex)) / 6) *
            (X(minindex + 1) - X1)
        t4r = (GX(minindex + 1) / (X(minindex + 1) - X(minindex)) -
        ANH(minindex) * (X(minindex + 1) - X(minindex)) / 6) *
            (X1 - X(minindex))

        ' Fan law for speed: the rpm at which the curve point X1 at TESTRPM would deliver CFM. For
        ' example, CFM 10000, X1 8000 and TESTRPM 1000 give 1250.
        Nc = CFM / X1 * TESTRPM
        HP = tpl + tpr + t4l + t4r
        HPa = ((Nc / TESTRPM) ^ 3) *
              (Density / 0.0749) * HP * (PWV / 100.0) * (SCF ^ 3)
        ' Unlike DDSpline, the flow in the efficiency is scaled by PWV / 100.
        SEa = CFM * PS * (PWV / 100) / (6356.0 * HPa)
        Exit Sub
ConvergenceFailed:
        FFAIL = True
        Exit Sub
    End Sub
End Module
