' Hosts the workflow control, the step designer grid, help, history and execution options as a
' form inside ArcMap, and keeps the designer's step configuration in step with the open map
' document. Initialize wires everything once. It wraps the application in an AppHelper, subscribes
' to document, active-view and editor events, and loads the step configuration from the registry
' and the MXD. It also picks edit or execute-only mode from the registry, configures
' StepInfoExecute1 and trace listeners, and autoloads workflows for named documents. After that,
' document, layer and template events patch the shared StepConfiguration, TaskAssistant1 events
' drive the status bar, help and history, and StepInfoExecute1 events mark steps complete.
' OpenDocument and the editor template handlers call Initialize themselves while the form is
' uninitialized, and a set of boolean flags guards re-entry, per-document work and checkbox
' changes made by code.
Imports System.Diagnostics
Imports System.ComponentModel
Imports Esri.Apf.Windows
Imports Esri.Apf.ArcGIS.Framework
Imports Esri.Apf.Common.ConfigFile
Imports Microsoft.Win32
Imports ESRI.ArcGIS.ArcMapUI
Imports Esri.Apf.Apps.TaskAssistantSDK
Imports Esri.Apf.Apps.TaskAssistantSDK.TaskAssistant
Imports System.Text

''' <summary>
''' Implements ITaskAssistantControlHost so TaskAssistant1, StepPropertyGrid2 and StepInfoExecute1
''' can ask this form about the editor's snapping and template settings; Initialize assigns the form
''' as Host on all three.
''' </summary>
Public Class frmTaskAssistant
    Implements ITaskAssistantControlHost

#Region "Private Member Variables"
    ''' <summary>
    ''' Declared WithEvents, so every handler with a Handles mpEventHandler clause is bound to
    ''' whatever object this field holds; assigning Nothing to it detaches those handlers from the
    ''' old object.
    ''' </summary>
    WithEvents mpEventHandler As MxdEventHandler
    ''' <summary>
    ''' Source of the editor template events handled below; created in Initialize only if it is
    ''' still Nothing, and a creation failure is logged and leaves it Nothing.
    ''' </summary>
    WithEvents mpEditorEventHandler As EditorEventHandler

    ''' <summary>
    ''' Wrapper over the shared step configuration; stays Nothing until Initialize, btnRefresh_Click
    ''' or UpdateConfiguration creates it, and most config-touching handlers return early while it
    ''' is Nothing.
    ''' </summary>
    Private mpConfig As TaskAssistantStepConfiguration

    ''' <summary>
    ''' Builds a StepInfo from the current map environment for StepInfoFromMXD; created near the end
    ''' of Initialize's main block.
    ''' </summary>
    Private mpCreateStep As CreateStepFromMxd

    '
    ' AppHelper may represent ArcMap, in which case it provides additional
    ' interfaces, like IMxDocument and IMap.
    Private mpApp As AppHelper '  IApplication
    ''' <summary>
    ''' True only after Initialize gets through the tab-settings block; if that block throws, it
    ''' stays False and the next OpenDocument or template event retries Initialize.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Re-entrancy guard: set while Initialize runs and cleared in its Finally, so document or
    ''' editor events raised during initialization cannot start a second pass.
    ''' </summary>
    Private mbInitConfigStarted As Boolean
    ''' <summary>
    ''' Per-document flag for workflow autoloading; CloseDocument clears it so the next opened
    ''' document autoloads again, and OpenDocument skips autoloading while it is set.
    ''' </summary>
    Private mbAutoLoadDone As Boolean
    ''' <summary>
    ''' Records that the MXD part of the configuration was loaded for the current document;
    ''' CloseDocument resets it so NewDocument or OpenDocument reloads it once.
    ''' </summary>
    Private mbDocumentConfigComplete As Boolean
    ''' <summary>
    ''' Set at the end of the Load handler; Initialize runs that handler directly when this is still
    ''' False, so controls are set up before configuration is applied.
    ''' </summary>
    Private mbLoaded As Boolean
    ''' <summary>
    ''' The value -1 means ResizeWindow has not run yet; after its first run it holds the form
    ''' height and ResizeWindow never resizes again.
    ''' </summary>
    Private mOrigHeight As Integer = -1
    ''' <summary>
    ''' Only lives for the duration of one column-click sort; it is set back to Nothing right after
    ''' the sort.
    ''' </summary>
    Private mListSorter As BaseListViewItemComparer
    Private mbDocumentIsClosed As Boolean
    ''' <summary>
    ''' Shared value copied into TaskAssistant1, StepPropertyGrid2 and this form's LogEvents by the
    ''' Load handler.
    ''' </summary>
    Private Shared ReadOnly bLogEvents As Boolean = True
    ''' <summary>
    ''' Instance switch read by the event handlers before writing their trace messages; exposed
    ''' through the LogEvents property.
    ''' </summary>
    Private mbLogEvents As Boolean = True
    ''' <summary>
    ''' Held True while code changes checkboxes or combo boxes, so chkExecuteStep_CheckedChanged
    ''' does not overwrite mbSaveExecutionState and the combo handlers do not push indexes into
    ''' StepInfoExecute1.
    ''' </summary>
    Private mbIgnoreEvents As Boolean = False

    ''' <summary>
    ''' Floating help window; FormClosed sets it to Nothing and SetFloatingHelpText recreates it
    ''' when help is floating.
    ''' </summary>
    WithEvents frmHelp As frmHelpPopup
    ''' <summary>
    ''' True while help is shown in the popup instead of the Help tab; only then does
    ''' SetFloatingHelpText copy text to the popup.
    ''' </summary>
    Private mbHelpFloating As Boolean = False

    ' Listeners for various Trace types
    Private xmlLogListener As XmlWriterTraceListener = Nothing
    ''' <summary>
    ''' Writes history entries and trace output as semicolon-delimited text when TraceToText is
    ''' configured.
    ''' </summary>
    Private delimLogListener As DelimitedListTraceListener = Nothing
    ''' <summary>
    ''' Created only when TraceToDB is configured, using the configured connection.
    ''' </summary>
    Private dbLogListener As DatabaseTraceListener = Nothing

    ''' <summary>
    ''' The execution checkbox state last chosen by the user or by non-suppressed code;
    ''' AfterResetNodes restores the checkbox to it after AfterValidateNodes forced it off.
    ''' </summary>
    Private mbSaveExecutionState As Boolean

    ''' <summary>
    ''' Cached result of the UseTemplates registry check made in Initialize and returned by
    ''' UsingEditTemplates; until Initialize reads it, the value stays True.
    ''' </summary>
    Private mbUsingTemplates As Boolean = True

#End Region

    ''' <summary>
    ''' Sets the form up without any ArcMap connection; the overload taking an IApplication chains
    ''' here and then attaches to the application.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The designer may leave StepInfoExecute1 unset, so it is created here; Initialize and the
        ' Load handler read its properties without a Nothing check.
        If StepInfoExecute1 Is Nothing Then _
            StepInfoExecute1 = New StepInfoExecute()

        ' Puts all state in its starting condition before any application is attached; Initialize
        ' depends on mpApp, the event handlers and mpConfig being Nothing so it creates them.
        mListSorter = Nothing
        mbInitialized = False
        mbAutoLoadDone = False
        mpCreateStep = Nothing
        mpEventHandler = Nothing
        mpEditorEventHandler = Nothing
        mpApp = Nothing
        mbDocumentIsClosed = False

        ' Default toolbar toggles: history logging on, and lock, evaluate and enforce order off;
        ' the ClosedWorkflow handler later copies these states onto a fresh workflow item.
        tbtnLogHistory.Checked = True
        tbtnLockStep.Checked = False
        tbtnEvaluate.Checked = False
        tbtnEnforceOrder.Checked = False

        ' Gives the designer toolbar the ArcGIS look.
        tbarDesigner.Renderer = New ArcGISToolstripRenderer()
    End Sub

    ''' <summary>
    ''' When bInitialize is False the caller must call Initialize later; mpApp is already set, so
    ''' Initialize then skips creating a new AppHelper.
    ''' </summary>
    Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication, ByVal bInitialize As Boolean)
        Me.New()

        ' Assigned before Initialize so Initialize's mpApp Is Nothing branch is skipped and the
        ' existing wrapper is reused.
        mpApp = New AppHelper(ipApp)

        If bInitialize Then
            Initialize(ipApp)
        End If
    End Sub

    ' ****************************************************************
    '          FORM INITIALIZATION AND CLEANUP
    ' ****************************************************************

    Public Sub Initialize(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
        ' If form & TAControl are already set, don't do it again
        If mbInitialized Then
            ' Initialize runs the whole setup once: the mbInitialized check stops later calls, and
            ' the mbInitConfigStarted check below stops calls nested inside a run that is still
            ' going.
            Return
        End If

        ' Don't let Document events trigger another initialization
        If mbInitConfigStarted Then
            ' Document or editor events raised while the configuration is being read can route
            ' back here through OpenDocument or the template handlers; this return ends those
            ' nested calls.
            Return
        End If

        ' Make sure that form is loaded
        If Not mbLoaded Then
            ' Runs the Load handler by hand with Nothing arguments when Initialize is called
            ' before the form has been shown, so the history columns, checkboxes and combo boxes
            ' exist before they are configured.
            frmTaskAssistant_Load(Nothing, Nothing)
        End If

        ' From here on any early return must clear this flag again, as the AppHelper failure paths
        ' below do; otherwise every later Initialize call would exit at the guard above.
        mbInitConfigStarted = True

        ' The Other tab holding the layer search combo boxes is always removed here, so its
        ' selection branch in tabTaskAssistant_SelectedIndexChanged only runs if the tab is added
        ' back elsewhere.
        tabTaskAssistant.TabPages.Remove(tabOther)

        ' Only reached when the form was built without an application; if the wrapper cannot be
        ' built or has no Application, initialization is abandoned with the guard cleared so a
        ' later call can try again.
        If mpApp Is Nothing Then
            Try
                mpApp = New AppHelper(ipApp)
            Catch ex As Exception
                LogException("Exception initializing app helper: ", ex)
                mpApp = Nothing
                mbInitConfigStarted = False
                Return
            End Try

            If mpApp.Application Is Nothing Then
                mpApp = Nothing
                mbInitConfigStarted = False
                Return
            End If
        End If

        ' The extension state is read once and decides whether the configuration, autoloading and
        ' progress dialog steps run; event handling, mode and execution setup run either way.
        Dim bTAEnabled As Boolean = IsExtensionEnabled()

        ' Create & set up CProgressDlgHelper property
        ' Use this class primarily because it is a STAThread Dialog
        ' which avoids a deadlock with arcmap
        Dim pProgressDlg As CProgressDlgHelper = Nothing
        ' The progress dialog exists only when configured and the extension is enabled, so every
        ' later StepAndContinue call is wrapped in a Nothing check.
        If TAFormConfig.Instance.ShowInitProgressDlg And bTAEnabled Then
            pProgressDlg = New CProgressDlgHelper(mpApp.Application)
        End If

        ' The status bar tooltip mirrors its text; the workflow label starts empty until a
        ' workflow is loaded and UpdateStatusBar fills it.
        ToolTip1.SetToolTip(Me.sbarTaskAssistant, Me.sbarTaskAssistant.Text)
        ToolTip1.SetToolTip(Me.lblWorkflow, "")

        Me.lblWorkflow.Text = ""

        Try
            ' Create progress dialog & dialog helper class
            '
            If Not (pProgressDlg Is Nothing) Then
                ' Creates the progress dialog owned by the ArcMap window; the Finally block always
                ' clears it, even if a later step throws.
                pProgressDlg.Create(My.Resources.sTAInit, mpApp.Application.hWnd, False, 1, 100, 10)
            End If

            ' Event handler creation failures are logged but do not stop initialization; the form
            ' then works without document or view notifications.
            If mpEventHandler Is Nothing Then
                Try
                    '
                    ' Register events for the TAFORM
                    '
                    If Not (pProgressDlg Is Nothing) Then
                        pProgressDlg.StepAndContinue(My.Resources.sTARegisterEvents)
                    End If

                    mpEventHandler = New MxdEventHandler(mpApp.Application)
                    ' SelectionChanged is wired with AddHandler rather than a Handles clause, so
                    ' assigning a new object to mpEventHandler does not rebind this handler
                    ' automatically.
                    AddHandler mpEventHandler.ActiveViewEvents_SelectionChanged, AddressOf ActiveViewEvents_SelectionChanged
                Catch ex As Exception
                    LogException("Initialize, unable to initialize Mxd event handling: ", ex)
                End Try
            End If

            If mpEditorEventHandler Is Nothing Then
                Try
                    mpEditorEventHandler = New EditorEventHandler(mpApp.Application)

                Catch ex As Exception
                    LogException("Initialize, unable to initialize editor event handling: ", ex)
                End Try
            End If

            ' With the extension disabled, no configuration is read and mbDocumentConfigComplete
            ' stays False, so a later NewDocument or OpenDocument with the extension enabled still
            ' loads the MXD part once mpConfig exists.
            If bTAEnabled Then
                '
                ' Load step configuration from registry & current MXD
                '
                StepPropertyGrid2.LoadConfigFileOnStartup()

                ' Building the configuration reads the registry part; a failure is logged and
                ' leaves mpConfig Nothing, which makes the config-dependent handlers return early.
                If mpConfig Is Nothing Then
                    If Not (pProgressDlg Is Nothing) Then
                        pProgressDlg.StepAndContinue(My.Resources.sTAStepConfiguration)
                    End If
                    Try
                        mpConfig = New TaskAssistantStepConfiguration(mpApp.Application)
                    Catch ex As Exception
                        LogException("Initialize, exception making step config: ", ex)
                        mpConfig = Nothing
                    End Try
                End If

                If Not (mpConfig Is Nothing) Then
                    '
                    ' Step-up the Mxd portion of the config
                    '
                    If Not (pProgressDlg Is Nothing) Then
                        pProgressDlg.StepAndContinue(My.Resources.sTAReadMXD)
                    End If

                    ' chkAppendMxd is unchecked by the Load handler, so the first MXD load
                    ' replaces rather than appends unless the user changed the box beforehand.
                    mpConfig.InitFromMxd(chkAppendMxd.Checked)
                End If

                mbDocumentConfigComplete = True
            End If

            ' Defaults to designer mode so that, if the registry check throws, the execute-step
            ' setup below still treats this as a designer install.
            Dim bDesignerInstall As Boolean = True
            Try
                TaskAssistant1.Init()

                Dim regTaskAssistant As New TAMRegistryHelper()
                bDesignerInstall = regTaskAssistant.IsDesignerInstall()
                regTaskAssistant = Nothing

                ' Designer installs start in Editing mode and let the user switch modes; runtime
                ' installs are locked to ExecuteOnly, which later hides the designer and forces
                ' step execution on.
                If bDesignerInstall = True Then
                    '
                    ' If running TaskDesigner, put in edit mode 
                    ' and let user have ability to change modes
                    '
                    TaskAssistant1.Mode = enumTAMode.Editing
                    TaskAssistant1.CanChangeMode = True
                Else
                    TaskAssistant1.Mode = enumTAMode.ExecuteOnly
                    TaskAssistant1.CanChangeMode = False
                End If
            Catch ex As Exception
                ' Unlikely exception
            End Try

            ' Read once here; UsingEditTemplates returns this cached value to the hosted controls
            ' from then on.
            Dim regMXD As New ArcGISRegistryHelper()
            mbUsingTemplates = regMXD.UsingTemplates()
            regMXD = Nothing

            ' Must exist before StepInfoFromMXD is used; that property returns Nothing until
            ' mbInitialized is set further down, so it never sees this field unset.
            mpCreateStep = New CreateStepFromMxd(mpApp.Application)

            '
            ' Configure step execution handling
            '
            Try
                Log("Step execution")

                If Not (pProgressDlg Is Nothing) Then
                    pProgressDlg.StepAndContinue(My.Resources.sTAStepExecution)
                End If

                ' StepInfoExecute1 needs the workflow control and this host before
                ' ArcMapHasStarted is called; a failure there is logged and setup of the search
                ' options still continues.
                If StepInfoExecute1.TaskAssistant Is Nothing Then
                    StepInfoExecute1.TaskAssistant = TaskAssistant1
                End If

                StepInfoExecute1.Host = Me
                Try
                    StepInfoExecute1.ArcMapHasStarted(mpApp.Application)
                Catch ex As Exception

                    LogException("Exception configuring step execution for Arcmap: ", ex)
                End Try

                ' Designer installs take ExecuteSteps from the configuration; when the key is
                ' absent it defaults to True and is written back so the next session finds it.
                If bDesignerInstall Then
                    If TAFormConfig.Instance.HasParameter("ExecuteSteps") Then
                        StepInfoExecute1.ExecuteSteps = TAFormConfig.Instance.ExecuteSteps
                    Else
                        StepInfoExecute1.ExecuteSteps = True
                        TAFormConfig.Instance.ExecuteSteps = True
                    End If
                Else
                    '
                    ' When installed as runtime define with execute steps true
                    '
                    StepInfoExecute1.ExecuteSteps = True
                End If

                Dim sSearch As String
                Dim eSearch As enumLayerSearchOption
                Dim eResults As enumLayerSearchResults

                ' Each of the three search settings is parsed case-insensitively into its enum; a
                ' string that matches no member throws, is logged, and leaves that
                ' StepInfoExecute1 setting at its current value without affecting the other two.
                sSearch = TAFormConfig.Instance.FirstLayerSearchOption
                Try
                    eSearch = CType([Enum].Parse(GetType(enumLayerSearchOption), sSearch, True), enumLayerSearchOption)

                    StepInfoExecute1.FirstSearchOption = eSearch
                Catch ex As Exception
                    LogException("Initialize, invalid value '" & sSearch & "' for FirstLayerSearchOption: ", ex)
                End Try

                sSearch = TAFormConfig.Instance.SecondLayerSearchOption
                Try
                    eSearch = CType([Enum].Parse(GetType(enumLayerSearchOption), sSearch, True), enumLayerSearchOption)

                    StepInfoExecute1.SecondSearchOption = eSearch
                Catch ex As Exception
                    LogException("Initialize, invalid value '" & sSearch & "' for SecondSearchOption: ", ex)
                End Try

                sSearch = TAFormConfig.Instance.LayerSearchResultsOption
                Try
                    eResults = CType([Enum].Parse(GetType(enumLayerSearchResults), sSearch, True), enumLayerSearchResults)

                    StepInfoExecute1.SearchResults = eResults
                Catch ex As Exception
                    LogException("Initialize, invalid value '" & sSearch & "' for SearchResults: ", ex)
                End Try
            Catch ex As Exception
                LogException("Initialize ExecuteStep, exception:", ex)
            End Try

            '
            ' Customize tabs if necessary
            '
            Try
                Log("Tab Settings")
                If Not (pProgressDlg Is Nothing) Then
                    pProgressDlg.StepAndContinue(My.Resources.sTACheckTabSettings)
                End If

                ' Tabs switched off in the configuration are removed from the tab control
                ' entirely, so later IndexOf lookups such as UpdateDefaultTab's return -1 for
                ' them.
                If TAFormConfig.Instance.ShowHistory = False Then
                    tabTaskAssistant.TabPages.Remove(tabHistory)
                End If
                If TAFormConfig.Instance.ShowHelp = False Then
                    tabTaskAssistant.TabPages.Remove(tabHelp)
                End If

                chkCloseWorkflow.Checked = TAFormConfig.Instance.AutoCloseWorkflows
                chkTooltips.Checked = TAFormConfig.Instance.ShowTooltips

                ' Execute-only mode forces execution on: the designer is disabled in the
                ' configuration, the checkbox is checked and locked, and the MXD refresh options
                ' are disabled. Checking the box here runs with mbIgnoreEvents False, so
                ' mbSaveExecutionState also becomes True.
                If TaskAssistant1.Mode = enumTAMode.ExecuteOnly Then
                    Try
                        ' Writing the configuration may fail; those failures are ignored so the UI
                        ' is still put in execute-only state.
                        TAFormConfig.Instance.ShowDesigner = False
                    Catch ex As Exception

                    End Try
                    StepInfoExecute1.ExecuteSteps = True
                    Try
                        TAFormConfig.Instance.ExecuteSteps = True
                    Catch ex As Exception

                    End Try
                    chkExecuteStep.Checked = True
                    chkExecuteStep.Enabled = False
                    RefreshExecutePic()

                    mbIgnoreEvents = True
                    chkAppendMxd.Enabled = False
                    chkRefreshOnlyMxd.Enabled = False
                    mbIgnoreEvents = False
                Else
                    ' In editing mode the checkbox follows the configured ExecuteSteps value and
                    ' the refresh button and MXD options are made available.
                    chkExecuteStep.Checked = TAFormConfig.Instance.ExecuteSteps
                    RefreshExecutePic()

                    btnRefresh.Visible = True
                    chkExecuteStep.Enabled = True
                    mbIgnoreEvents = True
                    chkAppendMxd.Enabled = True
                    chkRefreshOnlyMxd.Enabled = True
                    mbIgnoreEvents = False
                End If

                ' Setting the flag here, inside the tab block, means any exception above leaves
                ' the form uninitialized so later events call Initialize again.
                mbInitialized = True
            Catch ex As Exception
                LogException("Initialize CustomizeDetailsTab, exception:", ex)
                ' Makes sure the suppression flag is not left set when the exception interrupted
                ' one of the guarded sections.
                mbIgnoreEvents = False
            End Try

            ' Set StepPropertyGrid2
            TaskAssistant1.HandleShortCutKeysManually = True
            TaskAssistant1.RunningInArcmap = True
            TaskAssistant1.ArcMapParentHwnd = mpApp.Application.hWnd
            TaskAssistant1.Host = Me
            StepPropertyGrid2.HandleShortCutKeysManually = True
            StepPropertyGrid2.RunningInArcmap = True
            StepPropertyGrid2.Host = Me

            ' Set up form for floating help
            If frmHelp Is Nothing Then
                ' Created hidden now; it is only shown once the user chooses to float help from
                ' the help context menu.
                frmHelp = New frmHelpPopup()
            End If

            ' Autoload only runs for a saved document: the title without its extension is compared
            ' case-insensitively with the untitled resource string, and a match skips autoloading.
            If bTAEnabled Then
                '
                ' Check for autoload, and if trace listeners are required
                '
                Dim sDocTitle As String = mpApp.Document.Title
                '
                sDocTitle = System.IO.Path.GetFileNameWithoutExtension(sDocTitle)
                '
                If 0 <> String.Compare(sDocTitle, My.Resources.sUntitled, True) Then
                    If Not (pProgressDlg Is Nothing) Then
                        pProgressDlg.StepAndContinue(String.Format(My.Resources.sTACheckAutoload, mpApp.Document.Title))
                    End If

                    ' Success sets mbAutoLoadDone so the OpenDocument handler that may follow for
                    ' the same document does not autoload the workflows a second time; failure
                    ' leaves it False so that handler will try again.
                    Try
                        TaskAssistant1.AutoLoadWorkflows(mpApp.Document.Title, False)
                        mbAutoLoadDone = True
                    Catch ex As Exception
                        LogException("Exception autoloading workflow for mxd: ", ex)
                        mbAutoLoadDone = False
                    End Try
                End If
            End If

            Try
                Log("Tracing")
                '
                ' Configure any required trace listeners
                '
                If TAFormConfig.Instance.TraceToXml Then
                    xmlLogListener = New XmlWriterTraceListener(TAFormConfig.Instance.TraceXmlFile, "myxmlTrace")
                    Trace.Listeners.Add(xmlLogListener)
                End If
                If TAFormConfig.Instance.TraceToText Then
                    delimLogListener = New DelimitedListTraceListener(TAFormConfig.Instance.TraceTextFile, "myDelimTrace")
                    ' A semicolon delimiter matches the field separator used by the history export
                    ' and by LoadHistory's parser.
                    delimLogListener.Delimiter = ";"
                    Trace.Listeners.Add(delimLogListener)
                End If
                If TAFormConfig.Instance.TraceToDB Then
                    dbLogListener = New DatabaseTraceListener(TAFormConfig.Instance.TraceDBConnection, "myDBTrace")
                    Trace.Listeners.Add(dbLogListener)
                End If
                ' AutoFlush writes each trace line through immediately instead of waiting for a
                ' flush call.
                Trace.AutoFlush = True

            Catch ex As Exception
                LogException("Initialize Tracing exception:", ex)
            End Try

        Catch ex As Exception
            ' Any unexpected failure in the main block is logged and reported on the ArcMap status
            ' bar; the Finally block still tears down the dialog and clears the re-entrancy guard.
            LogException("Exception initializing the Task Assistant : ", ex)
            mpApp.Application.StatusBar.Message(0) = My.Resources.sTAInitError
        Finally
            If Not (pProgressDlg Is Nothing) Then
                pProgressDlg.Clear()
                pProgressDlg = Nothing
            End If
            If Not (mpConfig Is Nothing) Then
                ' When the configuration was read from the registry, the result is persisted to
                ' the local user config file; only ApplicationException is caught here, so other
                ' save errors propagate out of Initialize.
                If mpConfig.ReadFromRegistry Then
                    Log("Saving config to '" & StepDesigner.LocalUserConfigFile & "'")
                    Try
                        StepDesigner.SaveConfigFile(StepDesigner.LocalUserConfigFile)
                    Catch ae As ApplicationException
                        LogException("Error saving config file: ", ae)
                    End Try
                End If
            End If

            ' Cleared in Finally so a failed run does not block later Initialize calls.
            mbInitConfigStarted = False
        End Try

        Log("TAForm initialize done")
    End Sub

    ''' <summary>
    ''' Drops references held by the form and closes all Trace listeners; any exception during
    ''' teardown is swallowed so shutdown proceeds.
    ''' </summary>
    Public Sub CleanUp()
        Try
            mpApp = Nothing
            mpEventHandler = Nothing
            mpEditorEventHandler = Nothing

            mpCreateStep = Nothing
            mpConfig = Nothing

            ' The popup is hidden rather than closed, then released.
            If Not (frmHelp Is Nothing) Then
                frmHelp.Hide()

                frmHelp = Nothing
            End If

            ' Flush & close any log listeners
            Trace.Close()
            ' Clear references to trace listeners
            '
            xmlLogListener = Nothing
            delimLogListener = Nothing
            dbLogListener = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delegates saving to the step designer grid, which owns the configuration file format.
    ''' </summary>
    Public Sub SaveConfigFile(ByVal sConfigFile As String)
        StepPropertyGrid2.SaveConfigFile(sConfigFile)
    End Sub

    ' ****************************************************************
    '          FORM PROPERTIES
    ' ****************************************************************
    <Browsable(False), _
     Category("Internal"), _
     Description("Runtime property to determine if the form has been initialized.")> _
    Public ReadOnly Property IsInitialized() As Boolean
        Get
            ' Becomes True only after Initialize completes its tab-settings block.
            Return mbInitialized
        End Get
    End Property

    <Browsable(True), _
     Category("Appearance"), _
     Description("The string name identifier of the Task Assistant Control.")> _
    Public Shared ReadOnly Property TaskAssistantName() As String
        Get
            ' Reports the TaskAssistant application name, so it works without a form instance.
            Return TaskAssistant.ApplicationName
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property TaskAssistantControl() As TaskAssistant
        Get
            Return TaskAssistant1
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property StepDesigner() As StepPropertyGrid
        Get
            Return StepPropertyGrid2
        End Get
    End Property

    <Description("Retrieve a StepInfo that contains the current MXD environment"), _
    Browsable(False)> _
    Public ReadOnly Property StepInfoFromMXD() As StepInfo
        Get
            ' Returns Nothing before initialization or while the extension is disabled; otherwise
            ' mpCreateStep builds the step using the cached template flag and the editor's current
            ' snapping mode.
            If Not Me.IsInitialized Then
                Return Nothing
            End If

            If Not Me.IsExtensionEnabled Then
                Return Nothing
            End If

            Return mpCreateStep.CreateStepFromEnvironment(Me.UsingEditTemplates, Me.UsingClassicSnapping())
        End Get
    End Property

    <Browsable(False), _
     Category("Internal"), _
     Description("Set at runtime to log events to the LogMonitor")> _
    Public Property LogEvents() As Boolean
        Get
            Return mbLogEvents
        End Get
        Set(ByVal Value As Boolean)
            mbLogEvents = Value
        End Set
    End Property

#Region "ITaskAssistantControlHost Implementation"
    ''' <summary>
    ''' Returns False when no application is wrapped or when the wrapper provides no editor
    ''' properties; otherwise reports the editor's ClassicSnapping setting.
    ''' </summary>
    Private Function UsingClassicSnapping() As Boolean Implements ITaskAssistantControlHost.UsingClassicSnapping
        Dim bClassicSnapping As Boolean = False
        If Not (mpApp Is Nothing) Then
            Dim pProps As ESRI.ArcGIS.Editor.IEditProperties4
            pProps = mpApp.Editor

            If Not (pProps Is Nothing) Then
                bClassicSnapping = pProps.ClassicSnapping
            End If
        End If

        Return bClassicSnapping
    End Function

    ''' <summary>
    ''' Reflects the UseTemplates registry value read once in Initialize; registry changes
    ''' afterwards are not seen until a new form initializes.
    ''' </summary>
    Private Function UsingEditTemplates() As Boolean Implements ITaskAssistantControlHost.UsingEditTemplates
        ' Check uses the UseTemplates registry value
        Return mbUsingTemplates
    End Function
#End Region

#Region "Document Events"

    ''' <summary>
    ''' A new document reloads the MXD part of the configuration once, provided the extension is
    ''' enabled and the configuration exists, then clears the workflow control and runs the one-time
    ''' resize.
    ''' </summary>
    Private Sub DocumentEvents_NewDocument(ByVal sender As Object, ByVal e As System.EventArgs) Handles mpEventHandler.DocumentEvents_NewDocument
        If mbLogEvents Then
            Log("TAForm.: DocumentEvents_NewDocument")
        End If
        ' Cleared so MapsChanged, which skips its work after a close, processes map changes again
        ' for the new document.
        mbDocumentIsClosed = False
        '
        ' Load the Mxd portion of the config
        '
        If Me.IsExtensionEnabled = True Then
            If Not (mpConfig Is Nothing) Then
                If mbDocumentConfigComplete = False Then
                    mpConfig.InitFromMxd(Me.chkAppendMxd.Checked)
                    mbDocumentConfigComplete = True
                End If
            End If
        End If
        '
        ' Clear form
        '
        TaskAssistant1.Reset()
        '
        ' Resize form based on what was loaded, but only do this 
        ' once per session. After that, let the user control the form's
        ' size
        '
        ResizeWindow()

    End Sub

    ''' <summary>
    ''' If the form is not initialized yet, Initialize does the full setup including autoload;
    ''' otherwise only the per-document work runs: MXD config reload, control reset and a single
    ''' autoload per document.
    ''' </summary>
    Private Sub DocumentEvents_OpenDocument(ByVal sender As Object, ByVal e As System.EventArgs) Handles mpEventHandler.DocumentEvents_OpenDocument
        If mbLogEvents Then
            Log("TAForm.: Begin DocumentEvents_OpenDocument")
        End If
        mbDocumentIsClosed = False
        '
        If Not Me.IsInitialized Then
            '
            ' Form is not initialized, exit since initialization
            ' will take care of everything - if no initialization
            ' do it now
            '
            If Not (mpApp Is Nothing) Then
                ' mpApp is only set once a constructor or Initialize has wrapped the application;
                ' without it there is nothing to initialize with.
                Initialize(mpApp.Application)
            End If
        Else
            Dim bTAEnabled As Boolean = IsExtensionEnabled()

            If bTAEnabled Then
                '
                ' Load the Mxd portion of the config
                '
                If Not (mpConfig Is Nothing) Then
                    If mbDocumentConfigComplete = False Then
                        mpConfig.InitFromMxd(Me.chkAppendMxd.Checked)
                        mbDocumentConfigComplete = True
                    End If
                End If
                '
                ' Clear form and Autoload any workflows for the document
                '
                TaskAssistant1.Reset()
                ' Same untitled-document test as in Initialize: the extensionless title is
                ' compared case-insensitively with the untitled resource string, and only other
                ' titles autoload.
                Dim sDocTitle As String = mpApp.Document.Title
                '
                sDocTitle = System.IO.Path.GetFileNameWithoutExtension(sDocTitle)
                If 0 <> String.Compare(sDocTitle, My.Resources.sUntitled, True) Then
                    If Not mbAutoLoadDone Then
                        Log("TAForm Calling TaskAssistant1.AutoLoadWorkflows(" & mpApp.Document.Title & ")")
                        TaskAssistant1.AutoLoadWorkflows(mpApp.Document.Title, False)
                        mbAutoLoadDone = True
                    End If
                End If
            End If
        End If
        If mbLogEvents Then
            Log("TAForm.: Done DocumentEvents_OpenDocument")
        End If
        '
        ' Resize form based on what was loaded, but only do this 
        ' once per session. After that, let the user control the form's
        ' size
        '
        ResizeWindow()
    End Sub

    ''' <summary>
    ''' Resets the per-document flags first so the next NewDocument or OpenDocument reloads
    ''' configuration and autoloads, then clears the control and optionally closes workflows.
    ''' </summary>
    Private Sub DocumentEvents_CloseDocument(ByVal sender As Object, ByVal e As System.EventArgs) Handles mpEventHandler.DocumentEvents_CloseDocument
        If mbLogEvents Then
            Log("TAForm.: DocumentEvents_CloseDocument")
        End If
        Me.mbDocumentConfigComplete = False
        Me.mbAutoLoadDone = False

        TaskAssistant1.Reset()
        If IsExtensionEnabled() Then
            '
            ' Close workflows (prompts user if workflow cannot be autoloaded)
            '
            If chkCloseWorkflow.Checked Then
                Try
                    TaskAssistant1.CloseWorkflow(True)
                Catch ex As Exception
                    LogException("TAForm DocumentEvents_CloseDocument,closing workflow: ", ex)
                End Try
            End If
        End If

        ' Set last so MapsChanged events raised while the document is going away are ignored.
        mbDocumentIsClosed = True
    End Sub

    ''' <summary>
    ''' Only logs the event; no state changes.
    ''' </summary>
    Private Sub DocumentEvents_ActiveViewChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mpEventHandler.DocumentEvents_ActiveViewChanged
        If mbLogEvents Then
            Log("TAForm.: DocumentEvents_ActiveViewChanged")
        End If

    End Sub

    ''' <summary>
    ''' The event does not say which map changed, so the handler compares the document's map list
    ''' with the configuration to find additions or removals.
    ''' </summary>
    Private Sub DocumentEvents_MapsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mpEventHandler.DocumentEvents_MapsChanged
        If mbLogEvents Then
            Log("TAForm.: DocumentEvents_MapsChanged")
        End If

        If mpConfig Is Nothing Then
            Return
        End If

        If mbDocumentIsClosed Then
            Return
        End If
        If Me.IsExtensionEnabled Then
            ' we need to delete references to this map from our config variables 
            Dim idx As Integer
            Dim ipMaps As ESRI.ArcGIS.Carto.IMaps
            ' -- what to do?  we need to determine which map was deleted - unfortunately
            ' -- we only get a call saying something happened.  Let's compare the current
            ' -- map list with our current maps.  Any maps in the current list of maps
            ' -- that are not in our current list of maps, have been added.  Any map in
            ' -- our current list of maps that is NOT in the current list of maps has
            ' -- been deleted.

            ipMaps = mpApp.Document.Maps

            ' check for any new maps
            If ipMaps.Count > mpConfig.MapCount Then
                ' More maps in the document than in the configuration: each document map name not
                ' yet known is added. For example, config {A, B} and document {A, B, C} adds C.
                For idx = 0 To ipMaps.Count - 1
                    If mpConfig.ContainsMap(ipMaps.Item(idx).Name) = False Then
                        mpConfig.AddMap(ipMaps.Item(idx).Name)
                    End If
                Next
            Else
                ' there are the same or fewer maps in the combo than there are in the config control
                ' -- check for any deleted maps
                Dim collMaps As IList
                ' Same or fewer maps: starting from the configured data frame names, each document
                ' map name is removed, leaving only frames that no longer exist. For example,
                ' config {A, B, C} and document {A, C} leaves {B}, which is then removed from the
                ' configuration.
                collMaps = StepConfiguration.Instance.GetDataFrameNames
                For idx = 0 To ipMaps.Count - 1
                    collMaps.Remove(ipMaps.Item(idx).Name)
                Next

                ' collMaps only contains those maps in the config that are not present in the doc
                For idx = 0 To collMaps.Count - 1
                    StepConfiguration.Instance.RemoveDataFrame(CType(collMaps(idx), String))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only logs the event; no state changes.
    ''' </summary>
    Private Sub ActiveViewEvents_FocusMapChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mpEventHandler.ActiveViewEvents_FocusMapChanged
        If mbLogEvents Then
            Log("TAForm.: ActiveViewEvents_FocusMapChanged")
        End If

    End Sub

    ''' <summary>
    ''' Wired with AddHandler in Initialize rather than a Handles clause; it only logs.
    ''' </summary>
    Private Sub ActiveViewEvents_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If mbLogEvents Then
            Log("TAForm.: ActiveViewEvents_SelectionChanged")
        End If

    End Sub

    ''' <summary>
    ''' Rather than patching individual frames, all data frame entries are cleared and rebuilt from
    ''' the MXD, so frames the user removed drop out of the designer.
    ''' </summary>
    Private Sub ActiveViewEvents_ContentsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mpEventHandler.ActiveViewEvents_ContentsChanged
        If mbLogEvents Then
            Log("TAForm.: ActiveViewEvents_ContentsChanged")
        End If

        If mpConfig Is Nothing Then
            Return
        End If
        If Me.IsExtensionEnabled Then
            '
            ' Clear the map configuration from steps and 
            ' reload it - if user removed a data frame, then
            ' data frame is ignored from the designer
            '
            TaskAssistantStepConfiguration.ClearAllDataFrames()
            mpConfig.InitDataFramesFromMxd()
        End If
    End Sub

    ''' <summary>
    ''' Casts the added item to a layer and the active view to a map to get the map name; a cast
    ''' failure, for example when the view is not a map, is logged and the item is skipped.
    ''' </summary>
    Private Sub ActiveViewEvents_ItemAdded(ByVal sender As Object, ByVal e As ActiveViewEventArgs) Handles mpEventHandler.ActiveViewEvents_ItemAdded
        If mbLogEvents Then
            Log("TAForm.: ActiveViewEvents_ItemAdded")
        End If

        If mpConfig Is Nothing Then
            Return
        End If

        If Me.IsExtensionEnabled Then
            Dim ipLayer As ESRI.ArcGIS.Carto.ILayer
            Dim map_name As String

            Try
                ipLayer = CType(e.Item, ESRI.ArcGIS.Carto.ILayer)

                map_name = CType(e.ActiveView, ESRI.ArcGIS.Carto.IMap).Name
                AddLayer(map_name, ipLayer)
            Catch ex As Exception
                LogException("TAForm ActiveViewEvents_ItemAdded : ", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirrors ItemAdded: the deleted item's layer and map name are passed to RemoveLayer, and cast
    ''' failures are logged.
    ''' </summary>
    Private Sub ActiveViewEvents_ItemDeleted(ByVal sender As Object, ByVal e As ActiveViewEventArgs) Handles mpEventHandler.ActiveViewEvents_ItemDeleted
        If mbLogEvents Then
            Log("TAForm.: ActiveViewEvents_ItemDeleted")
        End If

        If mpConfig Is Nothing Then
            Return
        End If

        If Me.IsExtensionEnabled Then
            Dim ipLayer As ESRI.ArcGIS.Carto.ILayer
            Dim map_name As String

            Try
                ipLayer = CType(e.Item, ESRI.ArcGIS.Carto.ILayer)

                map_name = CType(e.ActiveView, ESRI.ArcGIS.Carto.IMap).Name
                RemoveLayer(map_name, ipLayer)
            Catch ex As Exception
                LogException("TAForm ActiveViewEvents_ItemDeleted : ", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a layer and then, if it is a composite layer, each child in order, recursing
    ''' depth-first so nested group layers are registered under the same map name as the top layer.
    ''' </summary>
    Private Sub AddLayer(ByVal sMap As String, ByVal ipLayer As ESRI.ArcGIS.Carto.ILayer)
        Dim ipComp As ESRI.ArcGIS.Carto.ICompositeLayer
        Dim idx As Integer

        If ipLayer Is Nothing Then
            Return
        End If

        If mpConfig Is Nothing Then
            Return
        End If

        ' add layer to collection
        mpConfig.AddLayer(sMap, ipLayer)

        ' Parent first, then children: a group containing layers L1 and L2 produces entries for
        ' the group, L1 and L2 under sMap.
        If TypeOf ipLayer Is ESRI.ArcGIS.Carto.ICompositeLayer Then
            ipComp = CType(ipLayer, ESRI.ArcGIS.Carto.ICompositeLayer)

            For idx = 0 To ipComp.Count - 1
                AddLayer(sMap, ipComp.Layer(idx))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes entries by layer name from the shared configuration, recursing into composite layers
    ''' in the same depth-first order as AddLayer; unlike AddLayer it does not need mpConfig.
    ''' </summary>
    Private Sub RemoveLayer(ByVal sMap As String, ByVal ipLayer As ESRI.ArcGIS.Carto.ILayer)
        Dim ipComp As ESRI.ArcGIS.Carto.ICompositeLayer
        Dim idx As Integer

        If ipLayer Is Nothing Then
            Return
        End If

        ' remove layer from collection
        StepConfiguration.Instance.RemoveLayerItem(sMap, ipLayer.Name)

        If TypeOf ipLayer Is ESRI.ArcGIS.Carto.ICompositeLayer Then
            ipComp = CType(ipLayer, ESRI.ArcGIS.Carto.ICompositeLayer)

            For idx = 0 To ipComp.Count - 1
                RemoveLayer(sMap, ipComp.Layer(idx))
            Next
        End If
    End Sub

#End Region

#Region "Editor Events"

    ''' <summary>
    ''' New editor templates are attached to their layer entries under the resolved map name; when
    ''' no map name can be found, the MXD part is reloaded instead. A layer with no configuration
    ''' entry is skipped.
    ''' </summary>
    Private Sub EditorEvents_TemplatesAdded(ByVal sender As Object, ByVal e As EditorTemplateEventArgs) Handles mpEditorEventHandler.EditEvents5_TemplatesAdded
        If mbLogEvents Then
            Log("TAForm.: EditorEvents_TemplatesAdded")
        End If

        ' Templates can be reported before the form has initialized; in that case full
        ' initialization replaces the incremental update.
        If Not Me.IsInitialized Then
            '
            ' Form is not initialized, exit since initialization
            ' will take care of everything - if no initialization
            ' do it now
            '
            If Not (mpApp Is Nothing) Then
                Initialize(mpApp.Application)
            End If
        ElseIf IsExtensionEnabled AndAlso Not mpConfig Is Nothing Then
            ' When there are editor templates add the template name associated with
            ' each layer into the configuration
            Dim sMap As String = ""
            ' Map name comes from the editor's map, falling back to the document's only map when
            ' there is exactly one; any exception during the lookup is ignored and leaves whatever
            ' name was found so far.
            Try
                If Not (e.Editor Is Nothing) Then
                    If Not (e.Editor.Map Is Nothing) Then
                        sMap = e.Editor.Map.Name
                    End If
                End If
                If 0 = sMap.Length Then
                    Dim pDoc As IMxDocument
                    pDoc = mpApp.Document()
                    If pDoc.Maps.Count = 1 Then
                        sMap = pDoc.Maps(0).Name
                    End If
                End If
            Catch ex As Exception
            End Try

            If 0 < sMap.Length Then
                Dim idx As Integer
                For idx = 0 To e.EditTemplates.Count - 1
                    Dim ipTemplate As ESRI.ArcGIS.Carto.IEditTemplate
                    Dim ipLayer As ESRI.ArcGIS.Carto.ILayer

                    ipTemplate = CType(e.EditTemplates.Element(idx), ESRI.ArcGIS.Carto.IEditTemplate)
                    ipLayer = ipTemplate.Layer

                    Dim pLayerItem As LayerItemConfig = StepConfiguration.Instance.GetLayerItem(sMap, ipLayer.Name)
                    '
                    If Not (pLayerItem Is Nothing) Then
                        ' Each template is stored with its name and tool on the layer entry it
                        ' belongs to.
                        Dim pTemplateItem As TemplateItemConfig = New TemplateItemConfig(ipTemplate.Name, ipTemplate.Tool)

                        pLayerItem.AddTemplate(pTemplateItem)
                    End If
                Next
            Else
                mpConfig.InitFromMxd(Me.chkAppendMxd.Checked)
            End If
            '
            ' Load the Mxd portion of the config
            '
            mpConfig.InitFromMxd(Me.chkAppendMxd.Checked)
            mbDocumentConfigComplete = True
        End If
    End Sub

    ''' <summary>
    ''' Removes each reported template from its layer entry by name and tool under the resolved map
    ''' name, falling back to a full MXD reload when no map name can be found.
    ''' </summary>
    Private Sub EditorEvents_TemplatesRemoved(ByVal sender As Object, ByVal e As EditorTemplateEventArgs) Handles mpEditorEventHandler.EditEvents5_TemplatesRemoved
        If mbLogEvents Then
            Log("TAForm.: EditorEvents_TemplatesRemoved")
        End If

        If Not Me.IsInitialized Then
            '
            ' Form is not initialized, exit since initialization
            ' will take care of everything - if no initialization
            ' do it now
            '
            If Not (mpApp Is Nothing) Then
                Initialize(mpApp.Application)
            End If
        ElseIf IsExtensionEnabled AndAlso Not mpConfig Is Nothing Then
            ' When there are editor templates remove the template name associated with
            ' each layer from the configuration
            Dim sMap As String = ""
            ' Same map name lookup as in TemplatesAdded: editor map first, else the only map in
            ' the document.
            Try
                If Not (e.Editor Is Nothing) Then
                    If Not (e.Editor.Map Is Nothing) Then
                        sMap = e.Editor.Map.Name
                    End If
                End If
                If 0 = sMap.Length Then
                    Dim pDoc As IMxDocument
                    pDoc = mpApp.Document()
                    If pDoc.Maps.Count = 1 Then
                        sMap = pDoc.Maps(0).Name
                    End If
                End If
            Catch ex As Exception
            End Try

            If 0 < sMap.Length Then
                Dim idx As Integer
                For idx = 0 To e.EditTemplates.Count - 1
                    Dim ipTemplate As ESRI.ArcGIS.Carto.IEditTemplate
                    Dim ipLayer As ESRI.ArcGIS.Carto.ILayer

                    ipTemplate = CType(e.EditTemplates.Element(idx), ESRI.ArcGIS.Carto.IEditTemplate)
                    ipLayer = ipTemplate.Layer
                    '
                    Dim pLayerItem As LayerItemConfig = StepConfiguration.Instance.GetLayerItem(sMap, ipLayer.Name)

                    If Not (pLayerItem Is Nothing) Then
                        ' Matching is by template name and tool, the same pair TemplatesAdded
                        ' stored.
                        pLayerItem.RemoveTemplateByName(ipTemplate.Name, ipTemplate.Tool)
                    End If
                Next
            Else
                mpConfig.InitFromMxd(Me.chkAppendMxd.Checked)
            End If
            '
            ' Load the Mxd portion of the config
            '
            mbDocumentConfigComplete = True
        End If
    End Sub

    ''' <summary>
    ''' A modified template replaces its layer's whole entry: the layer is removed from the
    ''' configuration and added back through mpConfig, so the entry reflects the layer's current
    ''' state.
    ''' </summary>
    Private Sub EditorEvents_TemplateModified(ByVal sender As Object, ByVal e As EditorTemplateEventArgs) Handles mpEditorEventHandler.EditEvents5_TemplateModified
        If mbLogEvents Then
            Log("TAForm.: EditorEvents_TemplateModified")
        End If

        If Not Me.IsInitialized Then
            '
            ' Form is not initialized, exit since initialization
            ' will take care of everything - if no initialization
            ' do it now
            '
            If Not (mpApp Is Nothing) Then
                Initialize(mpApp.Application)
            End If
        ElseIf IsExtensionEnabled AndAlso Not mpConfig Is Nothing Then
            ' When there is a template modification replace the layer information
            Dim sMap As String = ""
            ' Same map name lookup as the other template handlers.
            Try
                If Not (e.Editor Is Nothing) Then
                    If Not (e.Editor.Map Is Nothing) Then
                        sMap = e.Editor.Map.Name
                    End If
                End If
                If 0 = sMap.Length Then
                    Dim pDoc As IMxDocument
                    pDoc = mpApp.Document()
                    If pDoc.Maps.Count = 1 Then
                        sMap = pDoc.Maps(0).Name
                    End If
                End If
            Catch ex As Exception
            End Try

            If 0 < sMap.Length Then
                Dim idx As Integer
                For idx = 0 To e.EditTemplates.Count - 1
                    Dim ipTemplate As ESRI.ArcGIS.Carto.IEditTemplate
                    Dim ipLayer As ESRI.ArcGIS.Carto.ILayer

                    ipTemplate = CType(e.EditTemplates.Element(idx), ESRI.ArcGIS.Carto.IEditTemplate)
                    ipLayer = ipTemplate.Layer

                    ' Delete the existing layer info from the config and re-add it
                    StepConfiguration.Instance.RemoveLayerItem(sMap, ipLayer.Name)
                    mpConfig.AddLayer(sMap, ipLayer)
                Next
            Else
                mpConfig.InitFromMxd(Me.chkAppendMxd.Checked)
            End If
            '
            ' Load the Mxd portion of the config
            '
            mbDocumentConfigComplete = True
        End If

    End Sub

#End Region

#Region "TaskAssistant Events"

    ''' <summary>
    ''' The workflow control asks for a configuration refresh; the refresh button handler does the
    ''' work, including its confirmation prompt.
    ''' </summary>
    Private Sub TaskAssistant1_RefreshConfiguration(ByVal sender As Object, ByVal e As System.EventArgs) Handles TaskAssistant1.RefreshConfiguration
        btnRefresh_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Fills the help view before the selection changes, but only when the help tab is enabled in
    ''' the configuration.
    ''' </summary>
    Private Sub TaskAssistant1_BeforeStepSelected(ByVal sender As Object, ByVal e As StepEventArgs) Handles TaskAssistant1.BeforeStepSelected
        If TAFormConfig.Instance.ShowHelp Then
            '
            ' Update help, if shown
            '
            ShowStepHelp(e.StepInfo)
        End If
    End Sub

    ''' <summary>
    ''' When the Designer tab is present the grid follows the tree selection; read-only steps also
    ''' show their description as the tree tooltip, and other steps clear it.
    ''' </summary>
    Private Sub TaskAssistant1_AfterStepSelected(ByVal sender As Object, ByVal e As StepEventArgs) Handles TaskAssistant1.AfterStepSelected
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_AfterStepSelected")
        End If

        If Me.tabTaskAssistant.TabPages.Contains(Me.tabDesigner) Then
            StepPropertyGrid2.SelectedStep = e.StepInfo
            If Not e.StepInfo.Name Is Nothing Then
                Log("TAForm: TaskAssistant1_AfterStepSelected: e.StepInfo.Name '" & _
                    e.StepInfo.Name & "'")
            Else
                Log("TAForm: TaskAssistant1_AfterStepSelected: e.StepInfo.Name '" & _
                    "NOTHING" & "'")
            End If

        End If

        If e.StepInfo.ReadOnly Then
            ToolTip1.SetToolTip(TaskAssistant1.TreeView, e.StepInfo.Description.DescriptionText)
        Else
            ToolTip1.SetToolTip(TaskAssistant1.TreeView, "")
        End If
        Me.TaskAssistant1.Focus()
    End Sub

    ''' <summary>
    ''' Shows a loading message on the ArcMap status bar; the matching End handler clears it.
    ''' </summary>
    Private Sub TaskAssistant1_BeginLoadWorkflowFile(ByVal sender As Object, ByVal e As WorkflowEventArgs) Handles TaskAssistant1.BeginLoadWorkflowFile
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_BeginLoadWorkflowFile")
        End If

        mpApp.Application.StatusBar.Message(0) = My.Resources.sTAOpenXML
    End Sub

    ''' <summary>
    ''' After a file load the toolbar toggles are refreshed from the loaded workflow's settings, so
    ''' the buttons show what the file specified, then the status bar and default tab are updated.
    ''' </summary>
    Private Sub TaskAssistant1_EndLoadWorkflowFile(ByVal sender As Object, ByVal e As WorkflowEventArgs) Handles TaskAssistant1.EndLoadWorkflowFile
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_EndLoadWorkflowFile")
        End If

        mpApp.Application.StatusBar.Message(0) = ""
        tbtnLogHistory.Checked = TaskAssistant1.LogSteps
        tbtnLockStep.Checked = TaskAssistant1.LockSteps
        tbtnEvaluate.Checked = TaskAssistant1.EvaluateSteps
        tbtnEnforceOrder.Checked = TaskAssistant1.EnforceStepOrder
        UpdateStatusBar(TaskAssistant1.WorkflowFile)
        UpdateDefaultTab()
    End Sub

    ''' <summary>
    ''' Same status message as a file load, for workflows loaded from XML text.
    ''' </summary>
    Private Sub TaskAssistant1_BeginLoadWorkflowXML(ByVal sender As Object, ByVal e As WorkflowXMLEventArgs) Handles TaskAssistant1.BeginLoadWorkflowXML
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_BeginLoadWorkflowXML")
        End If

        mpApp.Application.StatusBar.Message(0) = My.Resources.sTAOpenXML
    End Sub

    ''' <summary>
    ''' Same post-load sync as EndLoadWorkflowFile: toolbar toggles from the workflow, status bar
    ''' from its file name, then the configured default tab.
    ''' </summary>
    Private Sub TaskAssistant1_EndLoadWorkflowXML(ByVal sender As Object, ByVal e As WorkflowXMLEventArgs) Handles TaskAssistant1.EndLoadWorkflowXML
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_EndLoadWorkflowXML")
        End If

        mpApp.Application.StatusBar.Message(0) = ""
        tbtnLogHistory.Checked = TaskAssistant1.LogSteps
        tbtnLockStep.Checked = TaskAssistant1.LockSteps
        tbtnEvaluate.Checked = TaskAssistant1.EvaluateSteps
        tbtnEnforceOrder.Checked = TaskAssistant1.EnforceStepOrder
        UpdateStatusBar(TaskAssistant1.WorkflowFile)
        UpdateDefaultTab()
    End Sub

    ''' <summary>
    ''' A new workflow has no file yet, so UpdateStatusBar shows the untitled text.
    ''' </summary>
    Private Sub TaskAssistant1_NewWorkflow(ByVal sender As Object, ByVal e As WorkflowEventArgs) Handles TaskAssistant1.NewWorkflow
        If mbLogEvents Then
            Log("TAForm: Taskassistant1_NewWorkflow")
        End If
        UpdateStatusBar(TaskAssistant1.WorkflowFile)
    End Sub

    ''' <summary>
    ''' Runs the ClearSteps handling first, then sets the labels: an empty tree blanks them, any
    ''' remaining nodes show the untitled text.
    ''' </summary>
    Private Sub TaskAssistant1_ClosedWorkflow(ByVal sender As Object, ByVal e As WorkflowEventArgs) Handles TaskAssistant1.ClosedWorkflow
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_ClosedWorkflow")
        End If

        ' This event gets called when the control shuts down or 
        ' when the workflow should have no workflows (logically
        ' the same as clearing the steps
        TaskAssistant1_ClearSteps(sender, System.EventArgs.Empty)

        If TaskAssistant1.TreeView.GetNodeCount(False) = 0 Then
            sbarTaskAssistant.Text = ""
            lblWorkflow.Text = ""
        Else
            sbarTaskAssistant.Text = My.Resources.sCurrentWorkflowUntitled
            lblWorkflow.Text = My.Resources.sCurrentWorkflowUntitled
        End If
        ToolTip1.SetToolTip(sbarTaskAssistant, sbarTaskAssistant.Text)
        ToolTip1.SetToolTip(lblWorkflow, lblWorkflow.Text)

        ' Pushes the current toolbar toggles onto the workflow item, so the user's lock, evaluate,
        ' order and history choices carry over to the workflow that replaces the closed one.
        TaskAssistant1.WorkflowItem.LogHistory = tbtnLogHistory.Checked()
        TaskAssistant1.WorkflowItem.LockSteps = tbtnLockStep.Checked()
        TaskAssistant1.WorkflowItem.EvaluateSteps = tbtnEvaluate.Checked()
        TaskAssistant1.WorkflowItem.EnforceStepOrder = tbtnEnforceOrder.Checked()
    End Sub

    Private Sub TaskAssistant1_EndWriteWorkflowToFile(ByVal sender As Object, ByVal e As WorkflowEventArgs) Handles TaskAssistant1.EndWriteWorkflowToFile
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_EndWriteWorkflowToFile")
        End If

        UpdateStatusBar(TaskAssistant1.WorkflowFile)
    End Sub

    ''' <summary>
    ''' Also reached from ClosedWorkflow; clears docked and floating help, and in Editing mode
    ''' clears history and the designer selection when nothing is left to show.
    ''' </summary>
    Private Sub TaskAssistant1_ClearSteps(ByVal sender As Object, ByVal e As System.EventArgs) Handles TaskAssistant1.ClearSteps
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_ClearSteps")
        End If

        ' Clean up the help if shown
        txtHelp.Rtf = ""
        txtHelp.Text = ""
        '
        If Not (frmHelp Is Nothing) Then
            SetFloatingHelpText("")
        End If
        '
        If TaskAssistant1.Mode = enumTAMode.Editing Then
            ' With an empty tree, history is cleared and the designer grid is emptied; with nodes
            ' but no selection only the grid is emptied.
            If TaskAssistant1.TreeView.GetNodeCount(False) = 0 Then
                ' The history tab has to be updated here because 
                ' Designer/side by side mode clears items by
                ' closing workflows
                lvwHistory.Items.Clear()
                If Me.tabTaskAssistant.Contains(tabDesigner) Then
                    StepPropertyGrid2.SelectedStep = Nothing
                End If
            ElseIf (TaskAssistant1.SelectedStep Is Nothing) Then
                If Me.tabTaskAssistant.Contains(tabDesigner) Then
                    StepPropertyGrid2.SelectedStep = Nothing
                End If
            End If
        End If

        If TaskAssistant1.TreeView.GetNodeCount(False) = 0 Then
            sbarTaskAssistant.Text = ""
            lblWorkflow.Text = ""
        End If
        ToolTip1.SetToolTip(sbarTaskAssistant, sbarTaskAssistant.Text)
        ToolTip1.SetToolTip(lblWorkflow, lblWorkflow.Text)
    End Sub

    ''' <summary>
    ''' Resets the designer grid only when the deleted step compares equal to the one it is showing.
    ''' </summary>
    Private Sub TaskAssistant1_DeleteStep(ByVal sender As Object, ByVal e As StepEventArgs) Handles TaskAssistant1.DeleteStep
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_DeleteStep")
        End If
        If (StepPropertyGrid2.SelectedStep IsNot Nothing) AndAlso _
           e.StepInfo.CompareTo(StepPropertyGrid2.SelectedStep) = 0 Then
            StepPropertyGrid2.Reset()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the Designer tab in step with the mode and preserves the selected tab. Designer is
    ''' shown only in Editing mode and is always placed just before Properties.
    ''' </summary>
    Private Sub TaskAssistant1_ChangeMode(ByVal sender As Object, ByVal e As EventArgs) Handles TaskAssistant1.ChangeMode
        If mbLogEvents Then
            Log("TAForm: TaskAssistant1_ChangeMode")
        End If

        Dim bEditMode As Boolean
        Dim iSelIdx As Integer = -1

        ' The index is captured before tabs move so the user stays on the same page where
        ' possible; -1 means no tab was selected and no index is restored.
        If tabTaskAssistant.SelectedTab IsNot Nothing Then
            iSelIdx = tabTaskAssistant.TabPages.IndexOf(tabTaskAssistant.SelectedTab)
        End If
        '
        If TaskAssistant1.Mode = enumTAMode.Editing Then
            bEditMode = True
        Else
            bEditMode = False
        End If

        If bEditMode = False Then
            ' Leaving Editing while on Designer falls back to the first tab.
            If tabTaskAssistant.SelectedTab Is tabDesigner Then
                iSelIdx = 0
            End If
            If tabTaskAssistant.TabPages.Contains(tabDesigner) Then
                Me.tabTaskAssistant.TabPages.Remove(tabDesigner)

                ' Properties moves one slot left when Designer before it is removed, so its saved
                ' index is reduced: tabs [Help, History, Designer, Properties] with Properties at
                ' 3 give [Help, History, Properties] and index 2.
                If iSelIdx > 0 AndAlso tabTaskAssistant.SelectedTab Is tabProperties Then
                    iSelIdx = iSelIdx - 1
                End If
            End If
        Else
            If Not (Me.tabTaskAssistant.TabPages.Contains(tabDesigner)) Then
                ' Properties is taken out and appended after Designer so the pair keeps its order:
                ' [Help, History, Properties] with index 2 becomes [Help, History, Designer,
                ' Properties] with index 3.
                If tabTaskAssistant.SelectedTab Is tabProperties Then
                    iSelIdx = iSelIdx + 1
                End If

                Me.tabTaskAssistant.TabPages.Remove(tabProperties)
                Me.tabTaskAssistant.TabPages.Add(tabDesigner)
                Me.tabTaskAssistant.TabPages.Add(tabProperties)
            End If
        End If

        If iSelIdx <> -1 Then
            tabTaskAssistant.SelectedIndex = iSelIdx
        End If

        If mbLogEvents Then
            Log("TAForm: end TaskAssistant1_ChangeExecuteOnlyMode")
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the grid so the renamed step's label appears in its properties.
    ''' </summary>
    Private Sub TaskAssistant1_StepLabelEdited(ByVal sender As Object, ByVal e As StepLabelEditEventArgs) Handles TaskAssistant1.StepLabelEdited
        If Me.LogEvents Then
            Log("TaskAssistant1_StepLabelEdited")
        End If
        If StepPropertyGrid2.SelectedStep IsNot Nothing Then
            StepPropertyGrid2.RefreshGrid()
        End If
    End Sub

#End Region

#Region "Step Designer Events"

    ''' <summary>
    ''' New steps from the grid go into the tree only in Editing mode; in execute-only mode they are
    ''' ignored.
    ''' </summary>
    Private Sub StepPropertyGrid2_NewStep(ByVal sender As Object, ByVal e As StepEventArgs) Handles StepPropertyGrid2.NewStep
        If mbLogEvents Then
            Log("TAForm: StepPropertyGrid2_NewStep")
        End If

        If TaskAssistant1.Mode = enumTAMode.Editing Then
            '
            ' Add the step to the taskassistant - it puts the focus on
            ' the treeview & tooltip
            '
            TaskAssistant1.AddNewStep(e.StepInfo)
        End If
    End Sub

    ''' <summary>
    ''' Reverting edits in the grid pushes the restored step back into the tree.
    ''' </summary>
    Private Sub StepPropertyGrid2_ResetStepEdits(ByVal sender As Object, ByVal e As StepEditEventArgs) Handles StepPropertyGrid2.ResetStepEdits
        If mbLogEvents Then
            Log("TAForm: StepPropertyGrid2_ResetStepEdits")
        End If

        If e.StepInfoAfter IsNot Nothing Then
            TaskAssistant1.UpdateStep(e.StepInfoAfter)
        End If
    End Sub

    ''' <summary>
    ''' Grid edits are applied to the tree unless the event carries no step.
    ''' </summary>
    Private Sub StepPropertyGrid2_UpdateStep(ByVal sender As Object, ByVal e As StepPropertyEventArgs) Handles StepPropertyGrid2.UpdateStep
        If mbLogEvents Then
            Log("TAForm: StepPropertyGrid2_UpdateStep")
        End If
        If e.StepInfo Is Nothing Then
            Return
        End If
        '
        TaskAssistant1.UpdateStep(e.StepInfo)
    End Sub

#End Region

#Region "Step Execution Events"
    ''' <summary>
    ''' All completion handling lives in HandleStepExecution.
    ''' </summary>
    Private Sub StepInfoExecute1_StepExecuted(ByVal sender As Object, ByVal e As StepEventArgs) Handles StepInfoExecute1.StepExecuted
        If mbLogEvents Then
            Log("TAForm: StepInfoExecute1_StepExecuted")
        End If
        HandleStepExecution(e.StepInfo)
    End Sub

    ''' <summary>
    ''' Evaluation only redraws the step; unlike execution it does not change its status or write
    ''' history.
    ''' </summary>
    Private Sub StepInfoExecute1_StepEvaluated(ByVal sender As Object, ByVal e As Esri.Apf.Apps.TaskAssistantSDK.StepEventArgs) Handles StepInfoExecute1.StepEvaluated
        TaskAssistant1.RefreshStep(e.StepInfo)
    End Sub
#End Region

#Region "TaskAssistant Events"
    ''' <summary>
    ''' Validation errors turn execution off and lock the checkbox; the suppression flag keeps
    ''' mbSaveExecutionState at the user's last choice so AfterResetNodes can restore it.
    ''' </summary>
    Private Sub TaskAssistant1_AfterValidateNodes(ByVal sender As Object, ByVal e As ValidateWorkflowEventArgs) Handles TaskAssistant1.AfterValidateNodes
        If e.ValidationErrors.Count > 0 Then
            mbIgnoreEvents = True
            chkExecuteStep.Checked = False
            chkExecuteStep.Enabled = False
            mbIgnoreEvents = False
        End If
    End Sub

    ''' <summary>
    ''' Restores the execution checkbox to the saved state; it is re-enabled only in Editing mode
    ''' because execute-only mode keeps it locked.
    ''' </summary>
    Private Sub TaskAssistant1_AfterResetNodes(ByVal sender As Object, ByVal e As EventArgs) Handles TaskAssistant1.AfterResetNodes
        mbIgnoreEvents = True
        chkExecuteStep.Checked = mbSaveExecutionState
        If TaskAssistant1.Mode = enumTAMode.Editing Then
            chkExecuteStep.Enabled = True
        End If
        mbIgnoreEvents = False
    End Sub

#End Region

#Region "Methods exposed on Add-in"
    ''' <summary>
    ''' Same behaviour as BeforeStepSelected: help is updated only when the help tab is enabled.
    ''' </summary>
    Private Sub TaskAssistant1_ShowStepHelp(ByVal sender As Object, ByVal e As StepEventArgs) Handles TaskAssistant1.ShowStepHelp
        If TAFormConfig.Instance.ShowHelp Then
            '
            ' Update help, if shown
            '
            ShowStepHelp(e.StepInfo)
        End If
    End Sub

    ''' <summary>
    ''' Adds a step built from the current map environment below the selected step. Editing mode
    ''' only; an empty workflow or a missing selection shows a warning instead.
    ''' </summary>
    Sub AddStepFromMXDToTaskAssistant()
        If mbLogEvents Then
            Log("AddStepFromMXDToTaskAssistant")
        End If

        ' Get the step from the mxd environment
        If TaskAssistant1.Mode = enumTAMode.Editing Then
            Dim pStepInfo As StepInfo
            ' Nothing here means the form is uninitialized or the extension is disabled, and the
            ' method does nothing.
            pStepInfo = StepInfoFromMXD
            If pStepInfo IsNot Nothing Then
                If TaskAssistant1.CountSteps = 0 Then
                    MsgBox(My.Resources.sMxdStepAddError, _
                           MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, _
                           My.Resources.sMxdStepAddErrorCaption)
                Else
                    If TaskAssistant1.SelectedStep Is Nothing Then
                        MsgBox(My.Resources.sNewStepAddError, _
                               MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, _
                               My.Resources.sMxdStepAddErrorCaption)
                    Else
                        TaskAssistant1.AddNewStep(pStepInfo)
                    End If
                End If
            End If
            '
        End If
    End Sub
#End Region

#Region "Handle Step Execution"
    ''' <summary>
    ''' History is written only when the help-history tab is enabled and the workflow logs steps;
    ''' the step is then marked complete and refreshed so the tree shows it as done.
    ''' </summary>
    Private Sub HandleStepExecution(ByVal ipStepInfo As StepInfo)
        Log("HandleStep: Executed step")
        '
        ' Log the step that was executed
        '
        If TAFormConfig.Instance.ShowHistory Then
            If TaskAssistant1.LogSteps = True Then
                ' Records the executing Windows user and the current time, which the Date overload
                ' formats with the full date-time pattern.
                LoadHistoryEntry(ipStepInfo.Name, Environment.UserName(), Now(), "")
            End If
        End If

        ipStepInfo.Status = StepInfo.enumStepStatus.Complete
        '
        ' Refresh will show the step completion graphics in the tree view & 
        ' update the StepDesigner if required
        '
        TaskAssistant1.RefreshStep(ipStepInfo)
    End Sub
#End Region

#Region "Handle Step Execution Check Box Checked Event"
    ''' <summary>
    ''' Execution and step-state display always follow the checkbox, but the saved state only
    ''' changes for user or non-suppressed changes. For example, AfterValidateNodes unchecking it
    ''' under suppression keeps mbSaveExecutionState True.
    ''' </summary>
    Private Sub chkExecuteStep_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkExecuteStep.CheckedChanged
        StepInfoExecute1.ExecuteSteps = chkExecuteStep.Checked
        If mbIgnoreEvents = False Then
            mbSaveExecutionState = chkExecuteStep.Checked
        End If
        RefreshExecutePic()
        TaskAssistant1.ShowStepState = chkExecuteStep.Checked
    End Sub

    ''' <summary>
    ''' Clicking the picture toggles the checkbox, which runs its CheckedChanged handler; nothing
    ''' happens while the checkbox is disabled.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        If chkExecuteStep.Enabled Then
            chkExecuteStep.Checked = Not chkExecuteStep.Checked
        End If
    End Sub

    ''' <summary>
    ''' The picture and its tooltip mirror the checkbox; it is called after every programmatic or
    ''' user change to the checkbox.
    ''' </summary>
    Private Sub RefreshExecutePic()
        If chkExecuteStep.Checked Then
            PictureBox1.Image = ImageListDetails.Images.Item(5)
            ToolTip1.SetToolTip(PictureBox1, My.Resources.sExecuteStepsOn)
        Else
            PictureBox1.Image = ImageListDetails.Images.Item(2)
            ToolTip1.SetToolTip(PictureBox1, My.Resources.sExecuteStepsOff)
        End If
        PictureBox1.Refresh()
    End Sub

#End Region

#Region "Help Context Menu"
    ''' <summary>
    ''' Floating help moves the help text into the popup and removes the Help tab;
    ''' frmPopup_ShowHelpTab reverses this.
    ''' </summary>
    Private Sub ContextMenuHelpItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuHelpPopup.Click
        Dim pItem As MenuItem = CType(sender, MenuItem)

        Log("ContextMenuHelpItem_Click menuitem: '" & pItem.Text & "'")

        If pItem Is mnuHelpPopup Then
            mbHelpFloating = True
            frmHelp.Show()
            frmHelp.BringToFront()
            ' mbHelpFloating must already be True here, otherwise SetFloatingHelpText would skip
            ' copying the text.
            SetFloatingHelpText(txtHelp.Rtf)
            tabHelp.Visible = False
            tabTaskAssistant.TabPages.Remove(tabHelp)
        End If
    End Sub

    ''' <summary>
    ''' Clearing the field lets SetFloatingHelpText create a fresh popup the next time floating help
    ''' needs one.
    ''' </summary>
    Private Sub frmHelp_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles frmHelp.FormClosed
        ' Form closing, set help variable to null
        frmHelp = Nothing
    End Sub

    ''' <summary>
    ''' Docking help again hides the popup, stops the floating mode and puts the Help tab back as
    ''' the first tab.
    ''' </summary>
    Private Sub frmPopup_ShowHelpTab() Handles frmHelp.ShowHelpTab
        mbHelpFloating = False
        frmHelp.Hide()
        tabHelp.Visible = True
        tabTaskAssistant.TabPages.Insert(0, tabHelp)
    End Sub

    ''' <summary>
    ''' Shows the step's RTF description, or a plain message naming the step when the description is
    ''' empty; a Nothing step leaves the help unchanged.
    ''' </summary>
    Private Sub ShowStepHelp(ByVal ipStepInfo As StepInfo)
        If ipStepInfo Is Nothing Then
            Return
        End If

        If ipStepInfo.Description.DescriptionTextLength > 0 Then
            txtHelp.Rtf = ipStepInfo.Description.Description

        Else
            txtHelp.Rtf = ""
            txtHelp.Text = String.Format(My.Resources.sHelpNone, ipStepInfo.Name)
        End If

        txtHelp.Refresh()
        SetFloatingHelpText(txtHelp.Rtf)
    End Sub

    ''' <summary>
    ''' Suppresses every typed character, so the box only displays help text.
    ''' </summary>
    Private Sub txtHelp_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtHelp.KeyPress
        ' RichTextBox should be read-only, so eat all key presses
        e.Handled = True
    End Sub

    ''' <summary>
    ''' With Ctrl held, only Ctrl+C (copy), Ctrl+Home and Ctrl+End get through; Shift+Insert,
    ''' Delete, Backspace and Enter are also suppressed, so navigation and copying remain possible
    ''' but the text cannot change.
    ''' </summary>
    Private Sub txtHelp_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtHelp.KeyDown
        ' Eat any control options other than copy
        If (e.Control) AndAlso (Not (e.KeyCode = System.Windows.Forms.Keys.C) And _
                            Not (e.KeyCode = System.Windows.Forms.Keys.Home) And _
                            Not (e.KeyCode = System.Windows.Forms.Keys.End)) Then
            e.Handled = True
        End If

        ' Eat shift insert
        If (e.Shift) And (e.KeyCode = System.Windows.Forms.Keys.Insert) Then
            e.Handled = True
        End If

        ' Eat any other delete actions (For some reason backspace came through)
        If (e.KeyCode = System.Windows.Forms.Keys.Delete) Or _
                (e.KeyCode = System.Windows.Forms.Keys.Back) Or _
                (e.KeyCode = System.Windows.Forms.Keys.Return) Then
            e.Handled = True
        End If
    End Sub

    ' Added so we can follow links in help
    Private Sub txtHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles txtHelp.LinkClicked
        ' The link text is handed to the shell, which opens it with its associated program; any
        ' failure is shown as a warning rather than thrown.
        Try
            Process.Start(e.LinkText)
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.sStepHelp, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The popup always receives the docked box's current RTF, so callers fill or clear txtHelp
    ''' first; when floating help is off nothing happens.
    ''' </summary>
    Private Sub SetFloatingHelpText(ByVal sHelp As String)
        If mbHelpFloating Then
            ' Help is active and floating, make sure help form exists
            ' Reopening or after grabbing focus from TaskAssistant
            ' Check for null screws up window when stepinfoeditor is active
            If frmHelp Is Nothing Then
                frmHelp = New frmHelpPopup()
                frmHelp.Show()
                frmHelp.BringToFront()
            End If
            frmHelp.txtHelp.Rtf = txtHelp.Rtf
            frmHelp.Refresh()
        End If
    End Sub
#End Region

#Region "History Context Menu"

    ''' <summary>
    ''' Load is always available; clear, save and notes need at least one history row.
    ''' </summary>
    Private Sub ctxHistory_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles ctxHistory.Popup
        Dim bNonZero As Boolean

        bNonZero = (lvwHistory.Items.Count > 0)

        ' Enable menu items if the history is not empty
        mnuClearHistory.Enabled = bNonZero
        mnuLoadHistory.Enabled = True
        mnuSaveHistory.Enabled = bNonZero
        mnuEditNotes.Enabled = bNonZero
    End Sub

    ''' <summary>
    ''' Shared handler for the four history menu items, dispatched by comparing the sender with each
    ''' item.
    ''' </summary>
    Private Sub ContextMenuHistoryItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuClearHistory.Click, mnuSaveHistory.Click, mnuEditNotes.Click, mnuLoadHistory.Click
        Dim pItem As MenuItem = CType(sender, MenuItem)

        Log("ContextMenuHistoryItem_Click menuitem: '" & pItem.Text & "'")
        '
        If pItem Is mnuClearHistory Then
            ClearHistory()
        ElseIf pItem Is mnuSaveHistory Then
            SaveHistory()
        ElseIf pItem Is mnuLoadHistory Then
            LoadHistory()
        ElseIf pItem Is mnuEditNotes Then
            ShowNotesDialog()
        End If
    End Sub

    ''' <summary>
    ''' Edits the notes column of the first selected history row through a modal dialog; with no
    ''' selection only an information message is shown.
    ''' </summary>
    Private Sub ShowNotesDialog()
        If lvwHistory.SelectedItems.Count = 0 Then
            MsgBox(My.Resources.sAddNotes, _
                   MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, _
                   My.Resources.sEditNotes)
            Return
        End If

        '
        ' Get the current note from the control
        '
        Dim pLVItem As ListViewItem = lvwHistory.SelectedItems.Item(0)
        Dim sTaskName As String = pLVItem.Text()
        ' Sub-item 3 is the Notes column: sub-item 0 is the task text, then operator, date and
        ' notes in the order the Load handler creates the columns.
        Dim sNotes As String = pLVItem.SubItems.Item(3).Text()

        ' Create and show the form
        Dim frmNote As New frmNotes()

        frmNote.Text = String.Format(My.Resources.sNotes, sTaskName)
        frmNote.Notes = sNotes

        frmNote.ShowDialog()

        If frmNote.TextEdited Then
            Dim sNewNote As String

            sNewNote = frmNote.Notes()
            '
            ' Updates can introduce delimiters, so here they are eliminated, and 
            ' the CrLf changed to a space from the notes user-input
            '
            sNewNote = Replace(sNewNote, ";", "")
            sNewNote = Replace(sNewNote, vbCrLf, " ")
            sNewNote = Replace(sNewNote, vbTab, " ")
            '
            pLVItem.SubItems(3).Text = sNewNote
        End If
        ' The dialog is disposed explicitly after the modal display.
        frmNote.Dispose()
    End Sub
    ''' <summary>
    ''' Formats the date with the "F" full date-time pattern of the current culture and traces the
    ''' entry.
    ''' </summary>
    Public Sub LoadHistoryEntry(ByVal strTask As String, _
                                ByVal strUser As String, _
                                ByVal dtTimeStamp As Date, _
                                ByVal strNotes As String)

        LoadLogEntry(strTask, strUser, dtTimeStamp.ToString("F"), strNotes, True)

    End Sub
    ''' <summary>
    ''' Takes an already formatted date string; the entry is also traced.
    ''' </summary>
    Public Sub LoadHistoryEntry(ByVal strTask As String, _
                                ByVal strUser As String, _
                                ByVal strDate As String, _
                                ByVal strNotes As String)

        LoadLogEntry(strTask, strUser, strDate, strNotes, True)

    End Sub
    ''' <summary>
    ''' Appends one history row in column order and, when bTrace is set and listeners exist, writes
    ''' the same four fields joined by semicolons to Trace; errors are logged and the row may be
    ''' partly filled.
    ''' </summary>
    Private Sub LoadLogEntry(ByVal strTask As String, _
                             ByVal strUser As String, _
                             ByVal strDate As String, _
                             ByVal strNotes As String, ByVal bTrace As Boolean)
        Dim lvItem As ListViewItem
        Try
            '
            ' First load the task name & create the ListViewItem
            '
            lvItem = lvwHistory.Items.Add(strTask)
            Log("Node added")
            '
            ' Once the item has been added, then you can set the subitems
            ' They have to come after the item.Add() call
            '
            lvItem.SubItems.Add(strUser)
            lvItem.SubItems.Add(strDate)
            lvItem.SubItems.Add(strNotes)

            ' Rows reloaded from a file pass False, so reading a history file back does not write
            ' its entries to the trace listeners again.
            If bTrace = True Then
                If Trace.Listeners.Count > 0 Then
                    Dim s As String
                    s = strTask & ";" & strUser & ";" & strDate & ";" & strNotes
                    Trace.WriteLine(s)
                End If
            End If

        Catch ex As Exception
            LogException("LoadLogEntry: error adding node '" & strTask & "':", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Reads a semicolon-delimited history file into the list. Existing rows can be replaced (Yes),
    ''' kept with the file appended (No) or the load aborted (Cancel); read failures show a message.
    ''' </summary>
    Private Sub LoadHistory()
        Dim cdlg As New CommonDlgSupport
        cdlg.InitialFolder = ""

        Dim sHistoryFile As String = CommonDlgSupport.OpenFile(Me.ParentForm, My.Resources.sLoadHistory, CommonDlgSupport.TEXTFILEFILTER)
        ' An empty path means the user cancelled the open dialog.
        If 0 = sHistoryFile.Length Then
            Return
        End If

        Dim sHistory As String = ""
        Try
            sHistory = Esri.Apf.Common.IO.TextFileIO.GetFileAsString(sHistoryFile)
        Catch ex As Exception
            LogException("Exception loading history: ", ex)
            MessageBox.Show(My.Resources.sHistoryLogLoadError, _
                            My.Resources.sLoadHistoryCaption, MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
            Return
        End Try

        If sHistory.Length > 0 Then
            ' Step through lines - stop loading once a line
            ' contains the wrong number of fields
            '
            Dim pResponse As DialogResult
            Dim idx As Integer
            Dim sLine As String
            Dim bValid As Boolean

            ' Prompt for removal of existing items if any exist
            If lvwHistory.Items.Count > 0 Then
                pResponse = MessageBox.Show(My.Resources.sHistoryLogItemsExist + _
                                            vbCrLf + vbCrLf + _
                                            My.Resources.sHistoryLogItemsRemove, _
                                                My.Resources.sLoadHistoryCaption, _
                                                MessageBoxButtons.YesNoCancel, _
                                                MessageBoxIcon.Question)
                If (pResponse = DialogResult.Cancel) Then
                    ' Abort
                    Return
                End If
                If (pResponse = DialogResult.Yes) Then
                    ' Remove existing items
                    lvwHistory.Items.Clear()
                End If
                '
                ' Otherwise, No is, keep these and append the items
                '
            End If
            '
            Dim sAryLines() As String = sHistory.Split(vbCrLf.ToCharArray)

            bValid = True
            For idx = 0 To sAryLines.Length - 1
                sLine = sAryLines(idx)

                ' Once a line has the wrong field count, all remaining lines are skipped; rows
                ' loaded before it stay in the list.
                If (bValid = True) AndAlso (sLine.Length > 0) Then
                    ' Empty lines are OK

                    Dim sAryFields() As String
                    sAryFields = sLine.Split(";".ToCharArray)

                    ' A line must have exactly as many fields as the list has columns (four):
                    ' "Task;User;Date;Notes" loads, while "Task;User;Date" stops the load with an
                    ' error message.
                    If sAryFields.Length <> lvwHistory.Columns.Count Then
                        MessageBox.Show(My.Resources.sHistoryLogColumnError, _
                                        My.Resources.sLoadHistoryCaption, MessageBoxButtons.OK, _
                                            MessageBoxIcon.Information)
                        bValid = False
                        ' Do nothing
                    Else
                        LoadLogEntry(sAryFields(0), sAryFields(1), _
                                     sAryFields(2), sAryFields(3), _
                                     False)
                    End If
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Returns one semicolon-joined string per row in the same field order LoadHistory expects.
    ''' </summary>
    Public Function GetHistory() As Collections.Specialized.StringCollection
        Dim idx As Integer
        Dim pStrList As New Collections.Specialized.StringCollection


        For idx = 0 To lvwHistory.Items.Count - 1
            Dim pLVItem As ListViewItem

            pLVItem = lvwHistory.Items(idx)
            pStrList.Add(pLVItem.Text() & ";" & _
                         pLVItem.SubItems.Item(1).Text() & ";" & _
                         pLVItem.SubItems.Item(2).Text() & ";" & _
                         pLVItem.SubItems.Item(3).Text())
        Next

        Return pStrList


    End Function
    ''' <summary>
    ''' Produces the whole history as CRLF-terminated, semicolon-delimited lines; SaveHistory writes
    ''' this text and LoadHistory can read it back.
    ''' </summary>
    Public Function GetHistoryAsString() As String

        Dim idx As Integer
        Dim pStrBuf As New StringBuilder

        For idx = 0 To lvwHistory.Items.Count - 1
            Dim pLVItem As ListViewItem

            pLVItem = lvwHistory.Items(idx)
            pStrBuf.Append(pLVItem.Text() & ";" & _
                           pLVItem.SubItems.Item(1).Text() & ";" & _
                           pLVItem.SubItems.Item(2).Text() & ";" & _
                           pLVItem.SubItems.Item(3).Text() & vbCrLf)
        Next

        Return pStrBuf.ToString

    End Function
    ''' <summary>
    ''' Removes every row from the history list without touching trace output.
    ''' </summary>
    Public Sub ClearHistory()
        lvwHistory.Items.Clear()
    End Sub

    ''' <summary>
    ''' An empty path from the save dialog means cancelled; otherwise the history text replaces the
    ''' chosen file's contents.
    ''' </summary>
    Private Sub SaveHistory()
        Dim cdlg As New CommonDlgSupport
        cdlg.InitialFolder = ""

        Dim sTextFile As String = CommonDlgSupport.SaveFileAs(Me.ParentForm, My.Resources.sSaveHistory, CommonDlgSupport.TEXTFILEFILTER)

        If 0 = sTextFile.Length Then
            Return
        End If

        Dim sText As String
        sText = GetHistoryAsString()

        Esri.Apf.Common.IO.TextFileIO.PutFileAsString(sTextFile, sText)
    End Sub

    ''' <summary>
    ''' Sorts once by the clicked column, then removes the sorter so rows added later by
    ''' LoadLogEntry are appended at the end instead of being placed in sorted order.
    ''' </summary>
    Private Sub lvwHistory_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs) Handles lvwHistory.ColumnClick
        mListSorter = New BaseListViewItemComparer(lvwHistory.Name, lvwHistory.Columns.Count, e.Column)

        '
        ' Set the comparer object type & sort on the column clicked
        '
        lvwHistory.ListViewItemSorter = mListSorter
        lvwHistory.Sort()

        '
        ' This sets the listview back to manual - don't use automatic sorting.
        ' we'll do it ourselves
        lvwHistory.ListViewItemSorter = Nothing
        mListSorter = Nothing
    End Sub

    ''' <summary>
    ''' Double-clicking a row opens the same notes editor as the context menu.
    ''' </summary>
    Private Sub lvwHistory_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvwHistory.DoubleClick
        ShowNotesDialog()
    End Sub
#End Region

#Region "Designer Toolbar"

    ''' <summary>
    ''' Each toolbar toggle flips its checked state and pushes it into the matching setting on
    ''' TaskAssistant1; the End load handlers copy these settings back from loaded workflows.
    ''' </summary>
    Private Sub tbarDesigner_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tbarDesigner.ItemClicked
        If e.ClickedItem Is tbtnLogHistory Then
            tbtnLogHistory.Checked = Not tbtnLogHistory.Checked
            TaskAssistant1.LogSteps = tbtnLogHistory.Checked()
        End If

        If e.ClickedItem Is Me.tbtnLockStep Then
            tbtnLockStep.Checked = Not tbtnLockStep.Checked
            TaskAssistant1.LockSteps = tbtnLockStep.Checked()
        End If

        If e.ClickedItem Is Me.tbtnEvaluate Then
            tbtnEvaluate.Checked = Not tbtnEvaluate.Checked
            TaskAssistant1.EvaluateSteps = tbtnEvaluate.Checked
        End If

        If e.ClickedItem Is Me.tbtnEnforceOrder Then
            tbtnEnforceOrder.Checked = Not tbtnEnforceOrder.Checked
            TaskAssistant1.EnforceStepOrder = tbtnEnforceOrder.Checked
        End If
    End Sub
#End Region

#Region "Tooltip Check Box"
    ''' <summary>
    ''' Tooltip display in the workflow control follows the checkbox.
    ''' </summary>
    Private Sub chkTooltips_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTooltips.CheckedChanged
        TaskAssistant1.ShowTooltips = chkTooltips.Checked()
    End Sub
#End Region

#Region "Config Refresh"
    ''' <summary>
    ''' After confirmation, clears and rebuilds the step configuration: the registry part only when
    ''' chkRefreshOnlyMxd is unchecked, and the MXD part always, appended or replacing according to
    ''' chkAppendMxd.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        If mpApp Is Nothing Then
            Return
        End If

        Dim sMsg As String = ""

        ' The confirmation text differs depending on whether the registry part will also be
        ' reloaded.
        If chkRefreshOnlyMxd.Checked() Then
            sMsg = My.Resources.sConfigRefresh
        Else
            sMsg = My.Resources.sConfigRefreshRegistry
        End If

        Dim response As MsgBoxResult = MsgBox(sMsg, _
                                    MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation Or MsgBoxStyle.Question, _
                                    My.Resources.sConfigRefreshCaption)

        If response <> MsgBoxResult.Yes Then Return
        If mpConfig Is Nothing Then
            mpConfig = New TaskAssistantStepConfiguration(mpApp.Application())
        End If
        '
        ' No need for append - clear config of Mxd items - full update
        '
        If Not chkAppendMxd.Checked() Then
            TaskAssistantStepConfiguration.ClearAllMxdItems()
        Else
            TaskAssistantStepConfiguration.ClearAllGPItems()
        End If

        Dim pProgressDlg As CProgressDlgHelper = Nothing

        Try

            ' Create progress dialog & dialog helper class
            pProgressDlg = New CProgressDlgHelper(mpApp.Application())
            pProgressDlg.Create(My.Resources.sProgressRefreshConfig, mpApp.Application().hWnd, False, 1, 100, 10)

            If Not (Me.chkRefreshOnlyMxd.Checked()) Then
                ' Read & refresh the Registry portion of the config

                pProgressDlg.StepAndContinue(My.Resources.sProgressReadConfig)

                ' Registry items are cleared before they are read again, so entries removed from
                ' the registry disappear.
                TaskAssistantStepConfiguration.ClearAllRegistryItems()
                mpConfig.InitFromRegistry(mpApp.Document())
            End If
            '
            ' Read, refresh and the Mxd portion of the config
            '
            pProgressDlg.StepAndContinue(My.Resources.sProgressReadMxd)
            mpConfig.InitFromMxd(Me.chkAppendMxd.Checked())
        Finally
            ' The dialog is cleared and the workflow control is told the refresh finished even if
            ' reading failed, so the control can refresh itself.
            If Not (pProgressDlg Is Nothing) Then
                pProgressDlg.Clear()
                pProgressDlg = Nothing
            End If

            ' Let the worklow refresh itself
            TaskAssistant1.RefreshConfigurationFinished()
        End Try
        ' As in Initialize, a configuration read from the registry is saved to the local user
        ' config file; only ApplicationException is caught.
        If mpConfig.ReadFromRegistry() Then
            Log("Saving config to '" & StepDesigner.LocalUserConfigFile & "'")

            Try
                StepDesigner.SaveConfigFile(StepDesigner.LocalUserConfigFile)
            Catch ae As ApplicationException
                LogException("Error saving config file: ", ae)
            End Try
        End If
    End Sub
#End Region

#Region "Step Execution Options"

    ''' <summary>
    ''' The combo index is written straight into the enum setting, so the combo items must be listed
    ''' in the enum's member order; suppressed while code sets the index.
    ''' </summary>
    Private Sub cmbOptionOne_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbOptionOne.SelectedIndexChanged
        If mbIgnoreEvents Then
            Return
        End If

        StepInfoExecute1.FirstSearchOption = cmbOptionOne.SelectedIndex
    End Sub

    ''' <summary>
    ''' Same index-to-enum mapping as cmbOptionOne, for the second search option.
    ''' </summary>
    Private Sub cmbOptionTwo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbOptionTwo.SelectedIndexChanged
        If mbIgnoreEvents Then
            Return
        End If

        StepInfoExecute1.SecondSearchOption = cmbOptionTwo.SelectedIndex
    End Sub

    ''' <summary>
    ''' Same index-to-enum mapping, for the layer search results option.
    ''' </summary>
    Private Sub cmbSearch_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSearch.SelectedIndexChanged
        If mbIgnoreEvents Then
            Return
        End If

        StepInfoExecute1.SearchResults = cmbSearch.SelectedIndex
    End Sub

#End Region

#Region "Resize Window"
    ''' <summary>
    ''' Runs only on its first call. If the form is less than 100 pixels taller than the tab
    ''' control, the tab is shrunk; for example, a 150-high form with a 120-high tab gets a 50-high
    ''' tab and becomes 200 high, while a 250-high form with a 300-high tab keeps its height and
    ''' gets a 100-high tab.
    ''' </summary>
    Private Sub ResizeWindow()
        If mOrigHeight = -1 Then
            If Me.Height < (Me.tabTaskAssistant.Height + 100) Then
                ' Stretching the form, split the difference between
                ' the control & form (don't bother if the form is too small)
                If Me.Height < 200 Then
                    tabTaskAssistant.Height = 50
                    Me.Height = 200
                Else
                    tabTaskAssistant.Height = 100
                End If

                ' Moves the splitter almost to the top so the shrunk tab area gets most of the
                ' form.
                Me.BaseSplitContainer1.SplitterDistance = 6

                Me.Refresh()
            End If
            ' Set this to a non-negative value so it will not be reset
            mOrigHeight = Me.Height
        End If

    End Sub
#End Region

#Region "Form Events"

    '
    ' Load form
    '
    Private Sub frmTaskAssistant_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Also called directly by Initialize before the form is shown; it builds the history
        ' columns, syncs the checkboxes and combo boxes with configuration, and sets logging flags
        ' before marking the form as loaded.
        Log("Begin frmTaskAssistant_Load")
        '
        ' Place window at the top left corner
        '
        Me.Location = New Point(0, 0)
        '
        ' Set history columns
        '
        Dim iColWidth As Integer

        lvwHistory.View = View.Details
        lvwHistory.FullRowSelect = True

        lvwHistory.Columns.Clear()
        ' Widths come from the list width: for a width of 600, Task, Operator and Date each get
        ' 100 and Notes gets 600 - 300 - 30 = 270.
        iColWidth = lvwHistory.Width
        lvwHistory.Columns.Add(My.Resources.sHistoryLogColumnTask, CType(iColWidth / 6, Integer), HorizontalAlignment.Left)
        lvwHistory.Columns.Add(My.Resources.sHistoryLogColumnOperator, CType(iColWidth / 6, Integer), HorizontalAlignment.Left)
        lvwHistory.Columns.Add(My.Resources.sHistoryLogColumnDate, CType(iColWidth / 6, Integer), HorizontalAlignment.Left)
        lvwHistory.Columns.Add(My.Resources.sHistoryLogColumnNotes, iColWidth - CType(3 * iColWidth / 6, Integer) - 30, HorizontalAlignment.Left)

        '
        ' Start with default sort
        '
        lvwHistory.Sorting = SortOrder.None
        '
        If TaskAssistant1.Mode = enumTAMode.Editing Then
            ' Editing mode uses the configured execution setting; any other mode forces execution
            ' on.
            chkExecuteStep.Checked = TAFormConfig.Instance.ExecuteSteps()
        Else
            chkExecuteStep.Checked = True
        End If

        RefreshExecutePic()
        chkCloseWorkflow.Checked = TAFormConfig.Instance.AutoCloseWorkflows()
        chkTooltips.Checked = TAFormConfig.Instance.ShowTooltips()

        ' Combo and checkbox values are set under suppression so their handlers do not push values
        ' back or change the saved execution state.
        mbIgnoreEvents = True
        If Not (StepInfoExecute1 Is Nothing) Then
            ' The combo indexes are taken from the enum values, the reverse of the mapping in the
            ' SelectedIndexChanged handlers.
            cmbOptionOne.SelectedIndex = CType(StepInfoExecute1.FirstSearchOption, Integer)
            cmbOptionTwo.SelectedIndex = CType(StepInfoExecute1.SecondSearchOption, Integer)
            cmbSearch.SelectedIndex = CType(StepInfoExecute1.SearchResults, Integer)
        End If

        ' Always set the initial state to false for config updates
        chkAppendMxd.Checked = False
        chkRefreshOnlyMxd.Checked = False
        mbIgnoreEvents = False

        Log("frmTaskAssistant_Load - set LogEvents: " & CType(bLogEvents, String))

        ' Set logging for various items
        TaskAssistant1.LogEvents = bLogEvents
        StepPropertyGrid2.LogEvents = bLogEvents
        Me.LogEvents = bLogEvents

        mbLoaded = True
        '
        Log("Done frmTaskAssistant_Load")
        '
    End Sub

    ''' <summary>
    ''' Releases the application COM reference held by the wrapper and drops the wrapper.
    ''' </summary>
    Private Sub frmTaskAssistant_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Log("frmTaskAssistant_Closed -  form closed.")

        If Not (mpApp Is Nothing) Then
            If Not (mpApp.Application Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(mpApp.Application)
            End If

            mpApp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Hiding the form also hides the workflow control's tooltip windows.
    ''' </summary>
    Private Sub frmTaskAssistant_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Not Me.Visible Then
            ' This allows the sub-windows for ta control to close when arcmap
            ' window is brought down.
            ' Causes problems with the workflow properties window hiding & reactivating
            '
            Me.TaskAssistant1.HideTooltips(True)
        End If
    End Sub

    ''' <summary>
    ''' Designer tab: an empty grid picks up the tree's selected step. Other tab: combos are
    ''' refreshed from StepInfoExecute1. Help tab: help is shown for the selected step.
    ''' </summary>
    Private Sub tabTaskAssistant_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tabTaskAssistant.SelectedIndexChanged
        If Me.LogEvents Then
            Log("tabTaskAssistant_SelectedIndexChanged")
        End If
        If tabTaskAssistant.SelectedTab Is tabDesigner Then
            If Me.LogEvents Then
                Log("tabTaskAssistant_TabIndexChanged Selected Tab is Designer")
            End If

            If StepPropertyGrid2.SelectedStep Is Nothing Then
                If Me.LogEvents Then
                    Log("tabTaskAssistant_TabIndexChanged no step set - setting to T.A. selected step")
                End If

                StepPropertyGrid2.SelectedStep = Me.TaskAssistant1.SelectedStep
            End If
        ElseIf tabTaskAssistant.SelectedTab Is tabOther Then
            cmbOptionOne.SelectedIndex = CType(StepInfoExecute1.FirstSearchOption, Integer)
            cmbOptionTwo.SelectedIndex = CType(StepInfoExecute1.SecondSearchOption, Integer)
            cmbSearch.SelectedIndex = CType(StepInfoExecute1.SearchResults, Integer)

        ElseIf tabTaskAssistant.SelectedTab Is tabHelp Then
            ShowStepHelp(TaskAssistant1.SelectedStep)
        End If
    End Sub

    ''' <summary>
    ''' Dropping the WithEvents handler detaches the Handles-bound document and view handlers, and
    ''' the configuration is released.
    ''' </summary>
    Private Sub frmTaskAssistant_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        mpEventHandler = Nothing
        mpConfig = Nothing
    End Sub

    ''' <summary>
    ''' Key events go to the designer grid only when the Designer tab is selected and the tabs or
    ''' the grid have focus; Ctrl+E toggles step execution whenever the checkbox is enabled.
    ''' </summary>
    Private Sub frmTaskAssistant_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        '
        ' Only handle special keys if designer mode is active & the tabs have focus
        '
        If tabTaskAssistant.SelectedTab Is tabDesigner AndAlso _
           ((tabTaskAssistant.ContainsFocus) Or (StepPropertyGrid2.ContainsFocus)) Then
            StepPropertyGrid2.HandleKeyEvent(e)
        End If
        If e.KeyCode = Keys.E And e.Control Then
            If chkExecuteStep.Enabled Then
                chkExecuteStep.Checked = Not chkExecuteStep.Checked
                e.Handled = True
            End If
        End If
    End Sub
#End Region

#Region "Access Routines"
    ''' <summary>
    ''' Validation results come back through AfterValidateNodes, which disables execution when
    ''' errors exist.
    ''' </summary>
    Public Sub ValidateWorkflows()
        TaskAssistant1.ValidateNodes()
    End Sub

    ''' <summary>
    ''' Reset completion is reported through AfterResetNodes, which restores the execution checkbox.
    ''' </summary>
    Public Sub ResetWorkflows()
        TaskAssistant1.ResetNodes()
    End Sub

    ''' <summary>
    ''' Delegates to the workflow control's properties dialog.
    ''' </summary>
    Public Sub WorkflowProperties()
        TaskAssistant1.WorkflowProperties()
    End Sub
#End Region

#Region "Private Methods"
    Private Enum TaskSort
        SortDateDesc
        SortDateAsc
    End Enum

    ''' <summary>
    ''' An empty path shows the untitled text; otherwise the status bar shows the full path and the
    ''' label only the file name, with the full path as the label's tooltip. For example, a path
    ''' ending in "roads.xml" shows "roads.xml" in the label.
    ''' </summary>
    Private Sub UpdateStatusBar(ByVal sWorkflow As String)
        If sWorkflow.Length = 0 Then
            sbarTaskAssistant.Text = My.Resources.sCurrentWorkflowUntitled
            lblWorkflow.Text = My.Resources.sCurrentWorkflowUntitled
            ToolTip1.SetToolTip(lblWorkflow, lblWorkflow.Text)
        Else
            sbarTaskAssistant.Text = sWorkflow
            lblWorkflow.Text = System.IO.Path.GetFileName(sWorkflow)
            ToolTip1.SetToolTip(lblWorkflow, sWorkflow)
        End If
        ' Update regardless
        ToolTip1.SetToolTip(sbarTaskAssistant, sbarTaskAssistant.Text)
    End Sub
    ''' <summary>
    ''' Selects the configured default tab after a workflow loads. The name is lowercased and
    ''' matched against help, history, designer and properties; an unknown name or a tab that has
    ''' been removed leaves the selection unchanged.
    ''' </summary>
    Private Sub UpdateDefaultTab()
        Dim sDefaultTab As String = TAFormConfig.Instance.DefaultTabOnOpen().ToLower()
        Dim pTabPage As TabPage = Nothing

        If sDefaultTab.CompareTo("help") = 0 Then
            pTabPage = tabHelp
        ElseIf sDefaultTab.CompareTo("history") = 0 Then
            pTabPage = tabHistory
        ElseIf sDefaultTab.CompareTo("designer") = 0 Then
            pTabPage = tabDesigner
        ElseIf sDefaultTab.CompareTo("properties") = 0 Then
            pTabPage = tabProperties
        End If

        If pTabPage Is Nothing Then
            Return
        End If

        Dim idx As Integer = tabTaskAssistant.TabPages.IndexOf(pTabPage)
        If idx = -1 Then
            Return
        End If

        tabTaskAssistant.SelectedIndex = idx
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Enables or disables this form, the help popup if present, and the workflow control together.
    ''' </summary>
    Public Sub EnableForm(ByVal bEnable As Boolean)
        Me.Enabled = bEnable
        If Not (frmHelp Is Nothing) Then
            frmHelp.Enabled = bEnable
        End If
        TaskAssistant1.EnableForm(bEnable)
    End Sub

    ''' <summary>
    ''' Rebuilds the MXD part of the configuration like a refresh that skips the registry: it loads
    ''' the config file, creates the configuration if needed, clears the MXD items and reads them
    ''' again, then lets the workflow refresh.
    ''' </summary>
    Public Sub UpdateConfiguration()
        ' Normal system loads application setting on startup. Need to render configuration available
        ' to CustomView (part of TAControl)
        '
        StepPropertyGrid2.LoadConfigFileOnStartup()
        '
        Dim pProgressDlg As CProgressDlgHelper = Nothing

        Try
            '
            ' Create progress dialog & dialog helper class
            '
            pProgressDlg = New CProgressDlgHelper(mpApp.Application())
            pProgressDlg.Create(My.Resources.sTAInit, mpApp.Application().hWnd, False, 1, 100, 10)
            '
            If mpConfig Is Nothing Then
                pProgressDlg.StepAndContinue(My.Resources.sTAStepConfiguration)
                Try
                    mpConfig = New TaskAssistantStepConfiguration(mpApp.Application())
                Catch ex As Exception
                    LogException("Initialize, exception making step config: ", ex)
                    mpConfig = Nothing
                End Try
            End If

            ' If the configuration still could not be created, no MXD reading happens, but the
            ' document is still marked complete and the workflow still gets the refresh notice.
            If Not (mpConfig Is Nothing) Then
                '
                ' Step-up the Mxd portion of the config
                '
                ' First clear the Mxd items
                TaskAssistantStepConfiguration.ClearAllMxdItems()

                ' Implement like refreshOnly

                pProgressDlg.StepAndContinue(My.Resources.sTAReadMXD)
                '
                mpConfig.InitFromMxd(Me.chkAppendMxd.Checked)
            End If

            mbDocumentConfigComplete = True

        Finally
            If Not (pProgressDlg Is Nothing) Then
                pProgressDlg.Clear()
                pProgressDlg = Nothing
            End If

            ' Let the worklow refresh itself
            TaskAssistant1.RefreshConfigurationFinished()
        End Try

        ' Same persistence rule as Initialize and btnRefresh_Click: registry-sourced configuration
        ' is saved to the local user config file.
        If Not (mpConfig Is Nothing) Then
            If mpConfig.ReadFromRegistry Then
                Log("Saving config to '" & StepDesigner.LocalUserConfigFile & "'")
                Try
                    StepDesigner.SaveConfigFile(StepDesigner.LocalUserConfigFile)
                Catch ae As ApplicationException
                    LogException("Error saving config file: ", ae)
                End Try
            End If
        End If
        '
    End Sub

    ''' <summary>
    ''' Finds the extension by CLSID through FindExtensionByCLSID. Only the esriESEnabled state
    ''' counts.
    ''' </summary>
    Public Function IsExtensionEnabled() As Boolean
        ' Any state other than enabled, such as unavailable or disabled, returns False.
        Dim UID As ESRI.ArcGIS.esriSystem.UID
        UID = New ESRI.ArcGIS.esriSystem.UIDClass
        UID.Value = "{A9B14990-7D97-4fd6-9717-7017700F386E}"
        Dim exConfig As ESRI.ArcGIS.esriSystem.IExtensionConfig
        exConfig = mpApp.Application.FindExtensionByCLSID(UID)
        Return (exConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled)
    End Function
#End Region

End Class ' Form
