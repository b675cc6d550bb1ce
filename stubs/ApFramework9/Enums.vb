' Stand-in for the enums of the ApFramework9 library, part of the framework replacement
' (README: stubs). The files of the seven parts name one value in many ways; each enum below
' carries every spelling the code uses (VB names are not case sensitive, so ApRaster and apRaster
' are one member). Where several spellings stand for one value, the code's use says so: the kind
' of dataset a layer is, a layer or field given the same role in twin commands (ImpactTrace and
' GenerateImpactTrace, CreateHEP and CreateHEPBridge), the cancel check after
' GetApLayersByCollection, and the literal numbers some files pass instead of names.

Namespace ApFramework9

    ''' <summary>
    ''' The kind of dataset an ApLayer stands for. 0 feature class (also what an omitted argument
    ''' and DrainageLineSloping3D's literal 0 give), 1 raster, 2 table, 3 TIN, 4 network. The names
    ''' are sorted by the datasets the code gives them: NetworkLayer (GenerateCombinedLinkGrid),
    ''' ApCustomLayer (SinkBurn) and GeoDataset (DerangedFlowDirection) are used for rasters only,
    ''' apLayerAnyPolygon also for polylines, apLayerF2FPath and apTbHydroLayer for tables.
    ''' </summary>
    Public Enum ApLayerType
        ' 0: feature class or feature layer
        apFeatureLayer = 0
        ApVector = 0
        A_FEATURELAYER = 0
        ApFeatureLayerType = 0
        ApLayerTypePoint = 0
        ApLayerTypePolyline = 0
        ApTypeShape = 0
        Feature = 0
        FeatureLayer = 0
        alPolygon = 0
        altFeatureClass = 0
        apClassLayer = 0
        apFeature = 0
        apFeatureType = 0
        apFixed = 0
        apLayFeature = 0
        apLayOther = 0
        apLayerAnyPolygon = 0
        apLayerFeature = 0
        apLayerTypeVector = 0
        apLtAp = 0
        apLyrFeature = 0
        apPolygonStandard = 0
        apTpFeatureLayer = 0
        apltShape = 0
        eLayerFeature = 0
        iLAYER_FEATURE = 0
        m_FEATURE = 0
        ' 1: raster
        apRasterLayer = 1
        ApRaster = 1
        A_RASTERDATASET = 1
        ApCustomLayer = 1
        ApGridLayerType = 1
        ApLayerTypeRaster = 1
        ApTypeGrid = 1
        Ap_Raster = 1
        GeoDataset = 1
        Grid = 1
        NetworkLayer = 1
        RasterLayer = 1
        altRaster = 1
        apGridLayer = 1
        apLayRaster = 1
        apLayerRasterGrid = 1
        apLyrGrid = 1
        apRasterType = 1
        apTpRasterFile = 1
        apltGrid = 1
        eLayerRaster = 1
        iLAYER_RASTER = 1
        m_RASTER_FILE = 1
        ' 2: standalone table
        apTableLayer = 2
        ApTable = 2
        STable = 2
        Table = 2
        alTable = 2
        altTable = 2
        apLayTable = 2
        apLayerF2FPath = 2
        apLayerTypeTable = 2
        apLtApTable = 2
        apTbHydroLayer = 2
        apltTable = 2
        eSubElementTable = 2
        ' 3: TIN
        apTinLayer = 3
        ApTIN = 3
        ' 4: network
        ApNetwork = 4
    End Enum

    ''' <summary>
    ''' What the layer dialog does with an output layer's dataset (ApInputProcessor in part 007
    ''' reads 0 to 10, each in its own way). The commands' names are sorted by role: the value of
    ''' their input layers and of outputs named like them in the same file is 0; outputs made anew
    ''' are 4 (created when missing, else emptied: the commands use them right after the dialog); outputs that keep or add to an existing dataset are 3 for
    ''' feature classes (DeprEval passes the literal 3; ImpactTrace's apAppend is
    ''' GenerateImpactTrace's AddFieldsToInputTable) and 9 for tables; new tables cleared on each
    ''' run are 4. ilayer_new (CreateHEPBridge) is CreateHEP's apCreateStandaloneTableClass.
    ''' The names ApInputMgr.VerifyOutput compares (a method nothing calls) take the value whose
    ''' handling in ApInputProcessor matches theirs.
    ''' </summary>
    Public Enum ApLayerCreation
        ' 0: no creation (inputs); an existing output stops the dialog
        apNoOverwrite = 0
        apNone = 0
        None = 0
        A_NO_NEW_FALSE = 0
        ApNoLayerCreationType = 0
        NoLayerCreation = 0
        apCreateNew = 0
        apLcNoCreation = 0
        apDoNotCreateLayer = 0
        apCreateNeverCreate = 0
        apCreateNotSpecified = 0
        eOriginalLayer = 0
        PreStored = 0
        apLcUseExisting = 0
        ApChooseExisting = 0
        ApLayerMustExist = 0
        ApLayerToBeUpdated = 0
        apCollectonly = 0
        alAttach = 0
        Ap_Required = 0
        m_LAYER_CREATION_DEFAULT = 0
        alcAlwaysNew = 0
        NewLayerObject = 0
        apCfcCreate = 0
        apCreateEmpty = 0
        apUserDefined = 0
        apUseDialogDefault = 0
        ' 1: a new dataset; an existing one is overwritten when the user says yes
        apCanOverwrite = 1
        ' 2: an existing dataset asks for another name
        apCanPrompt = 2
        apSpecificName = 2
        ' 3: a feature class created when missing, else appended to after asking
        apCanAppendToFC = 3
        alcAppendExisting = 3
        apAppend = 3
        ApMustExist = 3
        apPrompt = 3
        AddFieldsToInputTable = 3
        PreStoredMerge = 3
        apSetNotUsed = 3
        ' 4: created when missing, else emptied; also the names the commands give the outputs they
        ' make anew, which they use right after the dialog (so the dialog must create them)
        apMustOverwrite = 4
        apCreateAlways = 4
        eCreateNewLayer = 4
        apLcAlwaysCreateNew = 4
        apRecreate = 4
        CreateNewFeatureClass = 4
        m_LAYER_CREATION_ALWAYS = 4
        apCreateOutputPoly = 4
        ApCreateNewLayer = 4
        A_SIMPLE_NEW = 4
        apCreateFromDEM = 4
        apCreateFromFeaturesLayer = 4
        apCfcCopy = 4
        DerivedMerge = 4
        apSetDatasetChange = 4
        apNew = 4
        apLcCreateWOLayer = 4
        ' 5: a feature class created when missing, else appended to
        apMustAppendToFC = 5
        ilayer_new = 5
        apCreateStandaloneTableClass = 5
        eCreateSubSetLayer = 5
        ' 6: a feature class created when missing, else emptied
        apMustRemoveRecordsFromFC = 6
        apSetDatasetChangeNoCreate = 6
        ' 7: a table created when missing, else appended to after asking
        apCanAppendToTable = 7
        ' 8: a feature class created when missing, else emptied after asking
        apCanRemoveRecordsFromFC = 8
        ' 9: a table created when missing, else appended to
        apMustAppendToTable = 9
        apNewTable = 9
        apCreateIfNotExist = 9
        SCreateIfNotExist = 9
        alAttachOrCreate = 9
        apLayerCreationFindTheme = 9
        ' 10: a table created when missing, else emptied
        apCanRemoveRecordsFromTable = 10
    End Enum

    ''' <summary>
    ''' What the framework asks of an ApField in its layer's table. 0 optional (located when
    ''' present), 1 must exist, 2 must not exist, 3 added when missing, 4 must exist (asked for),
    ''' 5 must exist in both tables. DrainageLineSloping3D passes the literal 1 for fields its
    ''' input must have and 3 for the fields it adds; ImpactTrace's apMustExist and
    ''' apMustExistForThemeLayers are GenerateImpactTrace's IfInputHasNoSuchFields and
    ''' AddIfNotExists; BowlingSinks' comment says apFldShouldNotExist and apFldMustExistOrReset
    ''' fields are added if missing; DeprEval's says apExists fields must already exist.
    ''' CreateHEPBridge names iFIELD_REQUIRED and iREQUIRED where its twin CreateHEP has
    ''' apMustExist and apNotNeeded. HydraulicElementID sets apMustExistPrompt and apMustExistBoth
    ''' apart, so they differ.
    ''' </summary>
    Public Enum ApFieldMustExist
        ' 0: optional
        apfmeIgnore = 0
        [Optional] = 0
        apNotNeeded = 0
        apFieldLocateOnly = 0
        apFmAllowFail = 0
        iREQUIRED = 0
        ' 1: must exist
        apMustExist = 1
        IfInputHasNoSuchFields = 1
        MustExist = 1
        Require = 1
        ApFieldRequired = 1
        apfmeRequired = 1
        ApFMEyes = 1
        apYes = 1
        alMustExist = 1
        eApFmeMustExist = 1
        fldMustExist = 1
        iFIELD_REQUIRED = 1
        m_TRUE = 1
        NotNull = 1
        SMustExist = 1
        apHasToExist = 1
        A_MUST_EXIST = 1
        apExists = 1
        apFieldMustBeThere = 1
        apFmMustAlreadyExist = 1
        apFieldMustAlreadyExist = 1
        apMustCreate = 1
        ' 2: must not exist
        MustNotExist = 2
        fldMustNotExist = 2
        ApNotExist = 2
        ' 3: added when missing
        AddIfNotExists = 3
        apMustExistForThemeLayers = 3
        ApAddIfMissing = 3
        apCreateIfNotExist = 3
        CreateIfMissing = 3
        apFldCreateIfNotExist = 3
        apFldShouldNotExist = 3
        apFldMustExistOrReset = 3
        ApFieldToBeCreated = 3
        apFieldMustBeCreated = 3
        ApFMEHold = 3
        m_FALSE = 3
        apFMEno = 3
        apFMENoCreate = 3
        alIgnoreMustExist = 3
        eApFmeMustMatch = 3
        ' 4 and 5
        apMustExistPrompt = 4
        apMustExistBoth = 5
    End Enum

    ''' <summary>Whether a new feature class has M or Z values: every name the code uses means
    ''' "no" (StudyAreaIntersect passes the literal 0).</summary>
    Public Enum ApHas
        apNo = 0
        No = 0
        HasNone = 0
        apHasDefault = 0
        ApHasNo = 0
        apHasNotSet = 0
        apHasNone = 0
        apNone = 0
    End Enum

    ' The error numbers. Every name below that a file compares with ApError.Number after
    ' GetApLayersByCollection stands where the other files write 20000, the number of a cancelled
    ' dialog; ApErrors.apNoError is one of them (CatJunctionConnectivity: "otherwise the run is
    ' cancelled without a message"). The others are return codes of the commands' own work
    ' functions: 0 for success, 1 for an error.

    Public Enum ApErrorNum
        apErrCancel = 20000
    End Enum

    Public Enum ApErrors
        apNoError = 20000
    End Enum

    Public Enum ApErrorNumber
        ApCancelled = 20000
        Ap_WrongInputLayers = 20000
    End Enum

    Public Enum ApReturnCode
        AP_S_CANCEL = 20000
    End Enum

    Public Enum ApErrorConstants
        ApNoError = 0
        ApErrorCalculation = 1
        ApErrorUserCancelled = 20000
        pErrorOperationCancelledByUser = 20000
    End Enum

    Public Enum ApErrorCode
        ApSuccess = 0
        ApUnknownError = 1
        ApCancel = 20000
    End Enum

    ''' <summary>ApProgWorkMgr.iProgDebug: bit 1 set means debug output.</summary>
    Public Enum ApDebugConstants
        apDebugOff = 0
        apDebugOn = 1
    End Enum

    ''' <summary>SRCTYPE of a delineation point: 0 is an outlet (MultiPointsDelineation's
    ''' message "No outlet points found (SrcType=0)").</summary>
    Public Enum ApSrcTypeConstants
        apOutlet = 0
    End Enum

    ''' <summary>The constants ApProgWorkMgr.GetAppConst gives: CreateHEP names them where its
    ''' twin CreateHEPBridge passes GetAppConst(0) and GetAppConst(1).</summary>
    Public Enum ApProgConstants
        apLongConst_DefaultFuncNamespace = 0
        apLongConst_DefaultFuncNameComponent = 1
    End Enum

End Namespace
