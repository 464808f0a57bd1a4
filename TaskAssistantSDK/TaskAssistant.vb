' Shows the open workflows as a two-level tree: each root node's Tag is a WorkflowItem, and each
' child's Tag is a StepInfo. Loading parses the XML into one root and its children. Every edit
' (adding, renaming or deleting a step, switch changes, label edits) sets the owning
' WorkflowItem's Changed flag, and WriteWorkflow writes the children back in tree order and clears
' it. "The current workflow" is resolved through SelectedNode and WorkflowNode each time it is
' read; while the tree is empty, the switches live in mNoWorkflow until AddNewStep copies them
' into a new root. Tree events are turned into the control's own events carrying the StepInfo, and
' Redraw applies the tooltip and step-state flags to each node.
Imports System.IO
Imports Esri.Apf.Common.Logging

''' <summary>
''' The workflow tree: one root node per open workflow and one node per step. It loads workflow
''' files (those that autoload with a document among them), writes a changed workflow when it is
''' closed, and raises the events the hosting window and StepInfoExecute act on.
''' </summary>
Public Class TaskAssistant
    Inherits UserControl

    Public Enum enumTAMode
        Editing
        ExecuteOnly
    End Enum

    Public Shared ReadOnly Property ApplicationName As String = "Task Assistant"

    ''' <summary>
    ''' HideSelection False keeps the selected step highlighted while focus is in the host window.
    ''' </summary>
    Private WithEvents mTree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
    ''' <summary>
    ''' Its Visible is CanChangeMode and its Checked mirrors Editing mode; clicks are handled in
    ''' mnuDesignMode_Click.
    ''' </summary>
    Private WithEvents mnuDesignMode As New MenuItem("Design mode")
    Private mMode As enumTAMode = enumTAMode.Editing
    ''' <summary>The switches while no workflow is open; a new workflow starts with them.</summary>
    Private mNoWorkflow As New WorkflowItem
    ''' <summary>
    ''' Both flags are read by Redraw, so changing them through ShowTooltips or ShowStepState
    ''' redraws every node; HideTooltips also needs mbShowTooltips to restore tooltips.
    ''' </summary>
    Private mbShowTooltips As Boolean
    Private mbShowStepState As Boolean

    Public Event RefreshConfiguration(ByVal sender As Object, ByVal e As EventArgs)
    Public Event BeforeStepSelected(ByVal sender As Object, ByVal e As StepEventArgs)
    Public Event AfterStepSelected(ByVal sender As Object, ByVal e As StepEventArgs)
    Public Event BeginLoadWorkflowFile(ByVal sender As Object, ByVal e As WorkflowEventArgs)
    Public Event EndLoadWorkflowFile(ByVal sender As Object, ByVal e As WorkflowEventArgs)
    Public Event BeginLoadWorkflowXML(ByVal sender As Object, ByVal e As WorkflowXMLEventArgs)
    Public Event EndLoadWorkflowXML(ByVal sender As Object, ByVal e As WorkflowXMLEventArgs)
    Public Event NewWorkflow(ByVal sender As Object, ByVal e As WorkflowEventArgs)
    Public Event ClosedWorkflow(ByVal sender As Object, ByVal e As WorkflowEventArgs)
    Public Event EndWriteWorkflowToFile(ByVal sender As Object, ByVal e As WorkflowEventArgs)
    Public Event ClearSteps(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DeleteStep(ByVal sender As Object, ByVal e As StepEventArgs)
    Public Event ChangeMode(ByVal sender As Object, ByVal e As EventArgs)
    Public Event StepLabelEdited(ByVal sender As Object, ByVal e As StepLabelEditEventArgs)
    Public Event AfterValidateNodes(ByVal sender As Object, ByVal e As ValidateWorkflowEventArgs)
    Public Event AfterResetNodes(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ShowStepHelp(ByVal sender As Object, ByVal e As StepEventArgs)
    ''' <summary>The user asks to execute a step (double-click or Enter); StepInfoExecute listens.</summary>
    Public Event ExecuteStep(ByVal sender As Object, ByVal e As StepEventArgs)

    ''' <summary>
    ''' LabelEdit starts True to match the default Editing mode, since the Mode setter is not run
    ''' here.
    ''' </summary>
    Public Sub New()
        Controls.Add(mTree)
        mTree.ContextMenu = New ContextMenu({mnuDesignMode})
        mTree.LabelEdit = True
    End Sub

#Region "Properties"
    Public Property HandleShortCutKeysManually As Boolean
    Public Property RunningInArcmap As Boolean
    Public Property ArcMapParentHwnd As Integer
    Public Property Host As ITaskAssistantControlHost
    ''' <summary>
    ''' Gates Log; when False nothing is written to the logger.
    ''' </summary>
    Public Property LogEvents As Boolean
    Public Property NodeStyles As String
    Public Property ShowAutoCheckOnSelectMenu As Boolean
    Public Property SupressEvents As Boolean

    ''' <summary>Whether the user may switch between Editing and ExecuteOnly (the tree's context menu).</summary>
    Public Property CanChangeMode As Boolean
        Get
            Return mnuDesignMode.Visible
        End Get
        Set(ByVal value As Boolean)
            mnuDesignMode.Visible = value
        End Set
    End Property

    Public Property Mode As enumTAMode
        Get
            Return mMode
        End Get
        Set(ByVal value As enumTAMode)
            ' LabelEdit is only on in Editing, so ExecuteOnly users cannot rename; the Delete key
            ' checks mMode separately. ChangeMode is raised even when the value is unchanged.
            mMode = value
            mTree.LabelEdit = (value = enumTAMode.Editing)
            mnuDesignMode.Checked = (value = enumTAMode.Editing)
            Log("ChangeMode " & value.ToString())
            RaiseEvent ChangeMode(Me, EventArgs.Empty)
        End Set
    End Property

    Public ReadOnly Property TreeView As TreeView
        Get
            Return mTree
        End Get
    End Property

    ''' <summary>The workflow of the selected node, else the last one opened; while none is open, the switches a new one starts with.</summary>
    Public ReadOnly Property WorkflowItem As WorkflowItem
        Get
            ' WorkflowNode maps a step to its parent and a root to itself; for example, with step
            ' 2 of the second workflow selected, the second root is used. With nothing selected
            ' and three roots, Nodes(2) is used; with an empty tree, mNoWorkflow.
            Dim root As TreeNode = WorkflowNode(SelectedNode())
            If root Is Nothing AndAlso mTree.Nodes.Count > 0 Then root = mTree.Nodes(mTree.Nodes.Count - 1)
            If root Is Nothing Then Return mNoWorkflow
            Return CType(root.Tag, WorkflowItem)
        End Get
    End Property

    Public ReadOnly Property WorkflowFile As String
        Get
            Return WorkflowItem.FileName
        End Get
    End Property

    Public Property LogSteps As Boolean
        Get
            Return WorkflowItem.LogHistory
        End Get
        Set(ByVal value As Boolean)
            ' The comparison is an argument, so it is evaluated against the old value before
            ' SetSwitch applies the change; setting the same value does not mark the workflow
            ' changed.
            SetSwitch(Sub(wf) wf.LogHistory = value, WorkflowItem.LogHistory <> value)
        End Set
    End Property

    Public Property LockSteps As Boolean
        Get
            Return WorkflowItem.LockSteps
        End Get
        Set(ByVal value As Boolean)
            SetSwitch(Sub(wf) wf.LockSteps = value, WorkflowItem.LockSteps <> value)
        End Set
    End Property

    Public Property EvaluateSteps As Boolean
        Get
            Return WorkflowItem.EvaluateSteps
        End Get
        Set(ByVal value As Boolean)
            SetSwitch(Sub(wf) wf.EvaluateSteps = value, WorkflowItem.EvaluateSteps <> value)
        End Set
    End Property

    Public Property EnforceStepOrder As Boolean
        Get
            Return WorkflowItem.EnforceStepOrder
        End Get
        Set(ByVal value As Boolean)
            SetSwitch(Sub(wf) wf.EnforceStepOrder = value, WorkflowItem.EnforceStepOrder <> value)
        End Set
    End Property

    ''' <summary>
    ''' WorkflowItem is resolved again on each use. mNoWorkflow is never marked Changed because it
    ''' is not a root in the tree and is never written.
    ''' </summary>
    Private Sub SetSwitch(ByVal change As Action(Of WorkflowItem), ByVal bChanged As Boolean)
        change(WorkflowItem)
        If bChanged AndAlso WorkflowItem IsNot mNoWorkflow Then WorkflowItem.Changed = True
    End Sub

    Public Property SelectedStep As StepInfo
        Get
            ' A selected workflow root gives Nothing, because its Tag is a WorkflowItem and
            ' TryCast fails.
            If SelectedNode() Is Nothing Then Return Nothing
            Return TryCast(SelectedNode().Tag, StepInfo)
        End Get
        Set(ByVal value As StepInfo)
            ' FindNode matches by CompareTo, so an equal but different StepInfo instance still
            ' selects the node; no match clears the selection.
            mTree.SelectedNode = If(value Is Nothing, Nothing, FindNode(value))
        End Set
    End Property

    ''' <summary>Shows each step's status as the check box of its node.</summary>
    Public WriteOnly Property ShowStepState As Boolean
        Set(ByVal value As Boolean)
            mbShowStepState = value
            ' When checkboxes are turned off, Redraw stops touching Checked, so old values stay
            ' hidden.
            mTree.CheckBoxes = value
            RedrawAll()
        End Set
    End Property

    ''' <summary>Shows each step's description as its node's tooltip.</summary>
    Public WriteOnly Property ShowTooltips As Boolean
        Set(ByVal value As Boolean)
            mbShowTooltips = value
            mTree.ShowNodeToolTips = value
            RedrawAll()
        End Set
    End Property

    Public ReadOnly Property CountSteps As Integer
        Get
            ' Counts steps across all open workflows, not only the current one.
            Return StepNodes().Count()
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>Prepares an empty tree in the current mode.</summary>
    Public Sub Init()
        ' Removes all workflows without prompting and without raising ClosedWorkflow, so unsaved
        ' changes are lost.
        mTree.Nodes.Clear()
        mTree.LabelEdit = (mMode = enumTAMode.Editing)
    End Sub

    ''' <summary>The folder workflows are read from: Data\Workflows in the install folder.</summary>
    Public Shared Function WorkflowFolder() As String
        ' If InstallDir is absent the path is relative ("Data\Workflows") and resolves against the
        ' current directory.
        Return Path.Combine(New TAMRegistryHelper().GetInstallPath(), "Data", "Workflows")
    End Function

    ''' <summary>
    ''' Loads every workflow of the workflow folder that names the document title among its
    ''' autoload documents (case ignored). A workflow file already open is loaded again only when
    ''' bReload is True.
    ''' </summary>
    Public Sub AutoLoadWorkflows(ByVal sDocumentTitle As String, ByVal bReload As Boolean)
        Dim sFolder As String = WorkflowFolder()
        ' A missing folder loads nothing and raises no events.
        If Not Directory.Exists(sFolder) Then Return
        ' Files are sorted by path, so load order, and with it tree order and the last-opened
        ' workflow, is the same each run.
        For Each sFile As String In Directory.GetFiles(sFolder, "*.xml").OrderBy(Function(f) f)
            ' Each file is fully parsed just to read its AutoLoad list and is read again by
            ' LoadWorkflowFile; an unparseable file throws and stops the loop.
            If Not WorkflowItem.FromXml(XElement.Load(sFile)).AutoLoadsWith(sDocumentTitle) Then Continue For
            ' A workflow counts as open only when its stored FileName is exactly the path string
            ' returned by GetFiles.
            Dim open As TreeNode = WorkflowNodes().FirstOrDefault(Function(n) CType(n.Tag, WorkflowItem).FileName = sFile)
            If open IsNot Nothing Then
                If Not bReload Then Continue For
                ' The old root is dropped without prompting, so its unsaved changes are lost; the
                ' reloaded workflow is appended at the end.
                open.Remove()
            End If
            LoadWorkflowFile(sFile)
        Next
    End Sub

    Public Sub LoadWorkflowFile(ByVal sFile As String)
        RaiseEvent BeginLoadWorkflowFile(Me, New WorkflowEventArgs())
        ' If reading or parsing throws, BeginLoadWorkflowFile has already been raised but
        ' EndLoadWorkflowFile is not.
        LoadWorkflowXML(File.ReadAllText(sFile), sFile)
        RaiseEvent EndLoadWorkflowFile(Me, New WorkflowEventArgs())
    End Sub

    Public Sub LoadWorkflowXML(ByVal sXml As String, ByVal sFile As String)
        RaiseEvent BeginLoadWorkflowXML(Me, New WorkflowXMLEventArgs())
        Dim x As XElement = XElement.Parse(sXml)
        Dim wf As WorkflowItem = WorkflowItem.FromXml(x)
        ' FromXml does not set FileName; passing "" leaves the workflow untitled, so WriteWorkflow
        ' will ask for a file.
        wf.FileName = sFile
        Dim root As TreeNode = AddWorkflowNode(wf)
        ' Steps under Steps/Step become children in document order, which is also the execution
        ' order StepsBefore sees.
        For Each s As XElement In x.<Steps>.<Step>
            root.Nodes.Add(NewStepNode(StepInfo.FromXml(s)))
        Next
        root.Expand()
        ' Selecting the root makes the new workflow current for WorkflowItem and AddNewStep; no
        ' AfterStepSelected is raised, since the Tag is not a StepInfo.
        mTree.SelectedNode = root
        Log("Loaded workflow '" & wf.Name & "' from '" & sFile & "'")
        RaiseEvent EndLoadWorkflowXML(Me, New WorkflowXMLEventArgs())
    End Sub

    ''' <summary>Inserts the step after the selected step (or last in the current workflow); with no workflow open, a new one is started.</summary>
    Public Sub AddNewStep(ByVal stepInfo As StepInfo)
        ' For example, with the step at index 1 selected, the new step goes to index 2. With a
        ' root selected, sel.Parent is Nothing, so the step is appended.
        Dim sel As TreeNode = SelectedNode()
        Dim root As TreeNode = WorkflowNode(sel)
        If root Is Nothing AndAlso mTree.Nodes.Count > 0 Then root = mTree.Nodes(mTree.Nodes.Count - 1)
        If root Is Nothing Then
            ' A copy is used so that later edits to this workflow leave mNoWorkflow's switches
            ' unchanged.
            root = AddWorkflowNode(mNoWorkflow.CopySwitches())
            RaiseEvent NewWorkflow(Me, New WorkflowEventArgs())
        End If
        Dim node As TreeNode = NewStepNode(stepInfo)
        If sel IsNot Nothing AndAlso sel.Parent Is root Then
            root.Nodes.Insert(sel.Index + 1, node)
        Else
            root.Nodes.Add(node)
        End If
        CType(root.Tag, WorkflowItem).Changed = True
        root.Expand()
        ' Selecting the new node raises BeforeStepSelected and AfterStepSelected through the tree
        ' handlers.
        mTree.SelectedNode = node
        mTree.Focus()
    End Sub

    Public Sub UpdateStep(ByVal stepInfo As StepInfo)
        ' The caller's instance replaces the node's Tag, so the tree holds the new object
        ' afterwards; an unknown step is ignored.
        Dim node As TreeNode = FindNode(stepInfo)
        If node Is Nothing Then Return
        node.Tag = stepInfo
        CType(node.Parent.Tag, WorkflowItem).Changed = True
        Redraw(node)
    End Sub

    ''' <summary>
    ''' Only redraws, for status changes; the workflow is not marked changed.
    ''' </summary>
    Public Sub RefreshStep(ByVal stepInfo As StepInfo)
        Dim node As TreeNode = FindNode(stepInfo)
        If node IsNot Nothing Then Redraw(node)
    End Sub

    ''' <summary>Clears the selection and sets every step back to not started.</summary>
    Public Sub Reset()
        ' Unlike ResetNodes, this also clears the selection and raises ClearSteps instead of
        ' AfterResetNodes; neither marks a workflow changed.
        mTree.SelectedNode = Nothing
        SetAllNotStarted()
        RaiseEvent ClearSteps(Me, EventArgs.Empty)
    End Sub

    Public Sub ResetNodes()
        SetAllNotStarted()
        RaiseEvent AfterResetNodes(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Closes every open workflow. With bPrompt, a changed workflow is written to its file when the
    ''' user agrees (an untitled one asks for a file name).
    ''' </summary>
    Public Sub CloseWorkflow(ByVal bPrompt As Boolean)
        ' A snapshot is taken because root.Remove changes mTree.Nodes during the loop.
        Dim roots As List(Of TreeNode) = WorkflowNodes().ToList()
        For Each root As TreeNode In roots
            Dim wf As WorkflowItem = CType(root.Tag, WorkflowItem)
            ' The prompt offers no cancel: answering No, or passing bPrompt False, discards the
            ' changes and still closes the workflow.
            If bPrompt AndAlso wf.Changed AndAlso MessageBox.Show("Save the changes to the workflow '" & wf.Name & "'?", ApplicationName,
                                                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ' If the user cancels the file dialog inside WriteWorkflow, the root is still
                ' removed below.
                WriteWorkflow(root)
            End If
            root.Remove()
        Next
        ' One event covers all closed workflows and is raised only if something was open.
        If roots.Count > 0 Then RaiseEvent ClosedWorkflow(Me, New WorkflowEventArgs())
    End Sub

    ''' <summary>Writes the workflow to its file, or to one the user names; nothing when the user cancels.</summary>
    Public Sub WriteWorkflow(ByVal root As TreeNode)
        Dim wf As WorkflowItem = CType(root.Tag, WorkflowItem)
        Dim sFile As String = wf.FileName
        If sFile.Length = 0 Then
            Dim dlg As New Esri.Apf.Windows.CommonDlgSupport With {.InitialFolder = WorkflowFolder()}
            sFile = Esri.Apf.Windows.CommonDlgSupport.SaveFileAs(ParentForm, "Save Workflow", "Workflow files (*.xml)|*.xml")
            ' An empty name means the dialog was cancelled; FileName and Changed stay as they
            ' were.
            If sFile.Length = 0 Then Return
        End If
        ' Steps are taken from the children in tree order, so the file keeps the order shown; an
        ' existing file is overwritten.
        wf.ToXml(From n As TreeNode In root.Nodes Select CType(n.Tag, StepInfo)).Save(sFile)
        ' Storing the name makes later writes go to the same file without asking.
        wf.FileName = sFile
        wf.Changed = False
        RaiseEvent EndWriteWorkflowToFile(Me, New WorkflowEventArgs())
    End Sub

    ''' <summary>Checks every step against the step configuration; invalid steps are drawn red.</summary>
    Public Sub ValidateNodes()
        Dim errors As New List(Of String)
        For Each node As TreeNode In StepNodes()
            Dim stepErrors As List(Of String) = ValidateStep(CType(node.Tag, StepInfo))
            ' A valid step gets the tree's own ForeColor, so a step that was fixed loses its red.
            node.ForeColor = If(stepErrors.Count > 0, Color.Red, mTree.ForeColor)
            errors.AddRange(stepErrors)
        Next
        ' Raised even when there are no errors; the list covers every open workflow.
        RaiseEvent AfterValidateNodes(Me, New ValidateWorkflowEventArgs(errors))
    End Sub

    Private Shared Function ValidateStep(ByVal s As StepInfo) As List(Of String)
        Dim errors As New List(Of String)
        Dim config As StepConfiguration = StepConfiguration.Instance
        Dim sPrefix As String = "Step '" & s.Name & "': "
        If Not String.IsNullOrEmpty(s.DataFrame) AndAlso config.GetDataFrame(s.DataFrame) Is Nothing Then
            errors.Add(sPrefix & "the data frame '" & s.DataFrame & "' is not configured.")
        End If
        ' Layers are looked up in the layer set's own data frame when it names one, else in the
        ' step's; for example, a DataFrame of "Layers" with an empty Layers.DataFrame gives
        ' lookups in "Layers". Only layers with HasSettings are checked.
        Dim sMap As String = If(String.IsNullOrEmpty(s.Layers.DataFrame), s.DataFrame, s.Layers.DataFrame)
        For Each l As LayerInfo In s.Layers.Layers.Where(Function(x) x.HasSettings AndAlso config.GetLayerItem(sMap, x.Name) Is Nothing)
            errors.Add(sPrefix & "the layer '" & l.Name & "' is not configured.")
        Next
        If Not String.IsNullOrEmpty(s.EditTask) AndAlso Not config.GetAllEditTaskNames.Contains(s.EditTask) Then
            errors.Add(sPrefix & "the edit task '" & s.EditTask & "' is not configured.")
        End If
        If s.TemplateItem IsNot Nothing Then
            Dim layer As LayerItemConfig = config.GetLayerItem(s.TemplateItem.DataFrame, s.TemplateItem.Layer)
            ' Valid only when the layer config exists and lists a template with that exact name.
            If layer Is Nothing OrElse Not layer.LayerTemplates.Any(Function(t) t.Name = s.TemplateItem.Template) Then
                errors.Add(sPrefix & "the template '" & s.TemplateItem.ToString() & "' is not configured.")
            End If
        End If
        If s.Commands IsNot Nothing Then
            ' A command matches a configured one by msName, or by msGuid when the step's GUID is
            ' not empty; commands with an empty GUID can match only by name.
            For Each c As ArcCommandItemConfig In s.Commands.Commands.Where(Function(x) Not config.GetAllCommandItems.Any(Function(k) k.msName = x.msName OrElse (x.msGuid.Length > 0 AndAlso k.msGuid = x.msGuid)))
                errors.Add(sPrefix & "the command '" & c.DisplayName & "' is not configured.")
            Next
        End If
        For Each sName As String In s.SnapAgents.Names.Where(Function(n) Not config.GetAllSnapAgentNames.Contains(n))
            errors.Add(sPrefix & "the snap agent '" & sName & "' is not configured.")
        Next
        Return errors
    End Function

    ''' <summary>Edits the current workflow's name, switches and autoload documents.</summary>
    Public Sub WorkflowProperties()
        ' The workflow is captured before the dialog opens. With an empty tree this is
        ' mNoWorkflow, which takes the edits but has no node to rename.
        Dim wf As WorkflowItem = WorkflowItem
        Using dlg As New WorkflowPropertiesDialog(wf)
            If dlg.ShowDialog(ParentForm) <> DialogResult.OK Then Return
            ' ApplyTo sets Changed on OK even when nothing differs.
            dlg.ApplyTo(wf)
        End Using
        ' The node is found by reference to the same WorkflowItem object.
        Dim root As TreeNode = WorkflowNodes().FirstOrDefault(Function(n) n.Tag Is wf)
        If root IsNot Nothing Then root.Text = wf.Name
    End Sub

    ''' <summary>The configuration was read again: the steps are checked against it.</summary>
    Public Sub RefreshConfigurationFinished()
        ValidateNodes()
    End Sub

    Public Sub HideTooltips(ByVal bFlag As Boolean)
        ' This can only suppress tooltips; it cannot show them when ShowTooltips is off. Node
        ' ToolTipText stays filled either way.
        mTree.ShowNodeToolTips = mbShowTooltips AndAlso Not bFlag
    End Sub

    Public Sub EnableForm(ByVal bEnable As Boolean)
        Enabled = bEnable
    End Sub

    ''' <summary>The steps that come before the step in its workflow.</summary>
    Public Function StepsBefore(ByVal stepInfo As StepInfo) As IEnumerable(Of StepInfo)
        Dim node As TreeNode = FindNode(stepInfo)
        ' An unknown step gives an empty array.
        If node Is Nothing Then Return New StepInfo() {}
        ' The query is lazy and reads the tree when it is enumerated; for example, a step at index
        ' 2 yields the steps at indexes 0 and 1.
        Return From n As TreeNode In node.Parent.Nodes Where n.Index < node.Index Select CType(n.Tag, StepInfo)
    End Function
#End Region

#Region "Tree"
    Private Function AddWorkflowNode(ByVal wf As WorkflowItem) As TreeNode
        ' Every root's Tag is a WorkflowItem and every child's is a StepInfo; the CType casts
        ' throughout this class depend on that.
        Dim root As New TreeNode(wf.Name) With {.Tag = wf}
        mTree.Nodes.Add(root)
        Return root
    End Function

    Private Function NewStepNode(ByVal s As StepInfo) As TreeNode
        Dim node As New TreeNode With {.Tag = s}
        Redraw(node)
        Return node
    End Function

    Private Sub Redraw(ByVal node As TreeNode)
        Dim s As StepInfo = CType(node.Tag, StepInfo)
        ' A Nothing name shows as an empty label. Checked is only written while step state is
        ' shown.
        node.Text = If(s.Name, "")
        node.ToolTipText = If(mbShowTooltips, s.Description.DescriptionText, "")
        If mbShowStepState Then node.Checked = (s.Status = StepInfo.enumStepStatus.Complete)
    End Sub

    Private Sub RedrawAll()
        For Each node As TreeNode In StepNodes()
            Redraw(node)
        Next
    End Sub

    Private Sub SetAllNotStarted()
        For Each node As TreeNode In StepNodes()
            ' The status is set on the StepInfo objects themselves, so anyone holding the same
            ' instances sees the change.
            CType(node.Tag, StepInfo).Status = StepInfo.enumStepStatus.NotStarted
            Redraw(node)
        Next
    End Sub

    Private Function WorkflowNodes() As IEnumerable(Of TreeNode)
        Return mTree.Nodes.Cast(Of TreeNode)
    End Function

    Private Function StepNodes() As IEnumerable(Of TreeNode)
        ' Only two levels exist: roots and their direct children.
        Return WorkflowNodes().SelectMany(Function(root) root.Nodes.Cast(Of TreeNode))
    End Function

    Private Function FindNode(ByVal s As StepInfo) As TreeNode
        ' When several steps compare equal, the first in tree order wins.
        Return StepNodes().FirstOrDefault(Function(n) CType(n.Tag, StepInfo).CompareTo(s) = 0)
    End Function

    ''' <summary>The selected node; Nothing when it was removed from the tree.</summary>
    Private Function SelectedNode() As TreeNode
        ' After the Delete key removes a node, mTree.SelectedNode can still refer to it with
        ' TreeView Nothing; this guard returns Nothing in that case.
        If mTree.SelectedNode Is Nothing OrElse mTree.SelectedNode.TreeView IsNot mTree Then Return Nothing
        Return mTree.SelectedNode
    End Function

    Private Shared Function WorkflowNode(ByVal node As TreeNode) As TreeNode
        If node Is Nothing Then Return Nothing
        ' A root has no Parent, so it maps to itself.
        Return If(node.Parent, node)
    End Function

    Private Sub mTree_BeforeSelect(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles mTree.BeforeSelect
        ' Root nodes raise no step events.
        Dim s As StepInfo = TryCast(e.Node?.Tag, StepInfo)
        If s IsNot Nothing Then RaiseEvent BeforeStepSelected(Me, New StepEventArgs(s))
    End Sub

    Private Sub mTree_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles mTree.AfterSelect
        Dim s As StepInfo = TryCast(e.Node?.Tag, StepInfo)
        If s IsNot Nothing Then
            Log("AfterStepSelected '" & s.Name & "'")
            RaiseEvent AfterStepSelected(Me, New StepEventArgs(s))
        End If
    End Sub

    Private Sub mTree_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles mTree.KeyDown
        Dim s As StepInfo = SelectedStep
        Select Case e.KeyCode
            Case Keys.F1
                If s IsNot Nothing Then RaiseEvent ShowStepHelp(Me, New StepEventArgs(s))
            Case Keys.F5
                RaiseEvent RefreshConfiguration(Me, EventArgs.Empty)
            Case Keys.Enter
                If s IsNot Nothing Then RaiseEvent ExecuteStep(Me, New StepEventArgs(s))
            Case Keys.Delete
                ' Returning here skips e.Handled, so Delete outside Editing, or on a root, passes
                ' through unhandled.
                If s Is Nothing OrElse mMode <> enumTAMode.Editing Then Return
                Dim node As TreeNode = SelectedNode()
                ' DeleteStep is raised before node.Remove, so handlers can still find the step in
                ' the tree.
                CType(node.Parent.Tag, WorkflowItem).Changed = True
                RaiseEvent DeleteStep(Me, New StepEventArgs(s))
                node.Remove()
            Case Else
                Return
        End Select
        ' Only the handled keys reach this point; other keys return early and keep the TreeView's
        ' default handling.
        e.Handled = True
    End Sub

    Private Sub mTree_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles mTree.NodeMouseDoubleClick
        Dim s As StepInfo = TryCast(e.Node.Tag, StepInfo)
        If s IsNot Nothing Then RaiseEvent ExecuteStep(Me, New StepEventArgs(s))
    End Sub

    Private Sub mTree_AfterLabelEdit(ByVal sender As Object, ByVal e As NodeLabelEditEventArgs) Handles mTree.AfterLabelEdit
        ' Label is Nothing when the edit is cancelled, and then nothing changes.
        If e.Label Is Nothing Then Return
        Dim s As StepInfo = TryCast(e.Node.Tag, StepInfo)
        ' A node without a StepInfo is a root, so renaming it renames the workflow;
        ' StepLabelEdited is raised only for steps.
        If s Is Nothing Then
            CType(e.Node.Tag, WorkflowItem).Name = e.Label
            CType(e.Node.Tag, WorkflowItem).Changed = True
        Else
            s.Name = e.Label
            CType(e.Node.Parent.Tag, WorkflowItem).Changed = True
            RaiseEvent StepLabelEdited(Me, New StepLabelEditEventArgs())
        End If
    End Sub

    ''' <summary>The check boxes show the status; the user cannot tick them.</summary>
    Private Sub mTree_BeforeCheck(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles mTree.BeforeCheck
        ' Action Unknown means the check was set by code, as in Redraw; checks made with the mouse
        ' or keyboard are cancelled.
        If e.Action <> TreeViewAction.Unknown Then e.Cancel = True
    End Sub

    Private Sub mnuDesignMode_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDesignMode.Click
        ' Going through the Mode setter keeps LabelEdit, the check mark and the ChangeMode event
        ' in step.
        Mode = If(mMode = enumTAMode.Editing, enumTAMode.ExecuteOnly, enumTAMode.Editing)
    End Sub

    Private Sub Log(ByVal sMsg As String)
        If LogEvents Then NewLogger.DefaultLogger.Log("TaskAssistant: " & sMsg)
    End Sub
#End Region

End Class
