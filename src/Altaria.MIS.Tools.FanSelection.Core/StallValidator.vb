Imports System.Math
''' <summary>
''' Decides stall by comparing required static pressure with a stall pressure scaled from reference
''' points for each model and size.
''' </summary>
Public Class StallValidator
    ''' <summary>
    ''' One reference point gives stall pressure and flow for a model and size at fanWheelWidth 100.
    ''' </summary>
    Private Class StallRecord

        Public Sub New(modelType As String, fanSize As String, staticPressure As Double, cfm As Double)
            Me.ModelType = modelType
            Me.FanSize = CDbl(fanSize)
            Me.StaticPressure = staticPressure
            Me.Cfm = cfm
        End Sub

        Public Property ModelType As String

        Public Property FanSize As Double

        Public Property StaticPressure As Double

        Public Property Cfm As Double

    End Class

    ''' <summary>
    ''' Builds a new array on every call. If a model and size pair appeared twice, the first entry
    ''' would win.
    ''' </summary>
    Private Shared Function GetReferenceData() As StallRecord()
        ' Hardcoded stall reference data
        Return {
                New StallRecord("ELPF", "135", 6.686, 2300),
                New StallRecord("ELPF", "150", 8.254, 3155),
                New StallRecord("ELPF", "165", 9.988, 4199),
                New StallRecord("ELPF", "182", 3.184, 3400),
                New StallRecord("ELPF", "200", 4.046, 4500),
                New StallRecord("ELPF", "222", 5.029, 6350),
                New StallRecord("ELPF", "245", 5.997, 8000),
                New StallRecord("ELPF", "270", 6.945, 10800),
                New StallRecord("ELPF", "300", 3.562, 9600),
                New StallRecord("ELPF", "330", 4.909, 13250),
                New StallRecord("ELPF", "365", 6.061, 18000),
                New StallRecord("ELPF", "402", 4.116, 17400),
                New StallRecord("ELPF", "445", 4.013, 21500),
                New StallRecord("ELPF", "490", 2.200, 19500),
                New StallRecord("ELPF", "542", 2.694, 27500),
                New StallRecord("ELPF", "600", 1.800, 26250),
                New StallRecord("QF", "165", 3.000, 2600),
                New StallRecord("QF", "182", 6.000, 4250),
                New StallRecord("QF", "200", 3.942365, 4550),
                New StallRecord("QF", "222", 4.418165, 6400),
                New StallRecord("QF", "245", 5.38106391780294, 8602.39348186755),
                New StallRecord("QF", "270", 5.75, 8750),
                New StallRecord("QF", "300", 7.09876543209877, 12002.743484225),
                New StallRecord("QF", "330", 8.58950617283951, 15975.6515775034),
                New StallRecord("QF", "365", 10.5081447187929, 21616.996583346),
                New StallRecord("Optiline", "165", 3.000, 2600),
                New StallRecord("Optiline", "182", 6.000, 4250),
                New StallRecord("Optiline", "200", 3.942365, 4550),
                New StallRecord("Optiline", "222", 4.418165, 6400),
                New StallRecord("Optiline", "245", 5.38106391780294, 8602.39348186755),
                New StallRecord("Optiline", "270", 5.75, 8750),
                New StallRecord("Optiline", "300", 7.09876543209877, 12002.743484225),
                New StallRecord("Optiline", "330", 8.58950617283951, 15975.6515775034),
                New StallRecord("Optiline", "365", 10.5081447187929, 21616.996583346),
                New StallRecord("Optiline HE", "165", 6.093, 3516),
                New StallRecord("Optiline HE", "182", 7.41320595041322, 4718.57864329243),
                New StallRecord("Optiline HE", "200", 4.10100221925258, 4626.27353598948),
                New StallRecord("Optiline HE", "222", 5.318, 6156),
                New StallRecord("Optiline HE", "245", 6.181, 8014),
                New StallRecord("Optiline HE", "270", 7.50678717201166, 10726.1132351316),
                New StallRecord("Optiline HE", "300", 9.26763848396501, 14713.4612278897),
                New StallRecord("Optiline HE", "330", 11.2138425655977, 19583.6168943212),
                New StallRecord("Optiline HE", "365", 4.384, 14943)
            }
    End Function

    ''' <summary>
    ''' Checks to see if unit is stalled. 
    ''' </summary>
    ''' <param name="totalCfm">Amount of cfm desired for operation.</param>
    ''' <param name="tsp">The total amount of static pressure required for desired cfm.</param>
    ''' <param name="fanModel">Fan model.</param>
    ''' <param name="fanSize">Fan diameter</param>
    ''' <param name="fanWheelWidth">Fan width.</param>
    ''' <param name="fanQty">Desired quantity of fans (number of operating and stand-by fans).</param>
    ''' <returns>Whether the desired cfm and pressure will put the unit in stall.</returns>
    Public Shared Function Validate(totalCfm As Double, tsp As Double, fanModel As String, fanSize As Double, fanWheelWidth As Double, fanQty As Integer) As Boolean
        ' Model names must match exactly and sizes must be exactly equal as Double values, so 135
        ' matches but 135.5 does not.
        Dim record As StallRecord = GetReferenceData().FirstOrDefault(Function(x) x.ModelType = fanModel AndAlso x.FanSize.Equals(fanSize))

        ' False here also reads as "not stalled". Further down, a fanQty or fanWheelWidth of 0
        ' makes the stall pressure infinite, so any finite tsp returns False. Worked example: ELPF
        ' 300 (3.562 at 9600) with totalCfm 19200 over 2 fans at width 100 gives a stall pressure
        ' of 3.562, so a tsp of 4.0 returns True and a tsp of 3.0 returns False.
        If record Is Nothing Then
            ' No stall value - this model type/fan size combination is not supported
            Return False
        End If

        ' Step 1: Calculate Y1 (CFM per fan)
        Dim y1 As Double = totalCfm / fanQty

        ' Step 2: Calculate Y2 (scale reference data to actual wheel width)
        Dim y2 As Double = record.Cfm * (fanWheelWidth / 100)

        ' Step 3: Calculate stall static pressure (SP_s)
        Dim stallStaticPressure As Double = record.StaticPressure * ((y1 / y2) ^ 2)

        ' Step 4: Compare stall pressure with Tsp
        ' If Tsp > SP_s, unit will stall - return True
        ' If Tsp <= SP_s, unit will not stall - return False
        Return tsp > stallStaticPressure
    End Function

End Class
