' Exposes the Task Assistant form's settings as typed properties over a named configuration
' section, falling back to built-in defaults when a stored value is empty. The shared Instance is
' created once. Its constructor points ConfigFile at a file under the install path read from the
' registry, when that path is non-empty, and then calls Init with the section name. Every property
' reads or writes through mpParams inherited from BaseAppConfig. The trace settings are read-only,
' and each uses one key both as its on/off test and as its target.
Imports Esri.Apf.Common.Config

Public Class TAFormConfig
    Inherits BaseAppConfig


    ''' <summary>
    ''' Returned by the matching Boolean getters when the stored string is empty.
    ''' </summary>
    Public Const DefaultShowDesigner As Boolean = True
    Public Const DefaultShowHistory As Boolean = True
    Public Const DefaultShowHelp As Boolean = True
    Public Const DefaultAutoCloseWorkflows As Boolean = True
    Public Const DefaultExecuteSteps As Boolean = True
    Public Const DefaultShowTooltips As Boolean = False
    Public Const DefaultTraceToDB As Boolean = False
    Public Const DefaultTraceToXML As Boolean = False
    Public Const DefaultTraceToText As Boolean = False
    Public Const DefaultShowInitProgressDlg = True

    ''' <summary>
    ''' DefaultTab is what DefaultTabOnOpen returns when nothing is stored.
    ''' </summary>
    Public Const DefaultTab As String = "Help"
    Public Const DefaultDesignerTab As String = "Designer"

    Public Shared ReadOnly ConfigSection As String = "TaskAssistantForm"
    ''' <summary>
    ''' Built when the type is first used, so the constructor's registry lookup and the Init call
    ''' run at that point.
    ''' </summary>
    Public Shared Instance As New TAFormConfig

    Public Sub New()
        Try
            'In CC3_2 the TAM config file was moved to
            'the Data/resources/Config folder
            'So, if the install path does not exist, dont add to Config constructor
            Dim regTamHelper As New TAMRegistryHelper
            ' An empty install path leaves ConfigFile at its base-class value. Any exception from
            ' the registry lookup is caught without logging, and Init still runs with the section
            ' name.
            Dim installPath As String = regTamHelper.GetInstallPath()
            regTamHelper = Nothing
            If installPath.Length > 0 Then
                Me.ConfigFile = installPath & "\\Data\\resources\\Config\\TaskAssistantManager.dll"
            End If
        Catch ex As Exception

        End Try
        Me.Init(ConfigSection)

    End Sub

    Public Property ShowDesigner() As Boolean
        Get
            ' The value is stored as text: an empty string gives the default, otherwise CType
            ' converts it. For example, "True" or "false" convert directly, "0" gives False and
            ' "-1" gives True, while other text throws InvalidCastException to the caller. The
            ' other Boolean settings below follow the same pattern.
            Dim st As String = mpParams.ReadString("ShowDesigner")
            If st.Length = 0 Then
                Return DefaultShowDesigner
            Else
                Return CType(st, Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Writes through WriteBoolean keyed by the setting name, so a later read gets back
            ' text that CType can convert.
            mpParams.WriteBoolean("ShowDesigner") = Value
        End Set
    End Property

    Public Property ShowHistory() As Boolean
        Get
            Dim st As String = mpParams.ReadString("ShowHistory")
            If st.Length = 0 Then
                Return DefaultShowHistory
            Else
                Return CType(st, Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            mpParams.WriteBoolean("ShowHistory") = Value
        End Set
    End Property

    Public Property ShowHelp() As Boolean
        Get
            Dim st As String = mpParams.ReadString("ShowHelp")
            If st.Length = 0 Then
                Return DefaultShowHelp
            Else
                Return CType(st, Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            mpParams.WriteBoolean("ShowHelp") = Value
        End Set
    End Property

    Public Property ExecuteSteps() As Boolean
        Get
            Dim st As String = mpParams.ReadString("ExecuteSteps")
            If st.Length = 0 Then
                Return DefaultExecuteSteps
            Else
                Return CType(st, Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            mpParams.WriteBoolean("ExecuteSteps") = Value
        End Set
    End Property

    Public Property DefaultTabOnOpen() As String
        Get
            ' An empty value yields "Help"; any other text is returned as stored, without checking
            ' that it names a tab.
            Dim st As String = mpParams.ReadString("DefaultTabOnOpen")
            If st.Length = 0 Then
                Return DefaultTab
            Else
                Return st
            End If
        End Get
        Set(ByVal Value As String)
            mpParams.WriteString("DefaultTabOnOpen") = Value
        End Set
    End Property

    Public Property AutoCloseWorkflows() As Boolean
        Get
            Dim st As String = mpParams.ReadString("AutoCloseWorkflows")
            If st.Length = 0 Then
                Return DefaultAutoCloseWorkflows
            Else
                Return CType(st, Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            mpParams.WriteBoolean("AutoCloseWorkflows") = Value
        End Set
    End Property

    Public Property ShowTooltips() As Boolean
        Get
            Dim st As String = mpParams.ReadString("ShowTooltips")
            If st.Length = 0 Then
                Return DefaultShowTooltips
            Else
                Return CType(st, Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            mpParams.WriteBoolean("ShowTooltips") = Value
        End Set
    End Property

    Public Property ShowInitProgressDlg() As Boolean
        Get
            Dim st As String = mpParams.ReadString("ShowInitProgressDlg")
            If st.Length = 0 Then
                Return DefaultShowInitProgressDlg
            Else
                Return CType(st, Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            mpParams.WriteBoolean("ShowInitProgressDlg") = Value
        End Set
    End Property

    ''' <summary>
    ''' These three search options have no default and return exactly what is stored, so callers get
    ''' an empty string when nothing is set.
    ''' </summary>
    Public Property FirstLayerSearchOption() As String
        Get
            Return mpParams.ReadString("FirstLayerSearchOption")
        End Get
        Set(ByVal Value As String)
            mpParams.WriteString("FirstLayerSearchOption") = Value
        End Set
    End Property

    Public Property SecondLayerSearchOption() As String
        Get
            Return mpParams.ReadString("SecondLayerSearchOption")
        End Get
        Set(ByVal Value As String)
            mpParams.WriteString("SecondLayerSearchOption") = Value
        End Set
    End Property

    Public Property LayerSearchResultsOption() As String
        Get
            Dim st As String = mpParams.ReadString("LayerSearchResultsOption")
            Return st
        End Get
        Set(ByVal Value As String)
            mpParams.WriteString("LayerSearchResultsOption") = Value
        End Set
    End Property

    ''' <summary>
    ''' Database tracing counts as on whenever the TraceToDB key holds any non-empty text, such as a
    ''' connection string; the text is not parsed as a Boolean.
    ''' </summary>
    Public ReadOnly Property TraceToDB() As Boolean
        Get
            Dim st As String = mpParams.ReadString("TraceToDB")
            If st.Length = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads the same TraceToDB key as the flag above, so the connection string and the on/off
    ''' switch are a single setting.
    ''' </summary>
    Public ReadOnly Property TraceDBConnection() As String
        Get
            Return mpParams.ReadString("TraceToDB")
        End Get
    End Property

    ''' <summary>
    ''' Same rule as TraceToDB: a non-empty TraceToXML value enables XML tracing and, through
    ''' TraceXmlFile, also names the file.
    ''' </summary>
    Public ReadOnly Property TraceToXml() As Boolean
        Get
            Dim st As String = mpParams.ReadString("TraceToXML")
            If st.Length = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property TraceXmlFile() As String
        Get
            Return mpParams.ReadString("TraceToXML")
        End Get
    End Property

    ''' <summary>
    ''' Text tracing follows the same pattern, with TraceTextFile returning the TraceToText value as
    ''' the file name.
    ''' </summary>
    Public ReadOnly Property TraceToText() As Boolean
        Get
            Dim st As String = mpParams.ReadString("TraceToText")
            If st.Length = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property TraceTextFile() As String
        Get
            Return mpParams.ReadString("TraceToText")
        End Get
    End Property

End Class
