Imports Xunit

''' <summary>
''' Checks the system curve: 23 points stepping down 1000 CFM from one step above the per-fan design
''' flow (42000 / 2 = 21000) to zero, with pressure rising as flow squared from the duct set point
''' to the design pressure, and NaN above the fan maximum.
''' </summary>
Public Class FanCurveToolTests

    <Fact>
    Public Sub TheSystemCurveHas23PointsFromAboveDesignFlowDownToZero()
        Dim curve = FanCurveTool.CalculateSystemCurve(42000, 2, 0, 2, 10)

        Assert.Equal(23, curve.Points.Count)
        Assert.Equal(22000, curve.Points(0).X, 6)
        Assert.Equal(21000, curve.Points(1).X, 6)
        Assert.Equal(0, curve.Points(22).X, 6)
        Assert.Equal(2, curve.Points(1).Y, 6)
        Assert.Equal(2 * (22 / 21) ^ 2, curve.Points(0).Y, 6)
        Assert.Equal(2 * (20 / 21) ^ 2, curve.Points(2).Y, 6)
    End Sub

    <Fact>
    Public Sub BelowDesignFlowTheCurveEndsAtTheDuctSetPoint()
        Dim curve = FanCurveTool.CalculateSystemCurve(21000, 1, 1, 2, 10)

        Assert.Equal(1 * (20 / 21) ^ 2 + 1, curve.Points(2).Y, 6)
        Assert.Equal(1, curve.Points(22).Y, 6)
    End Sub

    <Fact>
    Public Sub PastTheFanMaximumPressureThePointIsAGap()
        ' At 22000 CFM the curve needs 2 * (22 / 21) ^ 2, about 2.19, which is above the maximum
        ' of 2.
        Dim curve = FanCurveTool.CalculateSystemCurve(21000, 1, 0, 2, 2)

        Assert.True(Double.IsNaN(curve.Points(0).Y))
        Assert.Equal(23, curve.Points.Count)
    End Sub

End Class
