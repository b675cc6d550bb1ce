' Drives a form for choosing a map-processing step's input and output layers. It splits the
' configured layers into inputs and outputs, fills numbered combo boxes with candidate layers and
' numbered text boxes with output names, and checks edits as the user types. InputProcessor is the
' final pass: it rejects duplicate or missing names, binds each input to its chosen candidate,
' prepares each output raster, feature class, shapefile or table by its creation mode, and writes
' changes back to the layer XML nodes. Callers run initProgMgr and init, then MakeControlArray on
' the form, then FillStandardControls, and last InputProcessor, whose nonzero result means stop.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Xml

Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog

Imports ApFramework9


Public Class ApInputProcessor

    ''' <summary>
    ''' Scratch string shared by several methods. SeperateInputOutput keeps the width factor text in
    ''' it, FillStandardControls the combo text it is saving, and OutputFeatureLayerMgr the
    ''' expansion factor text, so no value in it lasts from one call to the next.
    ''' </summary>
    Dim s As String
    Public iInputFormType As Integer
    ''' <summary>
    ''' Upper bound used by RasterNameOK: a raster output name of 14 or more characters is rejected,
    ''' and VerifyRasterName cuts an offending name back to this length.
    ''' </summary>
    Private Const RasterNameMaxLength As Integer = 13

    Public sErrMsg As String

    ''' <summary>
    ''' Set just before init splits the layers and cleared on both its normal exit and its error
    ''' exit.
    ''' </summary>
    Public bLoading As Boolean
    ''' <summary>
    ''' iWidth and iLabelWidth only grow: SeperateInputOutput keeps the larger of the current value
    ''' and the widest alias or description scaled by the width factor.
    ''' </summary>
    Public iWidth As Integer
    Public iLabelWidth As Integer

    ''' <summary>
    ''' cLayers holds every configured layer. SeperateInputOutput copies each one, in order, into
    ''' exactly one of cInputLayers or cOutputLayers depending on ForInput, and the form's numbered
    ''' controls are matched against that order.
    ''' </summary>
    Public cLayers As ApLayers
    ''' <summary>
    ''' Reused as a scratch flag: InputProcessor stores the LayerExistsInMap result in it, and
    ''' OutputFeatureLayerMgr stores whether the map extent could be read.
    ''' </summary>
    Public bOK As Boolean
    Public cInputLayers As ApLayers
    Public cOutputLayers As ApLayers

    ''' <summary>
    ''' Separator for the XML path built in init; only initProgMgr assigns it.
    ''' </summary>
    Dim K_S As String
    Dim iFormWidth As Integer

    ''' <summary>
    ''' Loop variable of SeperateInputOutput; cboInputsHandler later overwrites it with the layer of
    ''' the combo that changed.
    ''' </summary>
    Dim oApLayer As ApLayer
    ''' <summary>
    ''' Counts from SeperateInputOutput. AllInputsOk and InputProcessor skip their input or output
    ''' passes when the matching count is 0.
    ''' </summary>
    Dim iInputLayers As Integer
    Dim iOutputLayers As Integer

    Dim sHelpTopic As String
    Dim sHelpFileName As String

    Dim pApProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' For each input combo, the text it last held, indexed like CboInputs. cboInputsHandler puts a
    ''' combo back to this text when handling its change fails, and cboInputsMgr records a newly
    ''' accepted alias here.
    ''' </summary>
    Dim cLastLayerArray() As String
    Dim dParams As dCollection
    ''' <summary>
    ''' strMapName names the map in the configuration. XMLMapName is its form as used in XML paths,
    ''' and strMapViewPath is the XML path to that map view's layer nodes, used when cboInputsMgr
    ''' looks up a layer by alias.
    ''' </summary>
    Dim strMapName As String
    Dim XMLMapName As String
    Dim strConfigNodeName As String
    Dim pUtils As ApUtilsGen
    Dim strMapViewPath As String
    Dim sTitle As String
    ''' <summary>
    ''' Result kept by LayerExistsInMap between calls. It changes only when a visible output box is
    ''' checked, so a hidden box returns whatever the previous check left.
    ''' </summary>
    Dim bNameDuplicated As Boolean

    ''' <summary>
    ''' Records the program manager, the configuration node and the map name. It is also the only
    ''' place that sets K_S to "/", so it has to run before init for init's XML path to get
    ''' separators.
    ''' </summary>
    Public Sub initProgMgr(ByVal pProgMgrIn As ApProgWorkMgr, _
                           ByVal sConfig As String, _
                           Optional ByVal sMapName As String = "")
        pApProgMgr = pProgMgrIn
        pUtils = pApProgMgr.pUtils
        strConfigNodeName = sConfig
        strMapName = sMapName
        K_S = "/"

    End Sub

    ''' <summary>
    ''' Reads the map name, configuration node, help topic, help file and title from dParamsIn,
    ''' builds strMapViewPath, and splits the layers into inputs and outputs. Any error jumps to L0,
    ''' which only clears bLoading: the fields set up to that point keep their new values and the
    ''' rest keep their old ones.
    ''' </summary>
    Public Sub init(ByVal cLayersin As ApLayers, _
                    ByVal dParamsIn As dCollection, _
                    ByVal oHydroMgrIn As ApProgWorkMgr)

        On Error GoTo L0
        cLayers = cLayersin

        pApProgMgr = oHydroMgrIn
        pUtils = pApProgMgr.pUtils

        dParams = dParamsIn
        strMapName = CStr(dParams.GetValueString(K_MapName))

        ' The configured map name goes through GetXMLMapName before it is used as one step of the
        ' XML path.
        XMLMapName = GetXMLMapName(strMapName)

        strConfigNodeName = CStr(dParams.GetValueString(K_ConfigNodeName))
        ' With K_S set to "/", the path reads root/configNode/mapViews/xmlMapName/layers/layer,
        ' each step taken from the named constants and fields.
        strMapViewPath = K_RootNodeName & K_S & strConfigNodeName & K_S & K_MapViews & K_S & XMLMapName & K_S & K_LayersNode & K_S & K_LayerNode

        bLoading = True
        ' cInputLayers and cOutputLayers are created only inside SeperateInputOutput, so the later
        ' methods that read their Count need cLayers to hold at least one layer here.
        If cLayers.Count > 0 Then _
        SeperateInputOutput()
        sHelpTopic = CStr(dParams.GetValueString(K_HelpTopic))
        sHelpFileName = CStr(dParams.GetValueString(K_HelpFileName))

        sTitle = CStr(dParams.GetValueString(K_Title))
        ' An empty title falls back to a fixed default; the title becomes the caption of
        ' InputProcessor's message boxes.
        sTitle = IIf(sTitle = "", "Select input layers", sTitle)

        bLoading = False
        Exit Sub
L0:
        bLoading = False
    End Sub

    ''' <summary>
    ''' Fills the form. Each input layer gets the combo at the same position, filled with its
    ''' candidates and wired to cboInputsHandler. Each output layer gets the text box at the same
    ''' position, has its target location and dataset set, and gets VerifyRasterName wired to
    ''' TextChanged. Afterwards each combo's text is saved into cLastLayerArray and, with useDesc,
    ''' each layer's Desc goes into the label whose number matches the control's suffix. CboInputs
    ''' and TxtOutputs must already be filled, for example by MakeControlArray, with at least as
    ''' many controls as there are layers.
    ''' </summary>
    Public Sub FillStandardControls(ByVal oForm As ApForm, Optional ByVal useDesc As Boolean = False)
        Dim oCbo As ComboBox
        Dim pApLayer As ApLayer
        Dim oTextbox As TextBox
        Dim iIndex As Integer
        iIndex = 0

        Try
            If cInputLayers.Count > 0 Then

                ReDim cLastLayerArray(cInputLayers.Count)
                iIndex = 0
                For Each pApLayer In cInputLayers
                    ' Position iIndex ties this combo to the iIndex-th input layer. InputProcessor
                    ' and cboInputsMgr later recover the layer from the combo's Tag.
                    oCbo = CType(oForm.CboInputs(iIndex), ComboBox)
                    oCbo.Visible = True
                    oCbo.Items.Clear()
                    ' SetCboInputs runs before the handler below is attached, so choosing the
                    ' default entry on a fresh form does not go through cboInputsMgr.
                    SetCboInputs(oCbo, pApLayer, oForm)

                    ' Handlers are added on every call. RemoveEventHandlers has to run before the
                    ' same form is filled again; otherwise each change would run cboInputsHandler
                    ' once for every earlier fill.
                    AddHandler oCbo.SelectedIndexChanged, AddressOf cboInputsHandler
                    oCbo.Tag = pApLayer

                    iIndex = iIndex + 1
                Next
            End If
            iIndex = 0
            If cOutputLayers.Count > 0 Then

                For Each pApLayer In cOutputLayers

                    If pApLayer.LayerType = ApLayerType.apRasterLayer Then
                        ' Each output's target location comes from the program manager, keyed by
                        ' configuration node and map name. Raster layers get the raster location
                        ' and all other layers the vector location; the target dataset is the map
                        ' name in both cases.
                        pApLayer.TargetLocation = pApProgMgr.GetRasterLocation(strConfigNodeName, strMapName)
                        pApLayer.TargetDatasets = CStr(dParams.GetValueString(K_MapName))
                    Else
                        pApLayer.TargetLocation = pApProgMgr.GetVectorLocation(strConfigNodeName, strMapName)
                        pApLayer.TargetDatasets = CStr(dParams.GetValueString(K_MapName))
                    End If

                    oTextbox = CType(oForm.TxtOutputs(iIndex), TextBox)
                    oTextbox.Visible = True
                    oTextbox.Text = pApLayer.Name
                    oTextbox.Tag = pApLayer
                    ' The tooltip shows the full target folder: location, then dataset, each
                    ' joined through GetPathNameWithBackSlash.
                    oForm.pToolTip.SetToolTip(oTextbox, GetPathNameWithBackSlash(GetPathNameWithBackSlash(pApLayer.TargetLocation) & pApLayer.TargetDatasets))
                    ' Attached to every output box; the handler itself acts only on raster layers.
                    AddHandler oTextbox.TextChanged, AddressOf VerifyRasterName
                    iIndex = iIndex + 1
                Next
            End If

            ' Snapshot of the texts SetCboInputs chose, used by cboInputsHandler as the value to
            ' go back to. ReDim with Count gives Count+1 slots, one more than there are combos. A
            ' failure for one combo is logged and leaves its slot Nothing, while the other slots
            ' are still filled.
            ReDim cLastLayerArray(cInputLayers.Count)
            For iIndex = 0 To cInputLayers.Count - 1
                Try
                    ' Prefixing "" turns a Nothing text into an empty string.
                    s = "" & CType(oForm.CboInputs(iIndex), ComboBox).Text
                    cLastLayerArray(iIndex) = s
                Catch ex As Exception

                    write2Log(Me.GetType().ToString() + ", " + ex.ToString())
                End Try
            Next
            ' Label numbers come from the control names, not from list positions: a combo named
            ' CBOAPINPUT3 fills LBLAPINPUT3. Any exception in this block is ignored, and labels
            ' already filled stay filled.
            If useDesc Then
                Dim lenLblAPInput As Integer
                Dim lenTxtOutput As Integer
                Dim oLabel As Label
                lenLblAPInput = Len("CBOAPINPUT")
                lenTxtOutput = Len("TXTAPOUTPUT")
                Try
                    If cInputLayers.Count > 0 Then

                        For Each oControl As Control In oForm.CboInputs
                            oCbo = CType(oControl, ComboBox)
                            pApLayer = CType(oCbo.Tag, ApLayer)
                            ' Example: "CboApInput12" has a 10-character prefix, so Substring(10,
                            ' 2) yields "12", read as 12.
                            iIndex = CInt(oControl.Name.Substring(lenLblAPInput, Len(oControl.Name) - lenLblAPInput))
                            oLabel = CType(GetControlByName(oForm, "LBLAPINPUT" & iIndex), Label)
                            oLabel.Text = pApLayer.Desc
                        Next
                    End If

                    If cOutputLayers.Count > 0 Then

                        For Each oControl As Control In oForm.TxtOutputs
                            oTextbox = CType(oControl, TextBox)
                            pApLayer = CType(oTextbox.Tag, ApLayer)
                            ' The output prefix has 11 characters, so "TxtApOutput2" yields 2 and
                            ' fills the label LBLAPOUTPUT2.
                            iIndex = CInt(oControl.Name.Substring(lenTxtOutput, Len(oControl.Name) - lenTxtOutput))
                            oLabel = CType(GetControlByName(oForm, "LBLAPOUTPUT" & iIndex), Label)
                            oLabel.Text = pApLayer.Desc
                        Next
                    End If
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
            ShowMsg(Me.GetType().ToString() + ", " + ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Detaches cboInputsHandler from every input combo so that a later FillStandardControls can
    ''' attach it again without duplicates. An error on one combo is ignored and the loop goes on;
    ''' errors outside the loop are ignored as well.
    ''' </summary>
    Public Sub RemoveEventHandlers(ByVal oForm As ApForm)

        Dim lStartTime As Long = Now.Ticks

        Dim oControl As Object
        Dim oCbo As ComboBox
        Try

            If oForm.CboInputs IsNot Nothing Then
                For Each oControl In oForm.CboInputs
                    oCbo = CType(oControl, ComboBox)
                    Try
                        RemoveHandler oCbo.SelectedIndexChanged, AddressOf cboInputsHandler
                    Catch ex As Exception

                    End Try
                Next
            End If

            If oForm.TxtOutputs IsNot Nothing Then
                For Each oControl In oForm.TxtOutputs
                Next
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Splits cLayers by ForInput into new input and output collections, counts them, and tracks
    ''' the longest trimmed Desc and Alias. The width factor comes from the Char2Pixel program
    ''' parameter: a non-numeric value gives 95, a numeric value below 90 is raised to 90, and any
    ''' other value is used as is. Example: a longest description of 20 characters with factor 90
    ''' gives 1800, which becomes iLabelWidth if it exceeds the current value. An error is shown in
    ''' a message and leaves the collections filled only as far as the loop got.
    ''' </summary>
    Private Sub SeperateInputOutput()

        Try

            iInputLayers = 0
            iOutputLayers = 0

            s = pApProgMgr.GetProgramParam(K_DefaultNodeName, "Char2Pixel")
            Dim nFactor As Single
            If IsNumeric(s) Then

                ' s is a String, so assigning 90 or 95 stores its text, which CSng then reads
                ' back.
                If (CDbl(s) < 90) Then
                    s = 90
                End If
            Else
                s = 95
            End If
            nFactor = CSng(s)

            cInputLayers = New ApLayers
            cOutputLayers = New ApLayers

            Dim nActualChars As Integer
            Dim nActualCharsAP As Integer
            Dim nMaxDescChars As Integer
            Dim nMaxAliasChars As Integer

            For Each oApLayer In cLayers
                If oApLayer.ForInput Then
                    cInputLayers.Add(oApLayer)
                    iInputLayers += 1
                Else
                    cOutputLayers.Add(oApLayer)
                    iOutputLayers += 1
                End If

                nActualChars = Len(Trim(oApLayer.Desc))
                ' Both maxima start at 0 and run over every layer, inputs and outputs alike.
                nMaxDescChars = IIf(nActualChars > nMaxDescChars, nActualChars, nMaxDescChars)

                nActualCharsAP = Len(Trim(oApLayer.Alias))
                nMaxAliasChars = IIf(nActualCharsAP > nMaxAliasChars, nActualCharsAP, nMaxAliasChars)

            Next

            nActualChars = CInt(nMaxDescChars * nFactor)
            iLabelWidth = IIf(nActualChars > iLabelWidth, nActualChars, iLabelWidth)

            nActualCharsAP = CInt(nMaxAliasChars * nFactor)
            iWidth = IIf(nActualCharsAP > iWidth, nActualCharsAP, iWidth)

        Catch ex As Exception

            ShowMsg(Me.GetType().ToString() + ", " + ex.ToString())

        End Try

    End Sub

    ''' <summary>
    ''' Checks whether the name typed in output box iIndex is already used by a map layer stored
    ''' outside this output's target dataset. The box is paired with cOutputLayers item iIndex+1
    ''' because that collection is 1-based. A same-named map layer is accepted when its path lies
    ''' under the target location and its dataset part has the same base name as TargetDatasets;
    ''' otherwise a message is shown and True is returned. A hidden box, or an item that is not a
    ''' TextBox, returns the previous value of bNameDuplicated unchanged.
    ''' </summary>
    Function LayerExistsInMap(ByVal iIndex As Integer, _
                              ByVal oForm As Object) As Boolean

        Dim oTextBox As TextBox
        Dim pApOutputLayer As ApLayer
        Dim pLayer As ILayer
        Dim sFullPath As String
        Dim fullLocationPath As String
        Dim sLayerDatasetPath As String
        Dim sName As String
        Dim bHasSameTargetDataset As Boolean
        oTextBox = oForm.txtOutputs.Item(iIndex)
        If TypeOf oTextBox Is TextBox Then

            sName = oTextBox.Text

            If oTextBox.Visible = True Then

                pApOutputLayer = cOutputLayers.item(iIndex + 1)
                pLayer = pUtils.GetpLayerByName(pApProgMgr.pMap, sName, False)
                ' Normalises the target location for comparison: backslashes become the platform
                ' separator, trailing separators are trimmed, exactly one is appended, and the
                ' result is upper-cased. Example: "c:\data\\" becomes "C:\DATA\".
                fullLocationPath = UCase(pApOutputLayer.TargetLocation.Replace("\", IO.Path.DirectorySeparatorChar).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar)
                bHasSameTargetDataset = False
                ' No map layer of that name means no conflict.
                If pLayer Is Nothing = False Then

                    sFullPath = UCase(pUtils.GetLayerPath(pLayer)).Replace("\", IO.Path.DirectorySeparatorChar)
                    ' The layer path is compared in upper case against the target location. For a
                    ' path of the form location\dataset\name, with location "C:\DATA\" and
                    ' "C:\DATA\MAP1\RIVERS" for name "Rivers", cutting the location gives
                    ' "MAP1\RIVERS". Removing Len(name)+1 characters then leaves "MAP1"; a layer right
                    ' in the location leaves "".
                    If InStr(sFullPath, fullLocationPath) > 0 Then
                        sLayerDatasetPath = Right(sFullPath, Len(sFullPath) - Len(fullLocationPath))
                        ' Math.Max keeps Left from getting a negative length when the remaining
                        ' path is shorter than the name plus one character.
                        sLayerDatasetPath = Left(sLayerDatasetPath, Math.Max(0, Len(sLayerDatasetPath) - Len(sName) - 1))

                        ' A matching base name means the map layer sits in this output's own
                        ' target dataset, so reusing the name is not treated as a conflict.
                        If pApProgMgr.pUtilsSup.HasSameBaseName(sLayerDatasetPath, pApOutputLayer.TargetDatasets) Then _
                            bHasSameTargetDataset = True
                    End If
                    ' A same-named layer whose path is not under the target location also reaches
                    ' here with bHasSameTargetDataset False, so it is reported as a duplicate too.
                    If Not bHasSameTargetDataset Then
                        MsgBox("Name: " & sName & " is already used in map: " & pApProgMgr.pMap.Name _
                        & vbCrLf & "This layer's fullpath name is:  " & sFullPath _
                        & vbCrLf & "Current target output location is: " & fullLocationPath _
                        & vbCrLf & "Please select a different output name.")

                        bNameDuplicated = True
                    Else
                        bNameDuplicated = False
                    End If
                Else
                    bNameDuplicated = False
                End If
            End If
        End If

        LayerExistsInMap = bNameDuplicated
    End Function

    ''' <summary>
    ''' Accepts a raster name of at most RasterNameMaxLength characters that contains no space.
    ''' Example: "flowacc_2" passes, "flow acc" fails because of the space, and "flowaccumulation"
    ''' (16 characters) fails on length. An empty name passes.
    ''' </summary>
    Shared Function RasterNameOK(ByVal sName As String) As Boolean
        RasterNameOK = True
        If Len(sName) > RasterNameMaxLength Then
            RasterNameOK = False
        ElseIf InStr(sName, " ") > 0 Then
            RasterNameOK = False
        End If
    End Function

    ''' <summary>
    ''' For an output box whose Tag is a raster layer, checks the text. On failure it warns, cuts
    ''' the text down, strips spaces and selects the result. Setting Text raises TextChanged again,
    ''' which re-enters this check through the event handler; once the repaired text passes, that
    ''' chain stops. Because of On Error Resume Next, any failing statement, including the Tag being
    ''' read as a string, is passed over, and the function keeps its current return value.
    ''' </summary>
    Function VerifyRasterName(ByVal oTextBox As TextBox) As Boolean

        On Error Resume Next
        Dim pApLayer As ApLayer
        Dim sLayerKey As String
        Dim sOutputName As String
        sLayerKey = oTextBox.Tag
        sOutputName = Trim(oTextBox.Text)

        pApLayer = CType(oTextBox.Tag, ApLayer)
        VerifyRasterName = True
        If Not pApLayer Is Nothing Then
            If pApLayer.LayerType = ApLayerType.apRasterLayer Then
                VerifyRasterName = RasterNameOK(oTextBox.Text)
                If Not VerifyRasterName Then
                    MsgBox("Raster output file name cannot be > " & _
                    CStr(RasterNameMaxLength) & vbCrLf & "or contain spaces.")
                    ' The cut uses the trimmed text, so leading and trailing spaces go first.
                    ' Example: "  my raster output" becomes "my raster output" (16 characters) and
                    ' then "my raster out"; the next line then removes the spaces.
                    oTextBox.Text = Left(sOutputName, RasterNameMaxLength)
                    oTextBox.Text = apProgMgr.pUtilsSup.StringReplaceChars(oTextBox.Text, " ", "")
                    oTextBox.SelectAll()
                End If
            End If
        End If

        ' Reports the layer's tag name and name as a status message on every call, whether or not
        ' the name was changed.
        apProgMgr.SetMsg("TagName=" & CType(oTextBox.Tag, ApLayer).TagName & ", name=" & CType(oTextBox.Tag, ApLayer).Name)

    End Function

    ''' <summary>
    ''' Checks the box text against a fixed set of forbidden characters through FileNameOk. On
    ''' failure it warns, removes those characters from the text through StringReplaceCharsIndiv and
    ''' selects the result. A box whose Tag holds no ApLayer is left alone and reported as valid.
    ''' With On Error Resume Next, a failing call leaves the return value as it was.
    ''' </summary>
    Function VerifyOutputName(ByVal oTextBox As TextBox) As Boolean

        On Error Resume Next
        Dim pApLayer As ApLayer
        pApLayer = CType(oTextBox.Tag, ApLayer)
        Dim sOutputName As String
        Dim sProhibiteChars As String
        sOutputName = Trim(oTextBox.Text)

        VerifyOutputName = True
        If Not pApLayer Is Nothing Then
            ' The forbidden set is punctuation, the space and the double quote; letters, digits,
            ' underscore, dot and backslash are not in it. Keeping backslash allowed lets the
            ' dataset\name form that InputProcessor splits through HasAlternateTargetDataset get
            ' through, while the forward slash is refused here.
            sProhibiteChars = "!~#$%^&*()-+= `/?><,';:" & Chr(34) 'Chr(34) is a double quote
            VerifyOutputName = pUtils.pUtilsSup.FileNameOk(oTextBox.Text, sProhibiteChars)

            If Not VerifyOutputName Then
                MsgBox("Output name contains one of the following invalid chars: " & sProhibiteChars)
                oTextBox.Text = pUtils.pUtilsSup.StringReplaceCharsIndiv(oTextBox.Text, sProhibiteChars, "")
                oTextBox.SelectAll()

            End If
        End If

    End Function

    ''' <summary>
    ''' Finds the first input combo whose trimmed text is empty, and then the first such output box,
    ''' names its layer in strMsg, shows that text as a status message and beeps. Outputs are
    ''' checked only when all inputs passed, so at most one problem is reported. The layer is looked
    ''' up in cLayers by the TagName of the control's Tag, so each control checked must carry an
    ''' ApLayer in its Tag. Late binding on oForm and oControl lets any form exposing CboInputs and
    ''' txtOutputs be passed.
    ''' </summary>
    Private Function AllInputsOk(ByRef strMsg As String, _
                                 ByVal oForm As Object) As Boolean

        Dim bAllOk As Boolean
        bAllOk = True
        Dim pApLayer As ApLayer
        Dim oControl As Object
        If iInputLayers > 0 Then
            ' Every control in CboInputs is checked, whether visible or not.
            For Each oControl In oForm.CboInputs
                If Trim(oControl.Text) = "" Then
                    pApLayer = cLayers.GetApLayerByTagName(oControl.Tag.TagName)
                    strMsg = "InputLayer: " & pApLayer.TagName & " is not set."
                    bAllOk = False
                    Exit For
                End If
            Next
        End If

        If bAllOk = True Then
            If iOutputLayers > 0 Then
                For Each oControl In oForm.txtOutputs
                    If Trim(oControl.Text) = "" Then
                        pApLayer = cLayers.GetApLayerByTagName(oControl.Tag.TagName)
                        strMsg = "OutputLayer: " & pApLayer.TagName & " is not set."
                        bAllOk = False
                        Exit For
                    End If
                Next
            End If

        End If

        If bAllOk = False Then
            pApProgMgr.SetMsg(strMsg)
            Beep()
        End If
        AllInputsOk = bAllOk

    End Function

    ''' <summary>
    ''' Runs VerifyOutputName on each visible text box in the list and stops at the first failure,
    ''' returning False. A Nothing list, or no output layers, returns True without checking
    ''' anything.
    ''' </summary>
    Function OutputNamesOK(ByVal txtOutputs As ArrayList) As Boolean

        Dim bOutputsOK As Boolean
        bOutputsOK = True
        Dim i As Integer
        Dim oTextBox As TextBox
        If Not txtOutputs Is Nothing Then
            If cOutputLayers.Count > 0 Then
                Dim sProhibitedChars As String
                sProhibitedChars = "!~#$%^&*()-+= `/?><,';:" & Chr(34) 'Chr(34) is a double quote
                For i = 0 To txtOutputs.Count - 1

                    oTextBox = txtOutputs.Item(i)
                    If oTextBox.Visible Then
                        bOutputsOK = VerifyOutputName(oTextBox)

                        If Not bOutputsOK Then Exit For
                    End If
                Next

            End If
        End If

        OutputNamesOK = bOutputsOK

    End Function

    ''' <summary>
    ''' Checks the form and commits the choices, returning 0 when processing may go on. The first
    ''' pass rejects output names already used in the map or in another feature dataset. Then
    ''' required fields are checked, each input is bound to its chosen candidate, and each output is
    ''' named, checked and prepared by type. Other results: 1 for refused names, unset fields or
    ''' cancelled choices; 5 for raster and workspace problems; -10 when an apCanPrompt output
    ''' already exists; 10 after an unexpected exception; or the code an output manager returned.
    ''' </summary>
    Public Function InputProcessor(ByVal oForm As ApForm) As Integer

        Dim lOutputIndex As Integer
        Dim lError As Integer
        Dim lDirResult As Long
        Dim iFieldsError As Integer
        Dim iResponse As Integer
        Dim oControl As Object
        Dim sMsg As String
        Dim sName As String
        Dim sTargetDataset As String
        Dim sTargetLocation As String
        Dim sLayerName As String
        Dim sDatasetName As String
        Dim pSchemaWorkspace As IWorkspace
        Dim pTargetWorkspace As IWorkspace
        Dim pFeatureDataset As IDataset
        Dim pGeoDataset As IDataset
        Dim pRasterLayer As ILayer
        Dim pApOutputLayer As ApLayer
        Dim pInputApLayer As ApLayer
        Dim pOutputApLayer As ApLayer
        Dim pCandidateLayer As ApLayer
        Dim pCandLayer As ApLayer
        Dim oInputCbo As ComboBox
        Dim oOutputText As TextBox
        Dim pXMLNode As MSXML2.IXMLDOMNode
        Dim pParentNode As MSXML2.IXMLDOMNode

        InputProcessor = 0
        Try

            ' The schema workspace is opened once and serves as the field and subtype template for
            ' every input and output checked below.
            pSchemaWorkspace = pApProgMgr.GetSchemaWorkspace(strConfigNodeName)
            If cOutputLayers.Count > 0 Then
                ' Goes over every output box, hidden or not. Each box is paired with cOutputLayers
                ' item lOutputIndex+1, and its text is written into that layer's Name before the
                ' workspace check, so later steps see the typed name.
                For lOutputIndex = 0 To oForm.TxtOutputs.Count - 1
                    oOutputText = CType(oForm.TxtOutputs.Item(lOutputIndex), TextBox)

                    If oOutputText.Visible Then
                        bOK = LayerExistsInMap(lOutputIndex, oForm)

                        If bOK Then
                            InputProcessor = 1
                            GoTo FUNCTION_EXIT
                        End If

                    End If

                    pApOutputLayer = cOutputLayers.item(lOutputIndex + 1)
                    pApOutputLayer.Name = oOutputText.Text

                    If pApOutputLayer.LayerType = ApLayerType.apFeatureLayer Then

                        ' Only for database workspaces: a feature class with this name in any
                        ' feature dataset ("*") of the target workspace is a conflict unless that
                        ' dataset has the same base name as TargetDatasets. Folder workspaces skip
                        ' this check; OutputShapefileMgr looks for an existing shapefile later.
                        pTargetWorkspace = pUtils.OpenVectorWorkSpace(pApOutputLayer.TargetLocation, pApProgMgr.pApp.hWnd)
                        If pTargetWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                            pFeatureDataset = pUtils.GetDatasetByName(0, pApOutputLayer.TargetLocation, "*", pApOutputLayer.Name, esriDatasetType.esriDTFeatureClass, pTargetWorkspace)
                            If Not pFeatureDataset Is Nothing Then
                                sDatasetName = pUtils.GetFeatureDatasetName(pFeatureDataset)
                                If pApProgMgr.pUtilsSup.HasSameBaseName(UCase(Trim(sDatasetName)), UCase(Trim(pApOutputLayer.TargetDatasets))) = False Then
                                    MsgBox("Name: " & pApOutputLayer.Name & " is already used in feature dataset: " & sDatasetName _
                                    & vbCrLf & "Current target feature dataset is: " & pApOutputLayer.TargetDatasets _
                                    & vbCrLf & "Please select a different output name.", 0, "Target Workspace: " & pUtils.getWorkspacePath(pTargetWorkspace, Nothing, Nothing))
                                    InputProcessor = 1
                                    GoTo FUNCTION_EXIT
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' bNameDuplicated keeps its value between calls, so a duplicate left set by an earlier
            ' check still blocks here.
            If bNameDuplicated Then
                InputProcessor = 1
                GoTo FUNCTION_EXIT
            End If

            ' The required-field check runs only after the name checks, and its message is shown
            ' in a box captioned with sTitle.
            If Not AllInputsOk(sMsg, oForm) Then
                MsgBox(sMsg, , sTitle)
                InputProcessor = 1
                GoTo FUNCTION_EXIT
            End If

            If iInputLayers > 0 Then
                ' Binds each input combo to its chosen candidate. A combo whose Tag holds no
                ' layer, or whose layer has no candidate list, stops the whole run with 1.
                For Each oControl In oForm.CboInputs
                    oInputCbo = CType(oControl, ComboBox)
                    pInputApLayer = CType(oInputCbo.Tag, ApLayer)

                    If pInputApLayer Is Nothing Then
                        InputProcessor = 1
                        GoTo FUNCTION_EXIT
                    End If
                    If pInputApLayer.CandidateLayers Is Nothing Then
                        InputProcessor = 1
                        GoTo FUNCTION_EXIT
                    End If
                    'Discard the CandidateLayers of pInputApLayer and copies attribuates from pCandidateLayer to pInputApLayer
                    pCandidateLayer = pInputApLayer.CandidateLayers.GetApLayerByAlias(oControl.Text)
                    ' A real candidate, one whose name is not K_Null, of any kind other than
                    ' raster, TIN or network must have all of the layer's required fields, checked
                    ' against the schema workspace. A missing field shows sErrMsg and returns 1.
                    ' Rasters, TINs and networks skip the field check.
                    If Not pCandidateLayer.Name = K_Null Then

                        If Not pInputApLayer.LayerType = ApLayerType.apRasterLayer And _
                            Not pInputApLayer.LayerType = ApLayerType.apTinLayer And _
                            Not pInputApLayer.LayerType = ApLayerType.ApNetwork Then
                            iFieldsError = pUtils.AllFieldsOk(pApProgMgr.pApp, pCandidateLayer, pInputApLayer.Fields, pSchemaWorkspace, sErrMsg)
                            If iFieldsError <> 0 Then
                                MsgBox(sErrMsg)
                                InputProcessor = 1
                                GoTo FUNCTION_EXIT
                            End If
                            pInputApLayer.pLayer = pCandidateLayer.pLayer
                            pInputApLayer.pTable = pCandidateLayer.pTable
                        End If
                    Else
                        pInputApLayer.pLayer = pCandidateLayer.pLayer
                        pInputApLayer.pLayer = pCandidateLayer.pTable
                    End If


                    ' Location, dataset and name always come from the candidate. The alias comes
                    ' from the candidate's map layer name when it has a map layer, and otherwise
                    ' from the candidate's name; a blank name is filled from the map layer name.
                    pInputApLayer.TargetLocation = pCandidateLayer.TargetLocation
                    pInputApLayer.TargetDatasets = pCandidateLayer.TargetDatasets
                    pInputApLayer.Name = pCandidateLayer.Name
                    If Not pCandidateLayer.pLayer Is Nothing Then
                        pInputApLayer.pLayer = pCandidateLayer.pLayer
                        pInputApLayer.Alias = pCandidateLayer.pLayer.Name
                        If pInputApLayer.Name = "" Then
                            pInputApLayer.Name = pCandidateLayer.pLayer.Name
                        End If
                    ElseIf Not pCandidateLayer.pTable Is Nothing Then
                        pInputApLayer.pTable = pCandidateLayer.pTable
                        pInputApLayer.Alias = pCandidateLayer.Name
                    Else
                        pInputApLayer.Alias = pCandidateLayer.Name
                    End If

                    ' A name of K_Null marks an input left unset: its XML node is detached from
                    ' its parent instead of being updated. Every other input writes its new values
                    ' back through UpdateNode.
                    If Not pInputApLayer.Name = K_Null Then
                        pInputApLayer.UpdateNode()
                    Else
                        pXMLNode = pInputApLayer.XMLNode
                        If Not pXMLNode Is Nothing Then
                            pParentNode = pXMLNode.parentNode
                            If Not pParentNode Is Nothing Then
                                pParentNode.removeChild(pXMLNode)
                            End If
                        End If
                    End If

                Next

                ' A second pass, after all inputs are bound, drops the map layer and table
                ' references held by every candidate and then the candidate list itself, so each
                ' input keeps only its chosen layer. Because this is a separate pass, a run that
                ' stops in the first loop leaves every candidate list intact for the next attempt.
                For Each oControl In oForm.CboInputs
                    oInputCbo = CType(oControl, ComboBox)
                    pInputApLayer = CType(oInputCbo.Tag, ApLayer)
                    If Not pInputApLayer Is Nothing Then
                        If Not pInputApLayer.CandidateLayers Is Nothing Then
                            For Each pCandLayer In CType(pInputApLayer.CandidateLayers, ApLayers)
                                pCandLayer.pLayer = Nothing
                                pCandLayer.pTable = Nothing
                            Next
                        End If
                    End If
                    pInputApLayer.CandidateLayers = Nothing
                Next
            End If

            If iOutputLayers > 0 Then
                For Each oControl In oForm.TxtOutputs
                    oOutputText = CType(oControl, TextBox)
                    pOutputApLayer = CType(oOutputText.Tag, ApLayer)

                    'Just below we take care of standalone rasters.
                    'The case where a vector coverage will be made from an ESRI Grid is handled further below.
                    sTargetLocation = CStr(HasAlternateTargetDataset(oControl.Text, sName, sTargetDataset))
                    If CBool(sTargetLocation) Then
                        pOutputApLayer.Name = sName
                        pOutputApLayer.Alias = sName
                        pOutputApLayer.TargetDatasets = sTargetDataset
                    Else
                        pOutputApLayer.Name = oControl.Text
                        pOutputApLayer.Alias = oControl.Text
                    End If

                    If pOutputApLayer.LayerType = ApLayerType.apRasterLayer Then
                        ' Checked again on the final name, which after the split can differ from
                        ' the box text; a failure returns 5.
                        If Not RasterNameOK(pOutputApLayer.Name) Then
                            MsgBox("Invalid rastername: " & pOutputApLayer.Name)
                            InputProcessor = 5
                            GoTo FUNCTION_EXIT
                        End If
                        ' An empty TargetLocation skips all the raster existence checks.
                        If Not pOutputApLayer.TargetLocation = "" Then

                            sLayerName = pOutputApLayer.Alias
                            sLayerName = IIf(sLayerName = "", pOutputApLayer.Name, sLayerName)

                            ' Makes sure the folder location\dataset exists before looking for the
                            ' raster there; a result of 0 is treated as failure and returns 5.
                            lDirResult = MakeSureDirectoryPathExists(GetPathNameWithBackSlash(GetPathNameWithBackSlash(pOutputApLayer.TargetLocation) & pOutputApLayer.TargetDatasets))

                            If lDirResult = 0 Then
                                MsgBox("WorkSpace: " & pOutputApLayer.TargetLocation & " does not exist.")
                                InputProcessor = 5
                                GoTo FUNCTION_EXIT
                            End If

                            ' Looks for an existing raster with this name in that folder; what
                            ' happens to it depends on the layer's creation mode. Modes other than
                            ' the three below leave an existing raster in place.
                            pGeoDataset = pUtils.GetDatasetByName(0, pOutputApLayer.TargetLocation, pOutputApLayer.TargetDatasets, pOutputApLayer.Name, esriDatasetType.esriDTRasterDataset, Nothing)
                            Select Case pOutputApLayer.CanCreate
                                'Vector datasets created in OutputShapefileMgr or OutputFeatureLayerMgr
                                Case ApLayerCreation.apNoOverwrite
                                    If Not pGeoDataset Is Nothing Then
                                        MsgBox(pGeoDataset.Name & " already exists for Layer " & pOutputApLayer.TagName & " (" & sLayerName & ")." & vbCrLf & " Please remove the dataset before continuing.", vbOKOnly, sTitle)
                                        InputProcessor = 5
                                        GoTo FUNCTION_EXIT
                                    End If

                                ' apCanOverwrite asks Yes/No/Cancel, naming the map layer that
                                ' shows the raster when there is one. Yes removes that map layer,
                                ' drops the output's candidate list and layer reference, then
                                ' deletes the dataset if it allows deletion. No, Cancel or an
                                ' undeletable dataset return 5.
                                Case ApLayerCreation.apCanOverwrite
                                    If Not pGeoDataset Is Nothing Then

                                        pRasterLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, pGeoDataset.Name, "")

                                        If pRasterLayer Is Nothing Then

                                            iResponse = MsgBox(pGeoDataset.Name & " already exists for Layer " & pOutputApLayer.TagName & "(" & pOutputApLayer.Alias & ")." & vbCrLf & " Would you like to overwrite the dataset ?", vbYesNoCancel, sTitle)
                                        Else
                                            iResponse = MsgBox(pGeoDataset.Name & " already exists for Layer " & pRasterLayer.Name & "(" & pOutputApLayer.Alias & ")." & vbCrLf & " Would you like to overwrite the dataset ?", vbYesNoCancel, sTitle)
                                        End If

                                        If iResponse = vbYes Then
                                            If Not pRasterLayer Is Nothing Then
                                                pApProgMgr.pMap.DeleteLayer(pRasterLayer)
                                            End If
                                            pOutputApLayer.CandidateLayers = Nothing
                                            pOutputApLayer.pLayer = Nothing
                                            pRasterLayer = Nothing

                                            If pGeoDataset.CanDelete Then
                                                pGeoDataset.Delete()
                                            Else
                                                MsgBox("Cannot delete layer: " & pGeoDataset.Name & vbCrLf _
                                                & "Please exit, use ArcCatalog to delete the dataset, or select a different Name.", vbOKOnly, sTitle)
                                                InputProcessor = 5
                                                GoTo FUNCTION_EXIT
                                            End If

                                        Else
                                            InputProcessor = 5
                                            GoTo FUNCTION_EXIT
                                        End If
                                    End If

                                ' apCanPrompt never overwrites: an existing raster returns -10 so
                                ' that another name can be chosen.
                                Case ApLayerCreation.apCanPrompt
                                    If Not pGeoDataset Is Nothing Then
                                        MsgBox(pGeoDataset.Name & " already exists for Layer " & pOutputApLayer.TagName & " (" & sLayerName & ")." & vbCrLf & " Please select a different name before continuing.", vbOKOnly, sTitle)
                                        InputProcessor = -10
                                        GoTo FUNCTION_EXIT
                                    End If
                            End Select

                        End If

                    ElseIf pOutputApLayer.LayerType = ApLayerType.apFeatureLayer _
                    Or pOutputApLayer.LayerType = ApLayerType.apTableLayer Then

                        ' Vector and table outputs need their workspace to open; one that cannot
                        ' be opened returns 5.
                        pTargetWorkspace = pUtils.OpenVectorWorkSpace(pOutputApLayer.TargetLocation, pApProgMgr.pApp.hWnd)

                        If pTargetWorkspace Is Nothing Then
                            MsgBox("WorkSpace: " & pOutputApLayer.TargetLocation & " does not exist.")
                            InputProcessor = 5
                            GoTo FUNCTION_EXIT
                        Else

                            If pOutputApLayer.LayerType = ApLayerType.apFeatureLayer Then
                                ' Feature outputs go to OutputShapefileMgr for a folder workspace
                                ' and to OutputFeatureLayerMgr for local and remote database
                                ' workspaces; any other workspace type passes through without
                                ' preparation.
                                Select Case pTargetWorkspace.Type
                                    Case esriWorkspaceType.esriFileSystemWorkspace
                                        lError = OutputShapefileMgr(pTargetWorkspace, pOutputApLayer, sErrMsg)
                                        If lError <> 0 Then
                                            InputProcessor = lError
                                            GoTo FUNCTION_EXIT
                                        End If

                                    Case esriWorkspaceType.esriLocalDatabaseWorkspace
                                        lError = OutputFeatureLayerMgr(pTargetWorkspace, pOutputApLayer, pSchemaWorkspace, sErrMsg)
                                        If lError <> 0 Then
                                            InputProcessor = lError
                                            GoTo FUNCTION_EXIT
                                        End If

                                    Case esriWorkspaceType.esriRemoteDatabaseWorkspace
                                        lError = OutputFeatureLayerMgr(pTargetWorkspace, pOutputApLayer, pSchemaWorkspace, sErrMsg)
                                        If lError <> 0 Then
                                            InputProcessor = lError
                                            GoTo FUNCTION_EXIT
                                        End If
                                End Select

                            Else
                                ' Tables always go through OutputTableLayerMgr, which returns a
                                ' Boolean. Assigned to the Integer lError, True becomes -1, so a
                                ' refused table makes InputProcessor return -1.
                                lError = OutputTableLayerMgr(pTargetWorkspace, pOutputApLayer, pSchemaWorkspace, sErrMsg)
                                If lError <> 0 Then
                                    InputProcessor = lError
                                    GoTo FUNCTION_EXIT
                                End If
                            End If

                            ' For database workspaces, an output that has a LayerKey gets it
                            ' recorded through UpdateLayerKey, which is given the key table and
                            ' field names to use.
                            If Not pTargetWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                                If Not pOutputApLayer.LayerKey = "" Then
                                    pApProgMgr.UpdateLayerKey(pTargetWorkspace, pOutputApLayer, strConfigNodeName, "HYDROIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", "LAYERNAME")
                                End If
                            End If
                        End If
                    End If

                    ' Same rule as for inputs: K_Null detaches the XML node, and any other name is
                    ' written back.
                    If Not pOutputApLayer.Name = K_Null Then
                        pOutputApLayer.UpdateNode()
                    Else
                        pXMLNode = pOutputApLayer.XMLNode
                        If Not pXMLNode Is Nothing Then
                            pParentNode = pXMLNode.parentNode
                            If Not pParentNode Is Nothing Then
                                pParentNode.removeChild(pXMLNode)
                            End If
                        End If
                    End If
                Next
            End If

            ' Reached only when no step above jumped to FUNCTION_EXIT.
            InputProcessor = 0

        Catch eApplicationException As System.ApplicationException

            ' An ApplicationException is passed over silently. The function then returns 0, the
            ' value from the start, because every other code is assigned just before a jump out.
            GoTo FUNCTION_EXIT
        Catch ex As Exception

            ' Any other exception, including one raised inside OutputTableLayerMgr, which has no
            ' handler of its own, is shown with its full text and returns 10.
            ShowMsg(Me.GetType().ToString() + ", " + ex.ToString(), MsgBoxStyle.OkOnly, "")
            InputProcessor = 10
            GoTo FUNCTION_EXIT

        End Try
FUNCTION_EXIT:

    End Function

    ''' <summary>
    ''' TextChanged handler for output boxes: passes boxes of raster layers to the function of the
    ''' same name and ignores all other boxes. Any exception, such as a Tag that is not an ApLayer,
    ''' is swallowed, so typing never raises an error.
    ''' </summary>
    Public Sub VerifyRasterName(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            Dim oTextBox As TextBox
            Dim pApLayer As ApLayer
            oTextBox = CType(sender, TextBox)
            pApLayer = CType(oTextBox.Tag, ApLayer)
            If pApLayer.LayerType = ApLayerType.apRasterLayer Then
                VerifyRasterName(oTextBox)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' SelectedIndexChanged handler for input combos. It takes the text saved for this combo's
    ''' position in cLastLayerArray and then calls cboInputsMgr. If the manager returns False, which
    ''' happens only when it threw, or if this handler throws, the combo is set back to the saved
    ''' text. bCancel is a new local left False, so the manager always runs.
    ''' </summary>
    Public Sub cboInputsHandler(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim bCancel As Boolean
        Dim s As String
        Dim oCbo As ComboBox
        oCbo = CType(sender, ComboBox)
        Dim iIndex As Integer
        Dim oForm As ApForm
        oForm = CType(oCbo.FindForm, ApForm)
        ' Overwrites the shared oApLayer field with the changed combo's layer.
        oApLayer = CType(oCbo.Tag, ApLayer)
        iIndex = oForm.CboInputs.IndexOf(oCbo)

        If bCancel = True Then
        Else

            Try
                s = cLastLayerArray(iIndex)

                bCancel = cboInputsMgr(sender, e)

                If Not bCancel Then
                    ApConfigG.cboSetText(oCbo, s)
                End If

            Catch ex As Exception

                ApConfigG.cboSetText(oCbo, s)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Applies a new combo choice. It finds the candidate whose key matches the combo text, records
    ''' its alias in cLastLayerArray as the choice to go back to later, and sets the combo tooltip
    ''' to the candidate's folder. It returns True after a normal run and False when anything
    ''' throws, for example when no candidate matches the text. Choosing the K_Null entry only sets
    ''' the tooltip to K_Null.
    ''' </summary>
    Public Function cboInputsMgr(ByVal sender As Object, ByVal e As System.EventArgs) As Boolean

        cboInputsMgr = True 'continue
        Dim pSelectedInputApLayer As ApLayer
        Dim pApLayerOut As ApLayer
        Dim pApLayer As ApLayer

        Dim s As String
        Dim oCbo As ComboBox
        Dim oForm As ApForm

        Dim iIndex As Integer

        Try

            oCbo = CType(sender, ComboBox)
            oForm = CType(oCbo.FindForm, ApForm)
            pApLayer = CType(oCbo.Tag, ApLayer)
            iIndex = oForm.CboInputs.IndexOf(oCbo)

            pSelectedInputApLayer = pApLayer.CandidateLayers.item(oCbo.Text)

            If Not pSelectedInputApLayer.Name = K_Null Then
                ' Looks up the configured layer whose alias equals the combo text under
                ' strMapViewPath. Which tooltip is built depends on whether the input has an XML
                ' node, whether this lookup found a layer, and whether that layer has a TagName.
                pApLayerOut = pApProgMgr.GetApLayerByTagName(oCbo.Text, K_Alias, strMapViewPath)

                If Not pApLayer.XMLNode Is Nothing Then
                    If Not pApLayerOut Is Nothing Then
                        If Not pApLayerOut.TagName = "" Then

                            If (Not pApLayerOut.TagName = s) Then
                                cLastLayerArray(iIndex) = pSelectedInputApLayer.Alias
                                s = GetPathNameWithBackSlash(pSelectedInputApLayer.TargetLocation) & pSelectedInputApLayer.TargetDatasets
                                oForm.pToolTip.SetToolTip(oCbo, GetPathNameWithBackSlash(s))
                            Else
                                oForm.pToolTip.SetToolTip(oCbo, GetPathNameWithBackSlash(pSelectedInputApLayer.TargetLocation) & GetPathNameWithBackSlash(pSelectedInputApLayer.TargetDatasets))
                            End If
                        Else
                            cLastLayerArray(iIndex) = pSelectedInputApLayer.Alias
                            ' Raster candidates show only their target location; other layers show
                            ' location, then dataset, joined through GetPathNameWithBackSlash.
                            If pSelectedInputApLayer.LayerType = ApLayerType.apRasterLayer Then
                                s = GetPathNameWithBackSlash(pSelectedInputApLayer.TargetLocation)
                            Else
                                s = GetPathNameWithBackSlash(pSelectedInputApLayer.TargetLocation) & GetPathNameWithBackSlash(pSelectedInputApLayer.TargetDatasets)
                            End If
                            oForm.pToolTip.SetToolTip(oCbo, GetPathNameWithBackSlash(s))
                        End If
                    Else
                        cLastLayerArray(iIndex) = pSelectedInputApLayer.Alias
                        If pSelectedInputApLayer.LayerType = ApLayerType.apRasterLayer Then
                            s = pSelectedInputApLayer.TargetLocation
                        Else
                            s = GetPathNameWithBackSlash(pSelectedInputApLayer.TargetLocation) & pSelectedInputApLayer.TargetDatasets
                        End If
                        oForm.pToolTip.SetToolTip(oCbo, GetPathNameWithBackSlash(s))
                    End If
                Else
                    cLastLayerArray(iIndex) = pSelectedInputApLayer.Alias
                    If pSelectedInputApLayer.LayerType = ApLayerType.apRasterLayer Then
                        s = pSelectedInputApLayer.TargetLocation
                    Else
                        s = GetPathNameWithBackSlash(pSelectedInputApLayer.TargetLocation) & pSelectedInputApLayer.TargetDatasets
                    End If
                    oForm.pToolTip.SetToolTip(oCbo, GetPathNameWithBackSlash(s))
                End If

            Else
                oForm.pToolTip.SetToolTip(oCbo, K_Null)
            End If
            Try
                ' Reports the tag name and the last path string as a status message. A failure
                ' here is ignored and does not change the True result.
                apProgMgr.SetMsg(CType(oCbo.Tag, ApLayer).TagName & ": " & s)
            Catch ex As Exception

            End Try
            Exit Function
        Catch ex As Exception

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Refills the combo with the alias of every candidate and picks a default: the input's current
    ''' Alias when it already holds a map layer or a table, and otherwise the K_Null entry. The
    ''' tooltip then shows the folder of the candidate matching the shown text. The function returns
    ''' 0 after a normal run and 1 after an exception, which is also shown in a message box; lCount
    ''' is worked out but not returned.
    ''' </summary>
    Private Function SetCboInputs(ByVal cboBox As ComboBox, _
                                  ByVal oLayer As ApLayer, _
                                  ByVal pForm As ApForm) As Integer
        ' Returns number of valid inputs
        ' 0 = No valid inputs
        ' 1 = Some valid inputs
        ' 2 = Valid selection

        Dim sPath As String
        Dim pCandidateLayers As ApLayers
        Dim lCount As Integer
        Dim pCboLayer As ApLayer

        Try
            lCount = 0
            cboBox.Items.Clear()

            cboBox.Text = ""

            pCandidateLayers = oLayer.CandidateLayers

            ' A layer with no candidates leaves the combo empty and without a tooltip.
            If pCandidateLayers.Count > 0 Then
                For Each pCboLayer In pCandidateLayers
                    cboBox.Items.Add(pCboLayer.Alias)
                    lCount = 1

                Next
                If cboBox.Items.Count > 0 Then
                    ' set default view
                    If Not oLayer.pLayer Is Nothing Or Not oLayer.pTable Is Nothing Then
                        ApConfigG.cboSetText(cboBox, oLayer.Alias)

                        If oLayer.Alias = cboBox.Text Then lCount = 2
                    ElseIf Not oLayer.pTable Is Nothing Then
                        ApConfigG.cboSetText(cboBox, oLayer.Alias)

                        If oLayer.Alias = cboBox.Text Then lCount = 2
                    Else
                        ApConfigG.cboSetText(cboBox, K_Null)

                    End If

                    pCboLayer = pCandidateLayers.GetApLayerByAlias(cboBox.Text)
                    If Not pCboLayer Is Nothing Then
                        sPath = pCboLayer.TargetLocation
                        ' If TargetLocation already contains the dataset name, only the location
                        ' is shown; otherwise both are shown. Example: location "C:\Data\Map1"
                        ' with dataset "Map1" shows just the location, while location "C:\Data"
                        ' with dataset "Map1" shows both.
                        If InStr(sPath, pCboLayer.TargetDatasets) = 0 Then
                            pForm.pToolTip.SetToolTip(cboBox, GetPathNameWithBackSlash(sPath) & GetPathNameWithBackSlash(pCboLayer.TargetDatasets))
                        Else
                            pForm.pToolTip.SetToolTip(cboBox, GetPathNameWithBackSlash(sPath))
                        End If
                    End If
                Else
                    cboBox.Items.Clear()
                End If

            End If
            SetCboInputs = 0
            Exit Function
        Catch ex As Exception
            MsgBox(Me.GetType().ToString() + ", " + ex.ToString())
            SetCboInputs = 1
        End Try

    End Function

    ''' <summary>
    ''' Prepares a stand-alone output table in the target workspace by its creation mode. It returns
    ''' False when the run may go on and True when it must stop. No-overwrite and prompt modes
    ''' refuse an existing table, and overwrite mode asks, then deletes. The append and clear modes
    ''' create a missing table or make sure an existing one is in the map, check its fields, then
    ''' clear the rows or ask for confirmation as the mode requires. lNumber records the last step
    ''' reached, for the error text.
    ''' </summary>
    Friend Function OutputTableLayerMgr(ByVal pWorkspace As IWorkspace, ByVal oApLayer As ApLayer, ByVal pSchemaWorkspace As IWorkspace, Optional ByVal strMsg As String = "") As Boolean

        Dim iResponse As Integer
        Dim lResult As Integer
        Dim lNumber As Integer
        Dim sLayerName As String
        Dim pOutputDataset As IDataset
        Dim pOutputTable As ITable
        Dim pTable As ITable
        Dim pTableCollection As ITableCollection
        Dim pMap As IMap
        lNumber = 0
        Dim bEditSessionOk As Boolean
        sLayerName = oApLayer.Alias
        sLayerName = IIf(sLayerName = "", oApLayer.Name, sLayerName)

        ' An edit state that ChkEditState rejects stops the function before the workspace is
        ' touched.
        bEditSessionOk = pUtils.ChkEditState(pApProgMgr.pApp)
        If Not bEditSessionOk Then
            lResult = 1
            GoTo ERR_Renamed
        End If

        lNumber = 1
        ' The table is looked up by name in the workspace. pOutputDataset is the same object seen
        ' through IDataset, and Nothing when no table exists.
        pOutputTable = pUtils.GetpTableInWorkspace(pWorkspace, oApLayer.Name)
        pOutputDataset = pOutputTable

        Select Case oApLayer.CanCreate
            Case ApLayerCreation.apNoOverwrite
                lNumber = 2
                If Not pOutputDataset Is Nothing Then
                    MsgBox(pOutputDataset.Name & " already exists for Layer " & oApLayer.TagName & " (" & sLayerName & "). Please remove the dataset before continuing.", vbOKOnly, sTitle)

                    lResult = 1
                    GoTo ERR_Renamed
                End If
            Case ApLayerCreation.apCanOverwrite
                lNumber = 4
                If Not pOutputTable Is Nothing Then
                    lNumber = 5

                    iResponse = MsgBox(pOutputDataset.Name & " already exists for Layer " & oApLayer.TagName & " (" & sLayerName & ")." & vbCrLf & "Would you like to overwrite the dataset ?", vbYesNoCancel, sTitle)
                    sLayerName = IIf(oApLayer.Alias = "", oApLayer.Name, oApLayer.Alias)
                    ' Yes first removes any map table of that name from the map's table collection
                    ' and clears the layer's table reference, and only then deletes the dataset if
                    ' it allows deletion. No, Cancel or an undeletable table stop with True.
                    If iResponse = vbYes Then
                        pMap = pApProgMgr.pMap
                        pTable = pUtils.GetpTable(pApProgMgr.pMap, oApLayer.Name, esriDatasetType.esriDTTable, "")

                        If Not pTable Is Nothing Then
                            pTableCollection = CType(pApProgMgr.pMap, ITableCollection)
                            pTableCollection.RemoveTable(pTable)
                        End If

                        lNumber = 6
                        oApLayer.pTable = Nothing
                        pTable = Nothing
                        pOutputTable = Nothing

                        If pOutputDataset.CanDelete = True Then
                            lNumber = 8
                            pOutputDataset.Delete()
                            lNumber = 9
                        Else
                            MsgBox("Cannot delete layer: " & pOutputDataset.Name & vbCrLf _
                            & "Please exit, use ArcCatalog to delete the dataset, or select a different Name.", vbOKOnly, sTitle)
                            lResult = 1
                            GoTo ERR_Renamed
                        End If

                    Else
                        lResult = 1
                        GoTo ERR_Renamed
                    End If
                    oApLayer.pTable = Nothing
                End If
            Case ApLayerCreation.apCanAppendToFC, ApLayerCreation.apMustOverwrite, _
                 ApLayerCreation.apMustAppendToFC, ApLayerCreation.apMustRemoveRecordsFromFC, _
                 ApLayerCreation.apCanAppendToTable, ApLayerCreation.apCanRemoveRecordsFromFC, _
                 ApLayerCreation.apMustAppendToTable, ApLayerCreation.apCanRemoveRecordsFromTable

                lNumber = 10
                ' A missing table is created with no field template and added to the map's tables.
                ' An existing one is added only if the map holds no table of that name yet, so it
                ' is not listed twice.
                If pOutputTable Is Nothing Then

                    lNumber = 11
                    pOutputTable = _
                        pUtils.CreatepTable(pWorkspace, _
                            oApLayer.Name, Nothing)
                    oApLayer.pTable = pOutputTable
                    pTableCollection = CType(pApProgMgr.pMap, ITableCollection)
                    pTableCollection.AddTable(pOutputTable)
                Else
                    lNumber = 14
                    pTableCollection = CType(pApProgMgr.pMap, ITableCollection)
                    pOutputDataset = CType(pOutputTable, IDataset)
                    pTable = pUtils.GetpTable(pApProgMgr.pMap, pOutputDataset.Name, esriDatasetType.esriDTTable, "")

                    If pTable Is Nothing Then
                        pTableCollection.AddTable(pOutputTable)
                    End If
                End If
                oApLayer.pTable = pOutputTable

                lNumber = 16
                ' Required fields are checked only when the layer lists any. A failure shows the
                ' message from AllFieldsOk, when it gave one, and stops.
                If oApLayer.Fields.Count > 0 Then

                    If pUtils.AllFieldsOk(pApProgMgr.pApp, oApLayer, oApLayer.Fields, pSchemaWorkspace, strMsg) <> 0 Then
                        If strMsg <> "" Then
                            MsgBox(strMsg)
                        End If
                        lResult = 1
                        GoTo ERR_Renamed
                    End If
                End If

                lNumber = 18
                ' Mandatory overwrite and mandatory record removal clear existing rows without
                ' asking. Of the optional modes, apCanRemoveRecordsFromFC asks before clearing
                ' while apCanRemoveRecordsFromTable clears directly, and apCanAppendToTable asks
                ' before appending; a refusal stops with True. The remaining modes of this group
                ' keep the rows.
                If oApLayer.CanCreate = ApLayerCreation.apMustOverwrite Or oApLayer.CanCreate = ApLayerCreation.apMustRemoveRecordsFromFC Then
                    lNumber = 19
                    If Not pOutputTable Is Nothing Then
                        If pOutputTable.RowCount(Nothing) > 0 Then
                            pUtils.RemoveAllRecords(pApProgMgr.pApp, pOutputTable, pWorkspace)
                        End If
                    End If
                    lNumber = 20
                Else
                    If Not pOutputTable Is Nothing Then
                        pOutputDataset = CType(pOutputTable, IDataset)


                        lNumber = 22
                        If oApLayer.CanCreate = ApLayerCreation.apCanRemoveRecordsFromFC Or oApLayer.CanCreate = ApLayerCreation.apCanRemoveRecordsFromTable Then
                            If pOutputTable.RowCount(Nothing) > 0 Then
                                lNumber = 24
                                If oApLayer.CanCreate = ApLayerCreation.apCanRemoveRecordsFromFC Then
                                    iResponse = MsgBox("Clear all records in " & pOutputDataset.Name & "?", vbOKCancel)
                                    If Not iResponse = vbOK Then
                                        lResult = 1
                                        GoTo ERR_Renamed
                                    End If
                                End If
                                pUtils.RemoveAllRecords(pApProgMgr.pApp, pOutputTable, pWorkspace)
                            End If
                        ElseIf oApLayer.CanCreate = ApLayerCreation.apCanAppendToTable Then
                            lNumber = 26
                            iResponse = MsgBox("Append records to " & pOutputDataset.Name & "?", vbOKCancel)
                            If Not iResponse = vbOK Then
                                lResult = 1
                                GoTo ERR_Renamed
                            End If
                        End If
                    End If
                End If

                lNumber = 28
            ' apCanPrompt refuses an existing table by setting lResult to -10, which still comes
            ' back to the caller as True.
            Case ApLayerCreation.apCanPrompt
                lNumber = 30
                If Not pOutputTable Is Nothing Then
                    MsgBox(oApLayer.Name & " already exists for Layer " & oApLayer.TagName & " (" & sLayerName & ")." & vbCrLf & "Please select a different name before continuing.", vbOKOnly, sTitle)
                    lResult = -10
                    GoTo ERR_Renamed
                End If
            Case Else

        End Select

        OutputTableLayerMgr = False
        Exit Function

' Every jump here sets lResult to 1 or -10 first. The function has no On Error handler, so
' exceptions leave it before this point and reach the caller's Catch. The result is True whenever
' lResult is nonzero.
ERR_Renamed:

        If Not Err.Number = 0 Then
            If strMsg = "" Then
                strMsg = "From OutputTableLayerMgr: " & Err.Number & ", " & Err.Description & ", lNumber =" & lNumber
            Else
                strMsg = strMsg & vbCrLf & "From OutputTableLayerMgr: " & Err.Number & ", " & Err.Description & ", lNumber =" & lNumber
            End If
        End If

        If lResult = 0 Then
            MsgBox("From OutputTableLayerMgr: " & Err.Number & ", " & Err.Description & ", lNumber =" & lNumber)
            lResult = Err.Number
        End If

        If Err.Number = 0 Then
            sErrMsg = ""
        End If

        'True = errors
        OutputTableLayerMgr = lResult <> 0

    End Function

    ''' <summary>
    ''' Prepares an output feature class in a database workspace and returns 0 to go on, 1 when
    ''' refused, -10 when a prompt-mode class already exists, or the runtime error number. It widens
    ''' the spatial reference domain, finds or creates the feature dataset named by TargetDatasets,
    ''' and looks for the class there and then in any dataset. Then it applies the creation mode:
    ''' refuse, ask and delete, or create or attach, check fields, copy subtypes and clear or
    ''' confirm records.
    ''' </summary>
    Friend Function OutputFeatureLayerMgr(ByVal pWorkspace As IWorkspace, ByVal oApLayer As ApLayer, ByVal pSchemaWorkspace As IWorkspace, Optional ByVal strMsg As String = "") As Integer

        ' A runtime error jumps to ERR_Renamed with lResult still 0, where the error number
        ' becomes the result and the message is shown.
        On Error GoTo ERR_Renamed
        'Returns 0 if successful
        Dim iResponse As Integer
        Dim lResult As Integer
        Dim lNumber As Integer
        Dim sLayerName As String
        Dim ldX As Double, ldY As Double
        Dim ldXmin As Double, ldXmax As Double
        Dim ldYmin As Double, ldYmax As Double
        Dim sTargetDataset As String
        Dim pOutputDataset As IDataset
        Dim pOutputFeatureClass As IDataset
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureDataset As IFeatureDataset
        Dim pFeatureLayer As IFeatureLayer
        Dim pLayer As ILayer
        Dim pSpatialReference As ISpatialReference
        Dim sStringArray() As String
        Dim pTable As ITable
        Dim bEditSessionOk As Boolean
        Dim lCode As Long
        Dim sSubtypeName As String
        Dim sFeatureDatasetName As String, sFeatureClassName As String
        Dim pSchemaFC As IFeatureClass
        Dim pSubtypes As ISubtypes
        Dim pSchemaSubtypes As ISubtypes
        Dim pEnumSubtype As IEnumSubtype

        sLayerName = oApLayer.Alias
        sLayerName = IIf(sLayerName = "", oApLayer.Name, sLayerName)
        bEditSessionOk = pUtils.ChkEditState(pApProgMgr.pApp)
        If Not bEditSessionOk Then
            lResult = 1
            GoTo ERR_Renamed
        End If

        lNumber = 0
        ' The domain is set on the spatial reference read from the map, which is then passed to
        ' any feature dataset and class created here.
        pSpatialReference = pApProgMgr.pMap.SpatialReference
        bOK = pApProgMgr.pUtils.GetMapExtentFull(pApProgMgr.pMap, ldXmin, ldXmax, ldYmin, ldYmax)
        Dim nFactor As Double
        nFactor = 0
        ' Runs only when the map extent could be read. The ExpFactor parameter widens each side by
        ' half the factor times the extent; a non-numeric value gives 0, and a value below -0.9 is
        ' reset to 0. Example: x from 0 to 1000 with factor 0.5 gives a margin of 250, so the
        ' domain runs from -250 to 1250.
        If bOK Then
            s = pApProgMgr.GetProgramParam(pApProgMgr.strConfigNodeName, "ExpFactor")
            If IsNumeric(s) Then
                nFactor = CDbl(s)
            End If
            If nFactor < -0.9 Then nFactor = 0

            ldX = Math.Abs(ldXmax - ldXmin)
            ldY = Math.Abs(ldYmax - ldYmin)
            ldX = ldX * (nFactor / 2.0#)
            ldY = ldY * (nFactor / 2.0#)
            ldXmin = ldXmin - ldX
            ldXmax = ldXmax + ldX
            ldYmin = ldYmin - ldY
            ldYmax = ldYmax + ldY
            pSpatialReference.SetDomain(ldXmin, ldXmax, ldYmin, ldYmax)

            ' Debug level 2 shows the factor, the margins and the extent before and after
            ' widening.
            If pApProgMgr.iProgDebug = 2 Then
                MsgBox("ConfigNodeName=" & pApProgMgr.strConfigNodeName & ", nFactor=" & nFactor & vbCrLf _
                & "dx=" & ldX & ", dy=" & ldY & vbCrLf _
                & "before: xmin=" & ldXmin + ldX & ", xmax=" & ldXmax - ldX & ",ymin=" & ldYmin + ldY & ",ymax=" & ldYmax & vbCrLf _
                & "after : xmin=" & ldXmin & ", xmax=" & ldXmax & ",ymin=" & ldYmin & ",ymax=" & ldYmax)
            End If
        End If

        ' The feature dataset is looked up by TargetDatasets. If it has to be created, the class
        ' cannot be in it yet, so the lookup of the class inside it is skipped.
        pOutputDataset = pUtils.GetDatasetByName(0, oApLayer.TargetLocation, "", oApLayer.TargetDatasets, esriDatasetType.esriDTFeatureDataset, pWorkspace)

        lNumber = 1
        If pOutputDataset Is Nothing Then
            pOutputDataset = pUtils.CreateDataset(oApLayer.TargetDatasets, pWorkspace, pSpatialReference)
            lNumber = 2
            If pOutputDataset Is Nothing Then
                lResult = 1
                GoTo ERR_Renamed
            End If
            pApProgMgr.SetMsg(pOutputDataset.Name & " is created.")

            pOutputFeatureClass = Nothing
        Else
            pOutputFeatureClass = pUtils.GetDatasetByName(0, oApLayer.TargetLocation, oApLayer.TargetDatasets, oApLayer.Name, esriDatasetType.esriDTFeatureClass, pWorkspace)
            lNumber = 4
        End If

        ' When the class is not in the target dataset, it is searched for in every dataset of the
        ' workspace ("*"), so an existing class elsewhere still meets the mode checks.
        If pOutputFeatureClass Is Nothing Then
            lNumber = 5
            pOutputFeatureClass = pUtils.GetDatasetByName(0, oApLayer.TargetLocation, "*", oApLayer.Name, esriDatasetType.esriDTFeatureClass, pWorkspace)
        End If

        Select Case oApLayer.CanCreate
            Case ApLayerCreation.apNoOverwrite
                lNumber = 10
                If Not pOutputFeatureClass Is Nothing Then
                    MsgBox(pOutputFeatureClass.Name & " already exists for Layer " & oApLayer.TagName & " (" & sLayerName & "). Please remove the dataset before continuing.", vbOKOnly, sTitle)

                    lResult = 1
                    GoTo ERR_Renamed
                End If
            ' Yes removes the map layer shown under the alias, or the name when the alias is
            ' empty, clears the layer reference, and deletes the class if it allows deletion. No,
            ' Cancel or an undeletable class return 1.
            Case ApLayerCreation.apCanOverwrite
                lNumber = 12
                If Not pOutputFeatureClass Is Nothing Then

                    iResponse = MsgBox(pOutputFeatureClass.Name & " already exists for Layer " & oApLayer.TagName & " (" & sLayerName & ")." & vbCrLf & "Would you like to overwrite the dataset ?", vbYesNoCancel, sTitle)
                    sLayerName = IIf(oApLayer.Alias = "", oApLayer.Name, oApLayer.Alias)
                    If iResponse = vbYes Then
                        lNumber = 14
                        pLayer = pUtils.GetpLayerByName(pApProgMgr.pMap, sLayerName, False)

                        If Not pLayer Is Nothing Then
                            pApProgMgr.pMap.DeleteLayer(pLayer)
                        End If

                        oApLayer.pLayer = Nothing
                        pLayer = Nothing

                        lNumber = 16
                        If pOutputFeatureClass.CanDelete = True Then
                            pOutputFeatureClass.Delete()
                        Else
                            MsgBox("Cannot delete layer: " & pOutputFeatureClass.Name & vbCrLf _
                            & "Please exit, use ArcCatalog to delete the dataset, or select a different Name.", vbOKOnly, sTitle)
                            lResult = 1
                            GoTo ERR_Renamed
                        End If
                        lNumber = 18
                    Else
                        lResult = 1
                        GoTo ERR_Renamed
                    End If
                End If
            Case ApLayerCreation.apCanAppendToFC, ApLayerCreation.apMustOverwrite, _
                 ApLayerCreation.apMustAppendToFC, ApLayerCreation.apMustRemoveRecordsFromFC, _
                 ApLayerCreation.apCanAppendToTable, ApLayerCreation.apCanRemoveRecordsFromFC, _
                 ApLayerCreation.apMustAppendToTable, ApLayerCreation.apCanRemoveRecordsFromTable
                lNumber = 20

                ' A missing class is created inside the feature dataset with the layer's feature
                ' type, shape type, M and Z flags and the spatial reference, then wrapped in a new
                ' FeatureLayer. It is checked for fields, given the schema's subtypes, and added
                ' to the map under its alias, or its name when the alias is empty.
                If pOutputFeatureClass Is Nothing Then

                    If Not pOutputDataset Is Nothing Then
                        lNumber = 22
                        pFeatureLayer = New FeatureLayer
                        pFeatureClass = pUtils.CreateDatasetFeatureClass(pOutputDataset, oApLayer.Name, oApLayer.FeatureType, oApLayer.ShapeType, Nothing, Nothing, Nothing, "", "OID", "Shape", pSpatialReference, oApLayer.hasM, oApLayer.hasZ, 0)

                        pFeatureLayer.FeatureClass = pFeatureClass
                        oApLayer.pLayer = pFeatureLayer

                        If oApLayer.Fields.Count > 0 Then

                            If pUtils.AllFieldsOk(pApProgMgr.pApp, oApLayer, oApLayer.Fields, pSchemaWorkspace, strMsg) <> 0 Then
                                If strMsg <> "" Then
                                    apProgMgr.ShowMsgBox(strMsg, "From OutputFeatureLayerMgr", Nothing, VBRUN.FormShowConstants.vbModal)
                                End If
                                lResult = 1
                                GoTo ERR_Renamed
                            End If
                        End If

                        lNumber = 24
                        If Not pFeatureClass Is Nothing Then
                            If Not oApLayer.SubTypeName = "" Then
                                lNumber = 26
                                If Not pSchemaWorkspace Is Nothing Then

                                    ' SubTypeName names the schema class to copy subtypes from.
                                    ' Example: "Hydro/Streams" or "Hydro\Streams" splits into two
                                    ' parts, read as dataset "Hydro" and class "Streams". Any
                                    ' other part count passes the whole name with an empty dataset
                                    ' name.
                                    lCode = pUtils.pUtilsSup.StringParser(oApLayer.SubTypeName, "/", sStringArray)
                                    If lCode <> 2 Then
                                        lCode = pUtils.pUtilsSup.StringParser(oApLayer.SubTypeName, "\", sStringArray)
                                    End If
                                    If lCode = 2 Then
                                        sFeatureDatasetName = sStringArray(0)
                                        sFeatureClassName = sStringArray(1)
                                        pSchemaFC = pUtils.GetDatasetByName(pApProgMgr.pApp.hWnd, "", sFeatureDatasetName, sFeatureClassName, _
                                            esriDatasetType.esriDTFeatureClass, pSchemaWorkspace)
                                    Else
                                        pSchemaFC = pUtils.GetDatasetByName(pApProgMgr.pApp.hWnd, "", "", oApLayer.SubTypeName, _
                                            esriDatasetType.esriDTFeatureClass, pSchemaWorkspace)
                                    End If

                                    lNumber = 28
                                    ' do nothing if subtype field does not exist
                                    On Error Resume Next  'If no subtypes or SubtypeField isn't correct - do nothing.
                                    ' On Error Resume Next stays in force to the end of the
                                    ' function, so later errors continue at the next statement
                                    ' instead of reaching ERR_Renamed. Subtypes are copied only
                                    ' when the new class has the schema's subtype field.
                                    If Not pSchemaFC Is Nothing Then
                                        pSchemaSubtypes = pSchemaFC
                                        pSubtypes = pFeatureClass
                                        If pFeatureClass.Fields.FindField(pSchemaSubtypes.SubtypeFieldName) >= 0 Then
                                            pSubtypes.SubtypeFieldName = pSchemaSubtypes.SubtypeFieldName
                                            pEnumSubtype = pSchemaSubtypes.Subtypes
                                            pEnumSubtype.Reset()

                                            ' Next returns each subtype name and passes its code
                                            ' back through lCode, and AddSubtype uses that code,
                                            ' so the new class gets the schema's code and name
                                            ' pairs. The loop ends at an empty name, or when the
                                            ' code passed back after a call is 0.
                                            lCode = 1
                                            sSubtypeName = pEnumSubtype.Next(lCode)
                                            Do While Not sSubtypeName = ""
                                                pSubtypes.AddSubtype(lCode, sSubtypeName)
                                                lCode = lCode + 1
                                                sSubtypeName = pEnumSubtype.Next(lCode)

                                                If lCode = 0 Then Exit Do
                                            Loop
                                            lNumber = 30
                                        End If

                                    End If
                                End If

                            End If
                        End If

                        lNumber = 32

                        pFeatureLayer.Name = IIf(oApLayer.Alias = "", oApLayer.Name, oApLayer.Alias)
                        pApProgMgr.pMap.AddLayer(pFeatureLayer)
                        oApLayer.pLayer = pFeatureLayer

                        lNumber = 34
                    End If
                Else
                    ' An existing class whose feature dataset has a different base name from
                    ' TargetDatasets is reused only after the user confirms with OK.
                    lNumber = 36
                    sTargetDataset = UCase(oApLayer.TargetDatasets)
                    pFeatureClass = CType(pOutputFeatureClass, IFeatureClass)
                    pFeatureDataset = pFeatureClass.FeatureDataset
                    lNumber = 38
                    If Not pUtils.pUtilsSup.HasSameBaseName(UCase(Trim(pFeatureDataset.Name)), UCase(Trim(sTargetDataset))) Then
                        iResponse = MsgBox("Overwrite " & pFeatureClass.AliasName & " found in: " & pFeatureDataset.Name _
                        & "?" & vbCrLf & "TargetDatasets was set to: " & oApLayer.TargetDatasets & " under " & oApLayer.TargetLocation, vbOKCancel)

                        If Not iResponse = vbOK Then

                            lResult = 1
                            GoTo ERR_Renamed
                        End If
                    End If

                    ' The map layer is looked up by dataset name. A class not yet in the map gets
                    ' a new FeatureLayer named by alias or name; its fields are then checked
                    ' against the schema, as for a new class.
                    pLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                    pFeatureLayer = CType(pLayer, IFeatureLayer)
                    lNumber = 40

                    If pFeatureLayer Is Nothing Then
                        pFeatureLayer = New FeatureLayer
                        pFeatureLayer.FeatureClass = CType(pOutputFeatureClass, IFeatureClass)
                        pFeatureLayer.Name = IIf(oApLayer.Alias = "", oApLayer.Name, oApLayer.Alias)
                        pApProgMgr.pMap.AddLayer(pFeatureLayer)
                        oApLayer.pLayer = pFeatureLayer
                    End If
                    lNumber = 42

                    oApLayer.pLayer = pFeatureLayer
                    If oApLayer.Fields.Count > 0 Then

                        If pUtils.AllFieldsOk(pApProgMgr.pApp, oApLayer, oApLayer.Fields, pSchemaWorkspace, strMsg) <> 0 Then
                            If strMsg <> "" Then
                                pApProgMgr.ShowMsgBox(strMsg, "", Nothing, VBRUN.FormShowConstants.vbModal)
                            End If
                            lResult = 1
                            GoTo ERR_Renamed
                        End If
                    End If

                    lNumber = 44
                End If

                ' Record handling follows OutputTableLayerMgr. Mandatory overwrite and mandatory
                ' record removal clear all features without asking. For optional removal, only
                ' apCanRemoveRecordsFromFC asks first, and apCanAppendToTable asks before
                ' appending, and only for a valid layer. The map layer is found again by dataset
                ' name in each branch.
                If oApLayer.CanCreate = ApLayerCreation.apMustOverwrite Or oApLayer.CanCreate = ApLayerCreation.apMustRemoveRecordsFromFC Then
                    lNumber = 45
                    pLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                    pFeatureLayer = CType(pLayer, IFeatureLayer)

                    If Not pFeatureLayer Is Nothing Then
                        pFeatureClass = pFeatureLayer.FeatureClass

                        If Not pFeatureClass Is Nothing Then
                            If pFeatureClass.FeatureCount(Nothing) > 0 Then
                                pTable = CType(pFeatureClass, ITable)
                                pUtils.RemoveAllRecords(pApProgMgr.pApp, pTable, pWorkspace)
                            End If
                        End If
                    End If
                    lNumber = 46

                ElseIf oApLayer.CanCreate = ApLayerCreation.apCanRemoveRecordsFromFC Or oApLayer.CanCreate = ApLayerCreation.apCanRemoveRecordsFromTable Then
                    pLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                    pFeatureLayer = CType(pLayer, IFeatureLayer)

                    If Not pFeatureLayer Is Nothing Then
                        pFeatureClass = pFeatureLayer.FeatureClass

                        If Not pFeatureClass Is Nothing Then
                            If pFeatureClass.FeatureCount(Nothing) > 0 Then

                                If oApLayer.CanCreate = ApLayerCreation.apCanRemoveRecordsFromFC Then
                                    iResponse = MsgBox("Clear all records in " & pFeatureClass.AliasName & "?", vbOKCancel)
                                    If Not iResponse = vbOK Then
                                        lResult = 1
                                        GoTo ERR_Renamed
                                    End If
                                End If
                                pTable = CType(pFeatureLayer.FeatureClass, ITable)
                                pUtils.RemoveAllRecords(pApProgMgr.pApp, pTable, pWorkspace)
                            End If
                        End If
                    End If
                    lNumber = 48

                ElseIf oApLayer.CanCreate = ApLayerCreation.apCanAppendToTable Then
                    lNumber = 50

                    pLayer = pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, "")
                    pFeatureLayer = CType(pLayer, IFeatureLayer)

                    If Not pFeatureLayer Is Nothing Then
                        If pFeatureLayer.Valid Then
                            pFeatureClass = pFeatureLayer.FeatureClass
                            lNumber = 52

                            If Not pFeatureClass Is Nothing Then

                                iResponse = MsgBox("Append records to " & pFeatureClass.AliasName & "?", vbOKCancel)
                                If Not iResponse = vbOK Then
                                    lResult = 1
                                    GoTo ERR_Renamed
                                End If
                            End If
                        End If
                    End If
                End If

            Case ApLayerCreation.apCanPrompt
                lNumber = 60

                If Not pOutputFeatureClass Is Nothing Then
                    MsgBox(pOutputFeatureClass.Name & " already exists for Layer " & oApLayer.TagName & " (" & sLayerName & ")." & vbCrLf & "Please select a different name before continuing.", vbOKOnly, sTitle)

                    lResult = -10
                    GoTo ERR_Renamed
                End If
            Case Else

        End Select

        OutputFeatureLayerMgr = 0
        Exit Function

' Reached by a GoTo with lResult already 1 or -10, or by a runtime error with lResult still 0. In
' the error case the error number becomes the result, and strMsg, with lNumber, is shown.
ERR_Renamed:

        If Not Err.Number = 0 Then
            If strMsg = "" Then
                strMsg = "From OutputFeatureLayerMgr: " & Err.Number & ", " & Err.Description & ", lNumber=" & lNumber
            Else
                strMsg = strMsg & vbCrLf & "From OutputFeatureLayerMgr: " & Err.Number & ", " & Err.Description & ", lNumber=" & lNumber
            End If
        End If

        If lResult = 0 Then
            lResult = Err.Number
            MsgBox(strMsg)
        End If

        OutputFeatureLayerMgr = lResult

    End Function

    ''' <summary>
    ''' Prepares an output shapefile in the folder TargetLocation\TargetDatasets. It returns 0 to go
    ''' on, 1 when refused or after an exception, or -10 when a prompt-mode shapefile already
    ''' exists. Paths that never assign the result return the function's default of 0.
    ''' </summary>
    Friend Function OutputShapefileMgr(ByVal pWorkspace As IWorkspace, ByVal oApLayer As ApLayer, Optional ByVal strMsg As String = "") As Integer

        'Returns 0 if successful
        Dim iResponse As Integer
        Dim lPathResult As Long
        Dim sLayerName As String
        Dim sPathName As String
        Dim pOutputDataset As IDataset
        Dim pFeatureDataset As IDataset
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        Dim pLayer As ILayer
        Dim pTable As ITable

        Dim bEditSessionOk As Boolean
        Try

            sLayerName = oApLayer.Alias
            sLayerName = IIf(sLayerName = "", oApLayer.Name, sLayerName)

            bEditSessionOk = pUtils.ChkEditState(pApProgMgr.pApp)
            If Not bEditSessionOk Then
                ' An edit-state refusal returns 1, so InputProcessor stops at this output.
                OutputShapefileMgr = 1 'Cancelled by user
                GoTo INFOEXIT
            End If

            ' The shapefile folder is the workspace path plus TargetDatasets. It is created if
            ' needed, searched for a class with the layer's name, and opened as a shapefile
            ' workspace for creating a new one.
            sPathName = pWorkspace.PathName
            sPathName = GetPathNameWithBackSlash(sPathName)
            sPathName = sPathName & oApLayer.TargetDatasets
            lPathResult = MakeSureDirectoryPathExists(GetPathNameWithBackSlash(sPathName))

            pOutputDataset = pUtils.GetDatasetByName(0, sPathName, "", oApLayer.Name, esriDatasetType.esriDTFeatureClass, pWorkspace)
            pFeatureDataset = pUtils.OpenShapeFileWorkSpace(sPathName, 0)
            Select Case oApLayer.CanCreate
                Case ApLayerCreation.apNoOverwrite
                    If Not pOutputDataset Is Nothing Then
                        MsgBox(pOutputDataset.Name & " already exists for Layer " & oApLayer.TagName & " (" & sLayerName & "). Please remove the dataset before continuing.")
                        OutputShapefileMgr = 1
                        GoTo INFOEXIT
                    End If

                Case ApLayerCreation.apCanOverwrite
                    ' Yes removes the map layer shown under the alias or name, clears the layer
                    ' reference, and deletes the shapefile if it allows deletion; No, Cancel or an
                    ' undeletable shapefile return 1.
                    If Not pOutputDataset Is Nothing Then

                        iResponse = MsgBox(pOutputDataset.Name & " already exists for Layer " & oApLayer.TagName & " (" & sLayerName & ")." & vbCrLf & " Would you like to overwrite the dataset ?", vbYesNoCancel, sTitle)
                        sLayerName = IIf(oApLayer.Alias = "", oApLayer.Name, oApLayer.Alias)
                        If iResponse = vbYes Then
                            pLayer = pUtils.GetpLayerByName(pApProgMgr.pMap, sLayerName, False)

                            If Not pLayer Is Nothing Then
                                pApProgMgr.pMap.DeleteLayer(pLayer)
                            End If

                            oApLayer.pLayer = Nothing
                            pLayer = Nothing

                            If pOutputDataset.CanDelete = True Then
                                pOutputDataset.Delete()

                            Else
                                ShowMsg("Cannot delete layer: " & pOutputDataset.Name & vbCrLf _
                                & "Please exit, use ArcCatalog to delete the dataset, or select a different Name.", vbOKOnly, "")
                                OutputShapefileMgr = 1
                                GoTo INFOEXIT
                            End If

                        Else
                            OutputShapefileMgr = 1
                            GoTo INFOEXIT
                        End If
                    End If

                Case ApLayerCreation.apCanAppendToFC, ApLayerCreation.apMustOverwrite, _
                     ApLayerCreation.apMustAppendToFC, ApLayerCreation.apMustRemoveRecordsFromFC, _
                     ApLayerCreation.apCanAppendToTable, ApLayerCreation.apCanRemoveRecordsFromFC, _
                     ApLayerCreation.apMustAppendToTable, ApLayerCreation.apCanRemoveRecordsFromTable

                    ' A missing shapefile is created in the folder workspace with Nothing as its
                    ' spatial reference, then added to the map under its alias or name; nothing is
                    ' created when the folder workspace could not be opened. An existing shapefile
                    ' is added to the map only when no feature layer of that display name is there
                    ' yet.
                    If pOutputDataset Is Nothing Then
                        If Not pFeatureDataset Is Nothing Then
                            pFeatureLayer = New FeatureLayer
                            CType(pFeatureLayer, IFeatureLayer).FeatureClass = _
                                pUtils.CreateDatasetFeatureClass(pFeatureDataset, _
                                    oApLayer.Name, _
                                    oApLayer.FeatureType, _
                                    oApLayer.ShapeType, Nothing, Nothing, Nothing, "", "OID", "Shape", Nothing, _
                                    oApLayer.hasM, _
                                    oApLayer.hasZ, 0)

                            pFeatureLayer.Name = IIf(oApLayer.Alias = "", oApLayer.Name, oApLayer.Alias)

                            pApProgMgr.pMap.AddLayer(pFeatureLayer)
                            oApLayer.pLayer = pFeatureLayer
                        End If
                    Else
                        pFeatureLayer = pUtils.GetpFeatureLayer(pApProgMgr.pMap, IIf(oApLayer.Alias = "", oApLayer.Name, oApLayer.Alias), False)
                        If pFeatureLayer Is Nothing Then
                            pFeatureLayer = New FeatureLayer

                            pFeatureLayer.FeatureClass = CType(pOutputDataset, IFeatureClass)

                            pFeatureLayer.Name = IIf(oApLayer.Alias = "", oApLayer.Name, oApLayer.Alias)
                            pApProgMgr.pMap.AddLayer(pFeatureLayer)
                            oApLayer.pLayer = pFeatureLayer
                        End If

                    End If

                    If oApLayer.Fields.Count > 0 Then

                        ' Fields are checked with no schema workspace, and a failure returns 1
                        ' without a message box from this function.
                        If pUtils.AllFieldsOk(pApProgMgr.pApp, oApLayer, oApLayer.Fields, Nothing, strMsg) <> 0 Then
                            OutputShapefileMgr = 1
                            GoTo INFOEXIT
                        End If
                    End If


                    ' Mandatory overwrite and mandatory record removal find the layer by display
                    ' name and clear all features without asking. A layer without a feature class
                    ' leaves with the default of 0.
                    If oApLayer.CanCreate = ApLayerCreation.apMustOverwrite Or oApLayer.CanCreate = ApLayerCreation.apMustRemoveRecordsFromFC Then
                        pFeatureLayer = pUtils.GetpFeatureLayer(pApProgMgr.pMap, IIf(oApLayer.Alias = "", oApLayer.Name, oApLayer.Alias), False)

                        pFeatureClass = pFeatureLayer.FeatureClass
                        If pFeatureClass Is Nothing Then
                            GoTo INFOEXIT
                        End If


                        If pFeatureClass.FeatureCount(Nothing) > 0 Then
                            pTable = CType(pFeatureLayer.FeatureClass, ITable)
                            pUtils.RemoveAllRecords(pApProgMgr.pApp, pTable, pWorkspace)
                        End If

                    ElseIf oApLayer.CanCreate = ApLayerCreation.apCanRemoveRecordsFromFC Or oApLayer.CanCreate = ApLayerCreation.apCanRemoveRecordsFromTable Then
                        ' The optional modes find the layer by dataset name. Only
                        ' apCanRemoveRecordsFromFC asks before clearing, and apCanAppendToTable
                        ' asks before appending, and only for a valid layer; a refusal returns 1.
                        pFeatureLayer = CType(pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, ""), IFeatureLayer)

                        If Not pFeatureLayer Is Nothing Then
                            pFeatureClass = pFeatureLayer.FeatureClass
                            If Not pFeatureClass Is Nothing Then
                                If pFeatureClass.FeatureCount(Nothing) > 0 Then

                                    If oApLayer.CanCreate = ApLayerCreation.apCanRemoveRecordsFromFC Then
                                        iResponse = MsgBox("Clear all records in " & pFeatureClass.AliasName & "?", vbOKCancel)
                                        If Not iResponse = vbOK Then
                                            OutputShapefileMgr = 1
                                            GoTo INFOEXIT
                                        End If
                                    End If
                                    pTable = CType(pFeatureLayer.FeatureClass, ITable)
                                    pUtils.RemoveAllRecords(pApProgMgr.pApp, pTable, pWorkspace)
                                End If
                            End If
                        End If

                    ElseIf oApLayer.CanCreate = ApLayerCreation.apCanAppendToTable Then

                        pFeatureLayer = CType(pUtils.GetpLayerByDatasetName(pApProgMgr.pMap, oApLayer.Name, ""), IFeatureLayer)
                        If Not pFeatureLayer Is Nothing Then

                            If pFeatureLayer.Valid Then
                                pFeatureClass = pFeatureLayer.FeatureClass

                                If Not pFeatureClass Is Nothing Then

                                    iResponse = MsgBox("Append records to " & pFeatureClass.AliasName & "?", vbOKCancel)
                                    If Not iResponse = vbOK Then
                                        OutputShapefileMgr = 1
                                        GoTo INFOEXIT
                                    End If
                                End If
                            End If
                        End If
                    End If

                Case ApLayerCreation.apCanPrompt

                    ' apCanPrompt returns -10 for an existing shapefile so that another name can
                    ' be chosen.
                    If Not pOutputDataset Is Nothing Then

                        ShowMsg(pOutputDataset.Name & " already exists for Layer " & oApLayer.TagName & " (" & sLayerName & ")." & vbCrLf & "Select a different name before continuing.", vbOKOnly, sTitle)
                        OutputShapefileMgr = -10
                        GoTo INFOEXIT
                    End If

                Case Else
            End Select

        Catch ex As Exception

            ' An exception is shown and then the function returns 1, so InputProcessor stops at
            ' this output.
            ShowMsg(Me.GetType().ToString() + ", " + ex.ToString())
            OutputShapefileMgr = 1
            GoTo INFOEXIT
        End Try
INFOEXIT:

    End Function

    ''' <summary>
    ''' Splits a typed output name into target dataset and name when it has exactly two parts. The
    ''' backslash split comes first, and only a count of 0 makes it retry with a forward slash. More
    ''' than two parts, a single part or an exception give False and leave sName and sTargetDataset
    ''' as they were. Example: "Hydro\Rivers" returns True with sTargetDataset "Hydro" and sName
    ''' "Rivers".
    ''' </summary>
    Private Function HasAlternateTargetDataset( _
            ByVal sFullPath As String, _
            ByRef sName As String, _
            ByRef sTargetDataset As String) As Boolean

        Dim aString() As String
        HasAlternateTargetDataset = False
        Dim i As Integer
        Try

            i = apProgMgr.pUtilsSup.StringParser(sFullPath, "\", aString)
            If i > 2 Then
                HasAlternateTargetDataset = False
                Exit Function
            End If
            If i = 0 Then
                i = apProgMgr.pUtilsSup.StringParser(sFullPath, "/", aString)
                If i > 2 Then
                    HasAlternateTargetDataset = False
                    Exit Function
                End If
            End If
            If i = 1 Then
                HasAlternateTargetDataset = False
                Exit Function
            End If
            If i = 2 Then
                HasAlternateTargetDataset = True
                sName = aString(1)
                sTargetDataset = aString(0)
            End If

        Catch ex As Exception
            HasAlternateTargetDataset = False
        End Try

    End Function

    ''' <summary>
    ''' Builds the form's CboInputs and TxtOutputs lists from its controls. Combo boxes named
    ''' CBOAPINPUTn and text boxes named TXTAPOUTPUTn, matched without regard to case, are keyed by
    ''' their number n and added in the order 1, 2, 3 and so on. The numbers must therefore run from
    ''' 1 with no gaps or repeats: a gap makes the keyed lookup throw and a repeat makes Add throw,
    ''' either of which is shown as a message. With debug bit 1 set, the resulting counts are shown
    ''' whether or not an error occurred.
    ''' </summary>
    Public Shared Function MakeControlArray(ByVal pForm As ApForm) As Boolean
        Dim lStartTime As Long = Now.Ticks

        Try
            Dim alControls As ArrayList = ApConfigG.GetFormControls(pForm)

            Dim lenLblAPInput As Integer
            Dim lenTxtOutput As Integer
            Dim iInput As Integer
            Dim iIndex As Integer
            Dim iInputIndex As Integer
            Dim oControl As Control

            lenLblAPInput = Len("CBOAPINPUT")
            lenTxtOutput = Len("TXTAPOUTPUT")
            Dim cInputObjects As New Collection
            Dim cOutputObjects As New Collection

            For Each keyValueObject As Object In alControls
                oControl = CType(keyValueObject, Control)
                If TypeOf oControl Is ComboBox Then
                    If UCase(oControl.Name).StartsWith("CBOAPINPUT") Then
                        iInputIndex += 1
                        ' Example: "CboApInput2" gives key 2. Collection.Add turns the Integer key
                        ' into the string "2", which is what the CStr lookup below uses.
                        iIndex = CInt(oControl.Name.Substring(lenLblAPInput, Len(oControl.Name) - lenLblAPInput))
                        cInputObjects.Add(oControl, iIndex)
                    End If
                ElseIf TypeOf oControl Is TextBox Then
                    If UCase(oControl.Name).StartsWith("TXTAPOUTPUT") Then
                        iInput += 1
                        iIndex = CInt(oControl.Name.Substring(lenTxtOutput, Len(oControl.Name) - lenTxtOutput))
                        cOutputObjects.Add(oControl, iIndex)
                    End If
                End If
            Next

            Dim iObject As Integer
            If cInputObjects.Count > 0 Then
                For iObject = 1 To iInputIndex

                    oControl = cInputObjects(CStr(iObject))

                    pForm.CboInputs.Add(oControl)
                Next
            End If
            If cOutputObjects.Count > 0 Then
                For iObject = 1 To iInput
                    oControl = cOutputObjects(CStr(iObject))
                    pForm.TxtOutputs.Add(oControl)
                Next
            End If

        Catch ex As Exception
            ShowMsg("ApInputProcessor.MakeControlArray: " & ex.ToString())
        Finally
            If (apProgMgr.iProgDebug And 1) = 1 Then
                ShowMsg("ApInputProcessor.MakeControlArray: " & vbCrLf _
                    & "nInputs=" & pForm.CboInputs.Count _
                    & ", nOutputs=" & pForm.TxtOutputs.Count,
                    , "", True, lStartTime)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the first control, among those GetFormControls lists, whose name equals sName
    ''' ignoring case and surrounding spaces. It returns Nothing when none matches or when the
    ''' search throws.
    ''' </summary>
    Public Shared Function GetControlByName(oForm As System.Windows.Forms.Form, sName As String) As Control
        sName = UCase(Trim(sName))
        Try
            Dim alControls As ArrayList = ApConfigG.GetFormControls(oForm)

            Dim oControl As Control
            For Each keyValueObject As Object In alControls
                oControl = CType(keyValueObject, Control)
                If UCase(oControl.Name) = sName Then
                    GetControlByName = oControl
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

    End Function

End Class
