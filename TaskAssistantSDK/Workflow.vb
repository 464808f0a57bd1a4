''' <summary>
''' A workflow: its name, its four switches, the document titles it is loaded with, and the file
''' it was read from. Its steps are the nodes under its node in the TaskAssistant tree.
''' </summary>
Public Class WorkflowItem
    Public Property Name As String = "Untitled"
    Public Property LogHistory As Boolean = True
    Public Property LockSteps As Boolean
    Public Property EvaluateSteps As Boolean
    Public Property EnforceStepOrder As Boolean
    ''' <summary>Titles of the documents (e.g. "Parcels.mxd") that load this workflow when opened.</summary>
    Public ReadOnly Property AutoLoad As New List(Of String)
    ''' <summary>"" until the workflow is read from or written to a file.</summary>
    Public Property FileName As String = ""
    ''' <summary>True when the workflow differs from its file.</summary>
    Public Property Changed As Boolean

    ''' <summary>A new workflow with the same switches.</summary>
    Public Function CopySwitches() As WorkflowItem
        Return New WorkflowItem With {.LogHistory = LogHistory, .LockSteps = LockSteps, .EvaluateSteps = EvaluateSteps, .EnforceStepOrder = EnforceStepOrder}
    End Function

    Public Function AutoLoadsWith(ByVal sDocumentTitle As String) As Boolean
        Return AutoLoad.Any(Function(t) String.Compare(t, sDocumentTitle, True) = 0)
    End Function

    Public Function ToXml(ByVal steps As IEnumerable(Of StepInfo)) As XElement
        Return <Workflow Name=<%= Name %> LogHistory=<%= LogHistory %> LockSteps=<%= LockSteps %> EvaluateSteps=<%= EvaluateSteps %> EnforceStepOrder=<%= EnforceStepOrder %>>
                   <AutoLoad><%= From t In AutoLoad Select <Document><%= t %></Document> %></AutoLoad>
                   <Steps><%= steps.Select(Function(s) s.ToXml()) %></Steps>
               </Workflow>
    End Function

    Public Shared Function FromXml(ByVal x As XElement) As WorkflowItem
        Dim wf As New WorkflowItem With {.Name = x.@Name, .LogHistory = CBool(If(x.@LogHistory, "True")), .LockSteps = CBool(If(x.@LockSteps, "False")),
                                         .EvaluateSteps = CBool(If(x.@EvaluateSteps, "False")), .EnforceStepOrder = CBool(If(x.@EnforceStepOrder, "False"))}
        wf.AutoLoad.AddRange(From d In x.<AutoLoad>.<Document> Select d.Value)
        Return wf
    End Function
End Class

''' <summary>Edits a workflow's name, switches and autoload documents (one title per line).</summary>
Friend Class WorkflowPropertiesDialog
    Inherits Form

    Private ReadOnly txtName As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly chkLog As New CheckBox With {.Text = "Log history", .Dock = DockStyle.Top}
    Private ReadOnly chkLock As New CheckBox With {.Text = "Lock completed steps", .Dock = DockStyle.Top}
    Private ReadOnly chkEvaluate As New CheckBox With {.Text = "Evaluate steps", .Dock = DockStyle.Top}
    Private ReadOnly chkOrder As New CheckBox With {.Text = "Enforce step order", .Dock = DockStyle.Top}
    Private ReadOnly txtAutoLoad As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}

    Public Sub New(ByVal wf As WorkflowItem)
        Text = "Workflow Properties"
        ClientSize = New Size(320, 300)
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        StartPosition = FormStartPosition.CenterParent
        Dim btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
        Dim pnlButtons As New Panel With {.Height = 28, .Dock = DockStyle.Bottom}
        pnlButtons.Controls.AddRange({btnOk, btnCancel})
        Controls.AddRange({txtAutoLoad, New Label With {.Text = "Load with documents (one title per line):", .Dock = DockStyle.Top},
                           chkOrder, chkEvaluate, chkLock, chkLog, txtName, New Label With {.Text = "Name:", .Dock = DockStyle.Top}, pnlButtons})
        AcceptButton = btnOk
        CancelButton = btnCancel
        txtName.Text = wf.Name
        chkLog.Checked = wf.LogHistory
        chkLock.Checked = wf.LockSteps
        chkEvaluate.Checked = wf.EvaluateSteps
        chkOrder.Checked = wf.EnforceStepOrder
        txtAutoLoad.Lines = wf.AutoLoad.ToArray()
    End Sub

    Public Sub ApplyTo(ByVal wf As WorkflowItem)
        wf.Name = txtName.Text
        wf.LogHistory = chkLog.Checked
        wf.LockSteps = chkLock.Checked
        wf.EvaluateSteps = chkEvaluate.Checked
        wf.EnforceStepOrder = chkOrder.Checked
        wf.AutoLoad.Clear()
        wf.AutoLoad.AddRange(From l In txtAutoLoad.Lines Where l.Trim().Length > 0 Select l.Trim())
        wf.Changed = True
    End Sub
End Class
