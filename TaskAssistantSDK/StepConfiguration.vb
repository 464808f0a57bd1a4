' Holds the choices the step designer offers in one shared instance, and writes them to and reads
' them from an XML file. Data frames own their layers and composite templates. A layer refers to
' its frame's composite templates by name, so a frame must read its composite templates before its
' layers. Registered commands are grouped by category, while GP tools, edit tasks and snap agents
' are kept as category/name pairs. Every GetAll and name method returns a new list, but the items
' in it are the configuration's own objects. FromXml clears everything before it reads.
Imports System.Collections.Specialized

''' <summary>
''' What the designer offers as choices for a step: the document's data frames with their layers,
''' subtypes and templates, the geoprocessing tools, and the commands, edit tasks, construction
''' tools, snap agents and snap commands registered on the machine. One shared instance; it is
''' saved to and loaded from an XML file.
''' </summary>
Public Class StepConfiguration
    ''' <summary>
    ''' Every converter and every StepInfo setter reads this same instance. Whatever Load or the Add
    ''' methods put here is therefore at once what the designer offers and what DataFrame and
    ''' EditTask accept.
    ''' </summary>
    Public Shared ReadOnly Property Instance As New StepConfiguration

    ''' <summary>
    ''' Kept in the order added. AddDataframe skips a name that is already present, but FromXml adds
    ''' frames directly, so a name repeated in the file is kept twice and GetDataFrame finds the
    ''' first.
    ''' </summary>
    Private ReadOnly mDataFrames As New List(Of DataFrameConfig)
    ''' <summary>
    ''' Pairs of category and tool; there is no duplicate check, so adding a tool twice lists it
    ''' twice.
    ''' </summary>
    Private ReadOnly mGPTools As New List(Of KeyValuePair(Of String, GPItemConfig))
    Private ReadOnly mCommandCategories As New List(Of ArcCommandItemCategoryConfig)
    ''' <summary>
    ''' Pairs of category and task name. Each pair is kept once, but one task name may sit under
    ''' several categories.
    ''' </summary>
    Private ReadOnly mEditTasks As New List(Of KeyValuePair(Of String, String))
    Private ReadOnly mConstructionTools As New List(Of ConstructionToolItemConfig)
    ''' <summary>
    ''' Pairs of category and agent name. Each name is kept once, under the category it was first
    ''' added with.
    ''' </summary>
    Private ReadOnly mSnapAgents As New List(Of KeyValuePair(Of String, String))
    Private ReadOnly mSnapCmds As New List(Of SnapCommandItemConfig)

#Region "Data frames and layers"
    ''' <summary>A copy: callers may change the list.</summary>
    Public Function GetDataFrameNames() As IList
        ' Names in list order; an empty configuration gives an empty list. StepInfo.DataFrame
        ' tests a value against this list with Contains.
        Return New ArrayList((From d In mDataFrames Select d.Name).ToList())
    End Function

    Public Function GetDataFrame(ByVal sName As String) As DataFrameConfig
        ' Returns the first frame with that name, or Nothing when no frame has it.
        Return mDataFrames.FirstOrDefault(Function(d) d.Name = sName)
    End Function

    Public Sub AddDataframe(ByVal item As DataFrameConfig)
        ' When the name is already present, the existing frame stays and the new item, with its
        ' layers, is dropped. AddLayerItem and AddCompositeTemplate rely on this so a frame is
        ' created only once.
        If GetDataFrame(item.Name) Is Nothing Then mDataFrames.Add(item)
    End Sub

    Public Sub RemoveDataFrame(ByVal sName As String)
        ' Removes every frame of that name, together with its layers and composite templates; an
        ' unknown name does nothing.
        mDataFrames.RemoveAll(Function(d) d.Name = sName)
    End Sub

    ''' <summary>
    ''' Nothing when either the frame or the layer is missing.
    ''' </summary>
    Public Function GetLayerItem(ByVal sMap As String, ByVal sLayer As String) As LayerItemConfig
        Dim map As DataFrameConfig = GetDataFrame(sMap)
        If map Is Nothing Then Return Nothing
        Return map.Layers.FirstOrDefault(Function(l) l.Name = sLayer)
    End Function

    ''' <summary>Adds the layer to its data frame, making the data frame when it is new; a layer of the same name is replaced.</summary>
    Public Sub AddLayerItem(ByVal sMap As String, ByVal item As LayerItemConfig)
        ' The new frame is added only if sMap is new, so the lookup two lines below always finds a
        ' frame.
        AddDataframe(New DataFrameConfig(sMap))
        ' Removing first turns the call into a replace: adding layer Roads again drops the old
        ' entry and puts the new one at the end of the list.
        RemoveLayerItem(sMap, item.Name)
        GetDataFrame(sMap).Layers.Add(item)
    End Sub

    Public Sub RemoveLayerItem(ByVal sMap As String, ByVal sLayer As String)
        Dim map As DataFrameConfig = GetDataFrame(sMap)
        If map IsNot Nothing Then map.Layers.RemoveAll(Function(l) l.Name = sLayer)
    End Sub

    Public Function GetCompositeTemplate(ByVal sMap As String, ByVal sName As String) As CompositeTemplateItemConfig
        Dim map As DataFrameConfig = GetDataFrame(sMap)
        If map Is Nothing Then Return Nothing
        Return map.CompositeTemplates.FirstOrDefault(Function(c) c.Name = sName)
    End Function

    Public Sub AddCompositeTemplate(ByVal sMap As String, ByVal item As CompositeTemplateItemConfig)
        ' Unlike AddLayerItem, this removes no same-named template. Adding one name twice keeps
        ' both, and GetCompositeTemplate returns the first.
        AddDataframe(New DataFrameConfig(sMap))
        GetDataFrame(sMap).CompositeTemplates.Add(item)
    End Sub
#End Region

#Region "Registered items"
    Public Sub AddGPTool(ByVal sCategory As String, ByVal item As GPItemConfig)
        ' No duplicate check; the category is kept beside the tool so ToXml can write it.
        mGPTools.Add(New KeyValuePair(Of String, GPItemConfig)(sCategory, item))
    End Sub

    Public Function GetAllGPTools() As IList(Of GPItemConfig)
        ' Drops the categories and keeps the add order.
        Return (From t In mGPTools Select t.Value).ToList()
    End Function

    ''' <summary>A command without a category (Nothing) is filed under "".</summary>
    Public Sub AddArcCommandItem(ByVal sCategory As String, ByVal item As ArcCommandItemConfig)
        ' Nothing and "" go to the same category. A read-back command whose Category attribute was
        ' missing therefore joins the commands filed under "".
        Dim sKey As String = If(sCategory, "")
        ' Categories are made on first use and kept in first-use order; commands inside a category
        ' keep their add order.
        Dim category As ArcCommandItemCategoryConfig = mCommandCategories.FirstOrDefault(Function(c) c.Category = sKey)
        If category Is Nothing Then
            category = New ArcCommandItemCategoryConfig(sKey)
            mCommandCategories.Add(category)
        End If
        ' Not deduplicated: a command added twice appears twice.
        category.Commands.Add(item)
    End Sub

    Public Function GetAllCommandItems() As IList(Of ArcCommandItemConfig)
        ' Flattened in category order, then in command order within each category.
        Return mCommandCategories.SelectMany(Function(c) c.Commands).ToList()
    End Function

    Public Function GetAllCommandItemCategories() As IList
        ' The list is new, but the category objects are the configuration's own, so adding to a
        ' category's Commands changes the configuration.
        Return New ArrayList(mCommandCategories)
    End Function

    Public Sub AddEditTaskItem(ByVal sCategory As String, ByVal sName As String)
        ' A pair already present is skipped; the same name under a new category is added.
        If Not mEditTasks.Any(Function(t) t.Key = sCategory AndAlso t.Value = sName) Then mEditTasks.Add(New KeyValuePair(Of String, String)(sCategory, sName))
    End Sub

    Public Function GetAllEditTaskCategoryNames() As IList(Of String)
        ' Distinct categories in first-seen order.
        Return (From t In mEditTasks Select t.Key).Distinct().ToList()
    End Function

    Public Function GetAllEditTaskNames() As IList(Of String)
        ' Distinct across categories, so a task listed under two categories appears once.
        Return (From t In mEditTasks Select t.Value).Distinct().ToList()
    End Function

    ''' <summary>The tool is filed under its extension category (sCategory).</summary>
    Public Sub AddConstructionTool(ByVal sCategory As String, ByVal item As ConstructionToolItemConfig)
        ' Kept in add order with no duplicate check. GetAllConstructionToolCategories reads the
        ' category from the item's own msExtensionCategory.
        mConstructionTools.Add(item)
    End Sub

    Public Function GetAllConstructionTools() As IList
        Return New ArrayList(mConstructionTools)
    End Function

    Public Function GetAllConstructionToolCategories() As IList(Of String)
        ' Distinct msExtensionCategory values in first-seen order.
        Return (From t In mConstructionTools Select t.msExtensionCategory).Distinct().ToList()
    End Function

    Public Sub AddSnapAgentItem(ByVal sCategory As String, ByVal sName As String)
        ' Deduplication is on the name alone: adding (A, Vertex) and then (B, Vertex) keeps only
        ' the first pair.
        If Not mSnapAgents.Any(Function(a) a.Value = sName) Then mSnapAgents.Add(New KeyValuePair(Of String, String)(sCategory, sName))
    End Sub

    Public Function GetAllSnapAgentNames() As IList(Of String)
        ' Names in add order; SnapInfoConverter shows one grid entry per name.
        Return (From a In mSnapAgents Select a.Value).ToList()
    End Function

    Public Sub AddSnapCmdItem(ByVal item As SnapCommandItemConfig)
        ' No duplicate check.
        mSnapCmds.Add(item)
    End Sub

    Public Function GetAllSnapCmds() As IList
        Return New ArrayList(mSnapCmds)
    End Function
#End Region

#Region "Clear"
    ''' <summary>
    ''' Empties every list but keeps the instance itself, so anyone holding Instance sees the empty
    ''' content.
    ''' </summary>
    Public Sub ClearAllContent()
        ClearAllDataFrames()
        ClearAllGPItems()
        ClearAllCommandItems()
        ClearAllEditTasks()
        ClearAllSnapAgents()
        ClearAllSnapCmds()
        ClearAllConstructionTools()
    End Sub

    Public Sub ClearAllDataFrames()
        mDataFrames.Clear()
    End Sub

    Public Sub ClearAllGPItems()
        mGPTools.Clear()
    End Sub

    Public Sub ClearAllCommandItems()
        mCommandCategories.Clear()
    End Sub

    Public Sub ClearAllEditTasks()
        mEditTasks.Clear()
    End Sub

    Public Sub ClearAllSnapAgents()
        mSnapAgents.Clear()
    End Sub

    Public Sub ClearAllSnapCmds()
        mSnapCmds.Clear()
    End Sub

    Public Sub ClearAllConstructionTools()
        mConstructionTools.Clear()
    End Sub
#End Region

#Region "File"
    ''' <summary>
    ''' Writes the seven lists as seven child elements, which FromXml finds by name. Commands are
    ''' written flat, each with its own msCategory. The pair categories of GP tools, edit tasks and
    ''' snap agents become attributes. A VB XML literal leaves out an attribute whose embedded value
    ''' is Nothing, so unset fields are simply absent from the file.
    ''' </summary>
    Public Function ToXml() As XElement
        Return <StepConfiguration>
                   <DataFrames><%= mDataFrames.Select(Function(d) d.ToXml()) %></DataFrames>
                   <GPTools><%= From t In mGPTools Select t.Value.ToXml(t.Key) %></GPTools>
                   <Commands><%= mCommandCategories.SelectMany(Function(c) c.Commands).Select(Function(i) i.ToXml()) %></Commands>
                   <EditTasks><%= From t In mEditTasks Select <EditTask Category=<%= t.Key %> Name=<%= t.Value %>/> %></EditTasks>
                   <ConstructionTools><%= mConstructionTools.Select(Function(t) t.ToXml()) %></ConstructionTools>
                   <SnapAgents><%= From a In mSnapAgents Select <SnapAgent Category=<%= a.Key %> Name=<%= a.Value %>/> %></SnapAgents>
                   <SnapCommands><%= From c In mSnapCmds Select <SnapCommand Name=<%= c.msName %> Caption=<%= c.msCaption %> Category=<%= c.msCategory %> Guid=<%= c.msGuid %>/> %></SnapCommands>
               </StepConfiguration>
    End Function

    ''' <summary>Replaces the whole content with what ToXml wrote.</summary>
    Public Sub FromXml(ByVal x As XElement)
        ' Clearing first makes this a replace. If reading throws partway, the configuration keeps
        ' only what was read up to that point.
        ClearAllContent()
        ' Frames go straight into the list and bypass the name check in AddDataframe.
        For Each d As XElement In x.<DataFrames>.<DataFrame>
            mDataFrames.Add(DataFrameConfig.FromXml(d))
        Next
        For Each t As XElement In x.<GPTools>.<GPTool>
            AddGPTool(t.@Category, New GPItemConfig(t.@Name, t.@DisplayName, t.@Description, t.@ToolCategory, t.@Toolbox, t.@ToolType))
        Next
        ' Each command is filed under its own Category attribute. After a round trip the grouping
        ' therefore follows msCategory, whatever category the command was first added under.
        For Each c As XElement In x.<Commands>.<Command>
            AddArcCommandItem(c.@Category, ArcCommandItemConfig.FromXml(c))
        Next
        For Each t As XElement In x.<EditTasks>.<EditTask>
            AddEditTaskItem(t.@Category, t.@Name)
        Next
        ' The file holds no bitmap, so Nothing is passed for it.
        For Each t As XElement In x.<ConstructionTools>.<ConstructionTool>
            AddConstructionTool(t.@ExtensionCategory, New ConstructionToolItemConfig(t.@Name, t.@Category, t.@ExtensionCategory, t.@Caption, t.@Guid, t.@CmdGuid, t.@Message, Nothing))
        Next
        For Each a As XElement In x.<SnapAgents>.<SnapAgent>
            AddSnapAgentItem(a.@Category, a.@Name)
        Next
        For Each c As XElement In x.<SnapCommands>.<SnapCommand>
            AddSnapCmdItem(New SnapCommandItemConfig(c.@Name, c.@Caption, c.@Category, c.@Guid))
        Next
    End Sub

    Public Sub Save(ByVal sFile As String)
        ' GetFullPath runs first so that a bare file name still yields a folder. CreateDirectory
        ' does nothing when the folder already exists.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(sFile)))
        ToXml().Save(sFile)
    End Sub

    Public Sub Load(ByVal sFile As String)
        ' XElement.Load throws on a missing file or bad XML before FromXml clears anything, so
        ' that kind of failure leaves the current content alone.
        FromXml(XElement.Load(sFile))
    End Sub
#End Region

End Class

Public Class DataFrameConfig
    Public Sub New(ByVal sMapName As String)
        Name = sMapName
    End Sub

    Public ReadOnly Property Name As String
    ''' <summary>
    ''' These lists are the frame's own; StepConfiguration's add and remove methods change them in
    ''' place.
    ''' </summary>
    Public ReadOnly Property Layers As New List(Of LayerItemConfig)
    Public ReadOnly Property CompositeTemplates As New List(Of CompositeTemplateItemConfig)

    Friend Function ToXml() As XElement
        ' Layers are written before composite templates, but FromXml finds elements by name, not
        ' by position, and reads the templates first.
        Return <DataFrame Name=<%= Name %>>
                   <%= Layers.Select(Function(l) l.ToXml()) %>
                   <%= CompositeTemplates.Select(Function(c) c.ToXml()) %>
               </DataFrame>
    End Function

    Friend Shared Function FromXml(ByVal x As XElement) As DataFrameConfig
        Dim d As New DataFrameConfig(x.@Name)
        ' Composite templates must exist before the layers are read, because each layer's
        ' CompositeTemplate reference is looked up among them.
        For Each c As XElement In x.<CompositeTemplate>
            d.CompositeTemplates.Add(CompositeTemplateItemConfig.FromXml(c))
        Next
        For Each l As XElement In x.<Layer>
            Dim layer As New LayerItemConfig(l.@Name, l.@LayerType, l.@ShapeType)
            For Each s As XElement In l.<Subtype>
                layer.AddSubtype(s.Value)
            Next
            For Each t As XElement In l.<Template>
                layer.AddTemplate(New TemplateItemConfig(t.@Name, New Guid(t.@Tool)))
            Next
            For Each c As XElement In l.<CompositeTemplate>
                layer.AddCompositeTemplate(c.@Name, d.CompositeTemplates.First(Function(ct) ct.Name = c.@Name))
            Next
            d.Layers.Add(layer)
        Next
        Return d
    End Function
End Class

Public Class LayerItemConfig
    Public Sub New(ByVal sName As String, ByVal sLayerType As String, ByVal sShapeType As String)
        Name = sName
        LayerType = sLayerType
        ShapeType = sShapeType
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property LayerType As String
    Public ReadOnly Property ShapeType As String
    Public ReadOnly Property Subtypes As New List(Of String)
    Public ReadOnly Property LayerTemplates As New List(Of TemplateItemConfig)
    ''' <summary>Composite templates of this layer, by the template's own name on the layer.</summary>
    Public ReadOnly Property CompositeTemplates As New Dictionary(Of String, CompositeTemplateItemConfig)

    Public Sub AddSubtype(ByVal sName As String)
        ' No duplicate check; subtypes keep their add order.
        Subtypes.Add(sName)
    End Sub

    Public Sub AddTemplate(ByVal item As TemplateItemConfig)
        LayerTemplates.Add(item)
    End Sub

    Public Sub AddCompositeTemplate(ByVal sTemplateName As String, ByVal item As CompositeTemplateItemConfig)
        ' Assigning through the indexer replaces a template already stored under that name instead
        ' of throwing.
        CompositeTemplates(sTemplateName) = item
    End Sub

    ''' <summary>Removes the templates with this name and construction tool.</summary>
    Public Sub RemoveTemplateByName(ByVal sName As String, ByVal tool As ESRI.ArcGIS.esriSystem.UID)
        ' tool.Value is read as a GUID string; the Guid constructor accepts it with or without
        ' braces and throws for anything else.
        Dim toolId As New Guid(tool.Value.ToString())
        LayerTemplates.RemoveAll(Function(t) t.Name = sName AndAlso t.Tool = toolId)
    End Sub

    Friend Function ToXml() As XElement
        ' Composite templates are written by key only; DataFrameConfig.FromXml looks each one up
        ' again among the frame's templates.
        Return <Layer Name=<%= Name %> LayerType=<%= LayerType %> ShapeType=<%= ShapeType %>>
                   <%= From s In Subtypes Select <Subtype><%= s %></Subtype> %>
                   <%= From t In LayerTemplates Select <Template Name=<%= t.Name %> Tool=<%= t.Tool.ToString() %>/> %>
                   <%= From c In CompositeTemplates Select <CompositeTemplate Name=<%= c.Key %>/> %>
               </Layer>
    End Function
End Class

Public Class TemplateItemConfig
    Public Sub New(ByVal sName As String, ByVal tool As ESRI.ArcGIS.esriSystem.UID)
        ' The UID's value must read as a GUID string, or the Guid constructor throws.
        Me.New(sName, New Guid(tool.Value.ToString()))
    End Sub

    Public Sub New(ByVal sName As String, ByVal tool As Guid)
        Name = sName
        Me.Tool = tool
    End Sub

    Public ReadOnly Property Name As String
    ''' <summary>The construction tool's class id.</summary>
    Public ReadOnly Property Tool As Guid
End Class

Public Class CompositeTemplateItemConfig
    Public Sub New(ByVal sName As String, ByVal constructionTool As Guid, ByVal components As StringCollection)
        Name = sName
        Me.ConstructionTool = constructionTool
        ' Copied into a new List, so later changes to the StringCollection passed in do not reach
        ' this item.
        Me.Components = components.Cast(Of String).ToList()
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property ConstructionTool As Guid
    Public ReadOnly Property Components As List(Of String)

    Friend Function ToXml() As XElement
        ' ConstructionTool.ToString() gives the hyphenated form without braces, which FromXml
        ' parses back with New Guid.
        Return <CompositeTemplate Name=<%= Name %> ConstructionTool=<%= ConstructionTool.ToString() %>>
                   <%= From c In Components Select <Component><%= c %></Component> %>
               </CompositeTemplate>
    End Function

    Friend Shared Function FromXml(ByVal x As XElement) As CompositeTemplateItemConfig
        Dim components As New StringCollection
        ' Components keep their order through the round trip.
        components.AddRange((From c In x.<Component> Select c.Value).ToArray())
        Return New CompositeTemplateItemConfig(x.@Name, New Guid(x.@ConstructionTool), components)
    End Function
End Class

Public Class GPItemConfig
    Public msName, msDisplayName, msDescription, msToolCategory, msToolboxDisplayName, msToolType As String

    Public Sub New(ByVal sName As String, ByVal sDisplayName As String, ByVal sDescription As String, ByVal sToolCategory As String, ByVal sToolboxDisplayName As String, ByVal sToolType As String)
        msName = sName
        msDisplayName = sDisplayName
        msDescription = sDescription
        msToolCategory = sToolCategory
        msToolboxDisplayName = sToolboxDisplayName
        msToolType = sToolType
    End Sub

    Friend Function ToXml(ByVal sCategory As String) As XElement
        ' The category comes from the configuration's pair, not from this item;
        ' StepConfiguration.FromXml reads it back from the same attribute.
        Return <GPTool Category=<%= sCategory %> Name=<%= msName %> DisplayName=<%= msDisplayName %> Description=<%= msDescription %>
                   ToolCategory=<%= msToolCategory %> Toolbox=<%= msToolboxDisplayName %> ToolType=<%= msToolType %>/>
    End Function
End Class

''' <summary>A command of the host, by ProgID (with its subtype), class id, category and caption.</summary>
Public Class ArcCommandItemConfig
    Public msName, msCategory, msCaption, msGuid, msCmdGuid, msMessage As String
    Public meEditStyle As ArcGIS.enumParameterDialogEditStyle
    Public msDialogValues, msDialogText As String

    ''' <summary>Takes "progid;category;caption" or a bare ProgID; the class id is resolved from the ProgID.</summary>
    Public Sub New(ByVal sDescriptor As String)
        ' Split on ';'. For example, Lib.Cmd;Tools;&Go gives name Lib.Cmd, category Tools and
        ' caption &Go, while a bare ProgID leaves category and caption empty.
        Dim parts() As String = sDescriptor.Split(";"c)
        msName = parts(0)
        msCategory = If(parts.Length > 1, parts(1), "")
        msCaption = If(parts.Length > 2, parts(2), "")
        ' The ProgID is set as the UID's Value and read back. When it reads as a GUID, msGuid gets
        ' the hyphenated form without braces; otherwise msGuid is empty.
        Dim uid As New ESRI.ArcGIS.esriSystem.UID With {.Value = msName}
        Dim id As Guid
        msGuid = If(Guid.TryParse(uid.Value.ToString(), id), id.ToString(), "")
        ' The remaining strings start as "" rather than Nothing, so ToXml writes them as
        ' attributes; meEditStyle keeps its default, None.
        msCmdGuid = ""
        msMessage = ""
        msDialogValues = ""
        msDialogText = ""
    End Sub

    Public Sub New(ByVal sName As String, ByVal sCategory As String, ByVal sCaption As String, ByVal sGuid As String, ByVal sCmdGuid As String, ByVal sMessage As String, ByVal sHelp As String, ByVal bitmap As Object, ByVal eEditStyle As ArcGIS.enumParameterDialogEditStyle, ByVal sDialogValues As String, ByVal sDialogText As String)
        msName = sName
        msCategory = sCategory
        msCaption = sCaption
        msGuid = sGuid
        msCmdGuid = sCmdGuid
        msMessage = sMessage
        meEditStyle = eEditStyle
        msDialogValues = sDialogValues
        msDialogText = sDialogText
    End Sub

    ''' <summary>The caption without its "&amp;" markers, or the ProgID when there is no caption.</summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' For example, &Go becomes Go. StepCmdInfo.ToString joins these names, and the grid
            ' matches typed text against that result.
            If String.IsNullOrEmpty(msCaption) Then Return msName
            Return msCaption.Replace("&", "")
        End Get
    End Property

    ''' <summary>The subtype a "progid.N" name carries; 1 otherwise.</summary>
    Public ReadOnly Property SubType As Integer
        Get
            Dim n As Integer
            ' Takes the text after the last '.': Lib.Cmd.3 gives 3, and Lib.Cmd gives Cmd, which
            ' is not a number, so 1. With no '.' at all, LastIndexOf returns -1 and the whole name
            ' is tried.
            If Integer.TryParse(msName.Substring(msName.LastIndexOf("."c) + 1), n) Then Return n
            Return 1
        End Get
    End Property

    Friend Function ToXml() As XElement
        ' If(msCategory, "") keeps the Category attribute even when no category is set, since a
        ' Nothing value would drop it. EditStyle is written as the enum's text.
        Return <Command Name=<%= msName %> Category=<%= If(msCategory, "") %> Caption=<%= msCaption %> Guid=<%= msGuid %> CmdGuid=<%= msCmdGuid %>
                   Message=<%= msMessage %> EditStyle=<%= meEditStyle %> DialogValues=<%= msDialogValues %> DialogText=<%= msDialogText %>/>
    End Function

    Friend Shared Function FromXml(ByVal x As XElement) As ArcCommandItemConfig
        ' Each missing attribute becomes "" and a missing EditStyle becomes None. Enum.Parse
        ' throws for an EditStyle that is neither a member name nor a number. Help text and bitmap
        ' are not kept in the file.
        Return New ArcCommandItemConfig(x.@Name, If(x.@Category, ""), If(x.@Caption, ""), If(x.@Guid, ""), If(x.@CmdGuid, ""), If(x.@Message, ""), "", Nothing,
                                        CType([Enum].Parse(GetType(ArcGIS.enumParameterDialogEditStyle), If(x.@EditStyle, "None")), ArcGIS.enumParameterDialogEditStyle),
                                        If(x.@DialogValues, ""), If(x.@DialogText, ""))
    End Function
End Class

Public Class ArcCommandItemCategoryConfig
    Public Sub New(ByVal sCategory As String)
        Category = sCategory
    End Sub

    Public ReadOnly Property Category As String
    Public ReadOnly Property Commands As New List(Of ArcCommandItemConfig)

    ''' <summary>True when a command's caption, without its "&amp;" markers, is sText.</summary>
    Public Function ContainsCommandsWithText(ByVal sText As String, ByVal bIgnoreCase As Boolean) As Boolean
        ' A Nothing caption counts as empty. bIgnoreCase selects a case-insensitive compare, so go
        ' matches &Go only when it is True.
        Return Commands.Any(Function(c) String.Compare(If(c.msCaption, "").Replace("&", ""), sText, bIgnoreCase) = 0)
    End Function
End Class

Public Class ConstructionToolItemConfig
    Public msName, msCategory, msExtensionCategory, msCaption, msGuid, msCmdGuid, msMessage As String

    Public Sub New(ByVal sName As String, ByVal sCategory As String, ByVal sExtensionCategory As String, ByVal sCaption As String, ByVal sGuid As String, ByVal sCmdGuid As String, ByVal sMessage As String, ByVal bitmap As Object)
        msName = sName
        msCategory = sCategory
        msExtensionCategory = sExtensionCategory
        msCaption = sCaption
        msGuid = sGuid
        msCmdGuid = sCmdGuid
        msMessage = sMessage
    End Sub

    Friend Function ToXml() As XElement
        Return <ConstructionTool Name=<%= msName %> Category=<%= msCategory %> ExtensionCategory=<%= msExtensionCategory %> Caption=<%= msCaption %>
                   Guid=<%= msGuid %> CmdGuid=<%= msCmdGuid %> Message=<%= msMessage %>/>
    End Function
End Class

Public Class SnapCommandItemConfig
    Public msName, msCaption, msCategory, msGuid As String

    Public Sub New(ByVal sName As String, ByVal sCaption As String, ByVal sCategory As String, ByVal sGuid As String)
        msName = sName
        msCaption = sCaption
        msCategory = sCategory
        msGuid = sGuid
    End Sub
End Class
