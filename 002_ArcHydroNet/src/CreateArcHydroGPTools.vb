''' <summary>
''' ComClass gives the class its CLSID, ClassId, which COM registration and the ArcMap command entry
''' both use.
''' </summary>
<ComClass(CreateArcHydroGPTools.ClassId, CreateArcHydroGPTools.InterfaceId, CreateArcHydroGPTools.EventsId)> _
Public Class CreateArcHydroGPTools
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "Component Category Registration"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
        Public Shared Sub Reg(ByVal regKey As String)

        ' Registering under MxCommands is what lets ArcMap list this command; Unreg removes the
        ' same entry.
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
        Public Shared Sub Unreg(ByVal regKey As String)

        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)

    End Sub
#End Region
    Public Const ClassId As String = "33a75a28-96a0-473e-8e6d-ed2350f296e7"
    Public Const InterfaceId As String = "8e3177ed-bd8c-4548-b9ad-3bae19f86d85"
    Public Const EventsId As String = "bb8113d7-2d19-4b93-a2b9-8b87e7107918"

    '
    'global member variables
    '
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_helpTopic As String
    Private m_apConfigHydro As ApConfigHydro

    Sub New()
        MyBase.New()

        Try

        Catch objExcept As Exception
            MsgBox("ApCommand construction failure: " & objExcept.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        Finally
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            'set default values, overwrite may occur in child-object constructor
            If TypeOf (hook) Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                ' For any other host, m_app, the labels and the help topic are left unset.
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_apConfigHydro = New ApConfigHydro(m_app, False, ApConfig.modelName)
                m_caption = "Create ArcHydro GP Tools"
                m_category = "ArcHydroNet"
                m_message = "Create ArcHydro GP Tools"
                m_toolTip = "Create ArcHydro GP Tools"
                m_name = "Create ArcHydro GP Tools"
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), _
                    ApConstants.ApCompName.SinkBurn.ToString, _
                        ApConfig.apProgMgr.GetResString(ApConstants.IDS_DoWatershedDelineation), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                ' Example: if GetFunctionParam returns "", the topic becomes
                ' "::/ARCHYDRO_rtf/Create_ArcHydro_GP_Tools", because spaces turn into
                ' underscores.
                m_helpTopic = "::/ARCHYDRO_rtf/" + Replace(Trim(m_helpTopic), " ", "_")
            End If
        Catch objExcept As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & objExcept.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try

            'Get the path of the ArcHydro Tools toolbox from ApConfig
            Dim ArcHydroToolsPath As String = ApConfig.appPath

            'Get a reference to the GPUtilities so we can call the Create and Add toolbox functions
            Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
            pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            'Check to see if the ArcHydro GP tools exist
            If Not ApConfigBasic.fileExist(ArcHydroToolsPath & "ArcHydro Tools.tbx") Then

                'Create the toolbox.  This call also adds the GP tools to the toolbox.
                pGPUtilities.CreateToolboxFromFactory("archydro", ArcHydroToolsPath, "ArcHydro Tools")

                'Add the ArcHydro Tools to ArcToolbox
                Dim pGP As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
                pGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
                ' This file name must stay in step with the name passed to
                ' CreateToolboxFromFactory and the one checked above. appPath is joined directly,
                ' so it needs a trailing separator.
                pGP.AddToolbox(ArcHydroToolsPath & "ArcHydro Tools.tbx")

                MsgBox(ArcHydroToolsPath & "ArcHydro Tools.tbx is successfully created and added to ArcToolbox!")
            Else
                ' An existing toolbox is never rebuilt or re-added; the file must be removed to
                ' recreate it.
                MsgBox(ArcHydroToolsPath & "ArcHydro Tools.tbx already exist and will not be created!")

            End If

        Catch objExcept As Exception
            ' Failures are only shown, not rethrown, so the host keeps running.
            ApConfigBasic.ShowMsg(objExcept.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        Finally
        End Try ' Error handler

    End Sub

End Class
