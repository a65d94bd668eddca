''' <summary>
''' Class that holds fan curve attributes.  We match what is in the database here, so please see the DB for property descriptions.
''' </summary>
<Serializable>
Public Class FanData
    Public Property Model As String
    Public Property FanSize As Integer
    Public Property CFM As Double
    Public Property SP As Double
    Public Property BHP As Double
    ''' <summary>
    ''' Divides every speed ratio in FanCurveTool, so it must be nonzero. The class RPMs are
    ''' scaled against it.
    ''' </summary>
    Public Property BaseRPM As Integer
    Public Property MinN As Integer
    Public Property ClassI_RPM As Integer
    Public Property ClassII_RPM As Integer
    Public Property ClassIII_RPM As Integer
End Class
