''' <summary>
''' The component names and resource keys CreateArcHydroGPTools reads its help topic with: the
''' SinkBurn function's parameter named by the help-topic key, as the other commands read theirs.
''' </summary>
Public Class ApConstants
    Public Enum ApCompName
        SinkBurn
    End Enum

    Public Const IDS_DoWatershedDelineation As ApFramework9.ApKeyConstants = ApFramework9.ApKeyConstants.apResHelpTopic
End Class

''' <summary>Help context ids of the part's commands that don't write theirs as a number; 0 is no context.</summary>
Public Enum ApKeyConstantsHydro
    CmdSinkBurn = 0
End Enum
