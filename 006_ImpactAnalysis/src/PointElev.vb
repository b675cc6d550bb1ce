''' <summary>
''' A point of an elevation profile (ApConfigImpact.doZProfile, GetPointElevations): its
''' coordinates, elevation Z, distance S along the line, and whether the user gave it.
''' </summary>
Public Class PointElev
    Public X As Double
    Public Y As Double
    Public Z As Double
    Public S As Double
    Public IsUserPoint As Boolean
End Class

''' <summary>The bits of ApConfig.WebDebug that turn on the delineation's log lines.</summary>
Public Enum WebDebugFlag
    apErrMessage = 1
    allDebug = 2
End Enum
