' Stand-in for the ApKeyConstants enum of the ApFramework9 library, part of the framework
' replacement (README: stubs). ApProgWorkMgr.GetResString(value) turns each value into the key
' string it stands for.
'
' The six dialog keys. Every command fills the dCollection for GetApLayersByCollection with the
' same six entries in the same order, each keyed by GetResString(<key>): title, help file, help
' topic, a number (1 or 0), map name, configuration node. ApConfig.findLayers names them
' apResTitle, apResHelpFileName, apResHelpTopic, apResVerify, apResMapName, apResConfigNodeName;
' BowlingSinksWithLine, GenerateCombinedLinkGrid, SinkEval and CreateHEPBridge pass the numbers
' 101, 136, 102, 105, 103, 132 in those slots, and MultiPointsDelineation names them ap101 ...
' ap132. Every other file uses its own names for the same six slots; each name below has the
' value of the slot its file puts it in (the help-topic name also reads the topic in OnCreate).
' VB names are not case sensitive, so spellings that differ only in case (apKeyHelpFile and
' apkeyHelpFile, key_Title and KEY_TITLE ...) are one member here.
'
' The other apRes* names are the element and attribute names ApConfig.iniConstants loads into its
' K_ constants; each has its own value, numbered in iniConstants' order around the six.

Namespace ApFramework9

    Public Enum ApKeyConstants
        ' 101: the dialog title (the command caption)
        apResTitle = 101
        AKC_cresUserMessage = 101
        alKA_NAME = 101
        ap101 = 101
        Ap_FuncTitle = 101
        AP_KEY_ENUM_NAME = 101
        apCancelString = 101
        apCFNChooseJunctionTextFile = 101
        ApInputTitle = 101
        apKeyCaption = 101
        ApKeyConstants_Command = 101
        ApKeyConstantsHydrographyDialog = 101
        apkeyDlgTitle = 101
        apKeyPromptTitle = 101
        apkText = 101
        apMsgTitle = 101
        ApMsgWizard = 101
        apOutputPath = 101
        apStrCaption = 101
        apTagChangeControlName2template = 101
        apTitle_KEY = 101
        apTitle_PleaseIdentify_Caption = 101
        atAppName = 101
        Caption = 101
        fsCaption = 101
        gRes_STR_TITLE = 101
        idCaption = 101
        KEY_TITLE = 101
        KeyCmdName = 101
        keyFunctionName = 101
        m_Layer_AsDisplayed = 101
        mCaption = 101
        mTitleParam = 101
        pKPToolCaptionAlias = 101
        ReservedWorkspaceName = 101
        ResNameTitle = 101
        ' 136: the help file
        apResHelpFileName = 136
        AKC_apHelpFile = 136
        alKA_HELPFILE = 136
        ap136 = 136
        Ap_CoHelpFile = 136
        AP_KEY_ENUM_PATH = 136
        apCFNChooseHelpFile = 136
        apHelper = 136
        apHelpFile = 136
        apHelpFile_KEY = 136
        ApHelpTitle = 136
        ApInputHelpFileName = 136
        ApKeyConstants_HelpFile = 136
        ApKeyConstantsHelpFile = 136
        apKeyHelpFile = 136
        apkFileName = 136
        apMsgHelp = 136
        apStrHelpFile = 136
        apTagChangeControlHelpFile = 136
        apTitle_PleaseIdentify_HelpFile = 136
        atHelpFileName = 136
        fsHelpFile = 136
        gRes_TABLESTR_HELPFILE = 136
        HelpDoc = 136
        idTopicHelpFile = 136
        KEY_HELPFILE = 136
        keyFunctionHelpFile = 136
        KeyHelpFile = 136
        m_Layer_from_file = 136
        mHelpFile = 136
        pKPToolHelpFileAlias = 136
        ReservedWorkspaceTarget = 136
        ResNameHelpFile = 136
        ' 102: the help topic
        apResHelpTopic = 102
        AKC_cresHelpTopics = 102
        alKA_HELPTOPIC = 102
        ap102 = 102
        Ap_CoKeyword = 102
        AP_KEY_ENUM_PARAM = 102
        apCFNChooseHelpTopic = 102
        apHelpTopic = 102
        apHelpTopic_KEY = 102
        apHelpTopics = 102
        ApInputHelpTopic = 102
        ApKeyConstants_HelpContextStr = 102
        ApKeyConstantsHelpTopic = 102
        apKeyHelpTopic = 102
        apkHelpTopic = 102
        apMsgWhatsThisId = 102
        apStrHelpTopic = 102
        apTagChangeControlHelpTopic = 102
        apTitle_PleaseIdentify_HelpTopic = 102
        atHelpTopic = 102
        fsHelpTopic = 102
        gRes_TABLESTR_HELPTOPIC = 102
        HelpTopicName = 102
        idTransliteratedFunctionName = 102
        KEY_HELPTOPIC = 102
        keyFunctionHelpTopic = 102
        KeyHelpTopic = 102
        m_File_help_topic = 102
        mHelpTopic = 102
        mHelpTopicFunctionParam = 102
        pKPFunctionParamKey = 102
        ReservedWorkspaceHelpTopic = 102
        ResNameHelpTopic = 102
        ' 105: the number the command passes (1 or 0)
        apResVerify = 105
        AKC_apLyr = 105
        alKA_DEFAULTLAYERINDEX = 105
        ap105 = 105
        Ap_CoFuncFirstOption = 105
        AP_KEY_ENUM_TYPE = 105
        apCFNFilterSuperJunctionLayers = 105
        ApID = 105
        ApInputMode = 105
        ApKeyConstants_FrameId = 105
        ApKeyConstantsMultiLayer = 105
        apKeyHelpContext = 105
        apkeyLayerName = 105
        apKeyListIndex = 105
        apMinNumOfLayers = 105
        apMsgSearchType = 105
        apSilent = 105
        apStrForExecute = 105
        apTagChangeControlHelpID = 105
        apTitle_PleaseIdentify_ID = 105
        atAskDomain = 105
        fsRetOnlyOneLayer = 105
        gRes_SEL_MAXNUMBERLAYERS = 105
        HydroAttributeTable = 105
        idAliasCollection = 105
        iReqSpatialAnalystLicense = 105
        key_RequiredFeatureClass = 105
        KEY_SHOWFORM = 105
        keyFunctionLogging = 105
        kKeyDEBUG = 105
        m_Layer_IndexDefault = 105
        mHelpCommand = 105
        mNumRequiredInputLayers = 105
        msFrmStreamLink_lyrDrainageLine_KEY = 105
        pKPSelectInMap = 105
        ReservedTemplateTargetField = 105
        ResNameMulti = 105
        ' 103: the map name
        apResMapName = 103
        AKC_apMapName = 103
        alKA_MAPNAME = 103
        ap103 = 103
        Ap_CoMap = 103
        AP_KEY_ENUM_DESCRIPTION = 103
        apCFNSourceMap = 103
        apDropDownList = 103
        ApInputMapName = 103
        ApKeyConstants_MapName = 103
        ApKeyConstantsCurrentLayers = 103
        apKeyMapName = 103
        apkName = 103
        apLayer = 103
        ApMsgMap = 103
        apMsgMapName = 103
        apOutputMapName = 103
        apStrMapName = 103
        apTagChangeControlThemesList = 103
        apTitle_PleaseIdentify_Message = 103
        atMapName = 103
        DataframeName = 103
        fsLayersDisplayed = 103
        gRes_SEL_NAMEMAPDATAFRAME = 103
        idAdditionalDocNames = 103
        key_DrawingName = 103
        KEY_MAPNAME = 103
        KeyCurMapName = 103
        keyFunctionSaveToLayerName = 103
        m_Layer_frommap = 103
        mInputDocNameParam = 103
        mMapName = 103
        pKPMapLayerName = 103
        ReservedTemplateSourceField = 103
        ResNameInputTheme = 103
        ' 132: the configuration node name
        apResConfigNodeName = 132
        AKC_cresArcHydroToolsData = 132
        alKA_FEATURECLASSNODENAME = 132
        ap132 = 132
        Ap_CoConfig = 132
        AP_KEY_ENUM_VALUE = 132
        apCFNConfigNodeName = 132
        apConfigNodeName = 132
        apConfigXMLFile = 132
        apFunctionConfig = 132
        ApInputConfigFile = 132
        apkConfigXMLNodeName = 132
        apkeyConfigNode = 132
        apKeyConfigNodeName = 132
        ApKeyConstants_Configuration = 132
        ApKeyConstantsInputData = 132
        ApMsgApFunctionName = 132
        apMsgConfigNodeName = 132
        apStrConfigNodeName = 132
        apTagChangeControlConfigFile = 132
        apTitle_PleaseIdentify_ConfigNodeName = 132
        atConfigNodeName = 132
        configNodeName = 132
        fsConfigFile = 132
        gRes_TABLESTR_FILENAME = 132
        idRegistryKey = 132
        KEY_CONFIGNODENAME = 132
        key_XMLFile = 132
        keyListToolsSelfMap = 132
        KeyResourceFile = 132
        m_Layer_PreviousConfig = 132
        mConfigFile = 132
        mConfigNodeName = 132
        pKPConfigXMLFileKey = 132
        ReservedConfigFileCatalog = 132
        ResNameHelpContextID = 132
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
