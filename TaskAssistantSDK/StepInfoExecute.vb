' Applies the map state that a workflow step describes in ArcMap, or checks the map against it.
' The TaskAssistant's ExecuteStep event leads to Execute. Execute focuses the step's data frame
' and sets layer visibility, selectability and TOC highlight. While an edit session is open it
' also sets the template or edit task, the target layer and snapping, and it runs the step's
' commands last. AfterStepSelected leads to Evaluate when the workflow evaluates steps. Nothing
' runs until ArcMapHasStarted stores the application, and both paths resolve layer names through
' FindLayers under the instance's search options.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports Esri.Apf.ArcGIS.Editing

''' <summary>
''' Applies a step to the host's map when the workflow tree asks for it: focus map, layers, edit
''' task or template and tool, target layer, snapping and commands. With EvaluateSteps on, a
''' selected step is compared with the map instead and gets its status from that.
''' </summary>
Public Class StepInfoExecute
    ''' <summary>
    ''' Component category whose classes CreateInCategory creates one by one to find the edit task a
    ''' step names.
    ''' </summary>
    Private Const EditTaskCategory As String = "{58122E50-D89C-11D2-9F25-00C04F6BC979}"
    ''' <summary>
    ''' Component category searched in the same way for a classic snap agent with a given name.
    ''' </summary>
    Private Const SnapAgentCategory As String = "{5844F9F6-DC03-11D2-9F26-00C04F6BC979}"

    ''' <summary>
    ''' WithEvents ties this instance to ExecuteStep and AfterStepSelected of whichever
    ''' TaskAssistant is assigned, so assigning a new one through the property moves the handlers to
    ''' it.
    ''' </summary>
    Private WithEvents mTaskAssistant As TaskAssistant
    ''' <summary>
    ''' Stays Nothing until ArcMapHasStarted; until then Execute returns False and AfterStepSelected
    ''' skips evaluation.
    ''' </summary>
    Private mApp As IApplication

    Public Event StepExecuted(ByVal sender As Object, ByVal e As StepEventArgs)
    Public Event StepEvaluated(ByVal sender As Object, ByVal e As StepEventArgs)

    Public Property TaskAssistant As TaskAssistant
        Get
            Return mTaskAssistant
        End Get
        Set(ByVal value As TaskAssistant)
            mTaskAssistant = value
        End Set
    End Property

    Public Property Host As ITaskAssistantControlHost
    ''' <summary>
    ''' False by default, so Execute does nothing until the host turns it on.
    ''' </summary>
    Public Property ExecuteSteps As Boolean
    Public Property FirstSearchOption As enumLayerSearchOption = enumLayerSearchOption.LayerName
    Public Property SecondSearchOption As enumLayerSearchOption = enumLayerSearchOption.DatasetName
    ''' <summary>
    ''' FirstMatch trims FindLayers to one layer; any other value keeps every match.
    ''' </summary>
    Public Property SearchResults As enumLayerSearchResults = enumLayerSearchResults.FirstMatch

    Public Sub ArcMapHasStarted(ByVal ipApp As IApplication)
        mApp = ipApp
    End Sub

    Private Sub mTaskAssistant_ExecuteStep(ByVal sender As Object, ByVal e As StepEventArgs) Handles mTaskAssistant.ExecuteStep
        Execute(e.StepInfo)
    End Sub

    Private Sub mTaskAssistant_AfterStepSelected(ByVal sender As Object, ByVal e As StepEventArgs) Handles mTaskAssistant.AfterStepSelected
        ' Evaluate reads mApp.Document, so it is only reached once ArcMapHasStarted has set the
        ' application.
        If mApp IsNot Nothing AndAlso mTaskAssistant.EvaluateSteps Then Evaluate(e.StepInfo)
    End Sub

    ''' <summary>
    ''' Applies the step and raises StepExecuted; True when it ran. Nothing runs while ExecuteSteps
    ''' is off, for a complete step when the workflow locks steps, or when the workflow enforces the
    ''' step order and a step before it is not complete.
    ''' </summary>
    Public Function Execute(ByVal ipStep As StepInfo) As Boolean
        If mApp Is Nothing OrElse Not ExecuteSteps Then Return False
        If mTaskAssistant.LockSteps AndAlso ipStep.Status = StepInfo.enumStepStatus.Complete Then Return False
        ' Example: with the order enforced and StepsBefore returning A and B for step C, C runs
        ' only when both A and B are Complete.
        If mTaskAssistant.EnforceStepOrder AndAlso mTaskAssistant.StepsBefore(ipStep).Any(Function(s) s.Status <> StepInfo.enumStepStatus.Complete) Then Return False

        Dim doc As IMxDocument = CType(mApp.Document, IMxDocument)
        ' When no map carries the step's name, FindMap returns Nothing and the current focus map
        ' stays.
        Dim map As IMap = FindMap(doc, ipStep.DataFrame)
        If map IsNot Nothing Then doc.FocusMap = map
        ' Read again so the rest works on whichever map is focused, even when the step names none.
        map = doc.FocusMap
        Dim editor As New BaseEditor(mApp)
        ' Layer settings apply with or without an edit session; template, task and target layer
        ' only while editing.
        If map IsNot Nothing Then
            ApplyLayers(doc, map, ipStep, editor)
            If editor.IsEditing Then ApplyEditing(map, ipStep, editor)
        End If
        If editor.IsEditing Then ApplySnapping(ipStep, editor)
        ' Commands run after ApplyEditing, so a tool they set replaces the construction tool
        ' chosen there.
        RunCommands(ipStep)
        RaiseEvent StepExecuted(Me, New StepEventArgs(ipStep))
        Return True
    End Function

    ''' <summary>Complete when the focus map and the layers' visibility and selectability are as the step sets them.</summary>
    Public Sub Evaluate(ByVal ipStep As StepInfo)
        Dim doc As IMxDocument = CType(mApp.Document, IMxDocument)
        ' A step with no data frame name matches any focus map; otherwise the focused map's name
        ' must equal it.
        Dim bMatches As Boolean = String.IsNullOrEmpty(ipStep.DataFrame) OrElse (doc.FocusMap IsNot Nothing AndAlso doc.FocusMap.Name = ipStep.DataFrame)
        If bMatches AndAlso doc.FocusMap IsNot Nothing Then
            For Each info As LayerInfo In ipStep.Layers.Layers
                For Each ipLayer As ILayer In FindLayers(doc.FocusMap, info.Name)
                    Dim fl As IFeatureLayer = TryCast(ipLayer, IFeatureLayer)
                    ' Selectable is only checked on feature layers, and layers the search does not
                    ' find are not checked at all; one mismatching layer fails the whole step.
                    If Not Matches(info.Visibility, ipLayer.Visible) OrElse (fl IsNot Nothing AndAlso Not Matches(info.Selectable, fl.Selectable)) Then bMatches = False
                Next
            Next
        End If
        ' There is no in-between status: the step becomes Complete or NotStarted, overwriting
        ' whatever it had.
        ipStep.Status = If(bMatches, StepInfo.enumStepStatus.Complete, StepInfo.enumStepStatus.NotStarted)
        RaiseEvent StepEvaluated(Me, New StepEventArgs(ipStep))
    End Sub

    Private Shared Function Matches(ByVal eState As StepInfo.enumChangeState, ByVal bValue As Boolean) As Boolean
        ' Unset always matches; ON must meet True and any other state False, so Matches(OFF, True)
        ' is False.
        Return eState = StepInfo.enumChangeState.Unset OrElse (eState = StepInfo.enumChangeState.ON) = bValue
    End Function

    Private Shared Function FindMap(ByVal doc As IMxDocument, ByVal sName As String) As IMap
        ' The first map whose name is equal wins.
        For i As Integer = 0 To doc.Maps.Count - 1
            If doc.Maps(i).Name = sName Then Return doc.Maps(i)
        Next
        Return Nothing
    End Function

    ''' <summary>The layers named sName: by the first search option, by the second when none is found; the first or all of them.</summary>
    Public Function FindLayers(ByVal map As IMap, ByVal sName As String) As List(Of ILayer)
        Dim all As New List(Of ILayer)
        ' A Nothing UID with recursive True lists every layer, including those inside group
        ' layers.
        Dim layers As IEnumLayer = map.Layers(Nothing, True)
        layers.Reset()
        Dim ipLayer As ILayer = layers.Next()
        Do Until ipLayer Is Nothing
            all.Add(ipLayer)
            ipLayer = layers.Next()
        Loop
        Dim found As List(Of ILayer) = all.Where(Function(l) NameMatches(l, sName, FirstSearchOption)).ToList()
        If found.Count = 0 Then found = all.Where(Function(l) NameMatches(l, sName, SecondSearchOption)).ToList()
        ' Example: with LayerName then DatasetName and FirstMatch, a name matching no layer name
        ' but the feature class of two layers returns only the first of those two in map order.
        If SearchResults = enumLayerSearchResults.FirstMatch Then found = found.Take(1).ToList()
        Return found
    End Function

    Private Shared Function NameMatches(ByVal ipLayer As ILayer, ByVal sName As String, ByVal eOption As enumLayerSearchOption) As Boolean
        Select Case eOption
            Case enumLayerSearchOption.LayerName
                ' The True argument makes the comparison ignore case.
                Return String.Compare(ipLayer.Name, sName, True) = 0
            Case enumLayerSearchOption.DatasetName
                Dim fl As IFeatureLayer = TryCast(ipLayer, IFeatureLayer)
                ' Non-feature layers, and feature layers whose feature class is not an IDataset,
                ' never match by dataset name.
                Dim ds As ESRI.ArcGIS.Geodatabase.IDataset = If(fl Is Nothing, Nothing, TryCast(fl.FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset))
                Return ds IsNot Nothing AndAlso String.Compare(ds.Name, sName, True) = 0
            Case Else
                Return False
        End Select
    End Function

    Private Sub ApplyLayers(ByVal doc As IMxDocument, ByVal map As IMap, ByVal ipStep As StepInfo, ByVal editor As BaseEditor)
        Dim highlighted As New List(Of ILayer)
        ' Tracks whether any layer sets TOC highlight at all; when none does, the document's
        ' selection is left alone.
        Dim bHighlightSet As Boolean = False
        For Each info As LayerInfo In ipStep.Layers.Layers
            For Each ipLayer As ILayer In FindLayers(map, info.Name)
                If info.Visibility <> StepInfo.enumChangeState.Unset Then ipLayer.Visible = (info.Visibility = StepInfo.enumChangeState.ON)
                Dim fl As IFeatureLayer = TryCast(ipLayer, IFeatureLayer)
                If fl IsNot Nothing Then
                    If info.Selectable <> StepInfo.enumChangeState.Unset Then fl.Selectable = (info.Selectable = StepInfo.enumChangeState.ON)
                    ' Per-layer snap options are set only while editing with classic snapping on.
                    If editor.IsEditing AndAlso Host IsNot Nothing AndAlso Host.UsingClassicSnapping() Then ApplyFeatureSnapping(fl, info, editor)
                End If
                If info.TOCHighlight <> StepInfo.enumChangeState.Unset Then bHighlightSet = True
                If info.TOCHighlight = StepInfo.enumChangeState.ON Then highlighted.Add(ipLayer)
            Next
        Next
        If Not bHighlightSet Then Return
        ' One layer is selected directly and several go in as a set; when highlight is set but no
        ' layer is ON, the selection is cleared.
        If highlighted.Count = 1 Then
            doc.SelectedItem = highlighted(0)
        ElseIf highlighted.Count > 1 Then
            Dim items As New SetClass
            highlighted.ForEach(Sub(l) items.Add(l))
            doc.SelectedItem = items
        Else
            doc.SelectedItem = Nothing
        End If
    End Sub

    ''' <summary>Sets the vertex, edge and end snapping of the layer's feature snap agent, adding one when the step switches one on.</summary>
    Private Shared Sub ApplyFeatureSnapping(ByVal fl As IFeatureLayer, ByVal info As LayerInfo, ByVal editor As BaseEditor)
        ' Same order as the Vertex, Edge and End assignments below.
        Dim flags() As StepInfo.enumChangeState = {info.Vertex, info.Edge, info.End}
        If flags.All(Function(f) f = StepInfo.enumChangeState.Unset) Then Return
        Dim env As ISnapEnvironment = CType(editor.Editor, ISnapEnvironment)
        Dim agent As IFeatureSnapAgent = Nothing
        ' Agents are matched by feature class identity; when several share it, the last one found
        ' is used.
        For i As Integer = 0 To env.SnapAgentCount - 1
            Dim fa As IFeatureSnapAgent = TryCast(env.SnapAgent(i), IFeatureSnapAgent)
            If fa IsNot Nothing AndAlso fa.FeatureClass Is fl.FeatureClass Then agent = fa
        Next
        If agent Is Nothing Then
            ' Without an existing agent, a step that only turns options off or leaves them unset
            ' creates nothing.
            If Not flags.Contains(StepInfo.enumChangeState.ON) Then Return
            agent = New FeatureSnapAgent With {.FeatureClass = fl.FeatureClass}
            env.AddSnapAgent(agent)
        End If
        If info.Vertex <> StepInfo.enumChangeState.Unset Then agent.Vertex = (info.Vertex = StepInfo.enumChangeState.ON)
        If info.Edge <> StepInfo.enumChangeState.Unset Then agent.Edge = (info.Edge = StepInfo.enumChangeState.ON)
        If info.End <> StepInfo.enumChangeState.Unset Then agent.End = (info.End = StepInfo.enumChangeState.ON)
    End Sub

    ''' <summary>With edit templates: the template and its construction tool; else the edit task and the target layer.</summary>
    Private Sub ApplyEditing(ByVal map As IMap, ByVal ipStep As StepInfo, ByVal editor As BaseEditor)
        If Host IsNot Nothing AndAlso Host.UsingEditTemplates() Then
            ' A step without a template item, or one whose template is not found, leaves template
            ' and tool as they are.
            If ipStep.TemplateItem Is Nothing Then Return
            Dim template As IEditTemplate = FindTemplate(map, ipStep.TemplateItem)
            If template Is Nothing Then Return
            editor.Editor.CurrentTemplate = template
            ' The step's own construction tool takes precedence; otherwise the template's default
            ' tool UID is used.
            Dim sTool As String = If(ipStep.TemplateItem.ConstructionTool Is Nothing, template.Tool.Value.ToString(), ipStep.TemplateItem.ConstructionTool.Guid)
            Dim tool As ICommandItem = FindCommand(sTool, 1)
            If tool IsNot Nothing Then mApp.CurrentTool = tool
        Else
            If Not String.IsNullOrEmpty(ipStep.EditTask) Then
                Dim task As IEditTask = CreateInCategory(Of IEditTask)(EditTaskCategory, Function(t) t.Name = ipStep.EditTask)
                If task IsNot Nothing Then editor.Editor.CurrentTask = task
            End If
            If ipStep.TargetLayer IsNot Nothing Then
                ' Only a feature layer can be the target, and the first one the search returns is
                ' used.
                Dim fl As IFeatureLayer = FindLayers(map, ipStep.TargetLayer.LayerName).OfType(Of IFeatureLayer).FirstOrDefault()
                If fl Is Nothing Then Return
                ' When no subtype has the step's subtype name, FirstOrDefault yields code 0.
                Dim iSubtype As Integer = (From st In New Esri.Apf.ArcGIS.FeatureLayerHelper(fl).LayerSubtypes.Values.Cast(Of Esri.Apf.ArcGIS.LayerSubtype)
                                           Where st.SubtypeName = ipStep.TargetLayer.Subtype Select st.SubtypeCode).FirstOrDefault()
                CType(editor.Editor, IEditLayers).SetCurrentLayer(fl, iSubtype)
            End If
        End If
    End Sub

    Private Function FindTemplate(ByVal map As IMap, ByVal item As StepTemplateInfo) As IEditTemplate
        ' Layers matching the template's layer name are searched through each extension that
        ' manages edit templates; the first template with the exact name is returned.
        For Each ipLayer As ILayer In FindLayers(map, item.Layer)
            Dim exts As ILayerExtensions = TryCast(ipLayer, ILayerExtensions)
            If exts Is Nothing Then Continue For
            For i As Integer = 0 To exts.ExtensionCount - 1
                Dim etm As IEditTemplateManager = TryCast(exts.Extension(i), IEditTemplateManager)
                If etm Is Nothing Then Continue For
                For j As Integer = 0 To etm.Count - 1
                    If etm.EditTemplate(j).Name = item.Template Then Return etm.EditTemplate(j)
                Next
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>Classic snap agents are added or removed; snap commands are clicked when their check state differs.</summary>
    Private Sub ApplySnapping(ByVal ipStep As StepInfo, ByVal editor As BaseEditor)
        If Host IsNot Nothing AndAlso Host.UsingClassicSnapping() Then
            Dim env As ISnapEnvironment = CType(editor.Editor, ISnapEnvironment)
            For Each sName As String In ipStep.SnapAgents.Names
                ' Collects every index of agents with this name, so duplicates are all removed
                ' when snapping is switched off.
                Dim indexes As List(Of Integer) = Enumerable.Range(0, env.SnapAgentCount).Where(Function(i) env.SnapAgent(i).Name = sName).ToList()
                If ipStep.SnapAgents.GetSnapping(sName) = StepInfo.enumChangeState.ON Then
                    ' An agent with this name is already present, so no second one is added.
                    If indexes.Count > 0 Then Continue For
                    Dim agent As ISnapAgent = CreateInCategory(Of ISnapAgent)(SnapAgentCategory, Function(a) a.Name = sName)
                    If agent IsNot Nothing Then env.AddSnapAgent(agent)
                Else
                    ' Any state but ON, Unset included, removes the agents; going from the highest
                    ' index down keeps lower indexes valid, e.g. agents at 3 then 1.
                    For Each i As Integer In Enumerable.Reverse(indexes)
                        env.RemoveSnapAgent(i)
                    Next
                End If
            Next
        Else
            For Each sCaption As String In ipStep.SnapCommands.Names
                ' Captions are looked up in the configured snap commands; an unknown caption is
                ' skipped.
                Dim config As SnapCommandItemConfig = StepConfiguration.Instance.GetAllSnapCmds.Cast(Of SnapCommandItemConfig).FirstOrDefault(Function(c) c.msCaption = sCaption)
                If config Is Nothing Then Continue For
                Dim item As ICommandItem = FindCommand(config.msGuid, 1)
                ' The command is only executed when its checked state differs from the wanted one;
                ' when they already agree nothing happens.
                If item IsNot Nothing AndAlso item.Command.Checked <> (ipStep.SnapCommands.GetSnapping(sCaption) = StepInfo.enumChangeState.ON) Then item.Execute()
            Next
        End If
    End Sub

    ''' <summary>A tool becomes the current tool; any other command is executed.</summary>
    Private Sub RunCommands(ByVal ipStep As StepInfo)
        If ipStep.Commands Is Nothing Then Return
        For Each cmd As ArcCommandItemConfig In ipStep.Commands.Commands
            ' A class id is used when present; otherwise the command's name is looked up.
            Dim item As ICommandItem = FindCommand(If(String.IsNullOrEmpty(cmd.msGuid), cmd.msName, cmd.msGuid), cmd.SubType)
            If item Is Nothing Then Continue For
            ' Commands run in list order, so a later tool replaces an earlier one as current tool.
            If item.Type = esriCommandTypes.esriCmdTypeTool Then
                mApp.CurrentTool = item
            Else
                item.Execute()
            End If
        Next
    End Sub

    ''' <summary>The command item of the document's command bars for a class id (braces optional) or ProgID.</summary>
    Private Function FindCommand(ByVal sId As String, ByVal iSubType As Integer) As ICommandItem
        Dim id As Guid
        ' A GUID string, with or without braces, is rewritten in braced form; any other value is
        ' kept as given.
        Dim uid As New UID With {.Value = If(Guid.TryParse(sId, id), "{" & id.ToString() & "}", sId), .SubType = iSubType}
        ' When the UID's value still does not read as a GUID, no search is made and Nothing is
        ' returned.
        If Not Guid.TryParse(uid.Value.ToString(), id) Then Return Nothing
        Return CType(mApp.Document, IDocument).CommandBars.Find(uid, False, False)
    End Function

    ''' <summary>Makes the classes of a component category until one of type T is the one wanted.</summary>
    Private Shared Function CreateInCategory(Of T As Class)(ByVal sCategory As String, ByVal isWanted As Func(Of T, Boolean)) As T
        ' CreateNext creates each class of the category in turn and returns Nothing when none are
        ' left.
        Dim factory As New CategoryFactory With {.CategoryID = New UID With {.Value = sCategory}}
        Dim o As Object = factory.CreateNext()
        Do Until o Is Nothing
            Dim item As T = TryCast(o, T)
            ' Stops at the first wanted instance; objects of other types are created and dropped.
            If item IsNot Nothing AndAlso isWanted(item) Then Return item
            o = factory.CreateNext()
        Loop
        Return Nothing
    End Function
End Class
