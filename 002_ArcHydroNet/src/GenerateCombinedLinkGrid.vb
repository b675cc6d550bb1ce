' Adds an ArcMap command that merges a stream link raster and a sink link raster into one link
' grid. OnCreate sets the captions and help topic. OnClick checks that the document is saved and
' that a Spatial Analyst license is present, then GenerateCombinedLinkGridWp asks the framework
' for two input layers and one output layer and hands them to GenerateCombinedLinkGridWk. The
' worker lifts sink link values above the largest stream link value, overlays them on the stream
' links, and gives every sink that borders a stream link that link's value, then saves the grid
' and adds it to the map. The worker reads m_mousecursor and m_activeview, which only OnClick
' sets, so OnClick must run first.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.DataSourcesFile
Imports ApFramework9

''' <summary>
''' Exposed to COM under the three GUIDs repeated in the constants below, so ArcMap can create the
''' command through BaseCommand.
''' </summary>
<ComclassAttribute("06e6db1c-6140-4d9b-9c0a-44cefed18b6a", "d7f59eee-26cb-41eb-be36-e201e5c987c0", "0a2166f9-5020-4ff9-9720-1c6c70313064")> Public Class GenerateCombinedLinkGrid
	Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
	Public Const ClassId As String = "06e6db1c-6140-4d9b-9c0a-44cefed18b6a"
	Public Const InterfaceId As String = "d7f59eee-26cb-41eb-be36-e201e5c987c0"
	Public Const EventsId As String = "0a2166f9-5020-4ff9-9720-1c6c70313064"
#End Region

#Region "COM Registration Function(s)"
	''' <summary>
	''' Runs during COM registration and lists the class in the ArcMap commands category so it can
	''' be placed on a toolbar; Unreg removes that entry.
	''' </summary>
	<System.Runtime.InteropServices.ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
		ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
	End Sub

	<System.Runtime.InteropServices.ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
		ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
	End Sub
#End Region

#Region "Private variables"
	Private m_app As IApplication
	Private m_doc As IMxDocument
	Private m_map As IMap
	Private m_activeview As IActiveView
	Private m_mousecursor As IMouseCursor
	Private m_apConfigHydro As ApConfigHydro
	''' <summary>
	''' Used only to turn the final in-memory raster into a permanent grid.
	''' </summary>
	Private m_utilsGen As ApUtilsGen = New ApUtilsGen
	''' <summary>
	''' Built once in OnCreate and passed to the layer dialog as its help topic.
	''' </summary>
	Private m_helpTopic As String
#End Region
	'Constructor
	Public Sub New()
		'The constructor needs to be light: avoid throwing exceptions here 
		Try

		Catch ex As Exception
			MsgBox("ApCommand construction failure: " & ex.message, MsgBoxStyle.Exclamation, "Warning")
		Finally
			'We don't need anything here.. yet!
		End Try
	End Sub
	Public Overrides Sub OnCreate(ByVal hook As Object)
		Try
			' Any other hook leaves m_app and the other fields as Nothing.
			If TypeOf (hook) Is IMxApplication Then
				'Get the hook
				m_app = hook



				m_doc = m_app.Document
				'Configuration object
				m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
				'Caption title
				m_caption = "Combine Stream Link and Sink Link"
				m_category = "ArcHydroNet"
				m_message = "Combine Stream Link and Sink Link"
				m_toolTip = "Combine Stream Link and Sink Link"
				m_name = "Combine Stream Link and Sink Link"
				m_helpFile = ApConfig.helpFileName
				m_helpID = 221
				' Reads the help topic stored for "BowlSinks" in the configuration; an empty value
				' falls back to the caption.
				m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "BowlSinks", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
				m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
				' For example, the caption "Combine Stream Link and Sink Link" becomes
				' "::/ARCHYDRO_rtf/Combine_Stream_Link_and_Sink_Link".
				m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
			End If
		Catch ex As Exception
			ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
		Finally
		End Try
	End Sub

	Public Overrides Sub OnClick()
		Try
			'Get the current document of the current document
			m_doc = m_app.Document
			m_map = m_doc.FocusMap
			m_activeview = m_map
			'Check Saved Document Status
			If ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption) = False Then Exit Sub
			ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()
			m_mousecursor = New MouseCursor
			m_mousecursor.SetCursor(2)
			' A silent value of 0 makes the wrapper show the result message box.
			GenerateCombinedLinkGridWp(0)

		Catch ex As Exception
			ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
		Finally

		End Try

	End Sub

	Private Sub GenerateCombinedLinkGridWp(ByVal silent As Integer)
		'-Get an ApLayers object by tagname
		'-Looks for a specific argument tagname in an ApLayers object
		Dim apLayerList As ApLayers
		Dim newLayer As ApLayer
		Dim argDic As dCollection
		Dim errMsg As String
		Dim argError As ApError
		Dim strResult As String

		Try
			'check for null configuration
			If ApConfig.apProgMgr Is Nothing Then
				MsgBox("ApFramework9 is not loaded, load the framework and try again!")
				Exit Sub
			End If
			'Define the input and output layers
			apLayerList = New ApLayersClass
			' StreamLink and SinkLink are passed True and LinkGrid False as the second argument;
			' the worker reads the first two as existing rasters and uses the third only for its
			' name and target location.
			newLayer = apLayerList.Create("StreamLink", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo)
			apLayerList.Add(newLayer, newLayer.TagName)
			newLayer = apLayerList.Create("SinkLink", True, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo)
			apLayerList.Add(newLayer, newLayer.TagName)

			newLayer = apLayerList.Create("LinkGrid", False, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNoOverwrite, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apNo)
			apLayerList.Add(newLayer, newLayer.TagName)
			argDic = New dCollection
			argDic.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResTitle))
			argDic.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpFileName))
			argDic.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResHelpTopic))
			argDic.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResVerify))
			argDic.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apResMapName))
			argDic.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apResConfigNodeName))
			' Resolves the tag names to layers. The returned collection holds the filled layer
			' list at index 0 and, when that is Nothing, an ApError at index 1.
			argDic = ApConfig.apProgMgr.GetApLayersByCollection(apLayerList, argDic)
			If argDic Is Nothing Then
				errMsg = "Problem with input themes.  Operation cancelled!"
				Throw New ApplicationException(errMsg)
			End If
			apLayerList = argDic.GetValue(0)
			' A cancel error, or no error at all, ends the command quietly; any other error is
			' raised with its text placed before the standard message.
			If (apLayerList Is Nothing) Then
				argError = argDic.GetValue(1)
				If Not (argError Is Nothing) Then
					errMsg = "Problem with input themes.  Operation cancelled!"
					If (argError.Number <> ApErrorCode.ApCancel) Then
						errMsg = argError.toString & " " & errMsg
						Throw New ApplicationException(errMsg)
					End If
				End If
				Exit Sub
			End If
			If (apLayerList.Count = 0) Then
				errMsg = "Problem with input layers,Operation cancelled!"
				Throw New ApplicationException(errMsg)
			End If
			' The worker returns either a success text or the text of the exception it caught, and
			' both are shown the same way.
			strResult = GenerateCombinedLinkGridWk(apLayerList, m_caption)
			'check the result message
			If strResult <> "" Then
				If silent = 0 Then
					MsgBox(strResult, vbInformation, m_caption)
				End If
			End If
		Catch ex As System.Exception
			MsgBox(ex.Message, MsgBoxStyle.Information, "GenerateCombinedLinkGridWp")
		End Try
	End Sub
	Public Function GenerateCombinedLinkGridWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
		Dim resultMsg As String
		Dim bAddOutput2Map As Boolean
		Dim pGpRestore As GeoProcessor = Nothing
		Try

			Dim pGpUtil As IGPUtilities2
			'Get the output workspace
			Dim apTargetWksp As String
			Dim strTemp As String
			Dim strTemp2 As String
			Dim strTemp3 As String

			pGpUtil = New ESRI.ArcGIS.Geoprocessing.GPUtilities
			Dim pTrackCancel As ITrackCancel
			Dim pStrmLinkLyr As IRasterLayer
			Dim pSinkLinkLyr As IRasterLayer
			Dim pOutLinkGrid As ApLayer
			Dim pStrmLinkGeoDS As IGeoDataset
			Dim pSinkLinkGeoDS As IGeoDataset
			Dim pRasterAE As IRasterAnalysisEnvironment
			Dim pOutLinkGrid2 As IGeoDataset
			Dim pIsNullConNG2 As IGeoDataset
			Dim pIsNullCon2 As IRasterDataset
			Dim pCondNG As IConditionalOp
			Dim pLogicalNG As ILogicalOp
			Dim pMathNG As IMathOp
			Dim pIsNullNG As IGeoDataset
			Dim pIsNullLD As IGeoDataset
			Dim MaxValue As Double
			Dim PlusR As IGeoDataset
			Dim pGeoProcessor As GeoProcessor
			Dim pIsNullCon As IRasterDataset
			Dim pTempVarArray As IVariantArray
			Dim strTemp1 As String
			Dim strRasterMsg As String

			pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker

			'Get the available layers by tagname
			pStrmLinkLyr = apLayers.GetApLayerByTagName("StreamLink").pLayer
			pStrmLinkGeoDS = pStrmLinkLyr.Raster
			pSinkLinkLyr = apLayers.GetApLayerByTagName("SinkLink").pLayer
			pSinkLinkGeoDS = pSinkLinkLyr.Raster

			pOutLinkGrid = apLayers.GetApLayerByTagName("LinkGrid")
			'get default output raster values (RasterAE)
			pRasterAE = RasterHelper.SetNewDefaultEnvironment(pStrmLinkGeoDS, strRasterMsg)

			m_mousecursor.SetCursor(2)
			m_app.StatusBar.Message(0) = "Adding maximum stream link value to sink link grid to create unique link grid values..."

			pLogicalNG = New RasterMathOps
			pIsNullNG = pLogicalNG.IsNull(pSinkLinkGeoDS)
			' The largest stream link value is the offset that keeps sink link values apart from
			' stream link values.
			MaxValue = RasterHelper.GetRasterStatistics(pStrmLinkGeoDS, strRasterMsg).Maximum

			Dim pMakeRasterOp As IRasterMakerOp = New RasterMakerOp
			PlusR = pMakeRasterOp.MakeConstant(MaxValue, True)

			pMathNG = New RasterMathOps
			' Adds the offset to every sink link cell; with a stream link maximum of 120, sink
			' link 3 becomes 123.
			PlusR = pMathNG.Plus(pSinkLinkGeoDS, PlusR)



			m_mousecursor.SetCursor(2)
			m_app.StatusBar.Message(0) = "Combining stream link grid and sink link grid..."
			pCondNG = New RasterConditionalOpClass
			' Where the sink link is NoData the stream link value is kept; elsewhere the offset
			' sink value replaces it, so sink cells win where both exist.
			pOutLinkGrid2 = pCondNG.Con(pIsNullNG, pStrmLinkGeoDS, PlusR)

			m_app.StatusBar.Message(0) = "Looking for stream links connected to sink links..."
			pGeoProcessor = New GeoProcessor

			' GetTempFileName only provides a unique base name; the rasters below are written
			' under that name in the temp folder.
			strTemp = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
			strTemp2 = System.IO.Path.GetTempPath

			bAddOutput2Map = pGeoProcessor.AddOutputsToMap
			pGeoProcessor.AddOutputsToMap = False 'from now on the input and output are only temporary data, not toc layers, dont't want to open dialog
			pGpRestore = pGeoProcessor
			pIsNullLD = pLogicalNG.IsNull(pStrmLinkGeoDS)

			strTemp1 = strTemp

			pTempVarArray = New VarArray
			pTempVarArray.Add(pIsNullLD)
			pTempVarArray.Add(MaxValue + 1)
			pTempVarArray.Add(strTemp2 & "\" & strTemp1)
			pTempVarArray.Add(pStrmLinkGeoDS)
			' Gives every cell a value: the stream link where one exists and MaxValue + 1
			' everywhere else, which marks cells without a stream link.
			pGeoProcessor.Execute("Con_sa", pTempVarArray, pTrackCancel)
			pIsNullCon = pGpUtil.OpenRasterDatasetFromString(strTemp2 & "\" & strTemp1)

			strTemp = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
			strTemp3 = strTemp

			strTemp = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
			pTempVarArray = New VarArray
			pTempVarArray.Add(pSinkLinkGeoDS)
			pTempVarArray.Add(pIsNullCon)
			pTempVarArray.Add(strTemp2 & "\" & strTemp3)
			' Zonal Fill gives each sink zone the smallest weight value found along its boundary.
			' A sink touching stream link 45 gets 45, while a sink touching no stream gets
			' MaxValue + 1.
			pGeoProcessor.Execute("ZonalFill_sa", pTempVarArray, pTrackCancel)

			strTemp = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

			pTempVarArray = New VarArray
			pTempVarArray.Add(strTemp2 & "\" & strTemp3)
			pTempVarArray.Add(strTemp2 & "\" & strTemp3)
			pTempVarArray.Add(strTemp2 & "\" & strTemp)
			pTempVarArray.Add("")
			pTempVarArray.Add("VALUE < " & CStr(MaxValue + 1))
			' Keeps only the zone values below MaxValue + 1, meaning sinks that touch a stream
			' link, and sets the rest to NoData because the false raster is empty. With a maximum
			' of 120, 45 is kept and 121 is dropped.
			pGeoProcessor.Execute("Con_sa", pTempVarArray, pTrackCancel)
			pIsNullConNG2 = pGpUtil.OpenRasterDatasetFromString(strTemp2 & "\" & strTemp)

			' The next overlay runs only when the filtered raster could be opened.
			If pIsNullConNG2 Is Nothing = False Then
				strTemp = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)

				pTempVarArray = New VarArray
				pTempVarArray.Add(pIsNullConNG2)
				pTempVarArray.Add(strTemp2 & "\" & strTemp)
				pGeoProcessor.Execute("IsNull_sa", pTempVarArray, pTrackCancel)
				pIsNullCon2 = pGpUtil.OpenRasterDatasetFromString(strTemp2 & "\" & strTemp)
				' Where the filtered raster has a value, the sink cells take the bordering stream
				' link's value; elsewhere the combined grid from the first Con stays. With a
				' maximum of 120, sink 3 becomes 45 if it touches stream link 45, and stays 123 if
				' it touches none.
				pOutLinkGrid2 = pCondNG.Con(pIsNullCon2, pOutLinkGrid2, pIsNullConNG2)
			End If

			pGeoProcessor.AddOutputsToMap = bAddOutput2Map   'resuse the setting

			' Target location and dataset name are joined with no separator, so any separator must
			' already be part of one of them.
			apTargetWksp = pOutLinkGrid.TargetLocation & pOutLinkGrid.TargetDatasets

			'--Output link grid
			Dim outputRaster As IRasterDataset = m_utilsGen.MakePermanentGrid(pOutLinkGrid2, apTargetWksp, pOutLinkGrid.Name)

			' The grid is added to the map only if MakePermanentGrid returned a dataset.
			If Not outputRaster Is Nothing Then
				m_apConfigHydro.AddRasterDatasetToMap(m_app, outputRaster, pOutLinkGrid.Name, False, False)
			End If

			resultMsg = "Link grid successfully generated!"
			Return resultMsg
		Catch ex As System.Exception
			' The full exception text becomes the return value, so the wrapper shows it in its
			' information box.
			resultMsg = ex.ToString
		Finally
			' pGpRestore is set only after the original AddOutputsToMap value has been saved, so
			' this restore never writes back an unread value.
			If Not pGpRestore Is Nothing Then
				pGpRestore.AddOutputsToMap = bAddOutput2Map
			End If
			'refresh map document
			m_activeview.Refresh()
			'clean up of the temp files
			Call ApConfig.apProgMgr.pUtils.try2RemoveTempFiles()

		End Try
		Return resultMsg
	End Function
End Class
