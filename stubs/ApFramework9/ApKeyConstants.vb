' Stand-in for the ApKeyConstants enum of the ApFramework9 library, part of the framework
' replacement (README: stubs). ApProgWorkMgr.GetResString(value) turns each value into the key
' string it stands for.
'
' The six dialog keys. Every command fills the dCollection for GetApLayersByCollection with the
' same six entries in the same order, each keyed by GetResString(<key>): title, help file, help
' topic, a number (1 or 0), map name, configuration node: apResTitle, apResHelpFileName,
' apResHelpTopic, apResVerify, apResMapName, apResConfigNodeName (the help-topic key also reads
' the topic in OnCreate).
'
' The other apRes* names are the element and attribute names ApConfig.iniConstants loads into its
' K_ constants; each has its own value, numbered in iniConstants' order around the six.

Namespace ApFramework9

    Public Enum ApKeyConstants
        ' 101: the dialog title (the command caption)
        apResTitle = 101
        ' 136: the help file
        apResHelpFileName = 136
        ' 102: the help topic
        apResHelpTopic = 102
        ' 105: the number the command passes (1 or 0)
        apResVerify = 105
        ' 103: the map name
        apResMapName = 103
        ' 132: the configuration node name
        apResConfigNodeName = 132
        ' The other resource keys of ApConfig.iniConstants
        apResDefaultLocation = 104
        apResVectorLocation = 106
        apResRasterLocation = 107
        apResTimeSeriesLocation = 108
        apResSchemaDatabaseLocation = 109
        apResDllPath = 110
        apResRootNodeName = 111
        apResTemplateView = 112
        apResProgParams = 113
        apResMapViews = 114
        apResLayersNode = 115
        apResLayerNode = 116
        apResFields = 117
        apResField = 118
        apResTargetLocation = 119
        apResTargetDatasets = 120
        apResTagName = 121
        apResName = 122
        apResAlias = 123
        apResDesc = 124
        apResLayerType = 125
        apResFeatureType = 126
        apResShapeType = 127
        apResCanCreate = 128
        apResType = 129
        apResFieldWidth = 130
        apResDecimals = 131
        apResAllowNull = 133
        apResNull = 134
        apResDomainName = 135
        apResSubtypeName = 137
        apResDefaultNodeName = 138
        apResApFunctions = 139
        apResApFunction = 140
        apResHasZ = 141
        apResHasM = 142
        apResValue = 143
        apResUserForm = 144
        apResUserFormdParams = 145
        apResAdditionalParams = 146
        apResRequired = 147
        apResForInput = 148
    End Enum

End Namespace
