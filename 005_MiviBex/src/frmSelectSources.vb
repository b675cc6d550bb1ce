' Lets the user pick contributor sources, domain sources, groups of sources, a background
' (boundary) source, slices, chart and map options and a three-colour ramp, then saves the options
' as "MiviBex" function parameters. PopulateFromXML fills the option controls from the same
' parameters when the form is constructed, and btnOK_Click writes them back, clears m_bCancel and
' hides the form. The selection handlers keep four list boxes consistent: contributors stay
' selected in the domain list, source groups stay selected in the domain group list, and selecting
' a group selects its member sources. Public hashtables record what each group selection applied,
' so a member source cannot be deselected while its group is still selected. Boolean flags such as
' m_bGroupClicked are raised around programmatic selection changes so the handlers that fire in
' response skip those checks.
Option Strict Off
Option Explicit On

Imports ApConstants
Imports ApEarthPCSCode
Imports ApProjectedCoordinateSystem

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SystemUI

Public Class frmSelectSources
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Maps a source ID to the description shown in lbContributors and lbDomain. Group members not
    ''' found here are treated as possible background sources.
    ''' </summary>
    Public m_sourceDescList As New SortedList
    ''' <summary>
    ''' Reverse of m_sourceDescList: maps a list-box description back to its source ID.
    ''' </summary>
    Public m_sourceValueList As New SortedList
    ''' <summary>
    ''' Maps a background source ID to the description used as an entry of cboBndSource.
    ''' </summary>
    Public m_bndDescList As New SortedList
    ''' <summary>
    ''' Maps a group name, as shown in the group list boxes, to its group ID. The ID is read into a
    ''' Long and then used as a key of m_groupSourceIDRef, so that list's keys must be Long values.
    ''' </summary>
    Public m_groupValueList As New SortedList
    ''' <summary>
    ''' Group IDs whose members were selected in lbContributors by
    ''' lbGroupsSource_SelectedIndexChanged. Contributors are only protected from deselection while
    ''' this is not empty.
    ''' </summary>
    Public m_htselectedGroup As New Hashtable
    ''' <summary>
    ''' Group IDs recorded as selected in lbGroupsDomain. Used to detect which domain groups were
    ''' just deselected.
    ''' </summary>
    Public m_htselectedDomainGroup As New Hashtable
    ''' <summary>
    ''' Source IDs recorded as selected in lbContributors. A source in here that is no longer
    ''' selected is checked against the selected groups before its record is dropped.
    ''' </summary>
    Public m_htselectedContributors As New Hashtable
    ''' <summary>
    ''' Same record as m_htselectedContributors, kept for lbDomain.
    ''' </summary>
    Public m_htselectedDomainContributors As New Hashtable
    ''' <summary>
    ''' The clear-all flags are True only while a Clear All loop runs. They make the list handlers
    ''' skip the group membership check and reset the contributor records.
    ''' </summary>
    Public m_bClearAllSources As Boolean = False
    Public m_bClearAllGroups As Boolean = False
    ''' <summary>
    ''' True while lbGroupsSource_SelectedIndexChanged runs, so the contributor and background
    ''' handlers it triggers skip their group checks.
    ''' </summary>
    Public m_bGroupClicked As Boolean = False
    Public m_bClearAllDomainSources As Boolean = False
    Public m_bClearAllDomainGroups As Boolean = False
    Public m_bGroupDomainClicked As Boolean = False
    Public m_lGroupBoundaryCount As Long = 0
    ''' <summary>
    ''' Group ID mapped to the background description that the group put into cboBndSource. While
    ''' this is not empty, no other source group may set the background.
    ''' </summary>
    Public m_htBoundaryFromGroup As New Hashtable
    ''' <summary>
    ''' Group ID mapped to the background that a domain group put into txtBoundary. The rule is the
    ''' same as for m_htBoundaryFromGroup.
    ''' </summary>
    Public m_htBoundaryDomainFromGroup As New Hashtable
    ''' <summary>
    ''' Group ID mapped to a SortedList whose keys are the source IDs of the group's members. The
    ''' values of that list are not read here.
    ''' </summary>
    Public m_groupSourceIDRef As New SortedList
    ''' <summary>
    ''' Stays True unless btnOK_Click finishes, so any other way out of the form counts as a cancel.
    ''' </summary>
    Public m_bCancel As Boolean = True
    ''' <summary>
    ''' Topic passed to OpenHelpFile by btnHelp_Click.
    ''' </summary>
    Dim m_helptopic As String = "::/ARCHYDRO_rtf/Display_Deposition"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        PopulateFromXML()
        m_bCancel = True
    End Sub

    Private Sub frmSelectSources_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    ''' <summary>
    ''' Selecting index 0 fires the SelectedIndexChanged handlers, which fill cboSlicesDomain and
    ''' copy the background into txtBoundary. An empty combo throws. The Try then swallows the
    ''' error, and in that case the second line is not reached.
    ''' </summary>
    Private Sub frmSelectSources_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            cboSlicesSources.SelectedIndex = 0
            cboBndSource.SelectedIndex = 0
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Checks the selections, then stores each option. Any exception is swallowed and leaves the
    ''' form open with m_bCancel still True.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim strProp As String

        Try
            ' A contributor is required only when radContributors is chosen. At least one domain
            ' source is always required.
            If radContributors.Checked = True Then
                If lbContributors.SelectedItems.Count = 0 Then
                    MsgBox("Select at least one contributor for plotting.", MsgBoxStyle.OkOnly, Me.Text)
                    Exit Sub
                End If
            End If
            If lbDomain.SelectedItems.Count = 0 Then
                MsgBox("Select at least one source as domain for plotting.", MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End If

            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "Header", txtChartTitle.Text)

            If chkMap.Checked Then
                ' Under Option Strict Off the number is stored in the String variable as "1" or
                ' "0".
                strProp = 1
            Else
                strProp = 0
            End If
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "VisualizeMap", strProp)

            If chkChart.Checked Then
                strProp = 1
            Else
                strProp = 0
            End If
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "PlotChart", strProp)

            ' Any state other than radUpdateAllLegend, including radDonotUpdate, is stored as 0.
            If radUpdateAllLegend.Checked Then
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "UpdateLegend", 1)
            Else
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "UpdateLegend", 0)
            End If

            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "ClassificationMethod", cboClassMethod.Text)
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "BreakCount", cboClasses.Text)

            ' Colours are saved as "R,G,B" decimal text, for example "255,0,0" for pure red.
            ' PopulateFromXML parses the same format back.
            strProp = btnColor1.BackColor.R & "," & btnColor1.BackColor.G & "," & btnColor1.BackColor.B
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "StartColor", strProp)

            ' btnColor3 holds the middle colour and btnColor2 the end colour. PopulateFromXML uses
            ' the same pairing.
            strProp = btnColor3.BackColor.R & "," & btnColor3.BackColor.G & "," & btnColor3.BackColor.B
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "MiddleColor", strProp)

            strProp = btnColor2.BackColor.R & "," & btnColor2.BackColor.G & "," & btnColor2.BackColor.B
            ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "EndColor", strProp)

            If chkRange.Checked Then
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "DisplayBackgroundRange", 1)
            Else
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "DisplayBackgroundRange", 0)
            End If

            ' Anything but radPct, including no choice at all, is saved as "Value".
            If radPct.Checked Then
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "DisplayValueAs", "Percent")
            Else
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MiviBex", "DisplayValueAs", "Value")
            End If

            ' Hide rather than Close leaves the form and its public selection tables available
            ' after it disappears.
            m_bCancel = False
            Me.Hide()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Clears the ApConfigIXDEZO reference to this form before closing. It does the same as
    ''' btnCancel_Click1, and m_bCancel stays True.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ApConfigIXDEZO.frmSelectSources = Nothing
        Me.Close()
    End Sub 'btnCancel_Click

    ''' <summary>
    ''' Each SetSelected call raises lbDomain_SelectedIndexChanged, so every source is also entered
    ''' in m_htselectedDomainContributors.
    ''' </summary>
    Private Sub btnSelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelAllDomain.Click
        Dim i As Long
        Try
            For i = 0 To lbDomain.Items.Count - 1
                lbDomain.SetSelected(i, True)

            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears every domain source and domain group. Contributors are re-selected in lbDomain by its
    ''' handler, and source groups are re-selected in lbGroupsDomain by that list's handler, so
    ''' those entries survive the clear.
    ''' </summary>
    Private Sub btnClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearAllDomain.Click
        Dim i As Long

        Try
            ' The flag makes lbDomain_SelectedIndexChanged reset its record instead of refusing to
            ' deselect sources that belong to selected groups.
            m_bClearAllDomainSources = True
            For i = 0 To lbDomain.Items.Count - 1
                lbDomain.SetSelected(i, False)
            Next

            ' Deselecting a domain group also deselects its member sources and restores
            ' txtBoundary through lbGroupsDomain_SelectedIndexChanged.
            For i = 0 To lbGroupsDomain.Items.Count - 1
                lbGroupsDomain.SetSelected(i, False)
            Next
            m_bClearAllDomainSources = False
        Catch ex As Exception
        End Try

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigG.getAppPath & ApConfig.helpFileName, m_helptopic)
    End Sub

    ''' <summary>
    ''' Clicking the source slice combo switches the display mode to slices.
    ''' </summary>
    Private Sub cboSlices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSlicesSources.Click
        radSlice.Checked = True
    End Sub

    ''' <summary>
    ''' Each SetSelected call raises lbContributors_SelectedIndexChanged, which also selects the
    ''' same source in lbDomain.
    ''' </summary>
    Private Sub btnSelAllSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelAllSource.Click
        Dim i As Long
        Try
            For i = 0 To lbContributors.Items.Count - 1
                lbContributors.SetSelected(i, True)

            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnClearAllSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearAllSource.Click
        Dim i As Long

        Try
            ' While the flag is set, lbContributors_SelectedIndexChanged does not block
            ' deselecting group members and resets m_htselectedContributors.
            m_bClearAllSources = True
            For i = 0 To lbContributors.Items.Count - 1
                lbContributors.SetSelected(i, False)
            Next

            ' Clearing the source groups runs lbGroupsSource_SelectedIndexChanged, which deselects
            ' their members and can reset the background to "None".
            For i = 0 To lbGroupsSources.Items.Count - 1
                lbGroupsSources.SetSelected(i, False)
            Next
            m_bClearAllSources = False
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Moves the selected contributors to the top, keeping their relative order, and keeps them
    ''' selected. Example: A,B,C,D with B and D selected becomes B,D,A,C with B and D selected.
    ''' </summary>
    Private Sub btnUpSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpSource.Click
        Dim i As Long
        Dim ar As ArrayList
        Dim arN As ArrayList

        Try
            arN = New ArrayList
            ar = New ArrayList

            ' Splits the items into selected and unselected lists before the box is emptied,
            ' because clearing the box loses the selection.
            For i = 0 To lbContributors.Items.Count - 1
                If lbContributors.SelectedIndices.Contains(i) Then
                    ar.Add(lbContributors.Items(i))
                Else
                    arN.Add(lbContributors.Items(i))
                End If
            Next

            lbContributors.Items.Clear()
            For i = 0 To ar.Count - 1
                ' Selected items are added first, so index i in the rebuilt list is the position
                ' of ar(i). Each SetSelected call also raises the contributor handler.
                lbContributors.Items.Add(ar(i))
                lbContributors.SetSelected(i, True)
            Next

            For i = 0 To arN.Count - 1
                lbContributors.Items.Add(arN(i))
            Next

            lbContributors.Refresh()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Does the same move-to-top reorder as btnUpSource_Click, applied to lbDomain.
    ''' </summary>
    Private Sub btnUpDomain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpDomain.Click
        Dim i As Long
        Dim ar As ArrayList
        Dim arN As ArrayList

        Try
            arN = New ArrayList
            ar = New ArrayList

            For i = 0 To lbDomain.Items.Count - 1
                If lbDomain.SelectedIndices.Contains(i) Then
                    ar.Add(lbDomain.Items(i))
                Else
                    arN.Add(lbDomain.Items(i))
                End If
            Next

            lbDomain.Items.Clear()
            For i = 0 To ar.Count - 1
                lbDomain.Items.Add(ar(i))
                lbDomain.SetSelected(i, True)
            Next

            For i = 0 To arN.Count - 1
                lbDomain.Items.Add(arN(i))
            Next

            lbDomain.Refresh()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the background consistent with the selected groups. If a selected group has a member
    ''' with a background, the combo is forced back to that background and the user is told to
    ''' deselect the group first, then txtBoundary is updated.
    ''' </summary>
    Private Sub cboBndSource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboBndSource.SelectedIndexChanged
        Dim strCurrType As String
        Dim strGroupID As String
        Dim lGroupID As Long
        Dim slGroupMembers As SortedList
        Dim lSourceID As Long
        Dim i As Long
        Dim arrHydroID As New ArrayList

        Try
            ' Source groups are checked only when no clear-all or group selection is in progress.
            ' The domain group check below always runs.
            If Not m_bClearAllSources And Not m_bClearAllGroups And Not m_bGroupClicked Then
                For i = 0 To lbGroupsSources.SelectedItems.Count - 1
                    strGroupID = lbGroupsSources.SelectedItems(i)

                    'Look to the list of source members of the group
                    lGroupID = m_groupValueList(strGroupID)
                    ' A group name missing from m_groupValueList yields ID 0 and no member list.
                    ' The For Each then throws, and the Try ends the handler without updating
                    ' txtBoundary.
                    slGroupMembers = m_groupSourceIDRef(lGroupID)

                    'Look for sources in the groups participating in the boundary condition (background)
                    For Each lSourceID In slGroupMembers.Keys
                        If m_bndDescList.ContainsKey(lSourceID) Then
                            strCurrType = m_bndDescList(lSourceID)
                            If strCurrType <> cboBndSource.Text Then
                                ' Setting Text to a list entry changes the selection and re-enters
                                ' this handler. On that pass the text matches, so no second
                                ' message appears.
                                cboBndSource.Text = strCurrType
                                MsgBox("You need to unselect the domain group " & strGroupID & " to clear the source boundary condition as well.", MsgBoxStyle.OkOnly, "Display Deposition")
                            End If
                        End If
                    Next
                Next
            End If

            'Look for sources in the groups participating in the boundary condition (background)
            For i = 0 To lbGroupsDomain.SelectedItems.Count - 1
                ' Example: domain group G has member 7 with background "X" and the user picks
                ' "None". The combo is set back to "X" and the message names G.
                strGroupID = lbGroupsDomain.SelectedItems(i)

                'Look to the list of source members of the group
                lGroupID = m_groupValueList(strGroupID)
                slGroupMembers = m_groupSourceIDRef(lGroupID)

                'Look for sources in the groups participating in the boundary condition (background)
                For Each lSourceID In slGroupMembers.Keys
                    If m_bndDescList.ContainsKey(lSourceID) Then
                        strCurrType = m_bndDescList(lSourceID)
                        If strCurrType <> cboBndSource.Text Then
                            cboBndSource.Text = strCurrType
                            MsgBox("You need to unselect the domain group " & strGroupID & " to switch the background.", MsgBoxStyle.OkOnly, "Display Deposition")
                        End If
                    End If
                Next
            Next

            ' Mirrors the background into txtBoundary. The range option only makes sense when a
            ' background exists, so it is disabled for "None".
            txtBoundary.Text = cboBndSource.Text
            If txtBoundary.Text = "None" Then
                chkRange.Enabled = False
            Else
                chkRange.Enabled = True
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the contributor selection and its record in step with the selected groups. A source
    ''' that belongs to a selected source group is re-selected with a warning when the user tries to
    ''' deselect it.
    ''' </summary>
    Private Sub lbContributors_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbContributors.SelectedIndexChanged
        Dim lGroupID As Long
        Dim slGroupMembers As SortedList
        Dim strGroupID As String
        Dim i As Long
        Dim lSourceID As Long
        Dim bUseIt As Boolean
        Dim j As Long
        Dim strSourceID As String

        Try
            ' Every selected contributor is also selected in lbDomain, found by matching its text.
            For i = 0 To lbContributors.SelectedItems.Count - 1
                lbDomain.SelectedIndices.Add(lbDomain.Items.IndexOf(lbContributors.SelectedItems(i)))
            Next

            'Updated the hashtable of selected contributors for the first time
            For i = 0 To lbContributors.SelectedItems.Count - 1
                ' Descriptions are turned into source IDs through m_sourceValueList. The record
                ' treats an empty lookup result as "not yet recorded".
                strSourceID = lbContributors.SelectedItems(i)
                lSourceID = m_sourceValueList(strSourceID)
                If "" & ApConfigG.HashtableGetValue(m_htselectedContributors, lSourceID, Nothing, True) = "" Then
                    ApConfigG.HashtableAddValue(m_htselectedContributors, lSourceID, lSourceID, True)
                End If
            Next

            'Look if groups needs to be unselected
            If m_bClearAllSources = False And m_bClearAllGroups = False And Not m_bGroupClicked Then
                ' Deselection is only checked while some source group is applied. Otherwise
                ' deselected sources keep their record until a clear-all resets it.
                bUseIt = True
                If m_htselectedGroup.Count > 0 Then
                    For i = 0 To lbContributors.Items.Count - 1
                        bUseIt = True
                        ' Only unselected items that are still recorded count as just deselected.
                        If Not lbContributors.SelectedIndices.Contains(i) Then
                            strSourceID = lbContributors.Items(i)
                            lSourceID = m_sourceValueList(strSourceID)
                            If "" & ApConfigG.HashtableGetValue(m_htselectedContributors, lSourceID, Nothing, True) <> "" Then
                                'Find out if it used in a group
                                For j = 0 To lbGroupsSources.SelectedItems.Count - 1
                                    strGroupID = lbGroupsSources.SelectedItems(j)

                                    'Look to the list of source members of the group
                                    lGroupID = m_groupValueList(strGroupID)
                                    slGroupMembers = m_groupSourceIDRef(lGroupID)
                                    If slGroupMembers.ContainsKey(lSourceID) Then
                                        bUseIt = False
                                        MsgBox("You need to unselect the group '" & strGroupID & "' to unselect the source '" & strSourceID & "'.", MsgBoxStyle.OkOnly, "Display Deposition")
                                        Exit For
                                    End If
                                Next
                            End If

                            ' Sources in no selected group lose their record. Group members are
                            ' selected again, and adding to SelectedIndices raises this handler
                            ' once more.
                            If bUseIt = True Then
                                m_htselectedContributors.Remove(lSourceID)
                            Else
                                lbContributors.SelectedIndices.Add(i)
                            End If
                        End If
                    Next
                End If
            ElseIf m_bGroupClicked = False Then
                ' During a clear-all the record is replaced with an empty table after each change,
                ' including the entries added above.
                m_htselectedContributors = New Hashtable
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Does the same checks as lbContributors_SelectedIndexChanged for lbDomain, using the domain
    ''' groups and m_htselectedDomainContributors.
    ''' </summary>
    Private Sub lbDomain_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbDomain.SelectedIndexChanged
        Dim lGroupID As Long
        Dim slGroupMembers As SortedList
        Dim strGroupID As String
        Dim i As Long
        Dim lSourceID As Long
        Dim bUseIt As Boolean
        Dim j As Long
        Dim strSourceID As String

        Try
            ' Contributors are re-selected here on every change, so deselecting a contributor in
            ' lbDomain is undone straight away. The contributors therefore always stay part of the
            ' domain.
            For i = 0 To lbContributors.SelectedItems.Count - 1
                lbDomain.SelectedIndices.Add(lbDomain.Items.IndexOf(lbContributors.SelectedItems(i)))
            Next

            'Updated the hashtable of selected contributors for the first time
            For i = 0 To lbDomain.SelectedItems.Count - 1
                strSourceID = lbDomain.SelectedItems(i)
                lSourceID = m_sourceValueList(strSourceID)
                If "" & ApConfigG.HashtableGetValue(m_htselectedDomainContributors, lSourceID, Nothing, True) = "" Then
                    ApConfigG.HashtableAddValue(m_htselectedDomainContributors, lSourceID, lSourceID, True)
                End If
            Next

            'Look if groups needs to be unselected
            If m_bClearAllDomainSources = False And m_bClearAllDomainGroups = False And Not m_bGroupDomainClicked Then
                bUseIt = True
                ' Only runs when a domain group is applied and no clear-all or domain group action
                ' is in progress.
                If m_htselectedDomainGroup.Count > 0 Then
                    For i = 0 To lbDomain.Items.Count - 1
                        bUseIt = True
                        If Not lbDomain.SelectedIndices.Contains(i) Then
                            strSourceID = lbDomain.Items(i)
                            lSourceID = m_sourceValueList(strSourceID)
                            If "" & ApConfigG.HashtableGetValue(m_htselectedDomainContributors, lSourceID, Nothing, True) <> "" Then
                                'Find out if it used in a group
                                For j = 0 To lbGroupsDomain.SelectedItems.Count - 1
                                    strGroupID = lbGroupsDomain.SelectedItems(j)
                                    'Look to the list of source members of the group
                                    lGroupID = m_groupValueList(strGroupID)
                                    slGroupMembers = m_groupSourceIDRef(lGroupID)
                                    If slGroupMembers.ContainsKey(lSourceID) Then
                                        bUseIt = False
                                        MsgBox("You need to unselect the group " & strGroupID & " to unselect " & strSourceID & ".", MsgBoxStyle.OkOnly, "Display Deposition")
                                        Exit For
                                    End If
                                Next
                            End If

                            If bUseIt = True Then
                                m_htselectedDomainContributors.Remove(lSourceID)
                            Else
                                ' The source is in a selected domain group, so its selection is
                                ' put back.
                                lbDomain.SelectedIndices.Add(i)
                            End If
                        End If
                    Next
                End If
            ElseIf m_bGroupDomainClicked = False Then
                ' During a domain clear-all the record is emptied.
                m_htselectedDomainContributors = New Hashtable
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies source group changes in three passes. It undoes deselected groups, applies newly
    ''' selected ones unless they conflict, and mirrors the result into lbGroupsDomain.
    ''' </summary>
    Private Sub lbGroupsSource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbGroupsSources.SelectedIndexChanged
        Dim strBndDesc As String
        Dim arDesc As New ArrayList
        Dim lGroupID As Long
        Dim slGroupMembers As SortedList
        Dim i As Long
        Dim strGroupID As String
        Dim hTable As Hashtable
        Dim lSourceID As Long
        Dim strSourceDesc As String
        Dim bIsUsed As Boolean
        Dim strContribUsed As String

        Try
            ' Raised for the whole handler so that the contributor and background handlers fired
            ' by the selection changes below skip their group checks.
            m_bGroupClicked = True

            'Unselect groups not selected anymore
            For i = 0 To lbGroupsSources.Items.Count - 1
                ' A group counts as deselected only if it is unselected now but still recorded in
                ' m_htselectedGroup.
                If Not lbGroupsSources.SelectedIndices.Contains(i) Then
                    strGroupID = lbGroupsSources.Items(i)
                    'Look of sources that needs to be unselected
                    lGroupID = m_groupValueList(strGroupID)
                    If "" & ApConfigG.HashtableGetValue(m_htselectedGroup, lGroupID, Nothing, True) <> "" Then
                        m_htselectedGroup.Remove(lGroupID)
                        'Look to the list of contributors members of the group that needs to unselect
                        slGroupMembers = m_groupSourceIDRef(lGroupID)
                        For Each lSourceID In slGroupMembers.Keys
                            ' Members with a source description are contributors and are
                            ' deselected. Other members are checked as background sources.
                            If m_sourceDescList.ContainsKey(lSourceID) Then
                                strSourceDesc = m_sourceDescList(lSourceID)
                                If lbContributors.SelectedIndices.Contains(lbContributors.Items.IndexOf(strSourceDesc)) Then
                                    lbContributors.SelectedIndices.Remove(lbContributors.Items.IndexOf(strSourceDesc))
                                End If
                            Else
                                If m_bndDescList.ContainsKey(lSourceID) Then
                                    strBndDesc = m_bndDescList(lSourceID)
                                    ' The background is reset only when the combo still shows this
                                    ' group's background. IndexOf returns -1 when "None" is not an
                                    ' entry, which clears the combo selection.
                                    If cboBndSource.SelectedIndex = cboBndSource.Items.IndexOf(strBndDesc) Then
                                        cboBndSource.SelectedIndex = cboBndSource.Items.IndexOf("None")
                                        m_htBoundaryFromGroup.Remove(lGroupID)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ' Collects the names of groups to reject. They are deselected only after the loop, so
            ' the collection being looped over is not changed during the loop.
            hTable = New Hashtable
            'Look for sources in the groups participating as contributors
            For i = 0 To lbGroupsSources.SelectedItems.Count - 1
                strGroupID = lbGroupsSources.SelectedItems(i)

                'Look to the list of source members of the group
                lGroupID = m_groupValueList(strGroupID)

                bIsUsed = False
                'Look for sources in the groups participating as contributors
                strContribUsed = ""
                ' Groups that are already recorded were applied on an earlier event and are
                ' skipped.
                If "" & ApConfigG.HashtableGetValue(m_htselectedGroup, lGroupID, Nothing, True) = "" Then
                    slGroupMembers = m_groupSourceIDRef(lGroupID)
                    For Each lSourceID In slGroupMembers.Keys
                        If m_sourceDescList.ContainsKey(lSourceID) Then
                            strSourceDesc = m_sourceDescList(lSourceID)
                            If lbContributors.SelectedIndices.Contains(lbContributors.Items.IndexOf(strSourceDesc)) Then
                                ' Builds the message list, for example group G with sources A and
                                ' B where A is already selected gives one line " - A", and G is
                                ' then rejected.
                                strContribUsed = strContribUsed & vbCrLf & " - " & strSourceDesc
                                bIsUsed = True
                            End If
                        End If
                    Next

                    If bIsUsed Then
                        ApConfigG.HashtableAddValue(hTable, strGroupID, strGroupID, True)
                        MsgBox("The following sources belonging to the group '" & strGroupID & "' are already selected:" & strContribUsed, MsgBoxStyle.OkOnly, "Display Deposition")
                    Else
                        ' Only a group with no member already selected is recorded and has all its
                        ' contributor members selected.
                        ApConfigG.HashtableAddValue(m_htselectedGroup, lGroupID, lGroupID, False)
                        For Each lSourceID In slGroupMembers.Keys
                            If m_sourceDescList.ContainsKey(lSourceID) Then
                                strSourceDesc = m_sourceDescList(lSourceID)
                                lbContributors.SelectedIndices.Add(lbContributors.Items.IndexOf(strSourceDesc))
                            End If
                        Next
                    End If
                    'Look for sources in the groups participating in the boundary condition (background)
                    For Each lSourceID In slGroupMembers.Keys
                        If m_bndDescList.ContainsKey(lSourceID) Then
                            strBndDesc = m_bndDescList(lSourceID)

                            ' Only one source group may set the background. A second group that
                            ' brings a background is rejected, while the group that set it passes
                            ' the check.
                            If m_htBoundaryFromGroup.Count > 0 Then  'A boundary condition is already set by a group
                                If "" & ApConfigG.HashtableGetValue(m_htBoundaryFromGroup, lGroupID, Nothing, True) = "" Then
                                    MsgBox("Background condition is already set as part of a group.", MsgBoxStyle.OkOnly, "Display Deposition")
                                    ApConfigG.HashtableAddValue(hTable, strGroupID, strGroupID, True)
                                End If
                            Else
                                ' Setting the index raises cboBndSource_SelectedIndexChanged. Its
                                ' source group check is skipped because m_bGroupClicked is True.
                                cboBndSource.SelectedIndex = cboBndSource.Items.IndexOf(strBndDesc)
                                arDesc.Add(strBndDesc)
                                ApConfigG.HashtableAddValue(m_htBoundaryFromGroup, lGroupID, strBndDesc, True)
                            End If
                        End If

                    Next
                End If
            Next
            ' Removing a selection raises this handler again. On that nested pass, a rejected
            ' group that was recorded is undone by the first pass, which deselects its members.
            For Each strGroupID In hTable.Keys
                lbGroupsSources.SelectedIndices.Remove(lbGroupsSources.Items.IndexOf(strGroupID))
            Next

            'Select the first source of the boundary condition (background)
            For i = 0 To lbGroupsSources.SelectedItems.Count - 1
                ' Every selected source group is also selected as a domain group, which runs
                ' lbGroupsDomain_SelectedIndexChanged.
                lbGroupsDomain.SelectedIndices.Add(lbGroupsDomain.Items.IndexOf(lbGroupsSources.SelectedItems(i)))
            Next
            m_bGroupClicked = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the source group logic for domain groups. Source groups are forced to stay selected
    ''' here, member sources are selected in lbDomain, and the domain background in txtBoundary must
    ''' match the source background in cboBndSource.
    ''' </summary>
    Private Sub lbGroupsDomain_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbGroupsDomain.SelectedIndexChanged
        Dim strBndDesc As String
        Dim arDesc As New ArrayList
        Dim lGroupID As Long
        Dim slGroupMembers As SortedList
        Dim i As Long
        Dim strGroupID As String
        Dim hTable As Hashtable
        Dim lSourceID As Long
        Dim strSourceDesc As String

        Try
            m_bGroupDomainClicked = True

            'Select groups for domain responding to selected groups for sources
            For i = 0 To lbGroupsSources.SelectedItems.Count - 1
                ' Source groups are re-selected first, so a source group cannot be removed from
                ' the domain groups by deselecting it here.
                lbGroupsDomain.SelectedIndices.Add(lbGroupsDomain.Items.IndexOf(lbGroupsSources.SelectedItems(i)))
            Next

            'Unselect groups not selected anymore
            For i = 0 To lbGroupsDomain.Items.Count - 1
                ' Domain groups that are unselected but still recorded are undone: their members
                ' are deselected in lbDomain and their background is dropped.
                If Not lbGroupsDomain.SelectedIndices.Contains(i) Then
                    strGroupID = lbGroupsDomain.Items(i)
                    'Look of sources that needs to be unselected
                    lGroupID = m_groupValueList(strGroupID)
                    If "" & ApConfigG.HashtableGetValue(m_htselectedDomainGroup, lGroupID, Nothing, True) <> "" Then
                        m_htselectedDomainGroup.Remove(lGroupID)
                        'Look to the list of contributors members of the group that needs to unselect
                        slGroupMembers = m_groupSourceIDRef(lGroupID)
                        For Each lSourceID In slGroupMembers.Keys
                            If m_sourceDescList.ContainsKey(lSourceID) Then
                                strSourceDesc = m_sourceDescList(lSourceID)
                                If lbDomain.SelectedIndices.Contains(lbDomain.Items.IndexOf(strSourceDesc)) Then
                                    lbDomain.SelectedIndices.Remove(lbDomain.Items.IndexOf(strSourceDesc))
                                End If
                            Else
                                If m_bndDescList.ContainsKey(lSourceID) Then
                                    strBndDesc = m_bndDescList(lSourceID)
                                    ' If this group's background is showing, txtBoundary reverts
                                    ' to the source background in cboBndSource.
                                    If txtBoundary.Text = strBndDesc Then
                                        txtBoundary.Text = cboBndSource.Text
                                        m_htBoundaryDomainFromGroup.Remove(lGroupID)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            hTable = New Hashtable
            'Look for sources in the groups participating as contributors
            For i = 0 To lbGroupsDomain.SelectedItems.Count - 1
                strGroupID = lbGroupsDomain.SelectedItems(i)

                'Look to the list of source members of the group
                lGroupID = m_groupValueList(strGroupID)
                ' Unlike the source version, the group is recorded before its members are checked.
                ' A rejected group is therefore undone by the nested call that follows its removal
                ' below.
                If "" & ApConfigG.HashtableGetValue(m_htselectedDomainGroup, lGroupID, Nothing, True) = "" Then
                    ApConfigG.HashtableAddValue(m_htselectedDomainGroup, lGroupID, lGroupID, True)
                    slGroupMembers = m_groupSourceIDRef(lGroupID)
                    'Look for sources in the groups participating as contributors
                    For Each lSourceID In slGroupMembers.Keys
                        If m_sourceDescList.ContainsKey(lSourceID) Then
                            strSourceDesc = m_sourceDescList(lSourceID)
                            ' A member that is already selected rejects the group and stops
                            ' selecting the rest. The nested pass then deselects the members that
                            ' were selected, except contributors, which lbDomain's handler
                            ' restores.
                            If lbDomain.SelectedIndices.Contains(lbDomain.Items.IndexOf(strSourceDesc)) Then
                                ApConfigG.HashtableAddValue(hTable, strGroupID, strGroupID, True)
                                Exit For
                            Else
                                lbDomain.SelectedIndices.Add(lbDomain.Items.IndexOf(strSourceDesc))
                            End If
                        End If
                    Next
                    'Look for sources in the groups participating in the boundary condition (background)
                    For Each lSourceID In slGroupMembers.Keys

                        If m_bndDescList.ContainsKey(lSourceID) Then
                            strBndDesc = m_bndDescList(lSourceID)
                            ' Only one domain group may set the domain background.
                            If m_htBoundaryDomainFromGroup.Count > 0 Then  'A boundary condition is already set by a group
                                If "" & ApConfigG.HashtableGetValue(m_htBoundaryDomainFromGroup, lGroupID, Nothing, True) = "" Then
                                    MsgBox("Domain background condition is already set as part of a group.", MsgBoxStyle.OkOnly, "Display Deposition")
                                    ApConfigG.HashtableAddValue(hTable, strGroupID, strGroupID, True)
                                End If
                            ElseIf cboBndSource.Text <> strBndDesc Then
                                ' A domain group's background must equal the source background.
                                ' Example: the combo shows "None" and the group's background is
                                ' "X", so the group is rejected.
                                MsgBox("The background condition associated to the selected domain group" & vbCrLf & "is not the same as the selected source boundary condition.", MsgBoxStyle.OkOnly, "Display Deposition")
                                ApConfigG.HashtableAddValue(hTable, strGroupID, strGroupID, True)
                            Else
                                ' Shows the group's background as the domain background and
                                ' records which group set it.
                                txtBoundary.Text = strBndDesc
                                arDesc.Add(strBndDesc)
                                ApConfigG.HashtableAddValue(m_htBoundaryDomainFromGroup, lGroupID, strBndDesc, True)
                            End If
                        End If

                    Next
                End If
            Next
            ' Each removal raises this handler again, and that nested call undoes the recorded
            ' rejected group.
            For Each strGroupID In hTable.Keys
                lbGroupsDomain.SelectedIndices.Remove(lbGroupsDomain.Items.IndexOf(strGroupID))
            Next

            m_bGroupDomainClicked = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each selection runs lbGroupsSource_SelectedIndexChanged. Groups whose members are already
    ''' selected, or that bring a second background, are rejected again.
    ''' </summary>
    Private Sub btnGSelAllSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGSelAllSource.Click
        Dim i As Long
        Try
            For i = 0 To lbGroupsSources.Items.Count - 1
                lbGroupsSources.SetSelected(i, True)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each selection runs lbGroupsDomain_SelectedIndexChanged with the same rejection rules.
    ''' </summary>
    Private Sub btnGSelAllDomain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGSelAllDomain.Click
        Dim i As Long
        Try
            For i = 0 To lbGroupsDomain.Items.Count - 1
                lbGroupsDomain.SetSelected(i, True)

            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnGClearAllSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGClearAllSource.Click
        Dim i As Long

        Try
            ' The flag only affects the contributor and background handlers.
            ' lbGroupsSource_SelectedIndexChanged does not read it.
            m_bClearAllGroups = True
            For i = 0 To lbGroupsSources.Items.Count - 1
                lbGroupsSources.SetSelected(i, False)
            Next
            m_bClearAllGroups = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnGClearAllDomain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGClearAllDomain.Click
        Dim i As Long

        Try
            ' Source groups remain selected afterwards, because
            ' lbGroupsDomain_SelectedIndexChanged re-selects them on each change.
            m_bClearAllDomainGroups = True
            For i = 0 To lbGroupsDomain.Items.Count - 1
                lbGroupsDomain.SetSelected(i, False)
            Next
            m_bClearAllDomainGroups = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles btnCancel. It clears the ApConfigIXDEZO reference to this form and closes it with
    ''' m_bCancel still True.
    ''' </summary>
    Private Sub btnCancel_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ApConfigIXDEZO.frmSelectSources = Nothing
        Me.Close()
    End Sub

    ''' <summary>
    ''' Rebuilds cboSlicesDomain with the source slices that do not come before the chosen one, so
    ''' the domain slice cannot precede the source slice.
    ''' </summary>
    Private Sub cboSlicesSources_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSlicesSources.SelectedIndexChanged
        Dim i As Long
        Dim arr As ArrayList
        Try
            cboSlicesDomain.Items.Clear()
            arr = New ArrayList
            For i = 0 To cboSlicesSources.Items.Count - 1
                arr.Add(cboSlicesSources.Items(i))
            Next

            For i = 0 To cboSlicesSources.Items.Count - 1
                ' The late-bound < follows the item types. For string items the comparison is
                ' textual, so "10" counts as less than "2". The chosen item itself is kept.
                If cboSlicesSources.Items(i) < cboSlicesSources.Text Then
                    arr.RemoveAt(arr.IndexOf(cboSlicesSources.Items(i)))
                End If
            Next

            For i = 0 To arr.Count - 1
                cboSlicesDomain.Items.Add(arr(i))
            Next
            ' Selects the first remaining slice. If cboSlicesSources is empty this throws, and the
            ' error is swallowed.
            cboSlicesDomain.SelectedIndex = 0
            cboSlicesDomain.Refresh()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnColor1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColor1.Click
        SetColor(btnColor1)
    End Sub

    Private Sub btnColor2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColor2.Click
        SetColor(btnColor2)
    End Sub

    Private Sub btnColor3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColor3.Click
        SetColor(btnColor3)
    End Sub
    ''' <summary>
    ''' Opens the colour dialog with the button's colour preselected. The dialog's Color keeps that
    ''' value when the dialog is cancelled, so the button is left unchanged.
    ''' </summary>
    Private Sub SetColor(ByVal buttonCtrl As System.Windows.Forms.Button)
        ColorDialog1.Color = buttonCtrl.BackColor
        ColorDialog1.ShowDialog()
        buttonCtrl.BackColor = ColorDialog1.Color
    End Sub

    ''' <summary>
    ''' Loads the saved options, each read with a blank default. Values that are not recognised
    ''' leave the designer defaults in place. An exception outside the colour blocks skips every
    ''' later setting.
    ''' </summary>
    Private Sub PopulateFromXML()
        Dim Red As Integer
        Dim vColors() As String
        Dim Green As Integer
        Dim Blue As Integer
        Dim typeColor As Color
        Dim lIndex As Integer
        Dim strProp As String
        Dim valObj As Object
        Try
            txtChartTitle.Text = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "Header", "")
            strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "PlotChart", "")
            valObj = strProp
            ' Only exactly "1" or "0", after trimming, changes the checkbox. Any other value keeps
            ' its current state.
            Select Case Trim(valObj)
                Case "1"
                    chkChart.Checked = True
                Case "0"
                    chkChart.Checked = False
                Case Else
            End Select

            strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "VisualizeMap", "")
            valObj = strProp
            Select Case Trim(valObj)
                Case "1"
                    chkMap.Checked = True
                Case "0"
                    chkMap.Checked = False
                Case Else

            End Select

            ' "1" chooses radUpdateAllLegend and "0" chooses radDonotUpdate. Anything else leaves
            ' both as designed.
            strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "UpdateLegend", "")
            valObj = strProp
            Select Case Trim(valObj)
                Case "1"
                    radUpdateAllLegend.Checked = True
                Case "0"
                    radDonotUpdate.Checked = True
            End Select

            strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "ClassificationMethod", "")
            valObj = strProp
            ' A blank method falls back to a fixed default text. Any other text is copied without
            ' being checked against the combo's entries.
            If Trim(valObj) = "" Then
                valObj = "Natural Breaks (Jenks)"
            End If
            cboClassMethod.Text = valObj

            strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "BreakCount", "")
            valObj = strProp
            ' Non-numeric text is ignored. Int truncates, so "5.7" gives 5, and values of zero or
            ' below are ignored.
            If IsNumeric(valObj) Then
                If Int(valObj) > 0 Then
                    cboClasses.Text = Int(valObj)
                End If
            End If

            Try
                ' -1 marks each component as unread, so a failed parse drops into the default
                ' colour below.
                Red = -1 : Green = -1 : Blue = -1
                strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "StartColor", "")
                valObj = strProp
                lIndex = 0
                lIndex = ApConfig.apProgMgr.pUtilsSup.StringParser(valObj, ",", vColors)
                ' Only a parser result of 3 lets the three parts be read. For example "12,34"
                ' keeps all three at -1 and gives the default colour.
                If lIndex = 3 Then
                    If IsNumeric(vColors(0)) Then
                        Red = Int(vColors(0))
                    End If
                    If IsNumeric(vColors(1)) Then
                        Green = Int(vColors(1))
                    End If
                    If IsNumeric(vColors(2)) Then
                        Blue = Int(vColors(2))
                    End If
                End If
                ' Any component outside 0..255, for example "300,0,0", replaces the whole colour
                ' with the default. The start default is green.
                If 0 <= Red And Red <= 255 And 0 <= Green And Green <= 255 And 0 <= Blue And Blue <= 255 Then
                Else
                    Red = 0 : Green = 255 : Blue = 0
                End If
                typeColor = Nothing
                btnColor1.BackColor = System.Drawing.Color.FromArgb(Red, Green, Blue)
            Catch ex As Exception
            End Try

            ' Each colour has its own Try, so a failure here only affects this colour. The middle
            ' default is yellow.
            Try
                Red = -1 : Green = -1 : Blue = -1
                strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "MiddleColor", "")
                valObj = strProp
                lIndex = 0
                lIndex = ApConfig.apProgMgr.pUtilsSup.StringParser(valObj, ",", vColors)
                If lIndex = 3 Then
                    If IsNumeric(vColors(0)) Then
                        Red = Int(vColors(0))
                    End If
                    If IsNumeric(vColors(1)) Then
                        Green = Int(vColors(1))
                    End If
                    If IsNumeric(vColors(2)) Then
                        Blue = Int(vColors(2))
                    End If
                End If
                If 0 <= Red And Red <= 255 And 0 <= Green And Green <= 255 And 0 <= Blue And Blue <= 255 Then
                Else
                    Red = 255 : Green = 255 : Blue = 0
                End If
                typeColor = Nothing
                btnColor3.BackColor = System.Drawing.Color.FromArgb(Red, Green, Blue)
            Catch ex As Exception
            End Try

            ' The end colour is read the same way and goes to btnColor2. Its default is red.
            Try
                Red = -1 : Green = -1 : Blue = -1
                strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "EndColor", "")
                valObj = strProp
                lIndex = 0
                lIndex = ApConfig.apProgMgr.pUtilsSup.StringParser(valObj, ",", vColors)
                If lIndex = 3 Then
                    If IsNumeric(vColors(0)) Then
                        Red = Int(vColors(0))
                    End If
                    If IsNumeric(vColors(1)) Then
                        Green = Int(vColors(1))
                    End If
                    If IsNumeric(vColors(2)) Then
                        Blue = Int(vColors(2))
                    End If
                End If
                If 0 <= Red And Red <= 255 And 0 <= Green And Green <= 255 And 0 <= Blue And Blue <= 255 Then
                Else
                    Red = 255 : Green = 0 : Blue = 0
                End If
                typeColor = Nothing
                btnColor2.BackColor = System.Drawing.Color.FromArgb(Red, Green, Blue)
            Catch ex As Exception
            End Try

            ' Follows the same "1"/"0" rule as the checkboxes above.
            strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "DisplayBackgroundRange", "")
            valObj = strProp
            Select Case Trim(valObj)
                Case "1"
                    chkRange.Checked = True
                Case "0"
                    chkRange.Checked = False
            End Select

            strProp = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MiviBex", "DisplayValueAs", "")
            valObj = strProp

            ' The match ignores case and surrounding spaces. "value" selects radTotal, "percent"
            ' selects radPct, and anything else leaves the radio buttons as designed.
            Select Case Trim(UCase(valObj))
                Case "VALUE"
                    radTotal.Checked = True
                Case Else
                    Select Case Trim(UCase(valObj))
                        Case "PERCENT"
                            radPct.Checked = True
                    End Select
            End Select

        Catch ex As Exception

        End Try
    End Sub

End Class
