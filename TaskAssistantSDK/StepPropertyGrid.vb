' Edits a workflow step in a property grid and reports changes to the host through events. Setting
' SelectedStep stores the step being edited together with a clone taken at that moment. Ctrl+N,
' Ctrl+Z and the two toolbar buttons all go through HandleKeyEvent, which either announces a new
' step or restores the clone. Each grid edit raises UpdateStep, and the shared
' StepConfiguration.Instance is loaded from and saved to XML here.
Imports System.IO
Imports Esri.Apf.Common.Logging

''' <summary>
''' The step designer: a property grid on the selected step whose choices come from the step
''' configuration. Ctrl+N asks for a new step and Ctrl+Z puts back the step as it was when it
''' was selected; a toolbar offers the same two actions.
''' </summary>
Public Class StepPropertyGrid
    Inherits UserControl

    ''' <summary>
    ''' The grid's own toolbar is hidden, and the strip below stays hidden until ToolbarVisible is
    ''' set.
    ''' </summary>
    Private WithEvents mGrid As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False}
    Private ReadOnly mToolbar As New ToolStrip With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden, .Visible = False}
    Private WithEvents mNewButton As New ToolStripButton("New step (Ctrl+N)")
    Private WithEvents mResetButton As New ToolStripButton("Reset edits (Ctrl+Z)")
    Private mStep As StepInfo
    ''' <summary>
    ''' Grid edits change mStep, never this copy.
    ''' </summary>
    Private mStepAsSelected As StepInfo

    Public Event NewStep(ByVal sender As Object, ByVal e As StepEventArgs)
    Public Event ResetStepEdits(ByVal sender As Object, ByVal e As StepEditEventArgs)
    Public Event UpdateStep(ByVal sender As Object, ByVal e As StepPropertyEventArgs)

    Public Sub New()
        mToolbar.Items.AddRange({mNewButton, mResetButton})
        Controls.Add(mGrid)
        Controls.Add(mToolbar)
    End Sub

    ''' <summary>When True the host forwards the keys through HandleKeyEvent; else the control takes Ctrl+N and Ctrl+Z itself.</summary>
    Public Property HandleShortCutKeysManually As Boolean
    Public Property LogEvents As Boolean
    Public Property RunningInArcmap As Boolean
    Public Property Host As ITaskAssistantControlHost

    Public Property ToolbarVisible As Boolean
        Get
            Return mToolbar.Visible
        End Get
        Set(ByVal value As Boolean)
            mToolbar.Visible = value
        End Set
    End Property

    Public Property SelectedStep As StepInfo
        Get
            Return mStep
        End Get
        Set(ByVal value As StepInfo)
            mStep = value
            ' Cloning keeps later grid edits out of the saved copy; Nothing clears both.
            mStepAsSelected = If(value Is Nothing, Nothing, value.Clone())
            mGrid.SelectedObject = value
        End Set
    End Property

    ''' <summary>The user's copy of the step configuration: TaskAssistant\StepConfiguration.xml in the application data folder.</summary>
    Public ReadOnly Property LocalUserConfigFile As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskAssistant", "StepConfiguration.xml")
        End Get
    End Property

    Public Sub LoadConfigFileOnStartup()
        ' Without a user file the configuration stays as it is, and a read failure is only logged.
        If Not File.Exists(LocalUserConfigFile) Then Return
        Try
            StepConfiguration.Instance.Load(LocalUserConfigFile)
        Catch ex As Exception
            NewLogger.DefaultLogger.LogException("StepPropertyGrid: unable to read '" & LocalUserConfigFile & "'", ex)
        End Try
    End Sub

    Public Sub SaveConfigFile(ByVal sFile As String)
        Try
            StepConfiguration.Instance.Save(sFile)
        Catch ex As Exception
            ' Save errors are rethrown, wrapped with the file name, unlike load errors.
            Throw New ApplicationException("Unable to save the step configuration to '" & sFile & "'.", ex)
        End Try
    End Sub

    Public Sub Reset()
        SelectedStep = Nothing
    End Sub

    Public Sub RefreshGrid()
        mGrid.Refresh()
    End Sub

    Public Sub HandleKeyEvent(ByVal e As KeyEventArgs)
        ' Only Ctrl combinations are handled; anything else stays unhandled.
        If Not e.Control Then Return
        If e.KeyCode = Keys.N Then
            Log("NewStep")
            ' The new step is only announced; the host decides whether to add it.
            RaiseEvent NewStep(Me, New StepEventArgs(New StepInfo With {.Name = "New Step"}))
            e.Handled = True
        ElseIf e.KeyCode = Keys.Z AndAlso mStepAsSelected IsNot Nothing Then
            Dim restored As StepInfo = mStepAsSelected
            ' Selecting the copy takes a fresh clone, so a later reset goes back to the same state
            ' again.
            SelectedStep = restored
            Log("ResetStepEdits")
            RaiseEvent ResetStepEdits(Me, New StepEditEventArgs(restored))
            e.Handled = True
        End If
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' When the host forwards keys itself, they go straight to base handling so they are not
        ' handled twice.
        If Not HandleShortCutKeysManually Then
            Dim e As New KeyEventArgs(keyData)
            HandleKeyEvent(e)
            ' True marks the key as consumed so the grid does not act on it as well.
            If e.Handled Then Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub mNewButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mNewButton.Click
        ' The buttons use the key path even when HandleShortCutKeysManually is on.
        HandleKeyEvent(New KeyEventArgs(Keys.Control Or Keys.N))
    End Sub

    Private Sub mResetButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mResetButton.Click
        HandleKeyEvent(New KeyEventArgs(Keys.Control Or Keys.Z))
    End Sub

    Private Sub mGrid_PropertyValueChanged(ByVal s As Object, ByVal e As PropertyValueChangedEventArgs) Handles mGrid.PropertyValueChanged
        Log("UpdateStep " & e.ChangedItem.Label)
        ' The whole edited step is passed, not only the changed property.
        RaiseEvent UpdateStep(Me, New StepPropertyEventArgs(mStep))
    End Sub

    Private Sub Log(ByVal sMsg As String)
        If LogEvents Then NewLogger.DefaultLogger.Log("StepPropertyGrid: " & sMsg)
    End Sub
End Class
