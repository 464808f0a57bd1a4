' Builds a Task Assistant StepInfo from the current ArcMap session: the edit template or the edit
' task and target layer, the snapping settings, the focus map's layers with their visibility,
' selectability, snap flags and TOC highlight, and the active tool. CreateStepFromEnvironment
' drives the whole capture. It walks the map's top-level layers through the recursive AddLayer,
' which fills a shared layer list and name collection. HighlightLayer then marks the entries
' matching the TOC selection, and the list is wrapped into StepLayerInfo. Failures are passed to
' the overridable Log and LogException instead of being thrown.
Imports System.Collections.Specialized
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports Esri.Apf.ArcGIS.Framework
Imports Esri.Apf.ArcGIS.Editing
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports Esri.Apf.Windows.WinForms
Imports Esri.Apf.Common.ComInterop
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports Esri.Apf.Common.Logging

Public Class CreateStepFromMxd
    ''' <summary>
    ''' Wraps the IApplication given to the constructor; every later access to the application,
    ''' focus map and document goes through it.
    ''' </summary>
    Private mpApp As Esri.Apf.ArcGIS.Framework.AppHelper

    Public Sub New(ByVal ipApp As IApplication)
        mpApp = New Esri.Apf.ArcGIS.Framework.AppHelper(ipApp)
    End Sub


    ''' <summary>
    ''' Returns a step filled with whatever state could be read; an exception in the main block is
    ''' logged and the partly filled step is still returned. bUsingEditTemplates chooses between
    ''' recording the edit template and recording the edit task plus target layer.
    ''' bUsingClassicSnapping chooses between recording snap agents and recording the snap menu
    ''' commands listed in configuration.
    ''' </summary>
    Public Function CreateStepFromEnvironment(ByVal bUsingEditTemplates As Boolean, ByVal bUsingClassicSnapping As Boolean) As StepInfo


        ' Set when the active tool matches a configured construction tool, so that tool is stored
        ' on the template and is not recorded again later as a plain command.
        Dim bCurrentToolIsATemplate As Boolean = False
        Dim ipMap As IMap
        Dim list As IList
        Dim epBaseEditor As BaseEditor
        Dim mpCmdItems As ManipulateCommandItems

        Dim newStep As New StepInfo
        newStep.Name = My.Resources.sNewMXDStep
        newStep.Description.Description = My.Resources.sNewMXDStepDesc

        epBaseEditor = New BaseEditor(mpApp.Application)
        Dim mpSnapping As New Esri.Apf.ArcGIS.Editing.Snapping(mpApp.Application)
        mpCmdItems = New ManipulateCommandItems(mpApp.Application)

        ipMap = mpApp.FocusMap  ' get the map in focus

        Try
            ' Held true while the capture runs and reset in Finally, so the step leaves this
            ' method with it false even after an error.
            newStep.ForceProperties = True

            ' log the starting environment to the step
            ' first log the editing
            ' the only thing I can see that is useful w/o setting anything else is a layer and whether it's
            ' in or out of edit mode - everything else can be set.
            ' what layers are editable?
            ' are there multiple layers?
            ' is 1 selected?

            Dim template As StepTemplateInfo
            ' Template, edit task and classic snap agent state are only recorded inside an edit
            ' session; outside one, those parts of the step keep whatever StepInfo starts with.
            If epBaseEditor.IsEditing Then
                If bUsingEditTemplates Then
                    Dim ipEditor As IEditor3 = epBaseEditor.Editor
                    ' With no current template nothing template-related is stored, even when a
                    ' tool is active.
                    If Not ipEditor.CurrentTemplate Is Nothing Then
                        Dim ipTemplateItem As IEditTemplate = ipEditor.CurrentTemplate

                        template = New StepTemplateInfo(ipMap.Name, ipTemplateItem.Layer.Name, ipTemplateItem.Name)

                        If Not mpApp.Application.CurrentTool Is Nothing Then
                            Dim ipCurrentTool As ICommandItem = mpApp.Application.CurrentTool
                            Dim CLSID As ESRI.ArcGIS.esriSystem.UID = ipCurrentTool.ID

                            ' Configured GUIDs are compared after being wrapped in braces and
                            ' lower-cased, so a configured X matches a tool UID of {x}. Each match
                            ' overwrites ConstructionTool, so if duplicates match, the last one
                            ' wins.
                            list = StepConfiguration.Instance.GetAllConstructionTools
                            For Each item As ConstructionToolItemConfig In list
                                Dim sGuid As String = "{" & item.msGuid & "}"
                                If sGuid.ToLower.CompareTo(CLSID.Value.ToString.ToLower) = 0 Then
                                    Dim pItem As New ConstructionToolItem(item.msGuid)
                                    template.ConstructionTool = pItem
                                    bCurrentToolIsATemplate = True
                                End If
                            Next
                        End If
                        newStep.TemplateItem = template
                    End If
                Else
                    ' Edit task model: records the current task's name and the target layer
                    ' together with its subtype.
                    Dim ipTask As IEditTask = epBaseEditor.Editor.CurrentTask
                    newStep.EditTask = ipTask.Name

                    Dim ipTargetLayer As ILayer = epBaseEditor.TargetLayer
                    Dim sSubtype As String = epBaseEditor.TargetLayerSubtype
                    Dim layer As New TargetLayerItem(ipTargetLayer.Name, sSubtype)
                    newStep.TargetLayer = layer
                End If


                ' Log the classic snapping
                If bUsingClassicSnapping Then
                    ' Every agent name known to MakeSnapAgent gets an entry, so the step describes
                    ' the full set and not only the active agents. A name is ON when the snapping
                    ' environment returns an agent for it and OFF when it returns Nothing.
                    Dim mak As New MakeSnapAgent
                    Dim snaps As IDictionary = mak.SnapAgents

                    For Each item As SnapAgentWrapper In snaps.Values
                        Dim snapAgent As ESRI.ArcGIS.Editor.ISnapAgent = mpSnapping.SnapAgent(item.Name)
                        If snapAgent Is Nothing Then
                            newStep.SnapAgents.SetSnapping(item.Name, StepInfo.enumChangeState.OFF)
                        Else
                            newStep.SnapAgents.SetSnapping(item.Name, StepInfo.enumChangeState.ON)
                        End If
                    Next
                End If
            End If

            ' Layer information is only gathered when there is a focus map; otherwise DataFrame
            ' and Layers stay unset.
            If ipMap Is Nothing = False Then
                newStep.DataFrame = ipMap.Name

                Dim doc As IMxDocument = mpApp.Document

                Dim i As Integer
                ' layerList collects LayerInfo entries in depth-first TOC order. listOfNames is
                ' shared across the recursion so that repeated names are skipped.
                Dim layerList As New ArrayList
                Dim listOfNames As New StringCollection
                For i = 0 To ipMap.LayerCount - 1
                    AddLayer(ipMap.Layer(i), layerList, listOfNames, epBaseEditor.IsEditing, mpSnapping, bUsingClassicSnapping)
                Next
                ' The TOC selection may be a single layer or an ISet of items, so both casts are
                ' tried and the one that fails is only logged. A single layer is highlighted by
                ' the first block and a multiple selection by the second.
                If Not doc.SelectedItem Is Nothing Then
                    ' check for single item
                    Try
                        Dim ipLayer As ILayer
                        ipLayer = doc.SelectedItem
                        HighlightLayer(ipLayer.Name, layerList)
                    Catch ex As Exception
                        LogException("Unable to get the highlighted item from the TOC: Not an ILayer: ", ex)
                    End Try
                    Try
                        Dim sel As ESRI.ArcGIS.esriSystem.ISet
                        sel = doc.SelectedItem
                        sel.Reset()
                        Dim o As Object
                        o = sel.Next
                        While Not o Is Nothing
                            Try
                                Dim ipLayer As ILayer
                                ipLayer = o
                                HighlightLayer(ipLayer.Name, layerList)
                            Catch ex As Exception
                                LogException("Unable to get the highlighted item from the ISet: Not an ILayer: ", ex)
                            End Try
                            o = sel.Next
                        End While
                    Catch ex As Exception
                        LogException("Unable to get the highlighted item in the TOC: Not an ISet: ", ex)
                    End Try
                End If

                Dim data As New Esri.Apf.Apps.TaskAssistantSDK.StepLayerInfo(newStep.DataFrame, layerList)

                newStep.Layers = data

            End If


            ' The active tool is recorded as a "ProgID;category;caption" string unless it is
            ' already stored as the template's construction tool. Commands stays unset if the
            ' ProgID lookup or the config construction throws.
            Dim cmds As New ArrayList

            ' Log the current tool
            If Not mpApp.Application.CurrentTool Is Nothing AndAlso Not bCurrentToolIsATemplate Then
                Dim ipCurrentTool As ICommandItem = mpApp.Application.CurrentTool
                Try
                    Dim sProgID As String = ProgIdFromCLSID(ipCurrentTool.ID.Value)
                    Dim cmd As New ArcCommandItemConfig(sProgID & ";" & ipCurrentTool.Category & ";" & ipCurrentTool.Caption)
                    cmds.Add(cmd)
                    Dim pList As New StepCmdInfo(cmds)
                    newStep.Commands = pList
                Catch ex As Exception
                    LogException("CreateStepFromEnvironment, unable to set current tool: ", ex)
                End Try
            End If


            ' Log the enabled state of the snapmenu based on the list in the config file
            If bUsingClassicSnapping = False Then
                ' Snap menu model: each configured snap command that the application can find has
                ' its checked state saved under the configured caption. Commands that cannot be
                ' found are left out of the step.
                list = StepConfiguration.Instance.GetAllSnapCmds()

                For Each item As SnapCommandItemConfig In list
                    Dim pCmdItem As ICommandItem = mpCmdItems.GetCommandItem(item.msGuid)
                    If Not pCmdItem Is Nothing Then
                        If pCmdItem.Command.Checked Then
                            newStep.SnapCommands.SetSnapping(item.msCaption, StepInfo.enumChangeState.ON)
                        Else
                            newStep.SnapCommands.SetSnapping(item.msCaption, StepInfo.enumChangeState.OFF)
                        End If
                    End If
                    pCmdItem = Nothing
                Next
            End If

        Catch ex As Exception
            LogException("CreateStepFromEnvironment: ", ex)
        Finally
            ' Runs on success and failure alike; it drops the helper references, and the step is
            ' returned afterwards either way.
            newStep.ForceProperties = False
            epBaseEditor = Nothing
            mpSnapping = Nothing
            mpCmdItems = Nothing
        End Try

        Return newStep
    End Function

    ''' <summary>
    ''' Appends a LayerInfo for ipLayer, then recurses into the layer's children if it is a
    ''' composite, so each group comes before its members. A layer whose name was already seen is
    ''' skipped together with its whole subtree, so only the first layer of a given name is
    ''' recorded. Every entry starts with TOCHighlight OFF, and HighlightLayer may later switch it
    ''' on.
    ''' </summary>
    Private Sub AddLayer(ByVal ipLayer As ILayer, ByVal layerList As ArrayList, ByVal layerNames As StringCollection, ByVal bIsEditing As Boolean, ByVal snap As Snapping, ByVal bUsingClassicSnapping As Boolean)
        ' for classic snapping
        ' loop through the datasource
        ' when editing, log the vertex/edge/end status of the layer if it's a polygon or line type
        ' when not editing, log the status of the layer
        If layerNames.Contains(ipLayer.Name) = True Then Return ' skip duplicate layers
        Dim mpCurrentLayer As New Esri.Apf.Apps.TaskAssistantSDK.LayerInfo(ipLayer.Name)

        If ipLayer.Visible = True Then
            mpCurrentLayer.Visibility = StepInfo.enumChangeState.ON
        Else
            mpCurrentLayer.Visibility = StepInfo.enumChangeState.OFF
        End If
        mpCurrentLayer.TOCHighlight = StepInfo.enumChangeState.OFF

        ' A layer that is not a feature layer fails this cast; the failure is logged and the layer
        ' is still added with only its visibility and highlight set.
        Try
            Dim ipFLayer As IFeatureLayer
            ipFLayer = ipLayer
            If ipFLayer.Selectable Then
                mpCurrentLayer.Selectable = StepInfo.enumChangeState.ON
            Else
                mpCurrentLayer.Selectable = StepInfo.enumChangeState.OFF
            End If

            If bIsEditing And bUsingClassicSnapping Then
                Dim bEdge, bEnd, bIsVertexSnapping As Boolean
                ' Vertex, edge and end are only written when editing with classic snapping;
                ' otherwise they keep LayerInfo's defaults. The return value decides whether the
                ' reported flags are used or all three are forced OFF.
                Dim bHasSnapAgent As Boolean = snap.FeatureSnapAgentProperties(ipFLayer, bIsVertexSnapping, bEdge, bEnd)
                If bHasSnapAgent Then
                    If bIsVertexSnapping Then
                        mpCurrentLayer.Vertex = StepInfo.enumChangeState.ON
                    Else
                        mpCurrentLayer.Vertex = StepInfo.enumChangeState.OFF
                    End If
                    If bEdge Then
                        mpCurrentLayer.Edge = StepInfo.enumChangeState.ON
                    Else
                        mpCurrentLayer.Edge = StepInfo.enumChangeState.OFF
                    End If
                    If bEnd Then
                        mpCurrentLayer.End = StepInfo.enumChangeState.ON
                    Else
                        mpCurrentLayer.End = StepInfo.enumChangeState.OFF
                    End If
                Else
                    ' done as a catch all to default the values
                    mpCurrentLayer.Vertex = StepInfo.enumChangeState.OFF
                    mpCurrentLayer.Edge = StepInfo.enumChangeState.OFF
                    mpCurrentLayer.End = StepInfo.enumChangeState.OFF
                    Log("No feature snapagent found for layer " & ipLayer.Name)
                End If
            End If
        Catch ex As Exception
            LogException("AddLayer, checking for IFeatureLayer: ", ex)
        End Try

        ' The entry is added before the recursion so a group precedes its children, and its name
        ' is registered so later duplicates are skipped.
        layerList.Add(mpCurrentLayer)
        layerNames.Add(mpCurrentLayer.Name)

        ' go for the next recurssion
        Dim i As Integer
        ' Layers that are not composites throw on this cast; that failure is logged, and it is
        ' where the recursion stops at leaf layers.
        Try
            Dim ipGroupLayer As ICompositeLayer
            ipGroupLayer = ipLayer
            For i = 0 To ipGroupLayer.Count - 1
                ' add each layer in the composite layer recursively
                AddLayer(ipGroupLayer.Layer(i), layerList, layerNames, bIsEditing, snap, bUsingClassicSnapping)
            Next
        Catch ex As Exception
            LogException("AddLayer, checking for ICompositeLayer: ", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets TOCHighlight ON for every entry whose name equals strLayerName ignoring case, so names
    ''' that differ only in case are all highlighted. A name that is not in the list changes
    ''' nothing.
    ''' </summary>
    Private Sub HighlightLayer(ByVal strLayerName As String, ByVal layerlist As ArrayList)
        ' be pretty dumb about this - highlight every layer whose name matches
        Dim i As Integer
        Dim layer As Esri.Apf.Apps.TaskAssistantSDK.LayerInfo
        For i = 0 To layerlist.Count - 1
            layer = layerlist(i)
            If layer.Name.ToLower.CompareTo(strLayerName.ToLower) = 0 Then
                layer.TOCHighlight = StepInfo.enumChangeState.ON
            End If
        Next
    End Sub

    ''' <summary>
    ''' Overridable so that a subclass can redirect the messages; by default both methods write to
    ''' the shared default logger.
    ''' </summary>
    Protected Overridable Sub Log(ByVal sMsg As String)
        NewLogger.DefaultLogger.Log(sMsg)
    End Sub

    Protected Overridable Sub LogException(ByVal sMsg As String, ByVal ex As Exception)
        NewLogger.DefaultLogger.LogException(sMsg, ex)
    End Sub

End Class
