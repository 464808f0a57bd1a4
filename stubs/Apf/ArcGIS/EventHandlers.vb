' Stand-in for the framework library (Esri.Apf.ArcGIS.Framework): relays the host document's, focus
' map's and editor's events as the events the dock window handles.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

Namespace Esri.Apf.ArcGIS.Framework

    ''' <summary>The layer (Item) a map added or deleted, and the map (ActiveView).</summary>
    Public Class ActiveViewEventArgs
        Inherits EventArgs

        Public Sub New(ByVal oItem As Object, ByVal oActiveView As Object)
            Item = oItem
            ActiveView = oActiveView
        End Sub

        Public ReadOnly Property Item As Object
        Public ReadOnly Property ActiveView As Object
    End Class

    ''' <summary>
    ''' Subscribes to the application's document and to its focus map. After a new or opened
    ''' document, a change of the active view and a change of the maps it moves its map
    ''' subscription to the document's current focus map.
    ''' </summary>
    Public Class MxdEventHandler
        Private ReadOnly mDocument As MxDocument
        Private mMap As Map

        Public Event DocumentEvents_NewDocument(ByVal sender As Object, ByVal e As EventArgs)
        Public Event DocumentEvents_OpenDocument(ByVal sender As Object, ByVal e As EventArgs)
        Public Event DocumentEvents_CloseDocument(ByVal sender As Object, ByVal e As EventArgs)
        Public Event DocumentEvents_ActiveViewChanged(ByVal sender As Object, ByVal e As EventArgs)
        Public Event DocumentEvents_MapsChanged(ByVal sender As Object, ByVal e As EventArgs)
        Public Event ActiveViewEvents_FocusMapChanged(ByVal sender As Object, ByVal e As EventArgs)
        Public Event ActiveViewEvents_ContentsChanged(ByVal sender As Object, ByVal e As EventArgs)
        Public Event ActiveViewEvents_ItemAdded(ByVal sender As Object, ByVal e As ActiveViewEventArgs)
        Public Event ActiveViewEvents_ItemDeleted(ByVal sender As Object, ByVal e As ActiveViewEventArgs)
        Public Event ActiveViewEvents_SelectionChanged As EventHandler

        Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
            mDocument = TryCast(ipApp.Document, MxDocument)
            If mDocument Is Nothing Then Throw New ArgumentException("The application has no map document.", NameOf(ipApp))
            AddHandler mDocument.NewDocument, AddressOf OnNewDocument
            AddHandler mDocument.OpenDocument, AddressOf OnOpenDocument
            AddHandler mDocument.CloseDocument, AddressOf OnCloseDocument
            AddHandler mDocument.ActiveViewChanged, AddressOf OnActiveViewChanged
            AddHandler mDocument.MapsChanged, AddressOf OnMapsChanged
            FollowFocusMap()
        End Sub

        ''' <summary>Moves the map subscription from the map hooked so far to the document's focus map.</summary>
        Private Sub FollowFocusMap()
            Dim newMap As Map = TryCast(mDocument.FocusMap, Map)
            If newMap Is mMap Then Return
            If mMap IsNot Nothing Then
                RemoveHandler mMap.ItemAdded, AddressOf OnItemAdded
                RemoveHandler mMap.ItemDeleted, AddressOf OnItemDeleted
                RemoveHandler mMap.ContentsChanged, AddressOf OnContentsChanged
                RemoveHandler mMap.FocusMapChanged, AddressOf OnFocusMapChanged
                RemoveHandler mMap.SelectionChanged, AddressOf OnSelectionChanged
            End If
            mMap = newMap
            If mMap IsNot Nothing Then
                AddHandler mMap.ItemAdded, AddressOf OnItemAdded
                AddHandler mMap.ItemDeleted, AddressOf OnItemDeleted
                AddHandler mMap.ContentsChanged, AddressOf OnContentsChanged
                AddHandler mMap.FocusMapChanged, AddressOf OnFocusMapChanged
                AddHandler mMap.SelectionChanged, AddressOf OnSelectionChanged
            End If
        End Sub

        Private Sub OnNewDocument(ByVal sender As Object, ByVal e As EventArgs)
            FollowFocusMap()
            RaiseEvent DocumentEvents_NewDocument(Me, e)
        End Sub

        Private Sub OnOpenDocument(ByVal sender As Object, ByVal e As EventArgs)
            FollowFocusMap()
            RaiseEvent DocumentEvents_OpenDocument(Me, e)
        End Sub

        Private Sub OnCloseDocument(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent DocumentEvents_CloseDocument(Me, e)
        End Sub

        Private Sub OnActiveViewChanged(ByVal sender As Object, ByVal e As EventArgs)
            FollowFocusMap()
            RaiseEvent DocumentEvents_ActiveViewChanged(Me, e)
        End Sub

        Private Sub OnMapsChanged(ByVal sender As Object, ByVal e As EventArgs)
            FollowFocusMap()
            RaiseEvent DocumentEvents_MapsChanged(Me, e)
        End Sub

        Private Sub OnFocusMapChanged(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent ActiveViewEvents_FocusMapChanged(Me, e)
        End Sub

        Private Sub OnContentsChanged(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent ActiveViewEvents_ContentsChanged(Me, e)
        End Sub

        Private Sub OnItemAdded(ByVal sender As Object, ByVal e As MapItemEventArgs)
            RaiseEvent ActiveViewEvents_ItemAdded(Me, New ActiveViewEventArgs(e.Item, sender))
        End Sub

        Private Sub OnItemDeleted(ByVal sender As Object, ByVal e As MapItemEventArgs)
            RaiseEvent ActiveViewEvents_ItemDeleted(Me, New ActiveViewEventArgs(e.Item, sender))
        End Sub

        Private Sub OnSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent ActiveViewEvents_SelectionChanged(Me, e)
        End Sub
    End Class

    ''' <summary>The editor and the edit templates a template event concerns.</summary>
    Public Class EditorTemplateEventArgs
        Inherits EventArgs

        Public Sub New(ByVal ipEditor As ESRI.ArcGIS.Editor.IEditor, ByVal ipTemplates As IArray)
            Editor = ipEditor
            EditTemplates = ipTemplates
        End Sub

        Public ReadOnly Property Editor As ESRI.ArcGIS.Editor.IEditor
        Public ReadOnly Property EditTemplates As IArray
    End Class

    ''' <summary>Subscribes to the host editor's template events, the editor being found by its name.</summary>
    Public Class EditorEventHandler
        Private ReadOnly mEditor As ESRI.ArcGIS.Editor.Editor

        Public Event EditEvents5_TemplatesAdded(ByVal sender As Object, ByVal e As EditorTemplateEventArgs)
        Public Event EditEvents5_TemplatesRemoved(ByVal sender As Object, ByVal e As EditorTemplateEventArgs)
        Public Event EditEvents5_TemplateModified(ByVal sender As Object, ByVal e As EditorTemplateEventArgs)

        Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
            mEditor = TryCast(ipApp.FindExtensionByName(ESRI.ArcGIS.Editor.Editor.ExtensionName), ESRI.ArcGIS.Editor.Editor)
            If mEditor Is Nothing Then Throw New ArgumentException("The application has no editor.", NameOf(ipApp))
            AddHandler mEditor.TemplatesAdded, AddressOf OnTemplatesAdded
            AddHandler mEditor.TemplatesRemoved, AddressOf OnTemplatesRemoved
            AddHandler mEditor.TemplateModified, AddressOf OnTemplateModified
        End Sub

        Private Sub OnTemplatesAdded(ByVal sender As Object, ByVal e As ESRI.ArcGIS.Editor.TemplatesEventArgs)
            RaiseEvent EditEvents5_TemplatesAdded(Me, New EditorTemplateEventArgs(mEditor, e.Templates))
        End Sub

        Private Sub OnTemplatesRemoved(ByVal sender As Object, ByVal e As ESRI.ArcGIS.Editor.TemplatesEventArgs)
            RaiseEvent EditEvents5_TemplatesRemoved(Me, New EditorTemplateEventArgs(mEditor, e.Templates))
        End Sub

        Private Sub OnTemplateModified(ByVal sender As Object, ByVal e As ESRI.ArcGIS.Editor.TemplatesEventArgs)
            RaiseEvent EditEvents5_TemplateModified(Me, New EditorTemplateEventArgs(mEditor, e.Templates))
        End Sub
    End Class

End Namespace
