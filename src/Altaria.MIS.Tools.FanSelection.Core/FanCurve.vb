Imports System.Drawing
Imports System.Runtime.Serialization
Imports Altaria.MIS.Tools.FanSelection.Data

''' <summary>
''' Class that models inputs for generating fan curves.
''' </summary> 
<Serializable>
Public Class FanCurveInputs
    Public Property FanType As String
    Public Property FanSize As Integer
    Public Property FanRPM As Integer
    ''' <summary>
    ''' A percentage where 100 means full width. It is divided by 100 before scaling CFM and
    ''' BHP.
    ''' </summary>
    Public Property WheelWidth As Double
    Public Property FanClass As Integer
    Public Property CFM As Double
    Public Property StaticPressure As Double
    ''' <summary>
    ''' Must be nonzero, because CalculateSystemCurve divides CFM by it.
    ''' </summary>
    Public Property FanQty As Integer
    ''' <summary>
    ''' Feet and degrees Fahrenheit, as CalculateDensity expects.
    ''' </summary>
    Public Property Altitude As Double
    Public Property Temperature As Double
    Public Property DuctStaticPressure As Double
End Class

''' <summary>
''' Class with cfm/sp, cfm/bhp, and the system curve.  Returned by the FanCurveTool after calculating the curves for a fan.
''' </summary>
<DataContract>
Public Class FanCurveOutput
    <DataMember>
    Public Property CFM_SP As FanCurve
    <DataMember>
    Public Property CFM_BHP As FanCurve
    <DataMember>
    Public Property SystemCurve As FanCurve

    Public Sub New(cfmSp As FanCurve, cfmBhp As FanCurve, systemCurve As FanCurve)
        Me.CFM_SP = cfmSp
        Me.CFM_BHP = cfmBhp
        Me.SystemCurve = systemCurve
    End Sub
End Class


''' <summary>
''' Class that represents a point on the curve.  Units are defined by consumed
''' </summary>
<DataContract>
Public Class FanCurvePoint
    <DataMember>
    Public Property X As Double
    <DataMember>
    Public Property Y As Double

    Public Sub New()
    End Sub

    Public Sub New(point As PointF)
        Me.New(point.X, point.Y)
    End Sub

    Public Sub New(x As Double, y As Double)
        Me.X = x
        Me.Y = y
    End Sub

    Public Overrides Function ToString() As String
        Return $"({X},{Y})"
    End Function
End Class

''' <summary>
''' Class that represents a series of curves points modeling a fan's CFM vs SP or BHP curve
''' </summary>
<DataContract>
Public Class FanCurve

    <DataMember>
    Public Property Name As String
    <DataMember>
    Public Property Points As List(Of FanCurvePoint)

    ''' <summary>
    ''' Projected lazily over Points, so it reflects later edits to the list. It is not a
    ''' DataMember, so it is not serialized.
    ''' </summary>
    Public ReadOnly Property PointsX As IEnumerable(Of Double)
        Get
            Return Points.Select(Function(x) x.X)
        End Get
    End Property

    Public ReadOnly Property PointsY As IEnumerable(Of Double)
        Get
            Return Points.Select(Function(x) x.Y)
        End Get
    End Property

    Public Sub New()
        Points = New List(Of FanCurvePoint)()
    End Sub

    Public Sub New(name As String, points As IEnumerable(Of FanCurvePoint))
        Me.Name = name
        ' The points are copied into a new list, so later changes to the passed sequence do
        ' not reach this curve.
        Me.Points = New List(Of FanCurvePoint)(points)
    End Sub
End Class


''' <summary>
''' Static class that calculates the inputs to fan curves.
''' </summary>
<Serializable>
Public MustInherit Class FanCurveTool

    ''' <summary>
    ''' A private constructor plus MustInherit means the type cannot be created, so only its
    ''' shared members are usable.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Throws if no stored record matches FanType and FanSize, because the last point is read
    ''' from an empty list. FanType must equal one of the short model codes that GetFanData
    ''' returns.
    ''' </summary>
    Public Shared Function Calculate(inputs As FanCurveInputs) As FanCurveOutput

        'Get Data
        Dim tableData = GetFanData()

        'Filter on selected fan
        Dim fanRecords = tableData.Where(
            Function(data, i) data.Model = inputs.FanType AndAlso data.FanSize = inputs.FanSize
        ).ToArray()

        'Get Setup data that drives generating the curve
        Dim wheelWidthPercentage = inputs.WheelWidth / 100
        ' Sea level at 70 degrees is the reference density, about 0.0749.
        Dim stdDensity = CalculateDensity(0, 70)
        Dim operatingDensity = CalculateDensity(inputs.Altitude, inputs.Temperature)
        ' This scales the entered pressure to its standard-air equivalent. The point functions
        ' divide by it again, so their multiplier equals operatingDensity / stdDensity. A
        ' StaticPressure of 0 makes that 0/0 and every point NaN.
        Dim staticPressureStandard = stdDensity / operatingDensity * inputs.StaticPressure

        'Generate fan curves for each fan type from members of the fan family
        Dim cfmSps As New List(Of FanCurvePoint)
        Dim systemCurvePoints As New List(Of FanCurvePoint)
        Dim bhpPoints As New List(Of FanCurvePoint)

        ' Records arrive ordered by CFM descending, so the last class-RPM point belongs to the
        ' lowest-CFM record and becomes the cap used by the system curve.
        For Each fan As FanData In fanRecords
            Dim fanClassRPM As Integer = 0

            'Get the appropriate RPM for the fan class
            If inputs.FanClass = 1 Then
                fanClassRPM = fan.ClassI_RPM
            ElseIf inputs.FanClass = 2 Then
                fanClassRPM = fan.ClassII_RPM
            Else
                fanClassRPM = fan.ClassIII_RPM
            End If

            'Calculate a curve for that fan at speed
            Dim cfmSpPoint = CalculateFanCurvePointForStaticPressureAtRpm(fanClassRPM, fan, wheelWidthPercentage, inputs.StaticPressure, staticPressureStandard, inputs.FanQty)
            ' The returned static pressure curve uses FanRPM for a single fan. The class RPM
            ' points serve only to find maxStaticPressure.
            Dim systemCurvePoint = CalculateFanCurvePointForStaticPressureAtRpm(inputs.FanRPM, fan, wheelWidthPercentage, inputs.StaticPressure, staticPressureStandard, 1)
            Dim bhpPoint = CalculateFanCurvePointForBrakeHorsePowerAtRpm(inputs.FanRPM, fan, wheelWidthPercentage, inputs.StaticPressure, staticPressureStandard, 1)
            cfmSps.Add(cfmSpPoint)
            systemCurvePoints.Add(systemCurvePoint)
            bhpPoints.Add(bhpPoint)
        Next

        'Get last point on fan curve
        Dim maxStaticPressure = cfmSps.Last().Y

        'Calculate system curve
        Dim systemCurve = CalculateSystemCurve(inputs.CFM, inputs.FanQty, inputs.DuctStaticPressure, inputs.StaticPressure, maxStaticPressure)

        'Return generated curves
        Return New FanCurveOutput(New FanCurve("Static Pressure", systemCurvePoints), New FanCurve("HP", bhpPoints), systemCurve)
    End Function

    ''' <summary>
    ''' Fan laws relative to BaseRPM: CFM scales with the speed ratio and SP with its square.
    ''' For example, at half BaseRPM, CFM is halved and SP is a quarter. A BaseRPM of 0 gives
    ''' infinite or NaN values.
    ''' </summary>
    Public Shared Function CalculateFanCurvePointForStaticPressureAtRpm(rpm As Double, fanData As FanData, wheelWidthPercentage As Double, staticPressure As Double, standardStaticPressure As Double, fanQuantity As Integer) As FanCurvePoint

        'Get the static pressure delta between calculated and standard static pressure
        Dim staticPressureMultiplier = staticPressure / standardStaticPressure

        'Calculate resulting point on the fan curve
        Dim cfm = fanData.CFM * (rpm / fanData.BaseRPM) * wheelWidthPercentage * fanQuantity
        Dim sp = fanData.SP * (staticPressureMultiplier) * (rpm / fanData.BaseRPM) ^ 2

        Return New FanCurvePoint(cfm, sp)

    End Function

    ''' <summary>
    ''' BHP scales with the cube of the speed ratio, so at half BaseRPM it is one eighth.
    ''' bhpMultiplier is 1.0 at full width and rises as width shrinks. At 80% it is 1.01, cubed
    ''' about 1.030, so BHP is scaled by 0.8 x 1.030, about 0.824.
    ''' </summary>
    Public Shared Function CalculateFanCurvePointForBrakeHorsePowerAtRpm(rpm As Double, fanData As FanData, wheelWidthPercentage As Double, staticPressure As Double, standardStaticPressure As Double, fanQuantity As Integer) As FanCurvePoint

        'Get the static pressure delta between calculated and standard static pressure
        Dim staticPressureMultiplier = staticPressure / standardStaticPressure

        'Now, calculate the BHP
        Dim bhpMultiplier As Double = 1.05 - 0.05 * wheelWidthPercentage

        'the CFM at the specified RPM
        Dim cfm = fanData.CFM * (rpm / fanData.BaseRPM) * wheelWidthPercentage * fanQuantity

        'this is used to reduce BHP in the Design program under the 3 conditions and is completely empirical

        'HP at the specified RPM
        Dim BHP = fanData.BHP * (staticPressureMultiplier) * (rpm / fanData.BaseRPM) ^ 3 * wheelWidthPercentage * bhpMultiplier ^ 3 * fanQuantity

        Return New FanCurvePoint(cfm, BHP)

    End Function

    ''' <summary>
    ''' Quadratic fit of atmospheric pressure in psi against altitude in feet; temperature goes
    ''' to Rankine by adding 459.7. At sea level and 70 this gives 2.036 x 14.69692 / (0.7543 x
    ''' 529.7), about 0.0749.
    ''' </summary>
    Private Shared Function CalculateDensity(altitude As Double, operatingTemperature As Double) As Double
        'Calculate altitude-adjusted atmospheric pressure
        Dim altitudeAdjustedPressure As Double = 14.69692 - (0.0005316661 * altitude) + (0.000000007489689 * Math.Pow(altitude, 2))

        'Calculate density at specified altitude and operating temperature
        Return 2.036 * altitudeAdjustedPressure / (0.7543 * (operatingTemperature + 459.7))
    End Function


    ''' <summary>
    ''' Model names are mapped to the short codes FanType is compared with. The CFM DESC
    ''' ordering is what makes the last filtered point the lowest-CFM one.
    ''' </summary>
    Private Shared Function GetFanData() As List(Of FanData)
        'get relevant records
        Dim sql = "
                        SELECT
                            CASE WHEN fd.Model = 'OptilineHE' THEN 'OLHE'
                                 ELSE 'ELPF'
                                END AS Model
                          , fd.FanSize
                          , fd.FanType
                          , fd.CFM
                          , fd.SP
                          , fd.BHP
                          , fs.BaseRPM
                          , fs.minN
                          , fs.ClassI_RPM
                          , fs.ClassII_RPM
                          , fs.ClassIII_RPM
                        FROM FANDAT_D AS fd
                                 INNER JOIN FANDAT_S AS fs
                                            ON fd.""Model type"" = fs.""Model type""
                                                AND fd.FanSize = fs.FanSize
                        WHERE fd.Model IN ('OptilineHE', 'ELPF')
                        ORDER BY fd.Model, fd.FanSize, fd.CFM DESC
                    "

        Dim res = [Shared].FanDataDb.Instance.GetRecordset(sql)

        'Fan types are not consistent between earthpac, optilinehe combo curves and separate table curves.
        'Fan data needs to be filtered on the selected fan, but it will be a family of several curves generated with minN up to BaseRPM.
        Dim tableData As New List(Of FanData)
        While Not res.Eof

            Dim rec As New FanData() With {
                .Model = CType(res("Model"), String),
                .FanSize = CType(res("FanSize"), Integer),
                .CFM = CType(res("CFM"), Double),
                .SP = CType(res("SP"), Double),
                .BHP = CType(res("BHP"), Double),
                .BaseRPM = CType(res("BaseRPM"), Integer),
                .ClassI_RPM = CType(res("ClassI_RPM"), Integer),
                .ClassII_RPM = CType(res("ClassII_RPM"), Integer),
                .ClassIII_RPM = CType(res("ClassIII_RPM"), Integer)
            }

            tableData.Add(rec)

            ' Without this the loop never reaches Eof.
            res.MoveNext()

        End While

        Return tableData

    End Function

    ''' <summary>
    ''' Returns 23 points running from 22/21 of the per-fan CFM down to 0. For example, 21000
    ''' CFM with one fan gives 22000, 21000, ..., 1000, 0. cfm must be above 0, or the ratios
    ''' become NaN.
    ''' </summary>
    Public Shared Function CalculateSystemCurve(cfm As Double, fanQuantity As Integer, ductStaticSetPoint As Double, staticPressure As Double, maxStaticPressure As Double) As FanCurve
        Dim count As Integer = 23 'A 23 point system curve mimics the RDS calculation on the design tools.
        Dim min As Integer = 1 'Set the lowest point on the system curve that calculates with static pressure.  Off-curve points will just be CFM with no SP.  Used in RDS application.

        Dim cfmSingleFan = cfm / fanQuantity

        'A small slice of the CFM across the system.
        Dim cfmInterval = cfmSingleFan / 21

        Dim cfmSystemArray(count - 1) As Double
        Dim spSystemArray(count - 1) As Double

        'Start CFM and SP at the min system curve point
        Dim cfmMin = cfmSingleFan + cfmInterval * min

        'Calculate a set of CFM points across the system for the System Curve
        For y = 1 To count
            ' Max keeps a floating-point remainder from going below zero at the last point.
            cfmSystemArray(y - 1) = Math.Max(0, cfmMin - cfmInterval * (y - 1))
        Next

        'Walk backwards from the minimum point on the system curve
        For y = min To count - 1
            If y = min Then
                'SP at the minimum point on the system curve is the SP
                spSystemArray(y) = staticPressure
            Else
                'Calculate SP per the fan law
                Dim spPre = spSystemArray(y - 1)
                Dim cfmPre = cfmSystemArray(y - 1)
                Dim cfmPost = cfmSystemArray(y)

                ' Below design CFM only the part above the duct set point follows the square
                ' law, so the curve ends at ductStaticSetPoint at 0 CFM. For example, SP 2,
                ' set point 1 and ratio 20/21 give 1 x 0.907 + 1, about 1.907.
                spSystemArray(y) = (spPre - ductStaticSetPoint) * (cfmPost / cfmPre) ^ 2 + ductStaticSetPoint
            End If
        Next

        'Walk forwards from the minimum point on the system curve
        For y = min - 1 To 0 Step -1
            Dim spPre = spSystemArray(y + 1)
            Dim cfmPre = cfmSystemArray(y + 1)
            Dim cfmPost = cfmSystemArray(y)

            ' The point above design CFM uses the plain square law without the set point. SP 2
            ' times (22/21)^2 gives about 2.195. Once SP reaches the fan maximum the point is
            ' NaN, leaving a chart gap while the list keeps all 23 points.
            If spPre < maxStaticPressure Then
                'Calculate SP per the fan law
                spSystemArray(y) = spPre * (cfmPost / cfmPre) ^ 2
            Else
                'The fan's horse power rating has been exceeded.  There is no SP to calculate for system curves to the RHS of the minimum point on the system curve
                spSystemArray(y) = Double.NaN
            End If

        Next

        'Move the data into an array for charting
        Dim systemCurvePoints As New List(Of FanCurvePoint)
        For y = 0 To count - 1
            systemCurvePoints.Add(New FanCurvePoint(cfmSystemArray(y), spSystemArray(y)))
        Next

        Return New FanCurve("System", systemCurvePoints)
    End Function

End Class
