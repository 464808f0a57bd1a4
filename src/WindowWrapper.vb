' Wraps a raw window handle as an IWin32Window, so WinForms calls that take an owner window, such
' as Form.ShowDialog or MessageBox.Show, can accept a handle obtained from elsewhere.
Imports Esri.Apf.Apps.TaskAssistantSDK.Common.ArcGISEditor
Imports Esri.Apf.Apps.TaskAssistantSDK.Common.ArcCatalogUI
Imports Esri.Apf.Apps.TaskAssistantSDK.Common.Windows.WinForms
Imports Esri.Apf.Apps.TaskAssistantSDK.ArcGIS.CommandParams
Imports Esri.Apf.ArcGIS.Arcmap
Imports Esri.Apf.Apps.TaskAssistantSDK.Common.ArcMap
Imports Esri.Apf.Apps.TaskAssistantSDK.Common.StepInfo
Imports Esri.Apf.ArcGIS.Editing
Imports Esri.Apf.Apps.TaskAssistantSDK.StepDesigner
Imports Esri.Apf.Apps.TaskAssistantSDK.Common.ConfigFile
Imports Esri.Apf.Apps.TaskAssistantSDK.Common.ArcGISFramework
Imports Esri.Apf.ArcGIS.Framework
Imports Esri.Apf.Common.Logging
Imports Esri.Apf.Common.Security
Imports Esri.Apf.Common.Interop
Imports Esri.Apf.Common.IO.IOSupport
Imports Esri.Apf.Apps.TaskAssistantSDK.StepExecution
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports Esri.Apf.Windows.Component.KMMenuComponent
Imports Esri.Apf.Apps.TaskAssistantSDK.Common.ArcCatalog
Imports Esri.Apf.Apps.TaskAssistantSDK.Common
Imports Esri.Apf.Apps.TaskAssistantSDK.Common.ArcGIS
Imports Esri.Apf.Apps.TaskAssistantSDK.TaskAssistantCore


Public Class WindowWrapper
    Implements IWin32Window

    ''' <summary>
    ''' The handle is stored unchecked, so IntPtr.Zero or a stale handle is accepted here and only
    ''' matters to the API that later uses it.
    ''' </summary>
    Public Sub New(ByVal handle As IntPtr)
        _hwnd = handle
    End Sub
    'IWin32Window Members
    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            ' Returns exactly the handle given to the constructor.
            Return _hwnd
        End Get
    End Property

    ''' <summary>
    ''' Assigned only in the constructor, so the wrapped handle never changes.
    ''' </summary>
    Dim _hwnd As IntPtr

End Class
