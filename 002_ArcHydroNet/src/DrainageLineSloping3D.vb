' Adds an ArcMap command that fills in start and end elevations on stream polylines so that each
' stream slopes downhill. OnCreate runs first: it keeps the application hook and works out the
' help topic. OnClick then takes the current map and view and calls SlopingAs3DWp. That method
' declares a required "Stream" layer and its fields, has the framework resolve them, and passes
' the result to SlopingAs3DWk. SlopingAs3DWk reads a start elevation and a drop from configuration
' and hands the actual work to ApFunctions.Create3DSlope.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoanalyst
Imports ApFramework9

''' <summary>
''' ComClass exposes the class to COM under the three GUID constants below, and ArcMap uses them to
''' find the command.
''' </summary>
<ComClass(DrainageLineSloping3D.ClassId, DrainageLineSloping3D.InterfaceId, DrainageLineSloping3D.EventsId)> _
Public Class DrainageLineSloping3D
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The registry entries point at these GUIDs, so changing them means the command must be
    ''' registered again.
    ''' </summary>
    Public Const ClassId As String = "10F2075E-2BDE-40F3-9AA6-AB721AC2BC80"
    Public Const InterfaceId As String = "F676F738-C254-48A1-945B-DE0D923C5CB0"
    Public Const EventsId As String = "879C097B-D7BE-4DAE-B613-C1D1409FBC25"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration calls this, which lists the class in the ArcMap commands category so it can
    ''' be added to a toolbar.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        ''' Required for ArcGIS Component Category Registrar support
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)

    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ''' Required for ArcGIS Component Category Registrar support
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)

    End Sub
#End Region


#Region "Member Variables"
    'Assign Stream Slope

    Private m_app As IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are read again on every click, so the command follows
    ''' whichever map has focus.
    ''' </summary>
    Private m_doc As IMxDocument
   
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' SlopingAs3DWk uses this cursor, so that method depends on OnClick having created it first.
    ''' </summary>
    Private m_mousecursor As IMouseCursor

    Private m_apConfigHydro As ApConfigHydro

    Dim m_utilsGen As ApFramework9.ApUtilsGen
    Dim m_helpTopic As String

#End Region

#Region "COM Class"

    ''' <summary>
    ''' Sets up only the utility helper; anything that needs the application waits for OnCreate.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'define variables
        m_utilsGen = New ApFramework9.ApUtilsGen

        Try

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Warning")
        Finally

        End Try
    End Sub

#Region "Overides"
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try

            ' Only an ArcMap hook is accepted; with any other hook m_app stays Nothing and the
            ' caption and help settings are never set.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")

                m_caption = "Assign Stream Slope"
                m_category = "ArcHydroNet"

                m_message = "Assign Stream Slope"
                m_toolTip = "Assign Stream Slope"
                m_name = "Assign Stream Slope"
                m_helpFile = ApConfig.helpFileName
                m_helpID = 184
                ' Example: with no configured topic, the caption "Assign Stream Slope" becomes
                ' "::/ARCHYDRO_rtf/Assign_Stream_Slope".
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "AssignStreamSlope", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Warning", False, -1)

        Finally

        End Try
    End Sub

    Public Overrides Sub OnClick()

        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            ' If the document is unsaved, the command stops here before any layer is touched.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False) Then Exit Sub

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing 0 means not silent, so a non-empty result is shown in a message box.
            SlopingAs3DWp(0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Builds the input requirements, has the framework resolve them to real layers, and hands them
    ''' to SlopingAs3DWk; every exception ends up in the one message box at the end.
    ''' </summary>
    Private Sub SlopingAs3DWp(ByVal silent As Integer)
        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'create input pre-requsites
            Dim pLayers As ApLayers
            pLayers = New ApLayers

            Dim apLayer As ApLayer
            ' The "Stream" tag is the key SlopingAs3DWk later uses to find this layer, so the two
            ' must stay the same.
            apLayer = pLayers.Create("Stream", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apNo, ApFramework9.ApHas.apNo, "", True)

            pLayers.Add(apLayer, apLayer.TagName)
            Dim apFields As ApFields
            apFields = apLayer.Fields

            Dim apField As ApField
            ' FROM_NODE and TO_NODE must already exist, while FROMELEV and TOELEV are created as
            ' double fields if they are missing.
            apField = apFields.Create("FROM_NODE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("TO_NODE", ApFramework9.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("FROMELEV", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, 2, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("TOELEV", ApFramework9.ApFieldMustExist.AddIfNotExists, esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, 2, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            Dim dlg As dCollection

            ' Each dialog setting is stored under a key taken from the framework's resource
            ' strings, and the framework reads them back by those keys.
            dlg = New dCollection
            dlg.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResTitle))
            dlg.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpFileName))
            dlg.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResHelpTopic))
            dlg.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResVerify))
            dlg.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResMapName))
            dlg.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apResConfigNodeName))

            ' The returned collection holds the resolved ApLayers at index 0 and, when resolution
            ' failed, an ApError at index 1; Nothing means the inputs could not be resolved at
            ' all.
            dlg = ApConfig.apProgMgr.GetApLayersByCollection(pLayers, dlg)

            If dlg Is Nothing Then
                Dim strError As String

                strError = "Problem with input themes.  Operation cancelled!"

                Dim appExp As ApplicationException
                appExp = New ApplicationException(strError)
                Throw appExp

            Else
                pLayers = dlg.GetValue(0)
                If pLayers Is Nothing Then
                    Dim apError As ApError
                    apError = dlg.GetValue(1)
                    If Not apError Is Nothing Then
                        Dim strError As String
                        strError = "Problem with input themes.  Operation cancelled!"
                        ' A user cancel exits quietly, while any other error puts its text in
                        ' front of the standard message and is thrown.
                        If apError.Number <> ApErrorCode.ApCancel Then
                            strError = apError.toString & " " & strError
                            Dim appExp As ApplicationException
                            appExp = New ApplicationException(strError)
                            Throw appExp
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    ' A resolution that succeeds but gives no layers is still treated as an error.
                    If pLayers.Count = 0 Then
                        Dim strError As String
                        strError = "Problem with input layers,Operation cancelled!"
                        Dim appExp As ApplicationException
                        appExp = New ApplicationException(strError)
                        Throw appExp
                    End If
                    Dim strResult As String
                    strResult = SlopingAs3DWk(pLayers, m_caption)
                    If strResult <> "" Then
                        If silent = 0 Then
                            MsgBox(strResult, MsgBoxStyle.Information, m_caption)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "SlopingAs3DWp")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the message text from Create3DSlope, or the exception text on failure, so it does
    ''' not throw to its caller.
    ''' </summary>
    Function SlopingAs3DWk(ByVal apLayers As ApLayers, ByVal title As String) As String

        Dim pFeatureCursor As IFeatureCursor
        Dim pStepProgressor As IStepProgressor
    
        Dim pGb As New ESRI.APWR.ApHydro.GDBHelper

        Try

            Dim apStreamsLayer As ApLayer
         
            apStreamsLayer = apLayers.GetApLayerByTagName("Stream")

            Dim pStrmFLayer As IFeatureLayer
            Dim pStrmFClass As IFeatureClass
            pStrmFLayer = apStreamsLayer.pLayer
            pStrmFClass = pStrmFLayer.FeatureClass
            ' Updates the field index against the layer's feature class, so fields added during
            ' resolution are found by position.
            apStreamsLayer.Fields.UpdateFieldsIndex(pStrmFClass)

            Dim pStatusBar As IStatusBar
            Dim pCancel As ITrackCancel

            pCancel = New CancelTracker


            m_mousecursor.SetCursor(2)
            pStatusBar = m_app.StatusBar


            Dim strToElevation As String
            Dim strStartElevation As String
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing slope elevation for streams.."


            ' Example: a missing value or "abc" becomes 10000, and "250" stays "250"; the value is
            ' always passed on as a string.
            strStartElevation = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "AssignStreamSlope", "StartElevation", "")
            strStartElevation = IIf(strStartElevation = "", 10000, strStartElevation)
            strStartElevation = IIf(IsNumeric(strStartElevation), strStartElevation, 10000)

            ' The drop value follows the same rule with a default of 10.
            strToElevation = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "AssignStreamSlope", "DropElevation", "")
            strToElevation = IIf(strToElevation = "", 10, strToElevation)
            strToElevation = IIf(IsNumeric(strToElevation), strToElevation, 10)

            Dim strAssigned As String
            ' Create3DSlope does the edits and produces the summary that SlopingAs3DWp shows.
            strAssigned = ApFunctions.Create3DSlope(apStreamsLayer, strStartElevation, strToElevation)
            SlopingAs3DWk = strAssigned

        Catch ex As Exception
            ' The full exception text, stack included, becomes the result and is shown to the user
            ' as the message.
            SlopingAs3DWk = ex.ToString
        Finally
            If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()

            ' The refresh runs even after a failure, so any edits that were made get redrawn;
            ' m_activeview must already have been set by OnClick.
            m_activeview.Refresh()
            If (Not pFeatureCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

        End Try

      
    End Function

#End Region

End Class
