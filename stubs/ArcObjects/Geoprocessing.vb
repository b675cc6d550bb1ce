' Stand-in for ESRI.ArcGIS.Geoprocessing, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs): GPUtilities opens datasets from their path strings; tools run by name through
' the GeoProcessor, or through the ArcToolbox extension of ESRI.ArcGIS.GeoprocessingUI, as
' GeoprocessingTools.vb does them.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geoprocessing
    Public Interface IGPUtilities
        Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass
        Function OpenRasterDatasetFromString(ByVal catalogPath As String) As IRasterDataset
    End Interface
    Public Interface IGPUtilities2
        Inherits IGPUtilities
        Sub SetupEditSession(ByVal pTable As IClass)
        Sub CleanupEditSession(ByVal abort As Boolean)
        Sub CreateToolboxFromFactory(ByVal [Alias] As String, ByVal location As String, ByVal ToolboxName As String)
    End Interface

    ''' <summary>Opens datasets by path. Edits of the in-memory store are written at once, so the edit
    ''' session it sets up only keeps its class, and an abort undoes nothing. No function factories
    ''' are registered here: a toolbox can't be made from one.</summary>
    Public Class GPUtilities
        Implements IGPUtilities2
        Private mEditClass As IClass
        Public Sub SetupEditSession(ByVal pTable As IClass) Implements IGPUtilities2.SetupEditSession
            mEditClass = pTable
        End Sub
        Public Sub CleanupEditSession(ByVal abort As Boolean) Implements IGPUtilities2.CleanupEditSession
            mEditClass = Nothing
        End Sub
        Public Sub CreateToolboxFromFactory(ByVal [Alias] As String, ByVal location As String, ByVal ToolboxName As String) Implements IGPUtilities2.CreateToolboxFromFactory
            Throw New COMException("No geoprocessing function factory '" & [Alias] & "' is available here: the toolbox " & ToolboxName & " can't be created.")
        End Sub
        Public Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass Implements IGPUtilities.OpenFeatureClassFromString
            Dim ds As IDataset = DataSource.Open(catalogPath, True)
            If Not TypeOf ds Is IFeatureClass Then Throw New Runtime.InteropServices.COMException("Not a feature class: " & catalogPath)
            Return CType(ds, IFeatureClass)
        End Function
        Public Function OpenRasterDatasetFromString(ByVal catalogPath As String) As IRasterDataset Implements IGPUtilities.OpenRasterDatasetFromString
            Dim ds As IDataset = DataSource.Open(catalogPath, True)
            If Not TypeOf ds Is IRasterDataset Then Throw New Runtime.InteropServices.COMException("Not a raster dataset: " & catalogPath)
            Return CType(ds, IRasterDataset)
        End Function
    End Class
    Public Class GPUtilitiesClass : Inherits GPUtilities
    End Class

    Public Interface IGeoProcessorResult
        ReadOnly Property MessageCount As Integer
        Function GetMessage(ByVal Index As Integer) As String
        ReadOnly Property MaxSeverity As Integer
    End Interface
    ''' <summary>The messages of a tool run, each with its severity (0 message, 1 warning, 2 error).</summary>
    Public Class GeoProcessorResult
        Implements IGeoProcessorResult
        Private ReadOnly mMessages As New List(Of String)
        Private ReadOnly mSeverities As New List(Of Integer)
        Friend Sub AddMessage(ByVal iSeverity As Integer, ByVal sText As String)
            mSeverities.Add(iSeverity)
            mMessages.Add(sText)
        End Sub
        Public ReadOnly Property MessageCount As Integer Implements IGeoProcessorResult.MessageCount
            Get
                Return mMessages.Count
            End Get
        End Property
        Public Function GetMessage(ByVal Index As Integer) As String Implements IGeoProcessorResult.GetMessage
            Return mMessages(Index)
        End Function
        ''' <summary>The highest severity of the messages; 0 when there are none.</summary>
        Public ReadOnly Property MaxSeverity As Integer Implements IGeoProcessorResult.MaxSeverity
            Get
                Return If(mSeverities.Count = 0, 0, mSeverities.Max())
            End Get
        End Property
    End Class

    Public Interface IGeoProcessor
        Property AddOutputsToMap As Boolean
        Sub AddToolbox(ByVal toolbox As String)
        Function Execute(ByVal Name As String, ByVal parameters As IVariantArray, ByVal TrackCancel As ITrackCancel) As IGeoProcessorResult
    End Interface
    ''' <summary>Runs tools by name (GeoprocessingTools.vb); the layers a run makes are kept for
    ''' the later runs of this geoprocessor. A tool that fails throws a COMException with its error.
    ''' Toolboxes added are only kept.</summary>
    Public Class GeoProcessor
        Implements IGeoProcessor
        Private ReadOnly mToolboxes As New List(Of String)
        Private ReadOnly mRunner As New GPToolRunner
        ''' <summary>
        ''' Only stored: no run reads it, and the layers a run makes stay inside this geoprocessor
        ''' rather than going to a map. In ArcObjects, setting it to True adds a tool's outputs to
        ''' the map.
        ''' </summary>
        Public Property AddOutputsToMap As Boolean = True Implements IGeoProcessor.AddOutputsToMap
        Public Sub AddToolbox(ByVal toolbox As String) Implements IGeoProcessor.AddToolbox
            If Not mToolboxes.Contains(toolbox, StringComparer.OrdinalIgnoreCase) Then mToolboxes.Add(toolbox)
        End Sub
        Public Function Execute(ByVal Name As String, ByVal parameters As IVariantArray, ByVal TrackCancel As ITrackCancel) As IGeoProcessorResult Implements IGeoProcessor.Execute
            ' TrackCancel is never read, so a run here can't be cancelled. In ArcObjects, a cancel
            ' tracker passed to Execute can stop the tool.
            Dim values As IEnumerable(Of Object) = If(TypeOf parameters Is VarArray, CType(parameters, VarArray).Items, New List(Of Object))
            Dim r As GeoProcessorResult = mRunner.Run(Name, values)
            If r.MaxSeverity >= 2 Then Throw New COMException(r.GetMessage(r.MessageCount - 1))
            Return r
        End Function
    End Class
    Public Class GeoProcessorClass : Inherits GeoProcessor
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geoprocessing
    Public Interface IGPValue
        Function GetAsText() As String
        Function SetAsText(ByVal text As String) As Object
    End Interface
    Public Interface IGPDataType
        ReadOnly Property Name As String
        Function CreateValue(ByVal text As String) As IGPValue
    End Interface
    Public Interface IGPParameter
        ReadOnly Property Name As String
        ReadOnly Property DataType As IGPDataType
        ReadOnly Property Value As IGPValue
    End Interface
    Public Interface IGPParameterEdit
        Property Value As IGPValue
    End Interface
    Public Interface IGPMessage
        ReadOnly Property ErrorCode As Integer
        ReadOnly Property Description As String
    End Interface
    Public Interface IGPMessages
        ReadOnly Property Count As Integer
        Function GetMessage(ByVal Index As Integer) As IGPMessage
        Sub AddError(ByVal errorCode As Integer, ByVal text As String)
    End Interface
    Public Interface IGPTool
        ReadOnly Property Name As String
        ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray
        Function Validate(ByVal paramValues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As Object) As IGPMessages
        Sub Execute(ByVal paramValues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As Object, ByVal message As IGPMessages)
    End Interface

    ''' <summary>A text value of a tool parameter.</summary>
    Public Class GPValue
        Implements IGPValue
        Private mText As String = ""
        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return mText
        End Function
        Public Function SetAsText(ByVal text As String) As Object Implements IGPValue.SetAsText
            mText = If(text, "")
            Return Nothing
        End Function
    End Class
    Public Class GPDataType
        Implements IGPDataType
        Public ReadOnly Property Name As String Implements IGPDataType.Name
            Get
                ' Every parameter reports this one data type whatever the tool. In ArcObjects,
                ' each parameter has the data type its tool declares, such as a feature layer or a
                ' double.
                Return "GPString"
            End Get
        End Property
        Public Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Dim v As New GPValue
            v.SetAsText(text)
            Return v
        End Function
    End Class
    Public Class GPParameter
        Implements IGPParameter, IGPParameterEdit
        Private ReadOnly mName As String
        Private ReadOnly mType As New GPDataType
        Private mValue As IGPValue = New GPValue
        Friend Sub New(ByVal sName As String)
            mName = sName
        End Sub
        Public ReadOnly Property Name As String Implements IGPParameter.Name
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property DataType As IGPDataType Implements IGPParameter.DataType
            Get
                Return mType
            End Get
        End Property
        Public Property Value As IGPValue Implements IGPParameter.Value, IGPParameterEdit.Value
            Get
                Return mValue
            End Get
            Set(ByVal v As IGPValue)
                mValue = v
            End Set
        End Property
    End Class
    Public Class GPMessage
        Implements IGPMessage
        Private ReadOnly mCode As Integer, mText As String
        Public Sub New(ByVal iCode As Integer, ByVal sText As String)
            mCode = iCode : mText = sText
        End Sub
        Public ReadOnly Property ErrorCode As Integer Implements IGPMessage.ErrorCode
            Get
                Return mCode
            End Get
        End Property
        Public ReadOnly Property Description As String Implements IGPMessage.Description
            Get
                Return mText
            End Get
        End Property
    End Class
    Public Class GPMessages
        Implements IGPMessages
        Private ReadOnly mItems As New List(Of IGPMessage)
        Public ReadOnly Property Count As Integer Implements IGPMessages.Count
            Get
                Return mItems.Count
            End Get
        End Property
        Public Function GetMessage(ByVal Index As Integer) As IGPMessage Implements IGPMessages.GetMessage
            Return If(Index >= 0 AndAlso Index < mItems.Count, mItems(Index), Nothing)
        End Function
        Public Sub AddError(ByVal errorCode As Integer, ByVal text As String) Implements IGPMessages.AddError
            mItems.Add(New GPMessage(errorCode, text))
        End Sub
    End Class

    ''' <summary>A geoprocessing tool known by its name; its parameters take any text, and Execute
    ''' runs it on their texts (GeoprocessingTools.vb). Validate reports why a tool can't run here
    ''' (no licence, not rebuilt), as Execute does.</summary>
    Public Class GPTool
        Implements IGPTool
        Private ReadOnly mName As String
        Private ReadOnly mParams As New ESRI.ArcGIS.esriSystem.ArrayClass
        Public Sub New(ByVal sName As String)
            mName = sName
            ' Each tool gets the same twelve text parameters, named param0 to param11, whatever
            ' the tool takes. In ArcObjects, the number of parameters and their names come from
            ' the tool's own definition.
            For i As Integer = 0 To 11
                mParams.Add(New GPParameter("param" & i))
            Next
        End Sub
        Public ReadOnly Property Name As String Implements IGPTool.Name
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements IGPTool.ParameterInfo
            Get
                Return mParams
            End Get
        End Property
        Public Function Validate(ByVal paramValues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As Object) As IGPMessages Implements IGPTool.Validate
            Dim m As New GPMessages
            ' Only the tool name is checked; paramValues, updateValues and envMgr are ignored. In
            ' ArcObjects, Validate also checks the parameter values and, with updateValues,
            ' updates them.
            If GPToolRunner.Refusal(mName) IsNot Nothing Then m.AddError(1, GPToolRunner.Refusal(mName))
            Return m
        End Function
        Public Sub Execute(ByVal paramValues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As Object, ByVal message As IGPMessages) Implements IGPTool.Execute
            Dim values = Enumerable.Range(0, paramValues.Count).Select(Function(i) CObj(CType(paramValues.Element(i), IGPParameter).Value.GetAsText()))
            Dim r As GeoProcessorResult = New GPToolRunner().Run(mName, values)
            If r.MaxSeverity < 2 Then Return
            If message IsNot Nothing Then message.AddError(1, r.GetMessage(r.MessageCount - 1))
            Throw New Runtime.InteropServices.COMException(r.GetMessage(r.MessageCount - 1))
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.GeoprocessingUI
    Public Interface IArcToolbox
        Function GetToolbyNameString(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPTool
    End Interface
    Public Interface IArcToolboxExtension
        ReadOnly Property ArcToolbox As IArcToolbox
    End Interface
    ''' <summary>The ArcToolbox extension: it hands out the tools of the system toolboxes by name;
    ''' the product's own toolbox can't be had, so its tools are not found (Nothing).</summary>
    <Runtime.InteropServices.ProgId("esriGeoprocessingUI.ArcToolboxExtension")>
    Public Class ArcToolboxExtension
        Implements IArcToolboxExtension, IArcToolbox, ESRI.ArcGIS.Framework.IExtension
        Public ReadOnly Property ArcToolbox As IArcToolbox Implements IArcToolboxExtension.ArcToolbox
            Get
                Return Me
            End Get
        End Property
        Public Function GetToolbyNameString(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPTool Implements IArcToolbox.GetToolbyNameString
            If Not ESRI.ArcGIS.Geoprocessing.GPToolRunner.IsSystemTool(Name) Then Return Nothing
            Return New ESRI.ArcGIS.Geoprocessing.GPTool(Name)
        End Function
        Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Framework.IExtension.Name
            Get
                Return "ArcToolbox"
            End Get
        End Property
        Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.Framework.IExtension.Startup
        End Sub
        Public Sub Shutdown() Implements ESRI.ArcGIS.Framework.IExtension.Shutdown
        End Sub
    End Class
End Namespace
