Imports System.IO
Imports Xunit

''' <summary>
''' Fan.FAN and the sound routines on Data/fan_data.db, for a duty of 10,000 CFM at 2 in. wg, 70 F,
''' sea level, full width and one fan unless a test says otherwise.
''' </summary>
Public Class FanTests

    ''' <summary>
    ''' Rates one duty and returns the grid FAN filled in place, so each test starts from an empty
    ''' table.
    ''' </summary>
    Private Shared Function RunFan(fan As Fan, fanType As String, model As String, Optional speed As String = "Belt drive", Optional pressure As Single = 2) As Object(,)
        ' 40 rows by 14 columns; rows past the last listed size stay Nothing.
        Dim info(39, 13) As Object
        fan.FAN("C", 10000, pressure, 70, 0, "Aluminum", fanType, model, speed, "100", "No", "YES", info, 1)
        Return info
    End Function

    ''' <summary>
    ''' A row counts as listed when its column 0 is set, whether or not FAN fills the rows one after
    ''' another.
    ''' </summary>
    Private Shared Function ListedRows(info As Object(,)) As List(Of Integer)
        Return Enumerable.Range(0, info.GetLength(0)).Where(Function(i) info(i, 0) IsNot Nothing).ToList()
    End Function

    <Theory>
    <InlineData("ELPF")>
    <InlineData("Optiline HE")>
    <InlineData("QF")>
    Public Sub SelectListsSeveralSizesWithinTheirClassSpeed(fanType As String)
        Dim info = RunFan(New Fan(), fanType, "Select")
        Dim rows = ListedRows(info)

        ' Column 3 must lie between 1 and the class limit in column 5, and column 8 between 40 and
        ' 85.
        Assert.True(rows.Count >= 3)
        For Each i In rows
            Assert.InRange(CDbl(info(i, 3)), 1, CDbl(info(i, 5)))
            Assert.InRange(CDbl(info(i, 8)), 40, 85)
        Next
    End Sub

    <Fact>
    Public Sub RatingAListedSizeGivesItsRowAloneAndASizeWithoutDataNothing()
        Dim selected = RunFan(New Fan(), "ELPF", "Select")
        ' Single fails if size 365 is missing from the selection or listed twice.
        Dim listed = ListedRows(selected).Single(Function(i) CStr(selected(i, 1)) = "365")
        Dim rated = RunFan(New Fan(), "ELPF", "365")

        Assert.Single(ListedRows(rated))
        For column = 0 To 11
            ' Only columns 0 to 11 are compared; columns 12 and 13 may differ between selecting
            ' and rating.
            Assert.Equal(selected(listed, column), rated(0, column))
        Next
        ' It turns under its Class I limit of 1300 rpm, so it is class 1 with that limit.
        Assert.Equal("1", CStr(rated(0, 4)))
        Assert.Equal(1300, CDbl(rated(0, 5)))
        ' A size with no rows in the data gives an all-Nothing grid rather than an error.
        Assert.Empty(ListedRows(RunFan(New Fan(), "ELPF", "366")))
    End Sub

    <Fact>
    Public Sub DirectDriveKeepsTheSpeedAndFindsTheWidth()
        Dim info = RunFan(New Fan(), "ELPF", "Select", "Direct drive - 1775RPM")
        Dim rows = ListedRows(info)

        Assert.NotEmpty(rows)
        For Each i In rows
            ' Under direct drive column 3 stays at the motor speed, and column 10 must fall
            ' between 50 and 105.
            Assert.Equal(1775, CDbl(info(i, 3)))
            Assert.InRange(CDbl(info(i, 10)), 50, 105)
        Next
    End Sub

    <Theory>
    <InlineData("Belt drive", 2)>
    <InlineData("Direct drive - 1775RPM", 3)>
    Public Sub TheCurveFitMeetsTheSplineEquationAtEveryRatedPoint(speed As String, pressure As Single)
        ' The returned grid is discarded; the test reads the spline state that FAN leaves in
        ' ModFan's shared fields.
        RunFan(New Fan(), "ELPF", "300", speed, pressure)
        ' AN(k - 1) and ANH(k - 1) are the second derivatives at point k; both end points have none.
        Dim second = Function(values As Double(), k As Integer) If(k = 0 OrElse k = ModFan.ARRCTR, 0, values(k - 1))
        Dim x = ModFan.X
        ' Two curves share the X points, each paired with its own second derivatives.
        For Each curve In {(ModFan.FX, ModFan.AN), (ModFan.GX, ModFan.ANH)}
            ' Only interior points carry the equation, so X runs from index 0 to ARRCTR.
            For k = 1 To ModFan.ARRCTR - 1
                ' This is the standard cubic spline condition, h(k-1)*M(k-1) +
                ' 2*(h(k-1)+h(k))*M(k) + h(k)*M(k+1) = 6*(slope right - slope left), with both end
                ' second derivatives at zero.
                Dim left = (x(k) - x(k - 1)) * second(curve.Item2, k - 1) + 2 * (x(k + 1) - x(k - 1)) * second(curve.Item2, k) +
                    (x(k + 1) - x(k)) * second(curve.Item2, k + 1)
                Dim right = 6 / (x(k + 1) - x(k)) * (curve.Item1(k + 1) - curve.Item1(k)) + 6 / (x(k) - x(k - 1)) * (curve.Item1(k - 1) - curve.Item1(k))
                ' The tolerance is absolute, so large Y values leave little room for rounding.
                Assert.Equal(right, left, 0.000000001)
            Next
        Next
    End Sub

    <Fact>
    Public Sub AnInputOutsideTheCheckedRangesIsReportedAndTheRunGoesOn()
        Dim output As New StringWriter()
        Dim console = System.Console.Out
        ' Console output is captured here and restored in Finally, so a failed assert cannot leave
        ' later tests writing into this buffer.
        System.Console.SetOut(output)
        Try
            ' 12 in. wg is outside the checked range; the message is printed, yet sizes are still
            ' listed.
            Dim info = RunFan(New Fan(), "ELPF", "Select", pressure:=12)
            Assert.NotEmpty(ListedRows(info))
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Contains("Static Pressure must be between", output.ToString())
    End Sub

    <Theory>
    <InlineData("ELPF", 365)>
    <InlineData("QF", 300)>
    <InlineData("Optiline HE", 365)>
    Public Sub SoundCalcGivesEightOutletAndEightInletBands(fanType As String, size As Integer)
        Dim fan As New Fan()
        Dim info = RunFan(fan, fanType, CStr(size))
        Dim outlet(7) As Object, inlet(7) As Object
        ' The size 365 gives a diameter of 36.5, which is passed for each of the diameter
        ' arguments.
        Dim dia = size / 10

        ' The speed comes from the single rated row.
        fan.SoundCalc("C", "YES", CSng(info(0, 3)), fanType, 0, outlet, inlet, dia, size, dia, dia, dia, 1)

        For Each band In outlet.Concat(inlet)
            Assert.InRange(CDbl(band), 60, 110)
        Next
        ' Sound falls from the low bands to the high ones.
        Assert.True(CDbl(outlet(0)) > CDbl(outlet(7)))
        Assert.True(CDbl(inlet(0)) > CDbl(inlet(7)))
    End Sub

    <Fact>
    Public Sub OptilineHeInletSoundReadsItsOwnTable()
        Dim fan As New Fan()
        Dim info = RunFan(fan, "Optiline HE", "365")
        Dim rpm = CSng(info(0, 3))
        Dim outlet(7) As Object, inlet(7) As Object, ownInlet(7) As Object, elpfInlet(7) As Object

        fan.SoundCalc("C", "YES", rpm, "Optiline HE", 0, outlet, inlet, 36.5, 365, 36.5, 36.5, 36.5, 1)
        fan.Soundcalc8("C", rpm, "Optiline HE", 0, outlet, ownInlet, 36.5, 365, 1)
        fan.Soundcalc5("C", rpm, "Optiline HE", 0, outlet, elpfInlet, 36.5, 365, 1)

        ' For this fan type SoundCalc's inlet bands match Soundcalc8 exactly and differ from
        ' Soundcalc5's.
        Assert.Equal(ownInlet, inlet)
        Assert.NotEqual(elpfInlet, inlet)
        ' Below half its lowest tested speed of 500 rpm, size 365 is read at 500 rpm.
        Dim lowInlet(7) As Object
        ' 200 rpm is below 250, half of 500, so every band must still be filled from the 500 rpm
        ' reading.
        fan.Soundcalc8("C", 200, "Optiline HE", 0, outlet, lowInlet, 36.5, 365, 1)
        Assert.All(lowInlet, Sub(band) Assert.NotNull(band))
    End Sub

    <Theory>
    <InlineData("Soundcalc1", "ELPF", 525, 63)>
    <InlineData("Soundcalc2", "ELPF", 1275, 81)>
    <InlineData("Soundcalc3", "ELPF", 1275, 81)>
    <InlineData("Soundcalc4", "QF", 1275, 79)>
    <InlineData("Soundcalc6", "QF", 1275, 77)>
    <InlineData("Soundcalc7", "Optiline HE", 1275, 80)>
    <InlineData("Soundcalc8", "Optiline HE", 1275, 78)>
    Public Sub TheTopBandExtendsEachPressureRowByItsOwnFit(routine As String, fanType As String, speed As Single, topBand As Integer)
        Dim fan As New Fan()
        ' Rating first sets the shared state that the sound routines read.
        RunFan(fan, "ELPF", "365")
        Dim outlet(7) As Object, inlet(7) As Object

        ' Below the tested speed it reads, the top band lies past the last measured point of both rows.
        CallByName(fan, routine, CallType.Method, "C", speed, fanType, 11, outlet, inlet, 36.5, 365, 1)

        ' Some routines fill only one of the two arrays, so the outlet top band is used when set
        ' and the inlet one otherwise.
        Assert.Equal(topBand, CInt(If(outlet(7), inlet(7))))
    End Sub

    <Fact>
    Public Sub TheOtherSoundRoutinesReadTheirTables()
        Dim fan As New Fan()
        Dim info = RunFan(fan, "ELPF", "365")
        Dim rpm = CSng(info(0, 3))
        Dim outlet(7) As Object, inlet(7) As Object, elpfInlet(7) As Object

        ' Rating ELPF 365 set its diameters; Ref 11 is its curve and its rows in the SOUND table.
        fan.Soundcalc1("C", rpm, "ELPF", 11, outlet, inlet, 36.5, 365, 1)
        ' Soundcalc3 writes into its own inlet array; Soundcalc1's inlet array is never checked.
        fan.Soundcalc3("C", rpm, "ELPF", 11, outlet, elpfInlet, 36.5, 365, 1)

        For Each band In outlet.Concat(elpfInlet)
            Assert.InRange(CDbl(band), 60, 110)
        Next
    End Sub

    <Theory>
    <InlineData("ELPF")>
    <InlineData("OLHE")>
    Public Sub FanCurveToolGivesTheThreeCurvesThroughTheDuty(fanType As String)
        ' The curve tool takes the name "OLHE", while FAN is given "Optiline HE".
        Dim info = RunFan(New Fan(), If(fanType = "OLHE", "Optiline HE", fanType), "365")
        ' The speed and class come from the row that FAN rated for this duty.
        Dim curves = FanCurveTool.Calculate(New FanCurveInputs With {
            .FanType = fanType, .FanSize = 365, .FanRPM = CInt(info(0, 3)), .FanClass = CInt(info(0, 4)), .WheelWidth = 100,
            .CFM = 10000, .StaticPressure = 2, .FanQty = 1, .Altitude = 0, .Temperature = 70})

        Assert.Equal(12, curves.CFM_SP.Points.Count)
        Assert.Equal(12, curves.CFM_BHP.Points.Count)
        Assert.Equal(23, curves.SystemCurve.Points.Count)
        ' At the selected speed the fan curve passes through the duty.
        Dim points = curves.CFM_SP.Points
        ' Fan curve X falls from point to point, so exactly one segment brackets 10000 CFM; Single
        ' throws if there is none or more than one.
        Dim k = Enumerable.Range(1, points.Count - 1).Single(Function(i) points(i).X <= 10000 AndAlso points(i - 1).X > 10000)
        ' Linear interpolation: points at 10500 CFM and 1.8 in. and at 9500 CFM and 2.2 in. give
        ' 2.0 at 10000.
        Dim pressure = points(k).Y + (points(k - 1).Y - points(k).Y) * (10000 - points(k).X) / (points(k - 1).X - points(k).X)
        ' Allows 0.1 in. wg either side of the duty pressure.
        Assert.InRange(pressure, 1.9, 2.1)
    End Sub

End Class
