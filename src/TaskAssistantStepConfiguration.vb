' Builds the shared StepConfiguration singleton's catalog of items that workflow steps can refer
' to, from two sources: the ArcMap document, and the component categories registered on the
' machine. Document items (data frames, layers with their subtypes and edit templates, and
' geoprocessing tools from toolboxes) are loaded by InitFromMxd through InitDataFramesFromMxd,
' AddLayer and ProcessToolboxes. Registry items (commands, edit tasks, construction tools, snap
' agents and snap commands) are loaded by InitFromRegistry. The constructor runs InitFromRegistry
' only while the singleton holds no command items, so registry scanning happens once unless
' ClearAll or ClearAllRegistryItems empties it. Every instance writes into the same singleton, so
' the shared Clear methods affect all callers.
Option Strict Off
Option Explicit On
Imports System
Imports System.Collections.Specialized
Imports System.Collections
Imports System.Threading

Imports Esri.Apf.Windows.WinForms
Imports Esri.Apf.Common.Security
Imports Esri.Apf.Common.ComInterop
Imports Esri.Apf.Common.FileSupport
Imports Esri.Apf.Common.IO.IOSupport
Imports Esri.Apf.ArcGIS
Imports Esri.Apf.ArcGIS.Manipulate
Imports Esri.Apf.ArcGIS.GPToolboxUtils
Imports Esri.Apf.ArcGIS.FeatureClassManipulate
Imports Esri.Apf.ArcGIS.ArcMapSupport
Imports Esri.Apf.Common.Logging
Imports Esri.Apf.Apps.TaskAssistantSDK.ArcGIS
''' <summary>
''' Instance state is limited to the application, its document and the edit-task category table; all
''' collected items live in StepConfiguration.Instance, so separate instances read and write the
''' same catalog.
''' </summary>
Public Class TaskAssistantStepConfiguration

''' <summary>
''' Maps edit task names to category names, filled once by GetDefaultEditTasks and read by
''' GetEditTaskCategory. StringDictionary keys are case-insensitive, so lookups ignore the case of a
''' task's Name.
''' </summary>
Private mEditTasks As StringDictionary
''' <summary>
''' Document captured at construction; InitDataFramesFromMxd and InitFromMxd read its maps, title
''' and folder, so a later change of document in the application is not seen by this instance.
''' </summary>
Private mipMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
''' <summary>
''' Needed beyond the document for creating ManipulateGPItems, for reaching the default geodatabase
''' through IGxCatalogDefaultDatabase, and for looking up the extension that gates raster snap
''' agents.
''' </summary>
Private mApp As ESRI.ArcGIS.Framework.IApplication
''' <summary>
''' Set True only by the constructor, and only after InitFromRegistry returns without throwing; it
''' stays False when the singleton already had command items.
''' </summary>
Private mbReadFromRegistry As Boolean = False  'This flag lets the caller know that an Mxd didn't exist yet (first time)

''' <summary>
''' Order matters: the edit-task table must exist before InitFromRegistry, because
''' GetEditTaskCategory reads it while edit tasks are loaded.
''' </summary>
Public Sub New(ByVal ipApp As ESRI.ArcGIS.Framework.IApplication)
    mApp = ipApp
    mipMxDoc = ipApp.Document
    GetDefaultEditTasks()

    Try
        ' The command-item count is the guard for the whole registry load, so clearing command
        ' items (ClearAll or ClearAllRegistryItems) makes the next constructed instance scan the
        ' registry again.
        If StepConfiguration.Instance.GetAllCommandItems.Count = 0 Then
            ' Passes the application's current document so command bar entries can be found;
            ' mipMxDoc holds the same document seen through IMxDocument.
            InitFromRegistry(mApp.Document)

            ' Reached only when InitFromRegistry did not throw; an exception skips this line and
            ' is only logged, leaving the flag False.
            mbReadFromRegistry = True
        End If

    Catch e As Exception
        ' Failures are logged and swallowed, so construction always succeeds even when the
        ' registry scan fails part way.
        LogException("TaskAssistantStepConfiguration, InitFromRegistry exception:", e)
    End Try

   
End Sub

''' <summary>
''' Tells the caller whether this instance filled the registry items itself, i.e. whether the
''' singleton was empty of command items when it was built.
''' </summary>
Public ReadOnly Property ReadFromRegistry() As Boolean
    Get
        Return mbReadFromRegistry
    End Get
End Property

''' <summary>
''' Shared, so it empties the singleton for every instance, not only this one.
''' </summary>
Public Shared Sub ClearAll()
    StepConfiguration.Instance.ClearAllContent()
End Sub

Public Shared Sub ClearAllDataFrames()
    StepConfiguration.Instance.ClearAllDataFrames()
End Sub

''' <summary>
''' Clears only what InitFromMxd rebuilds (data frames and GP tools); registry-sourced items are
''' kept.
''' </summary>
Public Shared Sub ClearAllMxdItems()
    ClearAllDataFrames()
    ClearAllGPItems()
End Sub

Public Shared Sub ClearAllGPItems()
    StepConfiguration.Instance.ClearAllGPItems()
End Sub
''' <summary>
''' Clears the five kinds of items that InitFromRegistry produces. Because the constructor checks
''' the command-item count, calling this causes the next new instance to rescan the registry.
''' </summary>
Public Shared Sub ClearAllRegistryItems()
    StepConfiguration.Instance.ClearAllCommandItems()
    StepConfiguration.Instance.ClearAllEditTasks()
    StepConfiguration.Instance.ClearAllSnapAgents()
    StepConfiguration.Instance.ClearAllSnapCmds()
    StepConfiguration.Instance.ClearAllConstructionTools()
End Sub

''' <summary>
''' Records every data frame of the document: each layer is passed to AddLayer with its map name,
''' and a map with no layers is still recorded through AddMap so empty data frames remain
''' selectable.
''' </summary>
Public Sub InitDataFramesFromMxd()
    Dim iMap As Integer
    Dim ipLyr As ESRI.ArcGIS.Carto.ILayer
    Dim ipLyrs As ESRI.ArcGIS.Carto.IEnumLayer
    Dim ipMap As ESRI.ArcGIS.Carto.IMap
    Dim ipMaps As ESRI.ArcGIS.Carto.IMaps

    ' IMxDocument.Maps gives all data frames, not just the focus map.
    ipMaps = mipMxDoc.Maps

    For iMap = 0 To ipMaps.Count - 1
        ipMap = ipMaps.Item(iMap)


        ' A data frame with zero layers takes the Else branch and is registered by name alone.
        If ipMap.LayerCount > 0 Then

            ' With a Nothing filter and recursive True, the enumeration returns all layers
            ' including those nested inside group layers, so group layers and their children each
            ' reach AddLayer.
            ipLyrs = ipMap.Layers(Nothing, True)
            ipLyrs.Reset()

            ipLyr = ipLyrs.Next
            Do Until ipLyr Is Nothing

                ' The map name is the key under which StepConfiguration groups layer items, so
                ' layers in two data frames with the same name are filed together.
                AddLayer(ipMap.Name, ipLyr)

                ipLyr = ipLyrs.Next
            Loop
        Else
            'add empty dataframe
            AddMap(ipMap.Name)
        End If

    Next

End Sub

''' <summary>
''' Reloads the document-based items: data frames and layers first, then GP tools from the
''' ArcToolbox toolboxes and from the default geodatabase. Passing False first clears the existing
''' data frames and GP items; passing True adds on top of them.
''' </summary>
Public Sub InitFromMxd(ByVal bAppendMxdItemsToConfig As Boolean)

    Dim ipDocInfo2 As ESRI.ArcGIS.Carto.IDocumentInfo2

    Log("TaskAssistantStepConfiguration InitFromMxd(" & mipMxDoc.Title & ")")

    If Not bAppendMxdItemsToConfig Then
        ' Registry-sourced items are untouched here; only data frames and GP tools are removed.
        ClearAllMxdItems()

    End If

    Dim oManipApp As ManipulateGPItems = Nothing
    Dim colToolboxes As Hashtable = Nothing

    ' The outer Try only logs; whatever was added before an exception stays in the singleton.
    Try
        ' Layers are loaded before toolboxes, so a GP failure cannot prevent data frames from
        ' being recorded.
        InitDataFramesFromMxd()

        Log("TaskAssistantStepConfiguration InitFromMxd - done layers")

        oManipApp = New ManipulateGPItems(mApp)

        ' NOTE: params try using the mxd document location
        ' if it doesn't exist, use the arcgis personal directory

        Dim sGPPath As String = ""
        ' Chooses the folder passed to GetArcToolboxToolboxes: the saved document's folder, or,
        ' when that is Nothing or empty (for example an unsaved document), the user's Personal
        ' folder with "\ArcGIS" appended. Any exception here is ignored and leaves the path at
        ' whatever was assigned last, possibly "".
        Try
            ' Implicit cast under Option Strict Off; it throws if the document does not implement
            ' IDocumentInfo2, which the surrounding Catch absorbs.
            ipDocInfo2 = mipMxDoc
            sGPPath = ipDocInfo2.Folder
            If sGPPath Is Nothing Then sGPPath = ""
            If sGPPath.Length = 0 Then
                sGPPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
                sGPPath &= "\ArcGIS"
            End If
        Catch ex As Exception
        End Try

        'First add ArcToolbox items
        colToolboxes = oManipApp.GetArcToolboxToolboxes(sGPPath)
        Log("TaskAssistantStepConfiguration InitFromMxd - got toolboxes")
        ' GetArcToolboxToolboxes may return Nothing; then only default-geodatabase toolboxes are
        ' processed.
        If Not colToolboxes Is Nothing Then
            ProcessToolboxes(colToolboxes)
            ' The table is cleared and released right away so the same variable can be reused for
            ' the geodatabase toolboxes without the Finally clearing a stale table.
            colToolboxes.Clear()
            colToolboxes = Nothing
        End If

        'Then default db toolboxes
        Try
            ' Kept in its own Try so a missing or unopenable default geodatabase skips only these
            ' toolboxes, not the ArcToolbox ones already added.
            Dim ipGxCatDatabase As ESRI.ArcGIS.Catalog.IGxCatalogDefaultDatabase
            ' The application object is cast to IGxCatalogDefaultDatabase; if it does not
            ' implement it the cast throws and this block is skipped.
            ipGxCatDatabase = mApp
            Dim ipWksName As ESRI.ArcGIS.Geodatabase.IWorkspaceName
            ipWksName = ipGxCatDatabase.DefaultDatabaseName
            Dim ipName As ESRI.ArcGIS.esriSystem.IName
            ipName = ipWksName
            Dim ipWks As ESRI.ArcGIS.Geodatabase.IWorkspace
            ' IName.Open opens the workspace named by the default database; failures here are
            ' swallowed by the inner Catch.
            ipWks = ipName.Open

            colToolboxes = oManipApp.GetGeodatabaseToolboxes(ipWks)
            Log("TaskAssistantStepConfiguration InitFromMxd - got default gdb toolboxes")
            If Not colToolboxes Is Nothing Then
                ProcessToolboxes(colToolboxes)
                colToolboxes.Clear()
                colToolboxes = Nothing
            End If

            ipGxCatDatabase = Nothing
            ipWksName = Nothing
            ipName = Nothing
            ipWks = Nothing
        Catch ex As Exception
        End Try

        Log("TaskAssistantStepConfiguration InitFromMxd - done gp items")

    Catch ex As Exception
        LogException("TaskAssistantStepConfiguration InitFromMxd exception", ex)
    Finally

        ' Runs on success and failure alike; the toolbox table is cleared here only if an
        ' exception left it unreleased.
        oManipApp = Nothing
        If Not colToolboxes Is Nothing Then
            colToolboxes.Clear()
            colToolboxes = Nothing
        End If
    End Try


End Sub

''' <summary>
''' Turns every tool in every toolbox of the table into a GPItemConfig filed under the toolbox's
''' display name. Any exception ends the whole walk, leaving the tools already added in place and
''' skipping the rest.
''' </summary>
Private Sub ProcessToolboxes(ByVal colToolboxes As Hashtable)

    Dim oGPUtils As GPToolboxUtils = Nothing

    Try

        oGPUtils = New GPToolboxUtils

        Dim ipToolbox As ESRI.ArcGIS.Geoprocessing.IGPToolbox2
        Dim sToolCategory As String
        Dim sAlias As String
        ' Only the values are used; the table's keys play no part in naming or filing tools.
        Dim enumToolboxes As IDictionaryEnumerator = colToolboxes.GetEnumerator()

        Do While enumToolboxes.MoveNext()
            ipToolbox = enumToolboxes.Value

            ' The display name is both the category passed to AddGPTool and one of the
            ' GPItemConfig fields, so tools from one toolbox are grouped together.
            sToolCategory = oGPUtils.GetToolboxDisplayName(ipToolbox)
            sAlias = ipToolbox.Alias
            ' A Nothing alias is treated as empty, which selects the unsuffixed tool name below.
            If sAlias Is Nothing Then sAlias = ""
            Dim gpItem As GPItemConfig
            Dim ipTool As ESRI.ArcGIS.Geoprocessing.IGPTool
            ' Retrieve the tools in the Toolbox.
            Dim ipGpTools As ESRI.ArcGIS.Geoprocessing.IEnumGPTool
            ' Enumerates only the tools directly held by this toolbox, as IEnumGPTool returns
            ' them.
            ipGpTools = ipToolbox.Tools

            ipTool = ipGpTools.Next

            Do Until ipTool Is Nothing

                ' When the toolbox has an alias the tool name gets "_" plus the alias; e.g. tool
                ' "Buffer" in a toolbox with alias "analysis" is stored as "Buffer_analysis",
                ' which keeps same-named tools from different toolboxes apart.
                If sAlias.Length > 0 Then
                    ' Arguments are name, display name, description, the tool's own category, the
                    ' toolbox display name, and the tool type mapped to text by
                    ' GetToolTypeAsString.
                    gpItem = New GPItemConfig(ipTool.Name & "_" & sAlias, ipTool.DisplayName, ipTool.Description, ipTool.ToolCategory, sToolCategory, GetToolTypeAsString(ipTool.ToolType))
                Else
                    gpItem = New GPItemConfig(ipTool.Name, ipTool.DisplayName, ipTool.Description, ipTool.ToolCategory, sToolCategory, GetToolTypeAsString(ipTool.ToolType))
                End If

                StepConfiguration.Instance.AddGPTool(sToolCategory, gpItem)

                ipTool = ipGpTools.Next
            Loop

            ipGpTools = Nothing
        Loop

        ipToolbox = Nothing

    Catch ex As Exception
        'do nothing
    Finally
        If Not oGPUtils Is Nothing Then
            oGPUtils = Nothing
        End If
    End Try

End Sub

''' <summary>
''' Adds a data frame entry that holds no layers; InitDataFramesFromMxd uses it for maps with a
''' layer count of zero.
''' </summary>
Public Sub AddMap(ByVal sMapName As String)
    Dim dataframeConfig As DataFrameConfig

    dataframeConfig = New DataFrameConfig(sMapName)
    StepConfiguration.Instance.AddDataframe(dataframeConfig)
End Sub


''' <summary>
''' True exactly when StepConfiguration returns a data frame for the name; matching rules (such as
''' case) are those of GetDataFrame.
''' </summary>
Public Function ContainsMap(ByVal sMapName As String) As Boolean
    Dim dataFrameConfig As DataFrameConfig
    dataFrameConfig = StepConfiguration.Instance.GetDataFrame(sMapName)
    If dataFrameConfig Is Nothing Then
        Return False
    Else
        Return True
    End If

End Function

''' <summary>
''' Counts the data frame names held by the shared singleton, so it includes frames added by any
''' instance or earlier load.
''' </summary>
Public Function MapCount() As Integer

    Return StepConfiguration.Instance.GetDataFrameNames.Count

End Function

''' <summary>
''' Only these three strings from GetLayerTypeAsString enable the template search in AddLayer;
''' comparison is exact and case-sensitive.
''' </summary>
Private Function LayerHasEditingTemplates(ByVal sLayerType As String) As Boolean
    If sLayerType = "FeatureLayer" Then Return True
    If sLayerType = "DimensionLayer" Then Return True
    If sLayerType = "AnnotationLayer" Then Return True
    Return False
End Function

''' <summary>
''' Builds a LayerItemConfig for one layer, adds its subtypes and edit templates, and stores it
''' under the map name. Template sources, in order: the layer's edit template manager extensions; if
''' these give none, templates derived from the renderer, dimension styles or annotation symbol
''' classes. Errors while collecting templates are swallowed and the layer is still stored.
''' </summary>
Public Sub AddLayer(ByVal sMapName As String, ByVal ipLayer As ESRI.ArcGIS.Carto.ILayer)


    ' An empty map name or a Nothing layer adds nothing; a Nothing map name would throw here
    ' instead.
    If sMapName.Length = 0 Then Exit Sub
    If ipLayer Is Nothing Then Exit Sub

    Dim layerConfig As LayerItemConfig
    Dim sLayerType As String = ""
    Dim sShapeType As String = ""
    ' Fills both ByRef strings; the shape type stays "" unless the layer type is "FeatureLayer".
    GetLayerProperties(ipLayer, sLayerType, sShapeType)
    layerConfig = New LayerItemConfig(ipLayer.Name, sLayerType, sShapeType)

    ' check if subtypes exist
    If TypeOf (ipLayer) Is ESRI.ArcGIS.Carto.IFeatureLayer Then
        ' The subtype step runs for any IFeatureLayer, not only the three template-bearing layer
        ' types, and lies outside the template Try, so an exception here propagates to the caller.
        Dim ipFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        ipFLayer = ipLayer
        ' Layers with a broken data source have no feature class; they get no subtypes but still
        ' continue to template collection.
        If Not ipFLayer.FeatureClass Is Nothing Then
            Dim layerSubTypesHelper As Esri.Apf.ArcGIS.FeatureLayerHelper
            layerSubTypesHelper = New Esri.Apf.ArcGIS.FeatureLayerHelper(ipFLayer)
            ' Only the values are read: each is a LayerSubtype whose name is added to the layer
            ' config.
            Dim dicSubTypes As IDictionary = layerSubTypesHelper.LayerSubtypes
            For Each oDicEntry As DictionaryEntry In dicSubTypes
                Dim osubType As ESRI.Apf.ArcGIS.LayerSubtype
                osubType = oDicEntry.Value
                layerConfig.AddSubtype(osubType.SubtypeName)
            Next
            layerSubTypesHelper = Nothing
        End If
    End If


    ' Everything inside this Try is best effort; any exception stops template collection for this
    ' layer but the layer item is still added below.
    Try
        ' add tagged construction tools
        If LayerHasEditingTemplates(sLayerType) Then
            ' Implicit cast of the layer to ILayerExtensions under Option Strict Off; a layer
            ' lacking it throws and is caught below, leaving the layer without templates.
            Dim lyrExts As ESRI.ArcGIS.Carto.ILayerExtensions
            lyrExts = ipLayer

            Dim i As Integer
            Dim extension As Object
            Dim etm As ESRI.ArcGIS.Carto.IEditTemplateManager
            Dim j As Integer
            Dim sTempName As String
            Dim sTempTags As String


            ' A layer may carry several extensions; only those that are edit template managers
            ' contribute templates.
            For i = 0 To lyrExts.ExtensionCount - 1
                extension = lyrExts.Extension(i)
                If TypeOf extension Is ESRI.ArcGIS.Carto.IEditTemplateManager Then
                    etm = extension
                    For j = 0 To etm.Count - 1
                        sTempName = etm.EditTemplate(j).Name
                        sTempTags = etm.EditTemplate(j).Tags

                        ' A template is treated as composite only when both tests pass, each
                        ' ignoring case: the name ends with "#composite#" and the tags begin with
                        ' "<composite>". For example, name "Road#COMPOSITE#" with tags
                        ' "<Composite>..." qualifies; the tags string is then parsed as XML.
                        If sTempName.ToLower.EndsWith("#composite#") And sTempTags.ToLower.StartsWith("<composite>") Then
                            Dim ipXmlDoc As Xml.XmlDocument = Nothing

                            Dim sName As String = ""
                            Dim ipCompositeTemplate As CompositeTemplateItemConfig = Nothing
                            ' Any XML or Guid parsing failure is swallowed; ipCompositeTemplate
                            ' then stays Nothing (or keeps the already-registered one) and only
                            ' the attach step below depends on it.
                            Try
                                ipXmlDoc = New Xml.XmlDocument
                                ipXmlDoc.LoadXml(sTempTags)
                                Dim child As Xml.XmlNode
                                ' The Name child of the root is the composite's key; when it is
                                ' missing or empty nothing is created or attached.
                                child = ipXmlDoc.DocumentElement.SelectSingleNode("Name")
                                If child IsNot Nothing Then
                                    sName = child.InnerText
                                End If
                                If sName.Length > 0 Then
                                    ' Composite templates are shared per map: if one with this
                                    ' name already exists it is reused, so several layers that
                                    ' reference the same composite point at one object and its
                                    ' components are read only the first time.
                                    ipCompositeTemplate = StepConfiguration.Instance.GetCompositeTemplate(sMapName, sName)
                                    If ipCompositeTemplate Is Nothing Then
                                        Dim sCompositeTemplateComponents As StringCollection
                                        sCompositeTemplateComponents = New StringCollection
                                        Dim ipList As Xml.XmlNodeList
                                        ' Each Components/Component element's text becomes one
                                        ' entry, in document order; a composite with none gets an
                                        ' empty collection.
                                        ipList = ipXmlDoc.DocumentElement.SelectNodes("Components/Component")
                                        If ipList IsNot Nothing Then
                                            For Each child In ipList
                                                sCompositeTemplateComponents.Add(child.InnerText)
                                            Next
                                        End If

                                        Dim sConstructionTool As Guid
                                        child = ipXmlDoc.DocumentElement.SelectSingleNode("ConstructionTool")
                                        If Not child Is Nothing Then

                                            ' Braces are stripped before parsing, so both "{...}"
                                            ' and bare GUID text are accepted; any other text
                                            ' makes the Guid constructor throw and the composite
                                            ' is not created.
                                            sConstructionTool = New Guid(child.InnerText.Replace("{", "").Replace("}", ""))

                                        Else
                                            ' Without a ConstructionTool element the composite
                                            ' carries Guid.Empty as its tool.
                                            sConstructionTool = Guid.Empty
                                        End If

                                        ipCompositeTemplate = New CompositeTemplateItemConfig(sName, sConstructionTool, sCompositeTemplateComponents)
                                        StepConfiguration.Instance.AddCompositeTemplate(sMapName, ipCompositeTemplate)
                                    End If
                                End If
                            Catch ex As Exception
                            Finally
                                If Not ipXmlDoc Is Nothing Then
                                    ipXmlDoc = Nothing
                                End If
                            End Try

                            ' The layer stores the composite under the edit template's own name
                            ' (including its "#composite#" ending), not under the XML Name.
                            If Not ipCompositeTemplate Is Nothing Then layerConfig.AddCompositeTemplate(sTempName, ipCompositeTemplate)

                        Else
                            ' Templates with this exact name, compared case-sensitively, are left
                            ' out of the layer's list.
                            If sTempName <> "PRODUCTIONMAPPING_TEMPORARYTEMPLATE" Then
                                Dim ipTemplate As TemplateItemConfig
                                ' A plain template keeps the construction tool GUID that the edit
                                ' template itself specifies.
                                ipTemplate = New TemplateItemConfig(sTempName, etm.EditTemplate(j).Tool)
                                layerConfig.AddTemplate(ipTemplate)

                            End If
                        End If

                    Next
                End If

            Next

            ' The fallback only runs when the extension pass produced no plain templates;
            ' composite templates are stored separately and do not count here.
            If layerConfig.LayerTemplates.Count = 0 Then

                Dim sConstructionTool As Guid
                ' Every fallback template for this layer shares one default tool chosen from the
                ' layer and shape type; unsupported shapes get Guid.Empty.
                sConstructionTool = GetDefaultConstructionTool(sLayerType, sShapeType)

                ' This branch is tested first, so the dimension and annotation branches below are
                ' reached only for layers that do not implement IGeoFeatureLayer.
                If TypeOf ipLayer Is ESRI.ArcGIS.Carto.IGeoFeatureLayer Then
                    Dim ipGeoFeatLyr As ESRI.ArcGIS.Carto.IGeoFeatureLayer
                    ipGeoFeatLyr = ipLayer
                    Dim ipRenderer As ESRI.ArcGIS.Carto.IFeatureRenderer
                    ipRenderer = ipGeoFeatLyr.Renderer

                    ' Unique-value rendering yields one template per class, named by the label of
                    ' each value; e.g. three values labelled "Paved", "Gravel", "Dirt" produce
                    ' three templates with the same default tool.
                    If TypeOf ipRenderer Is ESRI.ArcGIS.Carto.IUniqueValueRenderer Then

                        Dim ipUVRenderer As ESRI.ArcGIS.Carto.IUniqueValueRenderer
                        ipUVRenderer = ipRenderer
                        Dim iValue As Integer
                        Dim sValue As String
                        ' Value(i) supplies the key that Label() needs, so labels come out in the
                        ' renderer's value order.
                        For iValue = 0 To ipUVRenderer.ValueCount - 1
                            sValue = ipUVRenderer.Value(iValue)
                            layerConfig.AddTemplate(New TemplateItemConfig(ipUVRenderer.Label(sValue), sConstructionTool))
                        Next

                    ElseIf TypeOf ipRenderer Is ESRI.ArcGIS.Carto.ISimpleRenderer Then
                        ' A single-symbol layer becomes one template named after the layer.
                        layerConfig.AddTemplate(New TemplateItemConfig(ipLayer.Name, sConstructionTool))
                    ElseIf TypeOf ipRenderer Is ESRI.ArcGIS.Carto.IRepresentationRenderer Then

                        Dim ipRepRenderer As ESRI.ArcGIS.Carto.IRepresentationRenderer
                        ipRepRenderer = ipRenderer
                        Dim ipRepRules As ESRI.ArcGIS.Geodatabase.IRepresentationRules
                        ' For representation rendering, each representation rule of the
                        ' representation class becomes a template named after the rule.
                        ipRepRules = ipRepRenderer.RepresentationClass.RepresentationRules
                        ipRepRules.Reset()
                        Dim ipRepRule As ESRI.ArcGIS.Display.IRepresentationRule
                        Dim lngID As Integer
                        Dim sRepRuleName As String
                        ipRepRule = Nothing
                        ' Next fills the rule ID and rule through ByRef arguments; the rule is
                        ' preset to Nothing so an empty set ends the loop at once.
                        ipRepRules.Next(lngID, ipRepRule)
                        Do While Not ipRepRule Is Nothing
                            sRepRuleName = ipRepRules.Name(lngID)
                            layerConfig.AddTemplate(New TemplateItemConfig(sRepRuleName, sConstructionTool))
                            ipRepRules.Next(lngID, ipRepRule)
                        Loop


                    Else
                        ' Any other renderer kind falls back to a single template named after the
                        ' layer.
                        layerConfig.AddTemplate(New TemplateItemConfig(ipLayer.Name, sConstructionTool))

                    End If

                ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IDimensionLayer Then
                    Dim ipFl As ESRI.ArcGIS.Carto.IFeatureLayer
                    Dim ipFeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass
                    Dim ipDimStyle As ESRI.ArcGIS.Carto.IDimensionStyle
                    Dim ipDimClsExt As ESRI.ArcGIS.Carto.IDimensionClassExtension
                    Dim ipDimStyles As ESRI.ArcGIS.Carto.IDimensionStyles
                    Dim ipEnumDimStyle As ESRI.ArcGIS.Carto.IEnumDimensionStyle

                    ' Dimension templates come from the styles of the feature class's dimension
                    ' extension; a Nothing styles object leaves the layer without templates.
                    ipFl = ipLayer
                    ipFeatCls = ipFl.FeatureClass
                    ' The class extension is cast to IDimensionClassExtension; a class without one
                    ' throws and is caught by the outer handler.
                    ipDimClsExt = ipFeatCls.Extension
                    ipDimStyles = ipDimClsExt.DimensionStyles
                    If Not ipDimStyles Is Nothing Then
                        ipEnumDimStyle = ipDimStyles.GetStyles
                        ipDimStyle = ipEnumDimStyle.Next
                        Do While Not ipDimStyle Is Nothing
                            layerConfig.AddTemplate(New TemplateItemConfig(ipDimStyle.Name, sConstructionTool))
                            ipDimStyle = ipEnumDimStyle.Next
                        Loop
                    End If
                ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IAnnotationLayer Then


                    Dim ipFl As ESRI.ArcGIS.Carto.IFeatureLayer
                    Dim ipFeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass
                    Dim ipAnnoClass As ESRI.ArcGIS.Carto.IAnnoClass

                    Dim ipSymCollection As ESRI.ArcGIS.Display.ISymbolCollection
                    Dim ipSymID As ESRI.ArcGIS.Display.ISymbolIdentifier2


                    ' Annotation templates come from the symbol collection of the class extension,
                    ' one per symbol identifier, named by that identifier.
                    ipFl = ipLayer
                    ipFeatCls = ipFl.FeatureClass
                    ipAnnoClass = ipFeatCls.Extension
                    ipSymCollection = ipAnnoClass.SymbolCollection
                    If Not ipSymCollection Is Nothing Then
                        ipSymCollection.Reset()
                        ipSymID = ipSymCollection.Next
                        Do While Not ipSymID Is Nothing
                            layerConfig.AddTemplate(New TemplateItemConfig(ipSymID.Name, sConstructionTool))
                            ipSymID = ipSymCollection.Next
                        Loop
                    End If

                End If

            End If

        End If
    Catch ex As Exception

    End Try

    ' Runs after the template Try, so the layer item is stored whether or not template collection
    ' succeeded.
    StepConfiguration.Instance.AddLayerItem(sMapName, layerConfig)


End Sub

''' <summary>
''' Picks the construction tool GUID for fallback templates. Layer types compare case-insensitively;
''' shape types compare exactly as GetLayerProperties writes them. Point and MultiPoint share one
''' GUID, Polyline and Geometric Network share another, and Polygon has its own; e.g. a
''' "FeatureLayer" with shape "MultiPatch" or "" falls through to Guid.Empty.
''' </summary>
Private Function GetDefaultConstructionTool(ByVal sLayerType As String, ByVal sShapeType As String) As Guid

    ' Dimension and annotation layers each get a single tool regardless of shape type, since their
    ' shape type is always "".
    If sLayerType.ToLower.CompareTo("dimensionlayer") = 0 Then
        Return New Guid("b7082689-be5c-4e06-a97e-6252388ca843")
    ElseIf sLayerType.ToLower.CompareTo("annotationlayer") = 0 Then
        Return New Guid("aa2d6f52-8255-4e71-be6e-3132ec303f80")
    ElseIf sLayerType.ToLower.CompareTo("featurelayer") = 0 Then
        If sShapeType.CompareTo("Point") = 0 Then
            Return New Guid("2a8b3331-5238-4025-972e-452a69535b06")
        ElseIf sShapeType.CompareTo("MultiPoint") = 0 Then
            Return New Guid("2a8b3331-5238-4025-972e-452a69535b06")
        ElseIf sShapeType.CompareTo("Polyline") = 0 Then
            Return New Guid("af2dbf8f-280e-44db-8860-e399d0b30cf1")
        ElseIf sShapeType.CompareTo("Geometric Network") = 0 Then
            Return New Guid("af2dbf8f-280e-44db-8860-e399d0b30cf1")
        ElseIf sShapeType.CompareTo("Polygon") = 0 Then
            Return New Guid("8f79967b-66a0-4a1c-b884-f44bc7e26921")
        End If
    End If


    ' Any layer or shape type not matched above, including unknown layer types, yields Guid.Empty.
    Return System.Guid.Empty

End Function

''' <summary>
''' Fills the task-name-to-category table once; later calls leave an existing table alone. Names and
''' categories come from resources, and each name must be distinct, since StringDictionary.Add
''' throws on a duplicate key (compared without case).
''' </summary>
Private Sub GetDefaultEditTasks()
    Log("TaskAssistantStepConfiguration GetDefaultEditTasks")
    ' The Nothing check makes the method idempotent, so calling it again never raises the
    ' duplicate-key exception.
    If mEditTasks Is Nothing Then
        mEditTasks = New StringDictionary
        mEditTasks.Add(My.Resources.sEditTaskCreateNewFeature, My.Resources.sEditTaskCategoryCreateTasks)
        mEditTasks.Add(My.Resources.sEditTaskCalibrateRouteFeature, My.Resources.sEditTaskCategoryModifyTasks)
        mEditTasks.Add(My.Resources.sEditTaskReshapeFeature, My.Resources.sEditTaskCategoryModifyTasks)
        mEditTasks.Add(My.Resources.sEditTaskCutPolygonFeatures, My.Resources.sEditTaskCategoryModifyTasks)
        mEditTasks.Add(My.Resources.sEditTaskExtendTrimFeatures, My.Resources.sEditTaskCategoryModifyTasks)
        mEditTasks.Add(My.Resources.sEditTaskMirrorFeatures, My.Resources.sEditTaskCategoryModifyTasks)
        mEditTasks.Add(My.Resources.sEditTaskModifyFeature, My.Resources.sEditTaskCategoryModifyTasks)
        mEditTasks.Add(My.Resources.sEditTaskModifyPortionofaLine, My.Resources.sEditTaskCategoryModifyTasks)
        mEditTasks.Add(My.Resources.sEditTaskModifyEdge, My.Resources.sEditTaskCategoryTopologyTasks)
        mEditTasks.Add(My.Resources.sEditTaskAutoCompletePolygon, My.Resources.sEditTaskCategoryTopologyTasks)
        mEditTasks.Add(My.Resources.sEditTaskReshapeEdge, My.Resources.sEditTaskCategoryTopologyTasks)
        mEditTasks.Add(My.Resources.sEditTaskSelectFeaturesUsingaLine, My.Resources.sEditTaskCategoryOtherTasks)
        mEditTasks.Add(My.Resources.sEditTaskSelectFeaturesUsinganArea, My.Resources.sEditTaskCategoryOtherTasks)
        mEditTasks.Add(My.Resources.sEditTaskCreate2PointLineFeatures, My.Resources.sEditTaskCategoryOtherTasks)

        ' The None entry maps to itself, so GetEditTaskCategory files a task named None under None
        ' rather than under the other-tasks category.
        mEditTasks.Add(My.Resources.sNone, My.Resources.sNone)

    End If
End Sub

''' <summary>
''' Scans registered components and fills the singleton in six passes, each in its own Try so one
''' failure does not stop the rest: command classes by CLSID, command instances from a category
''' factory, edit tasks, construction tools, snap agents, and a fixed list of snap commands. ipDoc
''' supplies the command bars used to read captions and categories; with Nothing only bare command
''' items are added in the first pass, and passes that call Find without a check fail and are
''' caught.
''' </summary>
Public Sub InitFromRegistry(ByVal ipDoc As ESRI.ArcGIS.Framework.IDocument)
    Log("TaskAssistantStepConfiguration InitFromRegistry")


    Dim lngID As Integer
    Dim sExtensionCategory As String

    Dim arcCommandItem As ArcCommandItemConfig
    Dim ipCatInfo As ESRI.ArcGIS.esriSystem.IComponentCategoryInfo
    Dim ipCatMgr As ESRI.ArcGIS.esriSystem.IComponentCategoryManager
    Dim ipCmdBars As ESRI.ArcGIS.Framework.ICommandBars = Nothing
    ' With no document the command bars stay Nothing; the first pass checks for this, but the
    ' construction-tool and snap-command passes call Find on them directly.
    If Not ipDoc Is Nothing Then
        ipCmdBars = ipDoc.CommandBars()

    End If
    Dim ipCmdItem As ESRI.ArcGIS.Framework.ICommandItem
    Dim constToolItem As ConstructionToolItemConfig
    Dim snapCmdItem As SnapCommandItemConfig
    Dim sCategory As String
    Dim sName As String
    Dim lstEditCmdCategories As System.Collections.IList
    Dim ipEditTaskClass As ESRI.ArcGIS.Editor.IEditTask
    Dim ipSnapAgent As ESRI.ArcGIS.Editor.ISnapAgent

    Dim sCmdName As String = ""
    ' ProgIdFromCLSID's result is compared with this resource text throughout; equality means the
    ' class has no usable ProgID.
    Dim sErrorMsg As String = My.Resources.sClassNotRegistered



    ' The manager is used through IComponentCategoryInfo (implicit cast on the next line) to list
    ' the CLSIDs registered in a category.
    ipCatMgr = New ESRI.ArcGIS.esriSystem.ComponentCategoryManager
    ipCatInfo = ipCatMgr

    Dim uid As ESRI.ArcGIS.esriSystem.UID
    Dim ipEnumUID As ESRI.ArcGIS.esriSystem.IEnumUID
    Dim ipuid As ESRI.ArcGIS.esriSystem.UID
    Dim id As Guid
    Dim sguid As String

    Try
        ' First pass: walk the CLSIDs registered in the category with this ID and turn each into
        ' one or more command items.
        uid = New ESRI.ArcGIS.esriSystem.UID
        uid.Value = "{B56A7C42-83D4-11D2-A2E9-080009B6F22B}"
        ipEnumUID = ipCatInfo.GetComponentsInCategory(uid)


        ipEnumUID.Reset()

        ' ipuid is reused below as the lookup key for command bars, so each of its values is
        ' changed after being read; Next still returns a fresh UID for the following class.
        ipuid = ipEnumUID.Next

        Do Until ipuid Is Nothing
            sguid = ipuid.Value.ToString
            id = New Guid(sguid)

            ' A Guid's ToString has no braces, which is why braces are added wherever a UID value
            ' is built from id below.
            sCmdName = ProgIdFromCLSID(id)

            ' Classes whose ProgID lookup returned the not-registered text are skipped in this
            ' pass.
            If sCmdName.CompareTo(sErrorMsg) <> 0 Then


                sName = sCmdName
                ' A trailing ".1" version suffix is removed before CreateObject and before
                ' building subtype names; e.g. "Tools.Measure.1" becomes "Tools.Measure". The
                ' unstripped ProgID is still used as the item name when the class has no subtypes.
                If Right(sName, 2) = ".1" Then
                    sName = sCmdName.Substring(0, sCmdName.Length - 2)
                End If

                ' Stays Nothing unless the class can be created and implements ICommandSubType;
                ' that decides between the per-subtype and single-item branches.
                Dim ipCommandObject As ESRI.ArcGIS.SystemUI.ICommandSubType = Nothing
                Dim obj As Object
                Try
                    obj = CreateObject(sName)
                    Try
                        ' Under Option Strict Off this assignment casts to ICommandSubType and
                        ' throws when the object lacks it; the inner Catch turns that into Nothing
                        ' so the single-item branch runs.
                        ipCommandObject = obj

                    Catch excast As Exception
                        ipCommandObject = Nothing
                    End Try

                Catch ex As Exception
                    LogException("InitFromRegistry: Unable to create command '" & sName & "'", ex)
                    obj = Nothing
                End Try

                Dim sMsg As String = ""
                Dim sCmdCaption As String = ""
                Dim sCmdGuid As String = ""
                Dim sCmdCategory As String = ""

                ' Multi-subtype command: one item per subtype 1 through GetCount, each named with
                ' the subtype appended, e.g. "Tools.Measure.2".
                If Not ipCommandObject Is Nothing Then

                    Dim subtype As Integer
                    For subtype = 1 To ipCommandObject.GetCount()
                        If Not ipCmdBars Is Nothing Then
                            ' The command bars are searched by CLSID in braces plus subtype;
                            ' subtypes with no matching command item are skipped entirely.
                            ipuid.Value = "{" & id.ToString() & "}"
                            ipuid.SubType = subtype
                            ipCmdItem = ipCmdBars.Find(ipuid, False, False)
                            If Not ipCmdItem Is Nothing Then
                                ' Fills category, caption and message from the command item; the
                                ' GUID output always comes back as "".
                                GetCmdItemData(ipCmdItem, id.ToString(), sCmdCategory, sCmdCaption, sCmdGuid, sMsg)
                                Dim eParameterDialogEditStyle As enumParameterDialogEditStyle = enumParameterDialogEditStyle.None
                                Dim sParameterDialogValues As String = ""
                                Dim sParameterDialogText As String = ""
                                ' Parameter-dialog settings are read only for plain commands; if
                                ' the command does not implement ICommandParams2 the cast throws,
                                ' the Catch swallows it, and the defaults None, "" and "" are
                                ' stored.
                                If ipCmdItem.Type = ESRI.ArcGIS.Framework.esriCommandTypes.esriCmdTypeCommand AndAlso ipCmdItem.Command IsNot Nothing Then
                                    Dim ipCmdParams2 As ICommandParams2 = Nothing
                                    Try
                                        ipCmdParams2 = ipCmdItem.Command
                                        eParameterDialogEditStyle = ipCmdParams2.GetParameterDialogEditStyle()
                                        sParameterDialogValues = ipCmdParams2.GetParameterDialogValues()
                                        sParameterDialogText = ipCmdParams2.GetParameterDialogText()
                                    Catch ipException As Exception
                                    End Try
                                    ipCmdParams2 = Nothing
                                End If

                                ' The item is filed under the command item's category; the CLSID
                                ' string (no braces) and the subtype-qualified name identify it.
                                arcCommandItem = New ArcCommandItemConfig(sName & "." & subtype.ToString, sCmdCategory, sCmdCaption, id.ToString(), sCmdGuid, sMsg, "", Nothing, eParameterDialogEditStyle, sParameterDialogValues, sParameterDialogText)
                                StepConfiguration.Instance.AddArcCommandItem(sCmdCategory, arcCommandItem)
                            End If
                            ipCmdItem = Nothing
                        Else
                            ' Without command bars each subtype still becomes an item, holding
                            ' only its name and filed under a Nothing category.
                            arcCommandItem = New ArcCommandItemConfig(sName & "." & subtype.ToString)
                            StepConfiguration.Instance.AddArcCommandItem(Nothing, arcCommandItem)
                        End If
                    Next
                    ipCommandObject = Nothing

                Else
                    ' Single-item branch for classes that could not be created or are not
                    ' subtyped; it looks up subtype 1 only.
                    If Not ipCmdBars Is Nothing Then
                        ipuid.Value = "{" & id.ToString() & "}"
                        ipuid.SubType = 1
                        ipCmdItem = ipCmdBars.Find(ipuid, False, False)
                        If Not ipCmdItem Is Nothing Then
                            GetCmdItemData(ipCmdItem, id.ToString(), sCmdCategory, sCmdCaption, sCmdGuid, sMsg)
                            Dim eParameterDialogEditStyle As enumParameterDialogEditStyle = enumParameterDialogEditStyle.None
                            Dim sParameterDialogValues As String = ""
                            Dim sParameterDialogText As String = ""
                            If ipCmdItem.Type = ESRI.ArcGIS.Framework.esriCommandTypes.esriCmdTypeCommand AndAlso ipCmdItem.Command IsNot Nothing Then
                                Dim ipCmdParams2 As ICommandParams2 = Nothing
                                Try
                                    ipCmdParams2 = ipCmdItem.Command
                                    eParameterDialogEditStyle = ipCmdParams2.GetParameterDialogEditStyle()
                                    sParameterDialogValues = ipCmdParams2.GetParameterDialogValues()
                                    sParameterDialogText = ipCmdParams2.GetParameterDialogText()
                                Catch ipException As Exception
                                End Try
                                ipCmdParams2 = Nothing
                            End If

                            ' Here the item name is the full ProgID as returned, keeping any ".1"
                            ' suffix, unlike the subtype branch.
                            arcCommandItem = New ArcCommandItemConfig(sCmdName, sCmdCategory, sCmdCaption, id.ToString(), sCmdGuid, sMsg, "", Nothing, eParameterDialogEditStyle, sParameterDialogValues, sParameterDialogText)
                            StepConfiguration.Instance.AddArcCommandItem(sCmdCategory, arcCommandItem)
                        End If
                        ipCmdItem = Nothing
                    Else
                        arcCommandItem = New ArcCommandItemConfig(sCmdName)
                        StepConfiguration.Instance.AddArcCommandItem(Nothing, arcCommandItem)
                    End If

                End If

                obj = Nothing

            End If

            ' Assigning Nothing to a Guid sets it to Guid.Empty; id is reassigned from the next
            ' UID anyway.
            id = Nothing
            ipuid = ipEnumUID.Next
        Loop

        Log("TaskAssistantStepConfiguration done cmd items")

        ipEnumUID = Nothing
        uid = Nothing
    Catch ex As Exception
        LogException("TaskAssistantStepConfiguration exception cmd items ", ex)
    Finally

    End Try

    ' Category list used by the second pass to avoid adding a command that the first pass already
    ' recorded under the same caption.
    lstEditCmdCategories = StepConfiguration.Instance.GetAllCommandItemCategories()


    Dim ipCatFac As ESRI.ArcGIS.esriSystem.CategoryFactory = Nothing
    ' Second pass: instances created by a category factory for the same category, which can
    ' include commands the CLSID pass did not record, such as those whose ProgID lookup failed.
    Try
        Dim clsid As ESRI.ArcGIS.esriSystem.UID
        clsid = New ESRI.ArcGIS.esriSystem.UID
        clsid.Value = "{B56A7C42-83D4-11D2-A2E9-080009B6F22B}"

        ipCatFac = New ESRI.ArcGIS.esriSystem.CategoryFactory
        ipCatFac.CategoryID = clsid
        Dim ipUnknown As Object
        ' CreateNext returns Nothing once all classes in the category are exhausted, which ends
        ' the loop.
        ipUnknown = ipCatFac.CreateNext()

        Do Until ipUnknown Is Nothing

            ' Objects that are not ICommand are skipped without being recorded.
            If TypeOf ipUnknown Is ESRI.ArcGIS.SystemUI.ICommand Then

                Dim ipCmd As ESRI.ArcGIS.SystemUI.ICommand
                ipCmd = ipUnknown
                Dim sMsg As String = ""
                Dim sCaption As String = ""
                Dim sCmdGuid As String = ""
                Dim sCmdCategory As String = ""
                ' Reads category, caption and message straight from the command object; failures
                ' leave "" for that value.
                GetCmdData(ipCmd, sCmdCategory, sCaption, sCmdGuid, sMsg)

                ' Commands lacking a category or caption are not recorded.
                If sCmdCategory.Length > 0 And sCaption.Length > 0 Then

                    Dim ipCmdCategoryItem As ArcCommandItemCategoryConfig = Nothing
                    Dim ipTempCmd As ArcCommandItemCategoryConfig
                    ' Category names match ignoring case; e.g. "Editor" and "editor" are the same
                    ' category.
                    For Each ipTempCmd In lstEditCmdCategories
                        If ipTempCmd.Category.ToLower.CompareTo(sCmdCategory.ToLower) = 0 Then
                            ipCmdCategoryItem = ipTempCmd
                            Exit For
                        End If
                    Next

                    Dim bAddCmd As Boolean = False

                    If Not ipCmdCategoryItem Is Nothing Then
                        ' A command is added when its category is new, or when that category
                        ' holds no command whose text matches the caption with "&" markers
                        ' removed; e.g. "&Buffer" matches "Buffer".
                        If ipCmdCategoryItem.ContainsCommandsWithText(sCaption.Replace("&", ""), True) = False Then
                            bAddCmd = True
                        End If
                    Else
                        bAddCmd = True
                    End If

                    If bAddCmd = True Then

                        Dim bSuccessExcept As Boolean = False
                        Try
                            ' ipCmd.Name is given to a UID as its value and the UID's value is
                            ' then parsed as a Guid, so this succeeds only when the name resolves
                            ' to a GUID-form value; otherwise the Guid constructor or the UID
                            ' throws.
                            sCmdName = ipCmd.Name
                            Dim ipUIDguid As ESRI.ArcGIS.esriSystem.UID
                            ipUIDguid = New ESRI.ArcGIS.esriSystem.UID
                            ' The item's name is ipCmd.Name as returned, unlike the first pass
                            ' where names come from ProgIDs.
                            ipUIDguid.Value = sCmdName
                            Dim gCmdGuid As Guid
                            gCmdGuid = New Guid(ipUIDguid.Value.ToString())

                            Dim eParameterDialogEditStyle As enumParameterDialogEditStyle = enumParameterDialogEditStyle.None
                            Dim sParameterDialogValues As String = ""
                            Dim sParameterDialogText As String = ""
                            arcCommandItem = New ArcCommandItemConfig(sCmdName, sCmdCategory, sCaption, gCmdGuid.ToString(), sCmdGuid, sMsg, "", Nothing, eParameterDialogEditStyle, sParameterDialogValues, sParameterDialogText)
                            StepConfiguration.Instance.AddArcCommandItem(sCmdCategory, arcCommandItem)
                            bSuccessExcept = True

                        Catch ex As Exception
                            ' Handle COTS case where getting GUID of .net-based Cmd results in 
                            ' an exception (Exception from HRESULT: 0x80281000)

                        End Try

                        ' Retry with the name prefixed, e.g. "MyTool" becomes
                        ' "PythonAddin_addin.MyTool"; if that also fails the command is silently
                        ' left out.
                        If Not bSuccessExcept Then
                            Try
                                Dim ipUIDguid As ESRI.ArcGIS.esriSystem.UID
                                ipUIDguid = New ESRI.ArcGIS.esriSystem.UID
                                sCmdName = "PythonAddin_addin." & ipCmd.Name
                                ipUIDguid.Value = sCmdName
                                Dim gCmdGuid As Guid
                                gCmdGuid = New Guid(ipUIDguid.Value.ToString())

                                Dim eParameterDialogEditStyle As enumParameterDialogEditStyle = enumParameterDialogEditStyle.None
                                Dim sParameterDialogValues As String = ""
                                Dim sParameterDialogText As String = ""
                                arcCommandItem = New ArcCommandItemConfig(sCmdName, sCmdCategory, sCaption, gCmdGuid.ToString(), sCmdGuid, sMsg, "", Nothing, eParameterDialogEditStyle, sParameterDialogValues, sParameterDialogText)
                                StepConfiguration.Instance.AddArcCommandItem(sCmdCategory, arcCommandItem)

                            Catch ex As Exception
                               
                            Finally

                            End Try
                        End If

                    End If
                End If


            End If
            ' Released before the next instance is created so only one factory-created object is
            ' held at a time.
            ipUnknown = Nothing
            ipUnknown = ipCatFac.CreateNext()

        Loop
        clsid = Nothing
        ipUnknown = Nothing

        Log("TaskAssistantStepConfiguration done cmd items")


    Catch ex As Exception
        LogException("TaskAssistantStepConfiguration exception cmd items ", ex)
    Finally
        If Not ipCatFac Is Nothing Then
            ipCatFac = Nothing
        End If

    End Try

    Try

        'load edit tasks
        Dim uidET As New ESRI.ArcGIS.esriSystem.UID
        ' Third pass: edit tasks registered in the category with this ID.
        uidET.Value = "{58122E50-D89C-11D2-9F25-00C04F6BC979}"
        ipEnumUID = ipCatInfo.GetComponentsInCategory(uidET)
        ipEnumUID.Reset()

        ipuid = ipEnumUID.Next
        Do Until ipuid Is Nothing
            sguid = ipuid.Value.ToString
            id = New Guid(sguid)

            ' The ProgID is used unchanged with CreateObject here; no ".1" stripping is done for
            ' edit tasks.
            sCmdName = ProgIdFromCLSID(id)

            If sCmdName.CompareTo(sErrorMsg) <> 0 Then

                Dim obj As Object
                Try
                    ' Classes that cannot be created become Nothing and fail the TypeOf test
                    ' below.
                    obj = CreateObject(sCmdName)
                Catch ex As Exception
                    obj = Nothing
                End Try

                If TypeOf obj Is ESRI.ArcGIS.Editor.IEditTask Then

                    ipEditTaskClass = obj
                    sName = ipEditTaskClass.Name
                    ' The category comes from the name table built by GetDefaultEditTasks; names
                    ' not in the table fall under the other-tasks category.
                    sCategory = GetEditTaskCategory(sName)

                    If Not sCategory Is Nothing Then
                        StepConfiguration.Instance.AddEditTaskItem(sCategory, sName)
                    End If
                End If

                obj = Nothing
                ipEditTaskClass = Nothing
            End If
            id = Nothing
            ipuid = ipEnumUID.Next
        Loop

        ipEnumUID = Nothing
        uidET = Nothing
        Log("TaskAssistantStepConfiguration done edittasks")

    Catch ex As Exception
        LogException("TaskAssistantStepConfiguration done edittasks - exception", ex)
    Finally

        ' Runs in Finally, so a None edit task entry is always present after this pass even when
        ' enumeration failed.
        StepConfiguration.Instance.AddEditTaskItem(My.Resources.sNone, My.Resources.sNone)
        Log("TaskAssistantStepConfiguration Done edit task classes")

    End Try

    'load Construction tasks
    Dim sConstructTasksCategoryID() As String = New String() {
                        "{64BB9AD9-E01F-46DD-BED3-0FC7FFEFE28C}",
                        "{2B615FA0-67AF-4F17-8E59-CE26152E7B96}",
                        "{D0567AD9-3F8D-4C51-8DEF-4321DB00C15C}",
                        "{1ADBF249-5F5C-4559-AD0D-A66126F4F260}",
                        "{DD3E22F8-54D1-45A4-B4B5-FD50707111EE}",
                        "{12390BFF-231F-4DAC-B691-844D86357BFE}",
                        "{63F44075-F9F0-4C70-8E5D-7B939A82478A}",
                        "{F9B5A652-7B95-4043-93A0-33FC98935D06}",
                        "{9ABA92EC-D553-4EF6-BF6C-152275687DFC}",
                        "{6F0DF607-1AE3-4947-94A1-996CCA4A5E2A}",
                        "{21D76EB0-9658-4e43-901A-5B285C144D0C}"
                        }

    ' Parallel to sConstructTasksCategoryID: the name at index i labels the category ID at index
    ' i, e.g. index 2 pairs the third ID with "Polygon". Both arrays must keep the same length and
    ' order.
    Dim sConstructTasksCategoryList() As String = New String() {
                        "Point",
                        "Polyline",
                        "Polygon",
                        "Annotation",
                        "COGO",
                        "Dimension",
                        "Geometric Network",
                        "MultiPatch",
                        "MultiPoint",
                        "Network Datasets",
                        "PM Composite"
    }


    ' Fourth pass: for each category, tools found in the command bars become construction tool
    ' items filed under that category's name from the parallel array.
    Try

        For lngID = 0 To sConstructTasksCategoryID.Length - 1
            uid = New ESRI.ArcGIS.esriSystem.UID
            uid.Value = sConstructTasksCategoryID(lngID)
            ' The index lngID drives both arrays, so a shorter name array would throw here and end
            ' the whole pass.
            sExtensionCategory = sConstructTasksCategoryList(lngID)
            ipEnumUID = ipCatInfo.GetComponentsInCategory(uid)
            ipEnumUID.Reset()

            ipuid = ipEnumUID.Next
            Do Until ipuid Is Nothing
                sguid = ipuid.Value.ToString
                id = New Guid(sguid)

                sCmdName = ProgIdFromCLSID(id)

                ' Registered classes are created and kept only when they implement ITool; the Else
                ' branch handles classes whose ProgID lookup failed.
                If sCmdName.CompareTo(sErrorMsg) <> 0 Then

                    Dim obj As Object
                    Try
                        obj = CreateObject(sCmdName)
                    Catch ex As Exception
                        obj = Nothing
                    End Try

                    If TypeOf obj Is ESRI.ArcGIS.SystemUI.ITool Then

                        ipuid.Value = "{" & id.ToString() & "}"
                        ipuid.SubType = 1
                        ' Requires command bars; with no document Find throws here and the outer
                        ' Catch ends the construction-tool pass for all remaining categories.
                        ipCmdItem = ipCmdBars.Find(ipuid, False, False)

                        Dim sMsg As String = ""
                        Dim sCmdCaption As String = ""
                        Dim sCmdGuid As String = ""
                        Dim sCmdCategory As String = ""

                        ' Only tools present in the command bars are added; the item stores the
                        ' ProgID, the item's category, the construction category name, caption,
                        ' CLSID and message.
                        If Not ipCmdItem Is Nothing Then
                            GetCmdItemData(ipCmdItem, id.ToString(), sCmdCategory, sCmdCaption, sCmdGuid, sMsg)

                            constToolItem = New ConstructionToolItemConfig(sCmdName, sCmdCategory, sExtensionCategory, sCmdCaption, id.ToString(), sCmdGuid, sMsg, Nothing)
                            StepConfiguration.Instance.AddConstructionTool(sExtensionCategory, constToolItem)
                        End If

                        ipCmdItem = Nothing

                    End If
                    obj = Nothing


                Else  'must be COTS

                    ' For classes without a usable ProgID the object is not created; the command
                    ' bars alone decide, and the stored name is the not-registered text held in
                    ' sCmdName. Errors here skip just this class.
                    Try

                        Dim sMsg As String = ""
                        Dim sCmdCaption As String = ""
                        Dim sCmdGuid As String = ""
                        Dim sCmdCategory As String = ""

                        ' Same subtype-1 lookup as the registered branch.
                        ipuid.Value = "{" & id.ToString() & "}"
                        ipuid.SubType = 1
                        ipCmdItem = ipCmdBars.Find(ipuid, False, False)
                        If Not ipCmdItem Is Nothing Then
                            GetCmdItemData(ipCmdItem, id.ToString(), sCmdCategory, sCmdCaption, sCmdGuid, sMsg)
                            constToolItem = New ConstructionToolItemConfig(sCmdName, sCmdCategory, sExtensionCategory, sCmdCaption, id.ToString(), sCmdGuid, sMsg, Nothing)
                            StepConfiguration.Instance.AddConstructionTool(sExtensionCategory, constToolItem)
                        End If

                        ipCmdItem = Nothing
                    Catch ex As Exception
                    End Try
                End If

                id = Nothing
                ipuid = ipEnumUID.Next
            Loop

            ipEnumUID = Nothing
            uid = Nothing
        Next

        ' Logs the number of construction tool categories, not the number of tools.
        Log("TaskAssistantStepConfiguration done construction items - added [" & Esri.Apf.Apps.TaskAssistantSDK.StepConfiguration.Instance.GetAllConstructionToolCategories.Count & "] construction items")


    Catch ex As Exception
        LogException("TaskAssistantStepConfiguration exception construction items ", ex)
    Finally

    End Try


    Try


        'load snap agents
        uid = New ESRI.ArcGIS.esriSystem.UID
        ' Fifth pass: snap agents registered in the category with this ID.
        uid.Value = "{5844F9F6-DC03-11D2-9F26-00C04F6BC979}"
        ipEnumUID = ipCatInfo.GetComponentsInCategory(uid)

        ipEnumUID.Reset()

        ipuid = ipEnumUID.Next
        Do Until ipuid Is Nothing
            sguid = ipuid.Value.ToString

            id = New Guid(sguid)
            sCmdName = ProgIdFromCLSID(id)
            If sCmdName.CompareTo(sErrorMsg) <> 0 Then

                Dim obj As Object
                Try
                    obj = CreateObject(sCmdName)
                Catch ex As Exception
                    obj = Nothing
                End Try


                ' Only objects implementing ISnapAgent are recorded, under the agent's Name.
                If TypeOf obj Is ESRI.ArcGIS.Editor.ISnapAgent Then
                    ipSnapAgent = obj
                    sName = ipSnapAgent.Name

                    ' Agents that report their own category keep it; others go to the
                    ' miscellaneous snap-agent category from resources.
                    If TypeOf obj Is ESRI.ArcGIS.Editor.ISnapAgentCategory Then
                        Dim ipSnapAgentCategory As ESRI.ArcGIS.Editor.ISnapAgentCategory
                        ipSnapAgentCategory = obj
                        sCategory = ipSnapAgentCategory.Category
                    Else
                        sCategory = My.Resources.sSnapAgentCategoryMisc
                    End If

                    ' An agent reporting a Nothing category is left out.
                    If Not sCategory Is Nothing Then

                        Dim bOK As Boolean = False
                        ' Agents in the "raster" category, compared ignoring case, are kept only
                        ' when the named extension exists and is enabled; any error during that
                        ' check leaves the agent out.
                        If sCategory.ToLower.CompareTo("raster") = 0 Then
                            Try
                                Dim extScan As ESRI.ArcGIS.esriSystem.IExtension
                                ' The extension is found by its display name; when it is not
                                ' loaded the result is Nothing and bOK stays False.
                                extScan = mApp.FindExtensionByName("ESRI ArcScan Tools")
                                If Not extScan Is Nothing Then
                                    Dim extConfig As ESRI.ArcGIS.esriSystem.IExtensionConfig
                                    extConfig = extScan
                                    If extConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
                                        bOK = True
                                    End If
                                End If
                                extScan = Nothing
                            Catch ex As Exception
                            End Try
                        Else
                            bOK = True
                        End If

                        If bOK = True Then
                            StepConfiguration.Instance.AddSnapAgentItem(sCategory, sName)
                        End If

                    End If
                End If

                obj = Nothing
                ipSnapAgent = Nothing
            End If
            id = Nothing
            ipuid = ipEnumUID.Next
        Loop

        ipEnumUID = Nothing
        uid = Nothing
    Catch ex As Exception
        LogException("TaskAssistantStepConfiguration Done snap agent exception", ex)
    Finally
        Log("TaskAssistantStepConfiguration Done snap agent classes")
    End Try

    ' Sixth pass data: fixed snap command CLSIDs, paired by index with sSnapCmdCategories; both
    ' arrays must stay the same length and order.
    Dim sSnapCmdID() As String = {"{551d91bf-8145-44b8-9641-b21601467ef7}",
                                "{b3688fa5-2031-4a0b-8a92-b1bf71ec5863}",
                                "{ce4ab147-4cba-4aff-a12a-43157ed0dfc0}",
                                "{1701c412-3dba-442e-a029-4227eb7e7a67}",
                                "{f5be823b-4beb-4e40-9840-e638e63d25f9}",
                                "{432dc1c7-9dfb-43a7-832f-25ddbc67ebb9}",
                                "{89889911-bde3-4e3f-b2b1-a11481f8129b}",
                                "{6c006860-032e-4821-a4e5-4f8f736fb9c0}",
                               "{ba511ecd-3ecc-4867-a716-db50565c510e}",
                                "{805415a1-3ff2-4134-a81c-9e3796d22d60}"}

    ' Category for each snap command at the same index: the first seven use the item category, the
    ' next two the setting category, the last the general snap command category.
    Dim sSnapCmdCategories() As String = New String() {
                                                       My.Resources.sSnapCmdCategoryItem,
                                                       My.Resources.sSnapCmdCategoryItem,
                                                       My.Resources.sSnapCmdCategoryItem,
                                                       My.Resources.sSnapCmdCategoryItem,
                                                       My.Resources.sSnapCmdCategoryItem,
                                                       My.Resources.sSnapCmdCategoryItem,
                                                       My.Resources.sSnapCmdCategoryItem,
                                                       My.Resources.sSnapCmdCategorySetting,
                                                       My.Resources.sSnapCmdCategorySetting,
                                                      My.Resources.sSnapCmdCategory}


    Try
        ' Each fixed CLSID is kept only if its ProgID resolves and a command item with subtype 1
        ' exists in the command bars; with no command bars Find throws and the silent Catch ends
        ' the pass.
        For lngID = 0 To sSnapCmdID.Length - 1
            id = New Guid(sSnapCmdID(lngID))
            sCmdName = ProgIdFromCLSID(id)
            If sCmdName.CompareTo(sErrorMsg) <> 0 Then
                Dim sMsg As String = ""
                Dim sCmdCaption As String = ""
                Dim sCmdGuid As String = ""
                Dim sCmdCategory As String = ""

                uid = New ESRI.ArcGIS.esriSystem.UID
                uid.Value = "{" & id.ToString() & "}"
                uid.SubType = 1
                ipCmdItem = ipCmdBars.Find(uid, False, False)

                If Not ipCmdItem Is Nothing Then


                    GetCmdItemData(ipCmdItem, id.ToString(), sCmdCategory, sCmdCaption, sCmdGuid, sMsg)
                    ' Stores the ProgID, the command item's caption, the category from the
                    ' parallel array and the CLSID string without braces.
                    snapCmdItem = New SnapCommandItemConfig(sCmdName, sCmdCaption, sSnapCmdCategories(lngID), id.ToString())

                    Esri.Apf.Apps.TaskAssistantSDK.StepConfiguration.Instance.AddSnapCmdItem(snapCmdItem)
                End If

                ipCmdItem = Nothing
                uid = Nothing
            End If
            id = Nothing

        Next


    Catch ex As Exception
    Finally
        ' Exceptions in this pass are not logged; only this completion message is written.
        Log("TaskAssistantStepConfiguration Done COTS snap agent commands")
    End Try

    ' Local references are released; the collected items stay in the singleton.
    ipCmdBars = Nothing
    ipCatMgr = Nothing
    ipCatInfo = Nothing
    Log("TaskAssistantStepConfiguration Done InitFromRegistry")

End Sub

''' <summary>
''' Reads commands, edit tasks and snap agents from the registry through CatClassesEnum, which
''' yields CLSID and ProgID pairs, and fills the same singleton collections as InitFromRegistry. It
''' has no construction-tool, factory or snap-command passes, and it returns early when an
''' enumerator cannot be created.
''' </summary>
Private Sub InitFromRegistry_old(ByVal ipDoc As ESRI.ArcGIS.Framework.IDocument)
    Log("TaskAssistantStepConfiguration InitFromRegistry")

    Dim bSuccess As Boolean
    Dim arcCmdItem As ArcCommandItemConfig
    Dim ipUnknown As Object
    Dim ipCmdBars As ESRI.ArcGIS.Framework.ICommandBars
    Dim ipCmdItem As ESRI.ArcGIS.Framework.ICommandItem
    Dim sCategory As String
    Dim sName As String
    Dim sCmdName As String
    Dim sErrorMsg As String

    Dim id As Guid
    Dim guidComponentCategories As Guid
    Dim oCatClasses As Esri.Apf.Common.CatClassesEnum
    ' The ID of the component category enumerated for commands, the same one InitFromRegistry
    ' passes to the category manager.
    guidComponentCategories = New System.Guid("{B56A7C42-83D4-11D2-A2E9-080009B6F22B}")
    oCatClasses = New Esri.Apf.Common.CatClassesEnum(guidComponentCategories)

    ' Without an enumerator nothing at all is loaded, not even edit tasks or snap agents.
    If oCatClasses Is Nothing Then
        Log("TaskAssistantStepConfiguration unable to enumerate commands in registry")
        Exit Sub
    End If

    ' Command bars are optional here too; without them bare subtype items are added as in
    ' InitFromRegistry.
    ipCmdBars = Nothing
    If Not ipDoc Is Nothing Then
        ipCmdBars = ipDoc.CommandBars()
    End If


    sCmdName = ""
    sErrorMsg = My.Resources.sClassNotRegistered

    Dim ipUID As ESRI.ArcGIS.esriSystem.UID
    ipUID = New ESRI.ArcGIS.esriSystem.UID

    Try

        ' NextCLSIDAndProgID fills id and sCmdName through ByRef arguments and returns False when
        ' the enumeration is exhausted.
        bSuccess = oCatClasses.NextCLSIDAndProgID(id, sCmdName)
        Log("TaskAssistantStepConfiguration getting commands - initial bSuccess: " & bSuccess)


        Do While bSuccess


            ' Pairs whose ProgID equals the not-registered text are skipped.
            If sCmdName.CompareTo(sErrorMsg) <> 0 Then

                sName = sCmdName
                If Right(sName, 2) = ".1" Then
                    sName = sCmdName.Substring(0, sCmdName.Length - 2)
                End If

                Dim ipCommandObject As ESRI.ArcGIS.SystemUI.ICommandSubType = Nothing
                Try
                    ipUnknown = CreateObject(sName)
                    Try
                        ipCommandObject = ipUnknown

                    Catch excast As Exception
                        ipCommandObject = Nothing
                    End Try

                Catch ex As Exception
                    LogException("InitFromRegistry: Unable to create command '" & sName & "'", ex)
                    ipUnknown = Nothing
                End Try

                Dim sMsg As String = ""
                Dim sCmdCaption As String = ""
                Dim sCmdGuid As String = ""
                Dim sCmdCategory As String = ""

                ' Same two branches as the first pass of InitFromRegistry: one item per subtype
                ' when the class implements ICommandSubType, else a single item named by the full
                ' ProgID.
                If Not ipCommandObject Is Nothing Then
                    'BUG: 30097

                    sName = sCmdName
                    ' Re-derives the stripped name from sCmdName, giving the same value as above,
                    ' e.g. "Tools.Measure.1" becomes "Tools.Measure".
                    If Right(sName, 2) = ".1" Then
                        sName = sCmdName.Substring(0, sCmdName.Length - 2)
                    End If

                    Dim subtype As Integer
                    For subtype = 1 To ipCommandObject.GetCount()
                        If Not ipCmdBars Is Nothing Then
                            ipUID.Value = "{" & id.ToString() & "}"
                            ipUID.SubType = subtype
                            ipCmdItem = ipCmdBars.Find(ipUID, False, False)
                            If Not ipCmdItem Is Nothing Then
                                GetCmdItemData(ipCmdItem, id.ToString(), sCmdCategory, sCmdCaption, sCmdGuid, sMsg)
                                Dim eParameterDialogEditStyle As enumParameterDialogEditStyle = enumParameterDialogEditStyle.None
                                Dim sParameterDialogValues As String = ""
                                Dim sParameterDialogText As String = ""
                                If ipCmdItem.Type = ESRI.ArcGIS.Framework.esriCommandTypes.esriCmdTypeCommand AndAlso ipCmdItem.Command IsNot Nothing Then
                                    Dim ipCmdParams2 As ICommandParams2 = Nothing
                                    Try
                                        ipCmdParams2 = ipCmdItem.Command
                                        eParameterDialogEditStyle = ipCmdParams2.GetParameterDialogEditStyle()
                                        sParameterDialogValues = ipCmdParams2.GetParameterDialogValues()
                                        sParameterDialogText = ipCmdParams2.GetParameterDialogText()
                                    Catch ipException As Exception
                                        ipCmdParams2 = Nothing
                                    End Try
                                End If

                                arcCmdItem = New ArcCommandItemConfig(sName & "." & subtype.ToString, sCmdCategory, sCmdCaption, id.ToString(), sCmdGuid, sMsg, "", Nothing, eParameterDialogEditStyle, sParameterDialogValues, sParameterDialogText)
                                StepConfiguration.Instance.AddArcCommandItem(sCmdCategory, arcCmdItem)
                            End If
                            ipCmdItem = Nothing
                        Else
                            arcCmdItem = New ArcCommandItemConfig(sName & "." & subtype.ToString)
                            StepConfiguration.Instance.AddArcCommandItem(Nothing, arcCmdItem)
                        End If
                    Next
                    ipCommandObject = Nothing

                Else
                    If Not ipCmdBars Is Nothing Then
                        ipUID.Value = "{" & id.ToString() & "}"
                        ipUID.SubType = 1
                        ipCmdItem = ipCmdBars.Find(ipUID, False, False)
                        If Not ipCmdItem Is Nothing Then
                            GetCmdItemData(ipCmdItem, id.ToString(), sCmdCategory, sCmdCaption, sCmdGuid, sMsg)
                            Dim eParameterDialogEditStyle As enumParameterDialogEditStyle = enumParameterDialogEditStyle.None
                            Dim sParameterDialogValues As String = ""
                            Dim sParameterDialogText As String = ""
                            If ipCmdItem.Type = ESRI.ArcGIS.Framework.esriCommandTypes.esriCmdTypeCommand AndAlso ipCmdItem.Command IsNot Nothing Then
                                Dim ipCmdParams2 As ICommandParams2 = Nothing
                                Try
                                    ipCmdParams2 = ipCmdItem.Command
                                    eParameterDialogEditStyle = ipCmdParams2.GetParameterDialogEditStyle()
                                    sParameterDialogValues = ipCmdParams2.GetParameterDialogValues()
                                    sParameterDialogText = ipCmdParams2.GetParameterDialogText()
                                Catch ipException As Exception
                                    ipCmdParams2 = Nothing
                                End Try
                            End If

                            arcCmdItem = New ArcCommandItemConfig(sCmdName, sCmdCategory, sCmdCaption, id.ToString(), sCmdGuid, sMsg, "", Nothing, eParameterDialogEditStyle, sParameterDialogValues, sParameterDialogText)
                            StepConfiguration.Instance.AddArcCommandItem(sCmdCategory, arcCmdItem)
                        End If
                        ipCmdItem = Nothing
                    Else
                        arcCmdItem = New ArcCommandItemConfig(sCmdName)
                        StepConfiguration.Instance.AddArcCommandItem(Nothing, arcCmdItem)
                    End If

                End If

                ipUnknown = Nothing

            End If
            ' If advancing throws, bSuccess keeps its previous True value and sCmdName is set to
            ' the not-registered text, so the next iteration skips the entry and tries to advance
            ' again.
            Try
                bSuccess = oCatClasses.NextCLSIDAndProgID(id, sCmdName)

            Catch excast As Exception
                Log("bad type : " & id.ToString & ";" & excast.Message)
                sCmdName = sErrorMsg

            End Try


        Loop

        Log("TaskAssistantStepConfiguration done cmd items - added [" & Esri.Apf.Apps.TaskAssistantSDK.StepConfiguration.Instance.GetAllCommandItems.Count & "] command items")


    Catch ex As Exception
        LogException("TaskAssistantStepConfiguration exception cmd items ", ex)
    Finally
        ipCmdBars = Nothing
        oCatClasses = Nothing

    End Try

    'load edittasks
    guidComponentCategories = New System.Guid("{58122E50-D89C-11D2-9F25-00C04F6BC979}")
    ' Edit task pass over the edit task category; the enumerator object is replaced, so the
    ' command enumerator is no longer used.
    oCatClasses = New Esri.Apf.Common.CatClassesEnum(guidComponentCategories)

    Dim ipEditTaskClass As ESRI.ArcGIS.Editor.IEditTask

    Log("TaskAssistantStepConfiguration load edit task classes")

    ' A missing enumerator ends the method, so snap agents are then not loaded either.
    If oCatClasses Is Nothing Then
        Log("TaskAssistantStepConfiguration No edit task classes to load")
        Log("TaskAssistantStepConfiguration Done InitFromRegistry")
        Exit Sub
    End If

    Try
        ' Unlike the command loop, these advance calls are not individually wrapped; an exception
        ' ends the edit task pass at its Catch.
        bSuccess = oCatClasses.NextCLSIDAndProgID(id, sCmdName)
        Log("TaskAssistantStepConfiguration edit tasks - initial bSuccess: " & bSuccess)
        Do While bSuccess


            If sCmdName.CompareTo(sErrorMsg) <> 0 Then

                Try
                    ipUnknown = CreateObject(sCmdName)
                Catch ex As Exception
                    ipUnknown = Nothing
                End Try

                If TypeOf ipUnknown Is ESRI.ArcGIS.Editor.IEditTask Then

                    ipEditTaskClass = ipUnknown
                    sName = ipEditTaskClass.Name
                    sCategory = GetEditTaskCategory(sName)
                    If Not sCategory Is Nothing Then
                        StepConfiguration.Instance.AddEditTaskItem(sCategory, sName)
                    End If
                End If

                ipUnknown = Nothing
                ipEditTaskClass = Nothing
            End If

            bSuccess = oCatClasses.NextCLSIDAndProgID(id, sCmdName)
        Loop

        Log("TaskAssistantStepConfiguration done edittasks - added [" & Esri.Apf.Apps.TaskAssistantSDK.StepConfiguration.Instance.GetAllEditTaskCategoryNames.Count & "] categories")


    Catch ex As Exception
        LogException("TaskAssistantStepConfiguration done edittasks - exception", ex)
    Finally

        ' As in InitFromRegistry, the None edit task is added in Finally, so it is present even
        ' after a failure.
        StepConfiguration.Instance.AddEditTaskItem(My.Resources.sNone, My.Resources.sNone)
        Log("TaskAssistantStepConfiguration Done edit task classes")
        oCatClasses = Nothing

    End Try

    ' Snap agent pass, using the same ID as InitFromRegistry's snap agent pass and the same
    ' category and extension rules.
    guidComponentCategories = New System.Guid("{5844F9F6-DC03-11D2-9F26-00C04F6BC979}")
    oCatClasses = New Esri.Apf.Common.CatClassesEnum(guidComponentCategories)

    Dim ipSnapAgent As ESRI.ArcGIS.Editor.ISnapAgent

    Log("TaskAssistantStepConfiguration load snap agent classes")

    If oCatClasses Is Nothing Then
        Log("TaskAssistantStepConfiguration No snap agent classes to load")
        Log("TaskAssistantStepConfiguration Done InitFromRegistry")
        Exit Sub
    End If

    Try
        bSuccess = oCatClasses.NextCLSIDAndProgID(id, sCmdName)
        Log("TaskAssistantStepConfiguration snap agents - initial bSuccess: " & bSuccess)
        ' Loops until NextCLSIDAndProgID returns False; the per-agent logic matches the snap agent
        ' pass of InitFromRegistry.
        Do While bSuccess


            If sCmdName.CompareTo(sErrorMsg) <> 0 Then

                Try
                    ipUnknown = CreateObject(sCmdName)
                Catch ex As Exception
                    ipUnknown = Nothing
                End Try


                If TypeOf ipUnknown Is ESRI.ArcGIS.Editor.ISnapAgent Then
                    ipSnapAgent = ipUnknown
                    sName = ipSnapAgent.Name

                    If TypeOf ipUnknown Is ESRI.ArcGIS.Editor.ISnapAgentCategory Then
                        Dim ipSnapAgentCategory As ESRI.ArcGIS.Editor.ISnapAgentCategory
                        ipSnapAgentCategory = ipUnknown
                        sCategory = ipSnapAgentCategory.Category
                    Else
                        sCategory = My.Resources.sSnapAgentCategoryMisc
                    End If

                    If Not sCategory Is Nothing Then

                        Dim bOK As Boolean = False
                        If sCategory.ToLower.CompareTo("raster") = 0 Then
                            Try
                                Dim extScan As ESRI.ArcGIS.esriSystem.IExtension
                                extScan = mApp.FindExtensionByName("ESRI ArcScan Tools")
                                If Not extScan Is Nothing Then
                                    Dim extConfig As ESRI.ArcGIS.esriSystem.IExtensionConfig
                                    extConfig = extScan
                                    If extConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
                                        bOK = True
                                    End If
                                End If
                                extScan = Nothing
                            Catch ex As Exception
                            End Try
                        Else
                            bOK = True
                        End If

                        If bOK = True Then
                            StepConfiguration.Instance.AddSnapAgentItem(sCategory, sName)
                        End If

                    End If
                End If

                ipUnknown = Nothing
                ipSnapAgent = Nothing
            End If

            ' Not wrapped; an exception while advancing ends the snap agent pass.
            bSuccess = oCatClasses.NextCLSIDAndProgID(id, sCmdName)
        Loop
    Catch ex As Exception
        LogException("TaskAssistantStepConfiguration Done snap agent exception", ex)
    Finally
        Log("TaskAssistantStepConfiguration Done snap agent classes")
        oCatClasses = Nothing
    End Try


    Log("TaskAssistantStepConfiguration Done InitFromRegistry")


End Sub

''' <summary>
''' Returns the category for an edit task name. A name found in the table (ignoring case) gives its
''' mapped category; an unknown name gives the other-tasks category. The misc category is returned
''' only when the table has not been built, which the constructor's call to GetDefaultEditTasks
''' prevents for callers that use the instance after construction.
''' </summary>
Protected Function GetEditTaskCategory(ByVal sName As String) As String

    If Not mEditTasks Is Nothing Then

        ' StringDictionary.Item returns Nothing for a missing key instead of throwing; a Nothing
        ' name would throw here.
        Dim sCat As String = mEditTasks.Item(sName)
        If sCat Is Nothing Then
            Return My.Resources.sEditTaskCategoryOtherTasks
        Else
            Return sCat
        End If
    Else
        Return My.Resources.sEditTaskCategoryMisc
    End If


End Function

''' <summary>
''' Maps the four known GP tool types to "Function", "Model", "Script" or "Custom"; any other value
''' yields "".
''' </summary>
Private Function GetToolTypeAsString(ByVal toolType As ESRI.ArcGIS.Geoprocessing.esriGPToolType) As String

    Select Case toolType
        Case ESRI.ArcGIS.Geoprocessing.esriGPToolType.esriGPFunctionTool
            Return "Function"
        Case ESRI.ArcGIS.Geoprocessing.esriGPToolType.esriGPModelTool
            Return "Model"
        Case ESRI.ArcGIS.Geoprocessing.esriGPToolType.esriGPScriptTool
            Return "Script"
        Case ESRI.ArcGIS.Geoprocessing.esriGPToolType.esriGPCustomTool
            Return "Custom"
        Case Else
            Return ""
    End Select

End Function
''' <summary>
''' Reads category, caption and message from a command bar item, each in its own Try so one failing
''' property leaves just that output as "" and logs the GUID. Nothing results are turned into "".
''' The sName output is reset to "" and never set, so callers always receive "" for it.
''' </summary>
Private Sub GetCmdItemData(ByVal ipCmdItem As ESRI.ArcGIS.Framework.ICommandItem, ByVal sGuid As String, ByRef sCategory As String, ByRef sCaption As String, ByRef sName As String, ByRef sMessage As String)
    ' All outputs are reset first, so values left from a previous call never leak into the next
    ' item.
    sCategory = ""
    sCaption = ""
    sName = ""
    sMessage = ""

    Try
        sCategory = ipCmdItem.Category
        If sCategory Is Nothing Then sCategory = ""

    Catch ex As Exception
        Log("issue with category method for " & sGuid)

    End Try

    Try
        sCaption = ipCmdItem.Caption
        If sCaption Is Nothing Then sCaption = ""

    Catch ex As Exception
        Log("issue with caption method for " & sGuid)

    End Try


    Try
        sMessage = ipCmdItem.Message
        If sMessage Is Nothing Then sMessage = ""

    Catch ex As Exception
        Log("issue with message method for " & sGuid)

    End Try

End Sub
''' <summary>
''' Same as GetCmdItemData but for a created ICommand, and its log lines carry no GUID. The sName
''' output is likewise always "".
''' </summary>
Private Sub GetCmdData(ByVal ipCmd As ESRI.ArcGIS.SystemUI.ICommand, ByRef sCategory As String, ByRef sCaption As String, ByRef sName As String, ByRef sMessage As String)
    sCategory = ""
    sCaption = ""
    sName = ""
    sMessage = ""

    Try
        sCategory = ipCmd.Category
        If sCategory Is Nothing Then sCategory = ""

    Catch ex As Exception
        Log("issue with category method")

    End Try

    Try
        sCaption = ipCmd.Caption
        If sCaption Is Nothing Then sCaption = ""

    Catch ex As Exception
        Log("issue with caption method")

    End Try


    Try
        sMessage = ipCmd.Message
        If sMessage Is Nothing Then sMessage = ""

    Catch ex As Exception
        Log("issue with message method")

    End Try
End Sub

''' <summary>
''' Sets the layer type text from GetLayerTypeAsString and, for "FeatureLayer" only, a shape type
''' text; every other case leaves the shape type "". These strings are compared exactly by
''' GetDefaultConstructionTool, so their spelling must match there.
''' </summary>
Private Sub GetLayerProperties(ByVal ipLayer As ESRI.ArcGIS.Carto.ILayer, ByRef sLayerType As String, ByRef sShapeType As String)
    sLayerType = GetLayerTypeAsString(ipLayer)
    sShapeType = ""
    ' The comparison ignores case, though GetLayerTypeAsString always returns "FeatureLayer" in
    ' that exact case.
    If sLayerType.ToLower.CompareTo("featurelayer") = 0 Then
        Dim ipFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer2
        ipFeatureLayer = ipLayer
        ' Cast to IFeatureLayer2 for ShapeType; geometry types not listed (for example envelopes)
        ' leave the shape type "".
        Select Case ipFeatureLayer.ShapeType
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                sShapeType = "Point"
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint
                sShapeType = "MultiPoint"
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultiPatch
                sShapeType = "MultiPatch"
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                ' A polyline layer with no feature class is still labelled "Polyline".
                If Not ipFeatureLayer.FeatureClass Is Nothing Then
                    ' Polylines in classes with a feature type other than simple (for example
                    ' network edges) are labelled "Geometric Network", which selects the same
                    ' default tool as Polyline.
                    If ipFeatureLayer.FeatureClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple Then
                        sShapeType = "Polyline"
                    Else
                        sShapeType = "Geometric Network"
                    End If
                Else
                    sShapeType = "Polyline"
                End If
            ' Line geometry is treated the same as polyline.
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine
                sShapeType = "Polyline"
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                sShapeType = "Polygon"
        End Select

    End If

End Sub

''' <summary>
''' Classifies a layer by testing interfaces in a fixed order and returning the first match, so
''' order decides the result for layers implementing several interfaces; a layer matching none
''' returns "UnknownLayer".
''' </summary>
Private Function GetLayerTypeAsString(ByVal ipLayer As ESRI.ArcGIS.Carto.ILayer) As String

    ' Dimension layers are tested first so they are never classed as plain feature layers.
    If TypeOf ipLayer Is ESRI.ArcGIS.Carto.IDimensionLayer Then
        Return "DimensionLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IFDOGraphicsLayer Then
        Return "AnnotationLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.DataSourcesFile.ICadDrawingLayers Then
        Return "CadFeatureLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IBasemapLayer Then
        Return "BasemapLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IGroupLayer Then
        Return "GroupLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.ICadastralFabricLayer Then
        Return "CadastralFabricLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.ICadastralFabricSubLayer Then
        Return "CadastralFabricSubLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.ICompositeLayer Then
        Return "CompositeLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.ICoverageAnnotationLayer Then
        Return "CoverageAnnotationLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
        Dim ipFl As ESRI.ArcGIS.Carto.IFeatureLayer
        ipFl = ipLayer
        Dim ipFeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass
        ipFeatCls = ipFl.FeatureClass
        ' TypeOf on a Nothing feature class is False, so a broken layer falls through to
        ' "FeatureLayer".
        If TypeOf ipFeatCls Is ESRI.ArcGIS.Location.IRouteEventSource Then
            Return "RouteEventLayer"
        ElseIf TypeOf ipFeatCls Is ESRI.ArcGIS.GISClient.IIMSFeatureClass Then
            Return "IMSSubLayer"
        Else
            Return "FeatureLayer"
        End If
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.ITopologyLayer Then
        Return "TopologyLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.ICompositeGraphicsLayer Then
        Return "CompositeGraphicsLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.ICadLayer Then
        Return "CadLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
        Return "RasterLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IRasterCatalogLayer Then
        Return "RasterCatalogLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.INetworkLayer Then
        Return "NetworkLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.ITinLayer Then
        Return "TinLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IWMSLayer Then
        Return "WMSLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IIMSMapLayer Then
        Return "IMSMapLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.IMapServerLayer Then
        Return "MapServerLayer"
    ElseIf TypeOf ipLayer Is ESRI.ArcGIS.Carto.INetworkLayer Then
        Return "NetworkLayer"
    Else
        Return "UnknownLayer"
    End If

End Function


''' <summary>
''' Overridable so a subclass can redirect messages; the default writes to the shared default
''' logger.
''' </summary>
Protected Overridable Sub Log(ByVal sMsg As String)
    NewLogger.DefaultLogger.Log(sMsg)

End Sub

''' <summary>
''' Overridable like Log; the default passes the message and exception to the shared default logger.
''' </summary>
Protected Overridable Sub LogException(ByVal sMsg As String, ByVal ex As Exception)
    NewLogger.DefaultLogger.LogException(sMsg, ex)

End Sub

End Class
