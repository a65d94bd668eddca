Imports Xunit

Public Class StallValidatorTests

    <Fact>
    Public Sub ADutyAboveTheScaledStallPressureStalls()
        ' ELPF 300 stalls above 3.562 in. wg at 9600 CFM a fan, full width.
        Assert.True(StallValidator.Validate(19200, 4.0, "ELPF", 300, 100, 2))
        Assert.False(StallValidator.Validate(19200, 3.0, "ELPF", 300, 100, 2))
        ' A narrower wheel moves less air, so its stall pressure at the same flow is higher.
        Assert.False(StallValidator.Validate(19200, 4.0, "ELPF", 300, 80, 2))
    End Sub

    <Fact>
    Public Sub AnUnknownModelOrSizeIsNotStalled()
        Assert.False(StallValidator.Validate(19200, 10, "ELPF", 301, 100, 2))
        Assert.False(StallValidator.Validate(19200, 10, "Unknown", 300, 100, 2))
    End Sub

End Class
