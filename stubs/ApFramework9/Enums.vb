' Stand-in for the enums of the ApFramework9 library, part of the framework replacement
' (README: stubs). The value of each name follows from the code's use: the kind of dataset a
' layer is, a layer or field given the same role in twin commands (ImpactTrace and
' GenerateImpactTrace, CreateHEP and CreateHEPBridge), and the cancel check after
' GetApLayersByCollection.

Namespace ApFramework9

    ''' <summary>
    ''' The kind of dataset an ApLayer stands for. 0 feature class (also what an omitted argument
    ''' gives), 1 raster, 2 table, 3 TIN, 4 network.
    ''' </summary>
    Public Enum ApLayerType
        ' 0: feature class or feature layer
        apFeatureLayer = 0
        ' 1: raster
        apRasterLayer = 1
        ' 2: standalone table
        apTableLayer = 2
        ' 3: TIN
        apTinLayer = 3
        ' 4: network
        ApNetwork = 4
    End Enum

    ''' <summary>
    ''' What the layer dialog does with an output layer's dataset (ApInputProcessor in part 007
    ''' reads 0 to 10, each in its own way). Input layers are 0; outputs made anew are 4 (created
    ''' when missing, else emptied: the commands use them right after the dialog); outputs that
    ''' keep or add to an existing dataset are 3 for feature classes and 9 for tables; new tables
    ''' cleared on each run are 4.
    ''' </summary>
    Public Enum ApLayerCreation
        ' 0: no creation (inputs); an existing output stops the dialog
        apNoOverwrite = 0
        ' 1: a new dataset; an existing one is overwritten when the user says yes
        apCanOverwrite = 1
        ' 2: an existing dataset asks for another name
        apCanPrompt = 2
        ' 3: a feature class created when missing, else appended to after asking
        apCanAppendToFC = 3
        ' 4: created when missing, else emptied; also the outputs the commands make anew, which
        ' they use right after the dialog (so the dialog must create them)
        apMustOverwrite = 4
        ' 5: a feature class created when missing, else appended to
        apMustAppendToFC = 5
        ' 6: a feature class created when missing, else emptied
        apMustRemoveRecordsFromFC = 6
        ' 7: a table created when missing, else appended to after asking
        apCanAppendToTable = 7
        ' 8: a feature class created when missing, else emptied after asking
        apCanRemoveRecordsFromFC = 8
        ' 9: a table created when missing, else appended to
        apMustAppendToTable = 9
        ' 10: a table created when missing, else emptied
        apCanRemoveRecordsFromTable = 10
    End Enum

    ''' <summary>
    ''' What the framework asks of an ApField in its layer's table. 0 optional (located when
    ''' present), 1 must exist, 2 must not exist, 3 added when missing, 4 must exist (asked for),
    ''' 5 must exist in both tables. HydraulicElementID sets apMustExistPrompt and apMustExistBoth
    ''' apart, so they differ.
    ''' </summary>
    Public Enum ApFieldMustExist
        ' 0: optional
        apfmeIgnore = 0
        ' 1: must exist
        apMustExist = 1
        ' 2: must not exist
        MustNotExist = 2
        ' 3: added when missing
        AddIfNotExists = 3
        ' 4 and 5
        apMustExistPrompt = 4
        apMustExistBoth = 5
    End Enum

    ''' <summary>Whether a new feature class has M or Z values: the code only ever says "no".</summary>
    Public Enum ApHas
        apNo = 0
    End Enum

    ' The error numbers. ApCancel, which files compare with ApError.Number after
    ' GetApLayersByCollection, stands where the other files write 20000, the number of a cancelled
    ' dialog. ApSuccess and ApUnknownError are return codes of the commands' own work functions.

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
