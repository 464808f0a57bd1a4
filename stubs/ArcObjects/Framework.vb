' Stand-in for the host application's API (ESRI.ArcGIS.Framework): the application, its status
' bar, command bars and command items, kept in memory. The host itself is not rebuilt.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.Framework

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        Property CurrentTool As ICommandItem
        ReadOnly Property hWnd As Integer
        ReadOnly Property StatusBar As IStatusBar
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
        Function FindExtensionByName(ByVal extensionName As String) As IExtension
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Public Interface ICommandBars
        Function Find(ByVal identifier As UID, ByVal noRecurse As Boolean, ByVal noCreate As Boolean) As ICommandItem
    End Interface

    Public Enum esriCommandTypes
        esriCmdTypeCommand = 1
        esriCmdTypeTool = 2
    End Enum

    Public Interface ICommandItem
        ReadOnly Property ID As UID
        ReadOnly Property Category As String
        ReadOnly Property Caption As String
        ReadOnly Property Message As String
        ReadOnly Property Command As ICommand
        ReadOnly Property Type As esriCommandTypes
        Sub Execute()
    End Interface

    ''' <summary>
    ''' The host application: its document, current tool, status bar, window handle, extensions,
    ''' default geodatabase and geoprocessing toolboxes.
    ''' </summary>
    Public Class Application
        Implements IApplication, Catalog.IGxCatalogDefaultDatabase, Geoprocessing.IToolboxContainer

        Public Sub New()
            Document = New ArcMapUI.MxDocument()
        End Sub

        Public ReadOnly Property Document As ArcMapUI.MxDocument
        Public Property CurrentTool As ICommandItem Implements IApplication.CurrentTool
        Public Property hWnd As Integer Implements IApplication.hWnd
        Public ReadOnly Property StatusBar As New StatusBar
        Public ReadOnly Property Extensions As New List(Of IExtension)
        Public Property DefaultDatabase As Geodatabase.Workspace
        Public ReadOnly Property Toolboxes As New List(Of Geoprocessing.IGPToolbox2) Implements Geoprocessing.IToolboxContainer.Toolboxes

        Private ReadOnly Property IApplication_Document As IDocument Implements IApplication.Document
            Get
                Return Document
            End Get
        End Property

        Private ReadOnly Property IApplication_StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return StatusBar
            End Get
        End Property

        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            Dim id As New Guid(extensionCLSID.Value.ToString())
            Return Extensions.OfType(Of Extension).FirstOrDefault(Function(x) x.CLSID = id)
        End Function

        Public Function FindExtensionByName(ByVal extensionName As String) As IExtension Implements IApplication.FindExtensionByName
            Return Extensions.FirstOrDefault(Function(x) x.Name = extensionName)
        End Function

        Public ReadOnly Property DefaultDatabaseName As Geodatabase.IWorkspaceName Implements Catalog.IGxCatalogDefaultDatabase.DefaultDatabaseName
            Get
                If DefaultDatabase Is Nothing Then Return Nothing
                Return New Geodatabase.WorkspaceName(DefaultDatabase)
            End Get
        End Property
    End Class

    Public Class StatusBar
        Implements IStatusBar
        Private ReadOnly mMessages As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' ArcObjects' IStatusBar has no such event. This stub raises MessageChanged on every set,
        ''' even when the text does not change.
        ''' </summary>
        Public Event MessageChanged As EventHandler

        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim s As String = Nothing
                mMessages.TryGetValue(pane, s)
                Return s
            End Get
            Set(ByVal value As String)
                mMessages(pane) = value
                RaiseEvent MessageChanged(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    ''' <summary>The command items the document's toolbars and menus hold.</summary>
    Public Class CommandBars
        Implements ICommandBars

        Public ReadOnly Property Items As New List(Of CommandItem)

        ''' <summary>
        ''' noRecurse and noCreate are ignored here: only Items is searched, and a command not in it
        ''' gives Nothing. ArcObjects can create the missing item when noCreate is False.
        ''' </summary>
        Public Function Find(ByVal identifier As UID, ByVal noRecurse As Boolean, ByVal noCreate As Boolean) As ICommandItem Implements ICommandBars.Find
            Dim id As New Guid(identifier.Value.ToString())
            Dim iSubType As Integer = Math.Max(identifier.SubType, 1)
            Return Items.FirstOrDefault(Function(item) New Guid(item.ID.Value.ToString()) = id AndAlso Math.Max(item.ID.SubType, 1) = iSubType)
        End Function
    End Class

    ''' <summary>A command on the host's toolbars; its id is the Guid attribute of the command's class.</summary>
    Public Class CommandItem
        Implements ICommandItem

        Public Sub New(ByVal ipCommand As ICommand, Optional ByVal iSubType As Integer = 1)
            Command = ipCommand
            ID = New UID With {.Value = "{" & ipCommand.GetType().GUID.ToString() & "}", .SubType = iSubType}
        End Sub

        Public ReadOnly Property ID As UID Implements ICommandItem.ID
        Public ReadOnly Property Command As ICommand Implements ICommandItem.Command

        Public ReadOnly Property Category As String Implements ICommandItem.Category
            Get
                Return Command.Category
            End Get
        End Property

        Public ReadOnly Property Caption As String Implements ICommandItem.Caption
            Get
                Return Command.Caption
            End Get
        End Property

        Public ReadOnly Property Message As String Implements ICommandItem.Message
            Get
                Return Command.Message
            End Get
        End Property

        Public ReadOnly Property Type As esriCommandTypes Implements ICommandItem.Type
            Get
                If TypeOf Command Is ITool Then Return esriCommandTypes.esriCmdTypeTool
                Return esriCommandTypes.esriCmdTypeCommand
            End Get
        End Property

        Public Sub Execute() Implements ICommandItem.Execute
            Command.OnClick()
        End Sub
    End Class

End Namespace
