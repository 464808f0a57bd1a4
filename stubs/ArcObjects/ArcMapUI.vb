' Stand-in for the host application's API (ESRI.ArcGIS.ArcMapUI): the map document, kept in
' memory, with the host actions that change it and the events they raise. The host itself is
' not rebuilt.
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        Property SelectedItem As Object
        ReadOnly Property Maps As IMaps
        ReadOnly Property Title As String
        Property FocusMap As IMap
    End Interface

    ''' <summary>
    ''' The host's one document. Opening, creating or closing a document replaces its content and
    ''' raises CloseDocument first, then OpenDocument or NewDocument.
    ''' </summary>
    Public Class MxDocument
        Implements IMxDocument, Framework.IDocument, IDocumentInfo2

        Private mFocusMap As IMap

        Public Event NewDocument As EventHandler
        Public Event OpenDocument As EventHandler
        Public Event CloseDocument As EventHandler
        Public Event ActiveViewChanged As EventHandler
        Public Event MapsChanged As EventHandler

        Public Sub New()
            Title = "Untitled"
            Folder = ""
        End Sub

        Public Property Title As String Implements IMxDocument.Title
        Public Property Folder As String Implements IDocumentInfo2.Folder
        Public Property SelectedItem As Object Implements IMxDocument.SelectedItem
        Public ReadOnly Property Maps As New Maps
        Public ReadOnly Property CommandBars As New Framework.CommandBars

        Private ReadOnly Property IMxDocument_Maps As IMaps Implements IMxDocument.Maps
            Get
                Return Maps
            End Get
        End Property

        Private ReadOnly Property IDocument_CommandBars As Framework.ICommandBars Implements Framework.IDocument.CommandBars
            Get
                Return CommandBars
            End Get
        End Property

        ''' <summary>Setting another map makes it the active view and raises its FocusMapChanged.</summary>
        Public Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Return mFocusMap
            End Get
            Set(ByVal value As IMap)
                If value Is mFocusMap Then Return
                mFocusMap = value
                RaiseEvent ActiveViewChanged(Me, EventArgs.Empty)
                Dim newMap As Map = TryCast(value, Map)
                If newMap IsNot Nothing Then newMap.OnFocusMapChanged()
            End Set
        End Property

        Public Sub CreateNew(ByVal ParamArray newMaps() As Map)
            Replace("Untitled", "", newMaps)
            RaiseEvent NewDocument(Me, EventArgs.Empty)
        End Sub

        Public Sub Open(ByVal sTitle As String, ByVal sFolder As String, ByVal ParamArray newMaps() As Map)
            Replace(sTitle, sFolder, newMaps)
            RaiseEvent OpenDocument(Me, EventArgs.Empty)
        End Sub

        Public Sub Close()
            Replace("Untitled", "", New Map() {})
        End Sub

        Private Sub Replace(ByVal sTitle As String, ByVal sFolder As String, ByVal newMaps() As Map)
            RaiseEvent CloseDocument(Me, EventArgs.Empty)
            Title = sTitle
            Folder = sFolder
            SelectedItem = Nothing
            Maps.Items.Clear()
            Maps.Items.AddRange(newMaps)
            mFocusMap = If(newMaps.Length > 0, newMaps(0), Nothing)
        End Sub

        Public Sub AddMap(ByVal map As Map)
            Maps.Items.Add(map)
            If mFocusMap Is Nothing Then mFocusMap = map
            RaiseEvent MapsChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub DeleteMap(ByVal map As Map)
            Maps.Items.Remove(map)
            ' Unlike ArcMap, which keeps at least one data frame in every document, this stub lets
            ' the last map be deleted. FocusMap then becomes Nothing and ActiveViewChanged fires.
            ' No FocusMapChanged is raised, because the new value is not a Map.
            If mFocusMap Is map Then FocusMap = Maps.Items.FirstOrDefault()
            RaiseEvent MapsChanged(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
