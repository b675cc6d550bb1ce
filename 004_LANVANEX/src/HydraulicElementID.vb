' Provides an ArcMap command that links rows of subelement tables to hydraulic element point
' features and to HydroJunction or HydroEdge features. OnCreate captures the application and help
' settings. OnClick refreshes the map references and calls HydraulicElementIDWp, which defines the
' expected layers and fields, merges them with layers from the XML configuration and has the
' framework resolve them against the map. HydraulicElementIDWk then shows a selection form and
' opens one edit session. In it, each chosen table row gets a HydroID if it lacks one, and that ID
' goes to the matching points along with a junction or edge HydroID found through
' ReturnHydroIDFromRelation. Conflicts and nulls are written to a temporary log that is opened in
' Notepad.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs
Imports MSXML2

Imports ApFramework9
Imports ApUniqueIDMgr


'''<summary>
''' Assigns subelement IDs and junction/edge IDs to hydraulic element points.
''' </summary>
<ComClass("0e9fb7cd-424d-4978-969c-25a611797104", "ecac9da6-eeff-4e11-8d94-41e5d889c43a", "847674ca-2324-419E-a4E5-6f95999c9277")> _
Public Class HydraulicElementID
    Inherits BaseCommand

    ''' <summary>
    ''' These three constants repeat the GUIDs of the ComClass attribute above in upper case, so a
    ''' change to one set must be copied to the other or the attribute and the constants will
    ''' disagree.
    ''' </summary>
    Public Const ClassId As String = "0E9FB7CD-424D-4978-969C-25A611797104"
    Public Const InterfaceId As String = "ECAC9DA6-EEFF-4E11-8D94-41E5D889C43A"
    Public Const EventsId As String = "847674CA-2324-419E-A4E5-6F95999C9277"

    'Implement COM Registration Function(s)
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Register the command as an ArcMap command
        Catids.MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Reg and Unreg must name the same MxCommands category, so ArcMap lists the command after
    ''' registration and drops it after unregistration.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Unregister the command as an ArcMap command
        Catids.MxCommands.Unregister(regKey)

    End Sub


    'A-Declare variables
    Private m_app As IApplication
    ''' <summary>
    ''' The document is read in OnCreate and read again on every OnClick, so each run works on the
    ''' document open at click time.
    ''' </summary>
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Taken from the document's focus map on each click; its Name is passed to the
    ''' layer-resolution framework in HydraulicElementIDWp.
    ''' </summary>
    Private m_map As IMap
    ''' <summary>
    ''' Holds the same focus map object seen through IActiveView.
    ''' </summary>
    Private m_activeView As IActiveView
    ''' <summary>
    ''' A new cursor object is created on each click and switched while IDs are being assigned.
    ''' </summary>
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    ''' <summary>
    ''' Used once per run to try to register the hydraulic element point dataset as versioned before
    ''' editing begins.
    ''' </summary>
    Private m_utilsGen As New ApUtilsGen

    'C-Define Private Variables
    Private m_uidMgr As IApUIDGen
    ''' <summary>
    ''' Starts as the caption and is rewritten in OnCreate into a compiled-help topic path.
    ''' </summary>
    Private m_helpTopic As String

    'D-Class and Overridden Methods (e.g. New, Finalize, OnCreate)
    Public Sub New()
        'W- Set class constructors
        MyBase.New()
        ' A failure while setting the BaseCommand display properties only raises a warning box, so
        ' construction does not throw.
        Try
            'X-Set m_Vars
            m_caption = "Hydraulic Element ID"
            m_category = "LANVANEX"
            m_message = "Hydraulic Element ID"
            m_toolTip = "Hydraulic Element ID"
            m_name = "HydraulicElementID"
            m_helpTopic = m_caption
            m_helpID = 180
        Catch ex As Exception
            MsgBox("HydraulicElementID construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
            'Y-Release objects

            'Z-dll housekeeping
        End Try
    End Sub

    ''' <summary>
    ''' Setup happens only when the hook is an IMxApplication; otherwise m_app stays Nothing, and
    ''' the m_app.Document call in OnClick throws and is reported as an activation failure.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        'R-Required code to set application, status bar, and icon bar Error.
        'S-Set module-level variables

        'T-Define Try/Catch code
        Try
            If TypeOf hook Is IMxApplication Then
                'U-Set Necessary class module variables here
                m_app = hook
                m_doc = m_app.Document
                m_apConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
                'V-Set module-level variables that need to be set in more than one place (if any)
                m_helpFile = ApConfig.helpFileName
                ' Spaces become underscores after trimming, so the caption "Hydraulic Element ID"
                ' yields "::/ARCHYDRO_rtf/Hydraulic_Element_ID".
                m_helpTopic = "::/ARCHYDRO_rtf/" + Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch ex As Exception
            ApConfigG.ShowMsg("HydraulicElementID creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
            'Y-Release objects

            'Z-dll housekeeping
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads the document and focus map each time, then runs the workflow with silent set to 0
    ''' so the final result text is shown.
    ''' </summary>
    Public Overrides Sub OnClick()
        'W-Build code tree
        'X-Set Try/Catch statement/Replicate Variables

        'Y-Release object(s)

        'Z-dll housekeeping
        Try

            'W-Code-tree
            'Set module-level variables that need to be set in more than one place (if any)
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursor

            HydraulicElementIDWp(0)

        Catch ex As Exception
            ApConfigG.ShowMsg("HydraulicElementID activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ' Can command be enabled?
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled; whether the framework and layers are available is checked only after
            ' the click, inside HydraulicElementIDWp.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Builds the layer request, resolves it and hands the resolved layers to HydraulicElementIDWk.
    ''' A nonzero silent value suppresses only the final result box; error messages are still shown.
    ''' </summary>
    Private Sub HydraulicElementIDWp(ByVal silent As Integer)
        Dim msg As String
        Dim apErr As ApError
        Dim apF As ApField
        Dim apFs As ApFields
        Dim apLyrs As ApLayers
        Dim apHydroJunctionLayers As ApLayers
        Dim apXmlLayers As ApLayers
        Dim apLyr As ApLayer
        Dim dC As dCollection
        Dim rC As dCollection

        Try
            'Y-Get necessary External class.function user inputs
            If ApConfig.apProgMgr Is Nothing Then
                ' Without the framework's program manager no XML lookup or layer resolution is
                ' possible, so the run stops before touching the map.
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'Y-Get ArcMap User Input
            Dim lXmlNode As IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HydraulicElementID", "ApLayers", "")
            ' The XML node that lists this function's ApLayers is required; when it is missing the
            ' user is told and nothing else happens.
            If lXmlNode Is Nothing Then
                msg = "HydraulicElementID function layers are not defined in the XML."
                ApConfigG.ShowMessage(msg, m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
            Else
                'Set aplayers
                apLyrs = New ApLayers
                ' The point layer must carry HYDROCODE and SUBELEMENT_INDEX_CNT (apMustExistBoth)
                ' plus the three ID fields (apMustExistPrompt). HydraulicElementIDWk looks all
                ' five up by these exact tag names, so the tags here and there must match.
                apLyr = apLyrs.Create("HYDRAULIC_ELEMENT_POINT", True)
                apLyrs.Add(apLyr, apLyr.TagName)
                apFs = apLyr.Fields
                apF = apFs.Create("SUBELEMENTID", ApFieldMustExist.apMustExistPrompt, esriFieldType.esriFieldTypeInteger)
                apFs.Add(apF, apF.TagName)
                apF = apFs.Create("SUBELEMENT_INDEX_CNT", ApFieldMustExist.apMustExistBoth, esriFieldType.esriFieldTypeInteger)
                apFs.Add(apF, apF.TagName)
                apF = apFs.Create("HYDROCODE", ApFieldMustExist.apMustExistBoth, esriFieldType.esriFieldTypeString)
                apFs.Add(apF, apF.TagName)
                apF = apFs.Create("JUNCTIONID", ApFieldMustExist.apMustExistPrompt, esriFieldType.esriFieldTypeInteger)
                apFs.Add(apF, apF.TagName)
                apF = apFs.Create("HYDROEDGEID", ApFieldMustExist.apMustExistPrompt, esriFieldType.esriFieldTypeInteger)
                apFs.Add(apF, apF.TagName)

                'create hydrojunction layer from scratch
                apLyrs.Add(apLyr, apLyr.TagName)
                ' HydroJunction supplies HYDROID as the value to copy and HYDROCODE as the
                ' relationship key.
                apLyr = apLyrs.Create("HydroJunction", True)
                apFs = apLyr.Fields
                apF = apFs.Create("HYDROID", ApFieldMustExist.apMustExistBoth, esriFieldType.esriFieldTypeInteger)
                apFs.Add(apF, apF.TagName)
                apF = apFs.Create("HYDROCODE", ApFieldMustExist.apMustExistBoth, esriFieldType.esriFieldTypeString)
                apFs.Add(apF, apF.TagName)

                'create HydroEdge layer from scratch
                apLyrs.Add(apLyr, apLyr.TagName)
                ' HydroEdge is requested as a polyline layer, while the other two use Create's
                ' default arguments.
                apLyr = apLyrs.Create("HydroEdge", True, , , , esriGeometryType.esriGeometryPolyline)
                apFs = apLyr.Fields
                apF = apFs.Create("HYDROID", ApFieldMustExist.apMustExistBoth, esriFieldType.esriFieldTypeInteger)
                apFs.Add(apF, apF.TagName)
                apF = apFs.Create("HYDROCODE", ApFieldMustExist.apMustExistBoth, esriFieldType.esriFieldTypeString)
                apFs.Add(apF, apF.TagName)

                'now update with info from XML
                apLyrs.Add(apLyr, apLyr.TagName)
                ' Layers defined under the XML node, keyed by TagName, are the candidate
                ' subelement tables.
                apXmlLayers = ApConfig.apProgMgr.GetApLayers(lXmlNode, "TagName")

                'construct calling array (dform) to call form
                dC = New dCollection
                ' Each dC entry is keyed by a resource string: title, full help file path, help
                ' topic, a verify flag of 0, map name and config node name. These go with the
                ' layers to GetApLayersByCollection.
                dC.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
                dC.Add(ApConfigG.getAppPath() + ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
                dC.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
                dC.Add(0, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
                dC.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
                dC.Add(ApConfig.configNodeName(""), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))

                'set relevant layer fields properties like Required, AllowNull, ForInput
                'so correct info is picked up by autocomplete functions and appropriate automated lookups
                For Each apLyr In apXmlLayers
                    ' Each XML layer is marked for input with nulls allowed, and all its fields
                    ' become required. Its HYDROCODE and SUBELEMENT_INDEX_CNT fields get the same
                    ' strict mode as the point layer, and its ID fields get the prompt mode. The
                    ' layer is then added to apLyrs so that all layers resolve in one call.
                    apLyr.ForInput = True
                    apLyr.AllowNull = True
                    For Each apF In apLyr.Fields
                        apF.Required = True
                        If apF.TagName = "HYDROCODE" Or apF.TagName = "SUBELEMENT_INDEX_CNT" Then
                            apF.MustExist = ApFieldMustExist.apMustExistBoth
                        ElseIf apF.TagName = "JUNCTIONID" Or apF.TagName = "HYDROEDGEID" Then
                            apF.MustExist = ApFieldMustExist.apMustExistPrompt
                        End If
                    Next
                    apLyrs.Add(apLyr, apLyr.TagName)
                Next

                ' rC holds the resolved layers at position 0 and an ApError at position 1.
                rC = ApConfig.apProgMgr.GetApLayersByCollection(apLyrs, dC)
                apHydroJunctionLayers = rC.GetValue(0)
                ' When no layers come back, a cancel ends the run quietly and any other error is
                ' shown with its text prefixed. If neither layers nor an error are returned, the
                ' method ends without a message.
                If apHydroJunctionLayers Is Nothing Then
                    apErr = rC.GetValue(1)
                    If Not apErr Is Nothing Then
                        msg = "Problem with input themes.  Operation cancelled!"
                        If apErr.Number <> ApErrorCode.ApCancel Then
                            msg = apErr.toString + " " + msg
                            ApConfigG.ShowMessage(msg, m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                        End If
                        Exit Sub
                    End If
                Else
                    ' A resolved but empty collection means the user matched no layers, so the run
                    ' is cancelled with a message.
                    If apHydroJunctionLayers.Count = 0 Then
                        msg = "Problem with input layers,Operation cancelled!"
                        ApConfigG.ShowMessage(msg, m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                        Exit Sub
                    End If

                    'Z Call Class SubFunction
                    msg = HydraulicElementIDWk(apHydroJunctionLayers, m_caption)

                    ' An empty result, which is returned when mismatches were logged or no table
                    ' was chosen, shows no box.
                    If silent = 0 Then
                        If msg <> "" Then MsgBox(msg, vbInformation, m_caption)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions here are shown in a plain message box titled with the command name,
            ' whatever the silent setting.
            MsgBox(ex.Message, vbInformation + vbOKOnly, "HydraulicElementID")
        End Try
    End Sub

    ''' <summary>
    ''' Returns a success message with the count of points whose SUBELEMENTID was written. It
    ''' returns empty text when any mismatch or null was logged, and the exception text when
    ''' processing fails.
    ''' </summary>
    Function HydraulicElementIDWk(ByVal apLayers As ApLayers, ByVal title As String) As String

        Dim pCursor As ICursor = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Dim msg As String
        Dim apLyr As ApLayer
        Dim pDataset As IDataset
        Dim apHydroJunctionLayer As ApLayer
        Dim pHydroJunctionFeatureClass As IFeatureClass
        Dim pHydroJunctionFeatureLayer As IFeatureLayer
        Dim apHydroEdgeLayer As ApLayer
        Dim pHydroEdgeFeatureClass As IFeatureClass
        Dim pHydroEdgeFeatureLayer As IFeatureLayer
        Dim pHydroElementPointfeatureClass As IFeatureClass
        Dim phydroElementPointFeatreuLayer As IFeatureLayer
        Dim apHydroElementPointLayer As ApLayer
        Dim pFeature As IFeature = Nothing
        Dim dForm2 As frmHydraulicElementID
        Dim apField1 As ApField, apField2 As ApField, apField3 As ApField, apField4 As ApField, apField5 As ApField, apField6 As ApField
        Dim apField7 As ApField, apField8 As ApField, apField9 As ApField
        Dim pWorkspace As IWorkspace
        Dim relationshipClassFactory As IMemoryRelationshipClassFactory
        Dim relClassHydroJunctionToHydroElementPoint As IRelationshipClass
        Dim relClassHydroEdgeToHydroElementPoint As IRelationshipClass
        Dim resultTable As ITable
        Dim objClass As IObjectClass
        Dim relatedHydroJunctionClass As IObjectClass
        Dim relatedHydroEdgeClass As IObjectClass
        Dim row As IRow
        Dim rowCnt As Long = 0
        Dim tmpFile As String = Nothing
        Dim sw As StreamWriter = Nothing
        Dim fs As FileStream = Nothing
        Dim userID As String = ""
        Dim pQueryFilter As IQueryFilter = Nothing
        Dim relatedHydroJunctionID As Object = Nothing
        Dim relatedHydroEdgeID As Object = Nothing
        Dim mismatchFound As Boolean = False
        Dim startedEditing As Boolean = False

        Try
            ' Only table layers count, and a table whose trimmed, upper-cased name is "NULL" is
            ' excluded. With no table counted, the function shows a message and returns no text.
            Dim bCount = 0
            For Each apLyr In apLayers
                If apLyr.LayerType = ApLayerType.apTableLayer Then
                    If Trim(UCase(apLyr.Name)) <> "NULL" Then
                        bCount = bCount + 1
                    End If
                End If
            Next

            If bCount = 0 Then
                msg = "No subelement table has been selected."
                ApConfigG.ShowMessage(msg, m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
            Else
                ' The form receives the resolved layers and is shown modally. Its reference is
                ' kept in the shared FRM_HEID so its checkbox and list can be read after it
                ' closes.
                dForm2 = New frmHydraulicElementID(apLayers)
                ApConfigLANVANEX.FRM_HEID = dForm2
                ApConfigLANVANEX.FRM_HEID.ShowDialog()
                ' If the shared form reference has been cleared when the dialog closes, nothing is
                ' edited.
                If ApConfigLANVANEX.FRM_HEID Is Nothing Then Exit Function

                ' These lookups depend on the tags set in HydraulicElementIDWp. UpdateFieldsIndex2
                ' binds each ApField's index to the real feature class, so later Value(index)
                ' reads point at the right columns.
                apHydroElementPointLayer = apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
                phydroElementPointFeatreuLayer = apHydroElementPointLayer.pLayer
                pHydroElementPointfeatureClass = phydroElementPointFeatreuLayer.FeatureClass
                apHydroElementPointLayer.Fields.UpdateFieldsIndex2(pHydroElementPointfeatureClass)

                apHydroJunctionLayer = apLayers.GetApLayerByTagName("HydroJunction")
                pHydroJunctionFeatureLayer = apHydroJunctionLayer.pLayer
                pHydroJunctionFeatureClass = pHydroJunctionFeatureLayer.FeatureClass
                apHydroJunctionLayer.Fields.UpdateFieldsIndex2(pHydroJunctionFeatureClass)

                apHydroEdgeLayer = apLayers.GetApLayerByTagName("HydroEdge")
                pHydroEdgeFeatureLayer = apHydroEdgeLayer.pLayer
                pHydroEdgeFeatureClass = pHydroEdgeFeatureLayer.FeatureClass
                apHydroEdgeLayer.Fields.UpdateFieldsIndex2(pHydroEdgeFeatureClass)

                ' The unique-ID generator is created once through its ProgID and reused on later
                ' clicks.
                If m_uidMgr Is Nothing Then m_uidMgr = CreateObject("ApUniqueIDMgr.ApUIDGen")

                pDataset = pHydroElementPointfeatureClass
                pWorkspace = pDataset.Workspace
                ' The versioning attempt is made on the point dataset before the edit session
                ' opens.
                m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

                m_mouseCursor.SetCursor(2)
                m_app.StatusBar.Message(0) = "Assigning Subelement IDs"

                ' Editing starts on the point layer's workspace. startedEditing lets Finally
                ' discard the edits if an exception occurs, and a single operation wraps every
                ' change in the run.
                ApConfig.Editor.StartEditing(pWorkspace)
                startedEditing = True
                ApConfig.Editor.StartOperation()

                ' On the point layer, SUBELEMENTID (apField1) receives the table row's HydroID.
                ' JUNCTIONID (apField9) and HYDROEDGEID (apField5) receive related IDs. HYDROCODE
                ' and SUBELEMENT_INDEX_CNT (apField2, apField4) build the point query.
                apField2 = apHydroElementPointLayer.Fields.GetApFieldByTagName("HYDROCODE")
                apField4 = apHydroElementPointLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
                apField1 = apHydroElementPointLayer.Fields.GetApFieldByTagName("SUBELEMENTID")
                apField9 = apHydroElementPointLayer.Fields.GetApFieldByTagName("JUNCTIONID")
                apField5 = apHydroElementPointLayer.Fields.GetApFieldByTagName("HYDROEDGEID")

                ' The junction and edge HYDROCODE field names are the relationship keys; their
                ' HYDROID field names are read from the related features.
                apField3 = apHydroJunctionLayer.Fields.GetApFieldByTagName("HYDROCODE")
                apField6 = apHydroEdgeLayer.Fields.GetApFieldByTagName("HYDROCODE")
                apField7 = apHydroJunctionLayer.Fields.GetApFieldByTagName("HYDROID")
                apField8 = apHydroEdgeLayer.Fields.GetApFieldByTagName("HYDROID")

                ' The unique-ID tables are ensured in the point workspace before any GetUniqueIDs
                ' call below.
                ApConfig.apProgMgr.CreateUniqueIdTables(pWorkspace, Nothing, Nothing, "LAYERKEY", "HYDROID", "LAYERNAME", "", "IDNAME")
                rowCnt = 0

                ' The log goes to the user's temp folder as HydraulicElementID plus a date-time
                ' string plus .log. FileMode.Create replaces an existing file of the same name.
                tmpFile = System.IO.Path.GetTempPath()
                Dim bInclude As Boolean = True
                userID = ApConfigG.getDateTimeAsString(Date.Now, bInclude, 0, 0, 0, 0, 0, 0, 0)
                tmpFile = tmpFile + "HydraulicElementID" + userID + ".log"
                fs = New FileStream(tmpFile, FileMode.Create, FileAccess.Write)
                sw = New StreamWriter(fs)
                sw.WriteLine("Hydraulic Element IDs")
                sw.WriteLine("File Creation Date: " & Date.Now.Date)
                sw.WriteLine("File Creation Time: " & Date.Now.ToString("hh:mm:ss"))

                relatedHydroJunctionClass = pHydroJunctionFeatureClass
                relatedHydroEdgeClass = pHydroEdgeFeatureClass

                ' The overwrite choice is read once and applies to every table, row and point in
                ' this run.
                Dim overwrite As Boolean = ApConfigLANVANEX.FRM_HEID.chkOverwrite.Checked
                For Each apLyr In apLayers
                    ' Only layers whose Name is selected in the form's list are processed; all
                    ' others are skipped.
                    If ApConfigLANVANEX.FRM_HEID.lstSubElements.SelectedItems.Contains(apLyr.Name) Then

                        ' The selected layer is used as a plain table, and its field indexes are
                        ' rebound to it before any row is read.
                        resultTable = apLyr.pTable
                        apLyr.Fields.UpdateFieldsIndex2(resultTable)
                        objClass = resultTable

                        'setup relationship between HydroElementPoint subelementid's to HydroJunction/HydroEdge
                        relationshipClassFactory = New MemoryRelationshipClassFactory
                        ' The in-memory one-to-one relationship joins the table to HydroJunction
                        ' on the field named like the junction's HYDROCODE field, on both sides.
                        ' The table must therefore have a field with that same name.
                        relClassHydroJunctionToHydroElementPoint = relationshipClassFactory.Open(objClass.AliasName & "To" & relatedHydroJunctionClass.AliasName, objClass, apField3.Name, relatedHydroJunctionClass, apField3.Name, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)
                        ' Same as above for HydroEdge, keyed on the field named like the edge's
                        ' HYDROCODE field.
                        relClassHydroEdgeToHydroElementPoint = relationshipClassFactory.Open(objClass.AliasName & "To" & relatedHydroEdgeClass.AliasName, objClass, apField6.Name, relatedHydroEdgeClass, apField6.Name, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)


                        Dim apFieldHydroID2 As ApField
                        Dim apFieldHydroCode2 As ApField
                        Dim apFieldSubUnitCnt2 As ApField
                        Dim apFieldHydroJunctionID2 As ApField
                        Dim apFieldHydroEdgeID2 As ApField
                        ' Each selected table is read through these five tags, so its
                        ' configuration must define all of them for the index reads below to work.
                        apFieldHydroID2 = apLyr.Fields.GetApFieldByTagName("HYDROID")
                        apFieldHydroCode2 = apLyr.Fields.GetApFieldByTagName("HYDROCODE")
                        apFieldSubUnitCnt2 = apLyr.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
                        apFieldHydroJunctionID2 = apLyr.Fields.GetApFieldByTagName("JUNCTIONID")
                        apFieldHydroEdgeID2 = apLyr.Fields.GetApFieldByTagName("HYDROEDGEID")

                        ' A full scan with a non-recycling cursor gives each row its own object,
                        ' which can be edited and stored while the scan goes on.
                        pCursor = resultTable.Search(Nothing, False)

                        row = pCursor.NextRow
                        While (Not row Is Nothing)
                            Dim hydroID2 As Object = row.Value(apFieldHydroID2.index)
                            Dim hydroCode2 As Object = row.Value(apFieldHydroCode2.index)
                            Dim subUnitCnt2 As Object = row.Value(apFieldSubUnitCnt2.index)
                            Dim hydroJunctionID2 As Object = row.Value(apFieldHydroJunctionID2.index)
                            Dim hydroEdgeID2 As Object = row.Value(apFieldHydroEdgeID2.index)
                            ' Cleared for every row so that related IDs and the query from the
                            ' previous row do not carry over.
                            relatedHydroJunctionID = Nothing
                            relatedHydroEdgeID = Nothing
                            pQueryFilter = Nothing

                            ' A row without a HydroID gets one new ID, generated under the layer's
                            ' name and stored immediately. The stored value is then re-read, so
                            ' the points below receive the persisted ID.
                            If IsDBNull(hydroID2) Then
                                Dim id(1) As Double
                                m_uidMgr.GetUniqueIDs(apLyr.Name, resultTable, 1, id, "HYDROID", "", "")
                                row.Value(apFieldHydroID2.index) = id(0)
                                row.Store()
                                hydroID2 = row.Value(apFieldHydroID2.index)
                            End If
                            ' HydroID, HydroCode and the subelement index must all be present;
                            ' otherwise the row is logged and its points are left untouched.
                            If Not IsDBNull(hydroID2) And Not IsDBNull(hydroCode2) And Not IsDBNull(subUnitCnt2) Then

                                ' The junction is tried first, and the edge is looked up only when
                                ' no junction HydroID is found, so a row takes at most one of the
                                ' two links per run.
                                relatedHydroJunctionID = ReturnHydroIDFromRelation(relClassHydroJunctionToHydroElementPoint, row, apField7.Name)
                                If relatedHydroJunctionID = Nothing Then
                                    relatedHydroEdgeID = ReturnHydroIDFromRelation(relClassHydroEdgeToHydroElementPoint, row, apField8.Name)
                                End If

                                ' Null and -1 both count as unassigned. Example with overwrite
                                ' off: the row holds JUNCTIONID 12 and the related junction's
                                ' HydroID is 15, so the row keeps 12 and the mismatch is logged.
                                If relatedHydroJunctionID <> Nothing Then
                                    'Primarily in the case of ArcSWAT projects, upstream Muskingum elements are 
                                    'connected to the downstream edge.  For hydraulics, we want the upstream Muskingum 
                                    'element to connect to the upstream (lowest tranformation value) hydro junction.  
                                    'If we already have a connection and their are two relationships, it is desirable 
                                    'to forcibly overwrite the existing connection (JunctionID) value regardless 
                                    'of whether it conflicts to grab the one with the lowest HydroramID.
                                    'So if ApConfigLANVANEX.FRM_HEID.chkOverwrite is checked, we will overwite this value.
                                    'If we run this tool for drainage augmentation, we will offer an option to overwrite 
                                    'a connection, but by default, it will check for mismatches without overwriting.
                                    'Note that all of the lines (andd edge links) should be available before we run this 
                                    'tool.
                                    If overwrite Then
                                        ' With overwrite on, the related junction ID replaces any
                                        ' stored value, including one that already matches.
                                        row.Value(apFieldHydroJunctionID2.index) = relatedHydroJunctionID
                                        row.Store()
                                    Else
                                        'Here we want to check for internal mismatches only since user has chosen not to force an overwrite
                                        If IsDBNull(hydroJunctionID2) Then
                                            row.Value(apFieldHydroJunctionID2.index) = relatedHydroJunctionID
                                            row.Store()
                                        ElseIf hydroJunctionID2 = -1 Then
                                            row.Value(apFieldHydroJunctionID2.index) = relatedHydroJunctionID
                                            row.Store()
                                        ElseIf hydroJunctionID2 <> relatedHydroJunctionID Then
                                            sw.WriteLine("Mismatch found for JunctionID field in " + apLyr.Name + ". OBJECTID = " + CStr(row.OID))
                                            mismatchFound = True
                                        End If
                                    End If
                                End If
                                ' The edge ID follows the same rules as the junction ID: overwrite
                                ' replaces it, null or -1 is filled, and a differing value is
                                ' logged.
                                If relatedHydroEdgeID <> Nothing Then
                                    'Primarily in the case of ArcSWAT projects, hydro elements such as 
                                    'upstream Muskingum elements or wet retention basins are always
                                    'connected to the downstream edge.  So option of overwriting with lowest
                                    'transformation ID is provided.
                                    'Note that all of the lines (andd edge links) should be available before we run this 
                                    'tool.
                                    If overwrite Then
                                        row.Value(apFieldHydroEdgeID2.index) = relatedHydroEdgeID
                                        row.Store()
                                    Else
                                        'Here we want to check for internal mismatches only since user has chosen not to force an overwrite
                                        If IsDBNull(hydroEdgeID2) Then
                                            row.Value(apFieldHydroEdgeID2.index) = relatedHydroEdgeID
                                            row.Store()
                                        ElseIf hydroEdgeID2 = -1 Then
                                            row.Value(apFieldHydroEdgeID2.index) = relatedHydroEdgeID
                                            row.Store()
                                        ElseIf hydroEdgeID2 <> relatedHydroEdgeID Then
                                            sw.WriteLine("Mismatch found for EdgeID field in " + apLyr.Name + ". OBJECTID = " + CStr(row.OID))
                                            mismatchFound = True
                                        End If

                                    End If
                                End If

                                pQueryFilter = New QueryFilter
                                ' Example: a HydroCode of A'1 with index 3 gives HYDROCODE =
                                ' 'A''1' AND SUBELEMENT_INDEX_CNT = 3 when the fields have those
                                ' names; doubling the quote keeps the SQL literal intact.
                                pQueryFilter.WhereClause = apField2.Name & " = '" & Replace(CStr(hydroCode2), "'", "''") & "' AND " & apField4.Name & " = " & subUnitCnt2

                                ' Every point that shares the row's HydroCode and subelement index
                                ' is updated, so duplicate points all receive the same IDs.
                                pFeatureCursor = pHydroElementPointfeatureClass.Search(pQueryFilter, False)

                                pFeature = pFeatureCursor.NextFeature
                                While (Not pFeature Is Nothing)
                                    ' The point's current values are read before any write, so the
                                    ' comparisons below check what was stored before this row ran.
                                    Dim hydroID As Object = pFeature.Value(apField1.index)
                                    Dim hydroJunctionID As Object = pFeature.Value(apField9.index)
                                    Dim hydroEdgeID As Object = pFeature.Value(apField5.index)
                                    'at this point, pFeature has been extracted but not updated
                                    If overwrite Then
                                        ' rowCnt counts only SUBELEMENTID writes; a point that
                                        ' already holds the same ID is neither written nor
                                        ' counted.
                                        pFeature.Value(apField1.index) = hydroID2
                                        pFeature.Store()
                                        rowCnt = rowCnt + 1
                                    ElseIf IsDBNull(hydroID) Then
                                        pFeature.Value(apField1.index) = hydroID2
                                        pFeature.Store()
                                        rowCnt = rowCnt + 1
                                    ElseIf hydroID = -1 Then
                                        pFeature.Value(apField1.index) = hydroID2
                                        pFeature.Store()
                                        rowCnt = rowCnt + 1
                                    ElseIf hydroID <> hydroID2 Then 'for mismatched HYDROIDs
                                        ' A SUBELEMENTID mismatch is logged with the point's
                                        ' OBJECTID, and the existing value is kept.
                                        sw.WriteLine("Mismatch found for " & apField1.Name & " field in " & apHydroElementPointLayer.Name & ". OBJECTID = " + CStr(pFeature.OID))
                                        mismatchFound = True
                                    End If

                                    ' The row's related junction ID is copied onto the point under
                                    ' the same null, -1 and overwrite rules.
                                    If relatedHydroJunctionID <> Nothing Then
                                        If overwrite Then
                                            pFeature.Value(apField9.index) = relatedHydroJunctionID
                                            pFeature.Store()
                                        ElseIf IsDBNull(hydroJunctionID) Then
                                            pFeature.Value(apField9.index) = relatedHydroJunctionID
                                            pFeature.Store()
                                        ElseIf hydroJunctionID = -1 Then
                                            pFeature.Value(apField9.index) = relatedHydroJunctionID
                                            pFeature.Store()
                                        ElseIf hydroJunctionID <> relatedHydroJunctionID Then
                                            ' The point's junction ID mismatch is logged with the
                                            ' table row's OBJECTID.
                                            sw.WriteLine("Mismatch found for JunctionID field in " + apLyr.Name + ". OBJECTID = " + CStr(row.OID))
                                            mismatchFound = True
                                        End If
                                    End If

                                    ' Same rules for the edge ID on the point; a mismatch is again
                                    ' logged with the table row's OBJECTID.
                                    If relatedHydroEdgeID <> Nothing Then
                                        If overwrite Then
                                            pFeature.Value(apField5.index) = relatedHydroEdgeID
                                            pFeature.Store()
                                        ElseIf IsDBNull(hydroEdgeID) Then
                                            pFeature.Value(apField5.index) = relatedHydroEdgeID
                                            pFeature.Store()
                                        ElseIf hydroEdgeID = -1 Then
                                            pFeature.Value(apField5.index) = relatedHydroEdgeID
                                            pFeature.Store()
                                        ElseIf hydroEdgeID <> relatedHydroEdgeID Then
                                            sw.WriteLine("Mismatch found for EdgeID field in " + apLyr.Name + ". OBJECTID = " + CStr(row.OID))
                                            mismatchFound = True
                                        End If
                                    End If

                                    pFeature = pFeatureCursor.NextFeature
                                End While
                                ' The point cursor is released after each table row, so at most
                                ' one point cursor is open at a time.
                                If Not pFeatureCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor) : pFeatureCursor = Nothing
                            Else
                                ' Because pQueryFilter was reset for this row, the logged query
                                ' string is empty here.
                                sw.WriteLine("Null value found for HydroID/HydroCode/SubElementIndex in " & apLyr.Name & ". Query string = " & If(pQueryFilter Is Nothing, "", pQueryFilter.WhereClause))
                                mismatchFound = True
                            End If
                            row = pCursor.NextRow
                        End While
                        ' The table cursor is released before the next selected layer is opened.
                        If Not pCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor) : pCursor = Nothing
                    End If
                Next
                ' The operation is closed first, then the session stops and saves every change
                ' made in this run.
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)

                ' Exit Function still runs Finally, which closes the log and opens it in Notepad;
                ' the empty return keeps the caller from showing a box.
                If mismatchFound Then
                    HydraulicElementIDWk = ""
                    Exit Function
                Else
                    HydraulicElementIDWk = "SubElement IDs assigned to " + CStr(rowCnt) + " Hydraulic Element Point(s)!"
                End If
            End If
        Catch ex As Exception
            ' Any failure returns the full exception text, which the caller shows unless silent is
            ' set.
            HydraulicElementIDWk = ex.ToString
        Finally
            ' The cursors are released again here to cover exceptions raised mid-loop.
            If Not pFeatureCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor) : pFeatureCursor = Nothing
            If Not pFCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor) : pFCursor = Nothing
            If Not pCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor) : pCursor = Nothing
            ' This branch is reached only when an exception left editing active, and it discards
            ' all edits from the run. After a successful save the state is no longer editing, so
            ' it is skipped.
            If startedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            ' Forces collection so that the runtime wrappers of released COM objects are finalized
            ' before the method returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()

            ' The log is always flushed and closed. Only when a mismatch or null was recorded is
            ' it opened in Notepad.
            If sw IsNot Nothing Then
                sw.Flush()
                sw.Close()
            End If
            If fs IsNot Nothing Then
                fs.Close()
            End If
            If mismatchFound Then
                Shell("notepad " + tmpFile, AppWinStyle.NormalFocus)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Returns the named field's value from the first feature related to the row. It returns
    ''' Nothing when there is no related object, the field is missing, the value is DBNull, or any
    ''' call throws.
    ''' </summary>
    Public Function ReturnHydroIDFromRelation(ByVal relClass As IRelationshipClass, ByVal row As IRow, ByVal fieldName As String) As Object
        Dim retValue As Object = Nothing

        Try
            Dim featIndex As Long
            Dim featureFromRel As IFeature

            ' The set is reset before reading so that Next starts at its first member.
            Dim resultSet As ISet = relClass.GetObjectsRelatedToObject(row)
            resultSet.Reset()
            ' Only the first related feature is used; the relationships built above are
            ' one-to-one.
            If resultSet.Count > 0 Then
                featureFromRel = resultSet.Next
                If Not featureFromRel Is Nothing Then
                    ' FindField returns -1 when the related class has no field of that name, and
                    ' the check below then leaves the result as Nothing.
                    featIndex = featureFromRel.Class.FindField(fieldName)
                    If featIndex <> -1 AndAlso Not IsDBNull(featureFromRel.Value(CInt(featIndex))) Then
                        retValue = featureFromRel.Value(CInt(featIndex))
                    End If
                End If
            End If
        Catch ex As Exception
            ' An exception is treated the same as no relation, so the caller simply skips that
            ' link.
            retValue = Nothing
        End Try
        Return retValue

    End Function

End Class
