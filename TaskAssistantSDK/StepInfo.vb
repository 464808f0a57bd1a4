' Models a workflow step for the property grid and for the workflow's XML. StepInfo holds the
' settings, and the small classes below hold its parts. Each part has a ToString the grid shows
' and, where a converter attribute names one, choices or child entries drawn from
' StepConfiguration. A step's identity is a GUID made at creation and kept through ToXml and
' FromXml, so Clone and CompareTo treat a copy as the same step. DataFrame and EditTask accept
' only configured names unless ForceProperties is set, which FromXml does while reading.
Imports System.ComponentModel

''' <summary>
''' One workflow step: what it tells the user (name, rich-text description) and what executing it
''' sets on the map (data frame, layers, edit task or template, target layer, snapping, commands).
''' </summary>
<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class StepInfo

    ''' <summary>Unset, the default, means the step leaves that setting alone.</summary>
    Public Enum enumChangeState
        ''' <summary>
        ''' Being 0, Unset is what a new LayerInfo property or a missing snap entry holds, so such
        ''' values change nothing.
        ''' </summary>
        Unset = 0
        [ON] = 1
        [OFF] = 2
    End Enum

    Public Enum enumStepStatus
        NotStarted = 0
        Complete = 1
    End Enum

    ''' <summary>
    ''' Fresh on each construction; FromXml overwrites it with the saved Id.
    ''' </summary>
    Private mId As Guid = Guid.NewGuid()
    Private msDataFrame As String
    Private msEditTask As String

    <Category("Step"), Description("The step's name in the workflow tree.")>
    Public Property Name As String

    <Category("Step"), Description("The step's help, as rich text.")>
    Public ReadOnly Property Description As New StepDescription

    <Category("Step"), Description("A read-only step shows its description as the tree's tooltip.")>
    Public Property [ReadOnly] As Boolean

    <Browsable(False)>
    Public Property Status As enumStepStatus

    ''' <summary>While False, DataFrame and EditTask only take names the step configuration lists.</summary>
    <Browsable(False)>
    Public Property ForceProperties As Boolean

    <Category("Map"), Description("The data frame that gets the focus."), TypeConverter(GetType(DataFrameConverter))>
    Public Property DataFrame As String
        Get
            Return msDataFrame
        End Get
        Set(ByVal value As String)
            ' Nothing and "" always pass, so the value can be cleared. With frames A and B
            ' configured, setting C throws while A passes.
            If Not ForceProperties AndAlso Not String.IsNullOrEmpty(value) AndAlso Not StepConfiguration.Instance.GetDataFrameNames.Contains(value) Then
                Throw New ArgumentException("'" & value & "' is not a data frame of the step configuration.")
            End If
            msDataFrame = value
        End Set
    End Property

    <Category("Map"), Description("Visibility, selectability, highlight and snapping of the data frame's layers."), TypeConverter(GetType(StepLayerInfoConverter))>
    Public Property Layers As New StepLayerInfo("", New ArrayList)

    <Category("Map"), Description("The command or tool the step runs."), TypeConverter(GetType(StepCmdInfoConverter))>
    Public Property Commands As StepCmdInfo

    <Category("Editing"), Description("The edit task (when edit templates are not used)."), TypeConverter(GetType(EditTaskConverter))>
    Public Property EditTask As String
        Get
            Return msEditTask
        End Get
        Set(ByVal value As String)
            ' Same rule as DataFrame, checked against the edit task names, which are distinct
            ' across categories.
            If Not ForceProperties AndAlso Not String.IsNullOrEmpty(value) AndAlso Not StepConfiguration.Instance.GetAllEditTaskNames.Contains(value) Then
                Throw New ArgumentException("'" & value & "' is not an edit task of the step configuration.")
            End If
            msEditTask = value
        End Set
    End Property

    <Category("Editing"), Description("The layer and subtype new features go to (when edit templates are not used)."), TypeConverter(GetType(TargetLayerConverter))>
    Public Property TargetLayer As TargetLayerItem

    <Category("Editing"), Description("The edit template and its construction tool (when edit templates are used)."), TypeConverter(GetType(StepTemplateConverter))>
    Public Property TemplateItem As StepTemplateInfo

    <Category("Snapping"), Description("Classic snap agents switched on or off.")>
    Public ReadOnly Property SnapAgents As New SnapInfo(SnapInfo.enumSnapKind.SnapAgents)

    <Category("Snapping"), Description("Snapping commands checked or unchecked.")>
    Public ReadOnly Property SnapCommands As New SnapInfo(SnapInfo.enumSnapKind.SnapCommands)

    ''' <summary>Two steps are the same step (0) when they share the identity a step gets at creation.</summary>
    Public Function CompareTo(ByVal other As StepInfo) As Integer
        ' Only equality is meaningful; the order of GUIDs says nothing about the steps. other must
        ' not be Nothing.
        Return mId.CompareTo(other.mId)
    End Function

    ''' <summary>A copy with the same identity, so it stands for the same step.</summary>
    Public Function Clone() As StepInfo
        ' The XML round trip copies every setting, including mId.
        Return FromXml(ToXml())
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public Function ToXml() As XElement
        ' Name and the description are written as "" when Nothing, so they are always present.
        Dim x As XElement = <Step Id=<%= mId.ToString() %> Name=<%= If(Name, "") %> ReadOnly=<%= [ReadOnly] %>>
                                <Description><%= If(Description.Description, "") %></Description>
                            </Step>
        ' A Nothing value is left out, and FromXml reads a missing element back as Nothing; a ""
        ' value is written and comes back as "".
        If msDataFrame IsNot Nothing Then x.Add(<DataFrame><%= msDataFrame %></DataFrame>)
        If msEditTask IsNot Nothing Then x.Add(<EditTask><%= msEditTask %></EditTask>)
        If TargetLayer IsNot Nothing Then x.Add(<TargetLayer Layer=<%= TargetLayer.LayerName %> Subtype=<%= If(TargetLayer.Subtype, "") %>/>)
        If TemplateItem IsNot Nothing Then
            Dim t As XElement = <Template DataFrame=<%= TemplateItem.DataFrame %> Layer=<%= TemplateItem.Layer %> Name=<%= TemplateItem.Template %>/>
            ' The construction tool is an optional attribute and is read back only when present.
            If TemplateItem.ConstructionTool IsNot Nothing Then t.SetAttributeValue("ConstructionTool", TemplateItem.ConstructionTool.Guid)
            x.Add(t)
        End If
        ' Only layers with at least one setting other than Unset are written, and the element is
        ' skipped when no layer has one. Each written layer carries all six states, Unset
        ' included.
        If Layers IsNot Nothing AndAlso Layers.Layers.Any(Function(l) l.HasSettings) Then
            x.Add(<Layers DataFrame=<%= If(Layers.DataFrame, "") %>>
                      <%= From l As LayerInfo In Layers.Layers Where l.HasSettings Select
                          <Layer Name=<%= l.Name %> Visibility=<%= l.Visibility %> TOCHighlight=<%= l.TOCHighlight %> Selectable=<%= l.Selectable %>
                              Vertex=<%= l.Vertex %> Edge=<%= l.Edge %> End=<%= l.End %>/> %>
                  </Layers>)
        End If
        If Commands IsNot Nothing Then
            ' Commands are written in their run order.
            x.Add(<Commands><%= Commands.Commands.Select(Function(c) c.ToXml()) %></Commands>)
        End If
        ' Both snap elements are always written, left empty when nothing is set.
        x.Add(<SnapAgents><%= SnapAgents.ToXml() %></SnapAgents>, <SnapCommands><%= SnapCommands.ToXml() %></SnapCommands>)
        Return x
    End Function

    ''' <summary>Reads a step written by ToXml. Any value is taken, whatever the step configuration holds.</summary>
    Public Shared Function FromXml(ByVal x As XElement) As StepInfo
        ' ForceProperties is on while reading, so DataFrame and EditTask take saved names the
        ' configuration lacks; it is turned off at the end.
        Dim s As New StepInfo With {.ForceProperties = True}
        ' A missing Id keeps the GUID made by the constructor; a malformed Id makes New Guid
        ' throw.
        If x.@Id IsNot Nothing Then s.mId = New Guid(x.@Id)
        s.Name = x.@Name
        ' A missing attribute reads as False.
        s.ReadOnly = CBool(If(x.@ReadOnly, "False"))
        ' The Description setter turns plain text into rich text; a missing element gives Nothing,
        ' which it stores as "".
        s.Description.Description = x.<Description>.Value
        s.DataFrame = x.<DataFrame>.Value
        s.EditTask = x.<EditTask>.Value
        ' If several TargetLayer elements are present, the last one wins; the same holds for
        ' Template, Layers and Commands below.
        For Each t As XElement In x.<TargetLayer>
            s.TargetLayer = New TargetLayerItem(t.@Layer, t.@Subtype)
        Next
        For Each t As XElement In x.<Template>
            s.TemplateItem = New StepTemplateInfo(t.@DataFrame, t.@Layer, t.@Name)
            If t.@ConstructionTool IsNot Nothing Then s.TemplateItem.ConstructionTool = New ConstructionToolItem(t.@ConstructionTool)
        Next
        For Each ls As XElement In x.<Layers>
            Dim list As New ArrayList
            For Each l As XElement In ls.<Layer>
                list.Add(New LayerInfo(l.@Name) With {.Visibility = ParseState(l.@Visibility), .TOCHighlight = ParseState(l.@TOCHighlight),
                    .Selectable = ParseState(l.@Selectable), .Vertex = ParseState(l.@Vertex), .Edge = ParseState(l.@Edge), .End = ParseState(l.@End)})
            Next
            ' The saved frame name goes into the StepLayerInfo, where StepLayerInfoConverter uses
            ' it when no step is supplied.
            s.Layers = New StepLayerInfo(ls.@DataFrame, list)
        Next
        For Each cs As XElement In x.<Commands>
            s.Commands = New StepCmdInfo(New ArrayList((From c In cs.<Command> Select ArcCommandItemConfig.FromXml(c)).ToList()))
        Next
        ' SnapInfo.FromXml adds to the current states, which are empty for a new step.
        s.SnapAgents.FromXml(x.<SnapAgents>.<Snap>)
        s.SnapCommands.FromXml(x.<SnapCommands>.<Snap>)
        s.ForceProperties = False
        Return s
    End Function

    Friend Shared Function ParseState(ByVal s As String) As enumChangeState
        ' A missing or empty attribute means Unset.
        If String.IsNullOrEmpty(s) Then Return enumChangeState.Unset
        ' Case is ignored, so on gives ON; a name that is not a member makes Enum.Parse throw.
        Return CType([Enum].Parse(GetType(enumChangeState), s, True), enumChangeState)
    End Function

End Class

''' <summary>A step's help: rich text, with its plain text for tooltips.</summary>
<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class StepDescription
    ''' <summary>
    ''' Always rich text or "", never Nothing; DescriptionText relies on that when it reads Length.
    ''' </summary>
    Private msRtf As String = ""

    ''' <summary>Rich text. Plain text that is set is turned into rich text.</summary>
    <Browsable(False)>
    Public Property Description As String
        Get
            Return msRtf
        End Get
        Set(ByVal value As String)
            ' Text starting with {\rtf is stored unchanged as rich text; anything else is treated
            ' as plain text and converted.
            If String.IsNullOrEmpty(value) OrElse value.StartsWith("{\rtf") Then
                msRtf = If(value, "")
            Else
                DescriptionText = value
            End If
        End Set
    End Property

    ''' <summary>The plain text; setting it replaces the rich text.</summary>
    <Editor(GetType(Design.MultilineStringEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property DescriptionText As String
        Get
            If msRtf.Length = 0 Then Return ""
            ' A RichTextBox is created on every read to turn the rich text into plain text;
            ' TrimEnd then drops trailing line breaks and spaces.
            Using rtb As New RichTextBox
                rtb.Rtf = msRtf
                Return rtb.Text.TrimEnd()
            End Using
        End Get
        Set(ByVal value As String)
            Using rtb As New RichTextBox
                rtb.Text = value
                ' Empty plain text is stored as "" rather than the control's rich text for an
                ' empty box, so Description stays empty.
                msRtf = If(String.IsNullOrEmpty(value), "", rtb.Rtf)
            End Using
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property DescriptionTextLength As Integer
        Get
            ' Each read runs a full rich-text conversion.
            Return DescriptionText.Length
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return DescriptionText
    End Function
End Class

''' <summary>The snap agents (by name) or snap commands (by caption) a step switches on or off.</summary>
<TypeConverter(GetType(SnapInfoConverter))>
Public Class SnapInfo
    Public Enum enumSnapKind
        SnapAgents
        SnapCommands
    End Enum

    ''' <summary>
    ''' Holds only ON and OFF, because SetSnapping removes a name set to Unset. Names, ToXml and
    ''' ToString therefore list only real settings.
    ''' </summary>
    Private ReadOnly mStates As New Dictionary(Of String, StepInfo.enumChangeState)

    Public Sub New(ByVal eKind As enumSnapKind)
        Kind = eKind
    End Sub

    <Browsable(False)>
    Public ReadOnly Property Kind As enumSnapKind

    <Browsable(False)>
    Public ReadOnly Property Names As ICollection(Of String)
        Get
            Return mStates.Keys
        End Get
    End Property

    Public Sub SetSnapping(ByVal sName As String, ByVal eState As StepInfo.enumChangeState)
        If eState = StepInfo.enumChangeState.Unset Then
            mStates.Remove(sName)
        Else
            mStates(sName) = eState
        End If
    End Sub

    Public Function GetSnapping(ByVal sName As String) As StepInfo.enumChangeState
        Dim e As StepInfo.enumChangeState = StepInfo.enumChangeState.Unset
        ' On a miss, TryGetValue leaves the default, Unset.
        mStates.TryGetValue(sName, e)
        Return e
    End Function

    Friend Function ToXml() As IEnumerable(Of XElement)
        ' State is written as the enum name, which ParseState reads back ignoring case.
        Return From k In mStates Select <Snap Name=<%= k.Key %> State=<%= k.Value %>/>
    End Function

    Friend Sub FromXml(ByVal snaps As IEnumerable(Of XElement))
        For Each x As XElement In snaps
            SetSnapping(x.@Name, StepInfo.ParseState(x.@State))
        Next
    End Sub

    Public Overrides Function ToString() As String
        ' For example, Vertex ON, Edge OFF; the result is empty when nothing is set.
        Return String.Join(", ", From k In mStates Select k.Key & " " & k.Value.ToString())
    End Function
End Class

''' <summary>The layers of one data frame that a step sets.</summary>
Public Class StepLayerInfo
    Public Sub New(ByVal sDataFrame As String, ByVal layers As ArrayList)
        DataFrame = sDataFrame
        ' Copied into a typed list; Cast throws when an element is not a LayerInfo.
        Me.Layers = New List(Of LayerInfo)(layers.Cast(Of LayerInfo))
    End Sub

    Public ReadOnly Property DataFrame As String
    Public ReadOnly Property Layers As List(Of LayerInfo)

    Public Function GetLayer(ByVal sName As String) As LayerInfo
        ' Nothing when the step has no entry for that layer; StepLayerInfoConverter then adds one.
        Return Layers.FirstOrDefault(Function(l) l.Name = sName)
    End Function

    Public Overrides Function ToString() As String
        ' Lists every layer held, whether or not it has settings.
        Return String.Join(", ", From l In Layers Select l.Name)
    End Function
End Class

<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class LayerInfo
    Public Sub New(ByVal sName As String)
        Name = sName
    End Sub

    <Browsable(False)>
    Public ReadOnly Property Name As String
    Public Property Visibility As StepInfo.enumChangeState
    Public Property TOCHighlight As StepInfo.enumChangeState
    Public Property Selectable As StepInfo.enumChangeState
    Public Property Vertex As StepInfo.enumChangeState
    Public Property Edge As StepInfo.enumChangeState
    Public Property [End] As StepInfo.enumChangeState

    Friend ReadOnly Property HasSettings As Boolean
        Get
            ' True when any of the six states is ON or OFF; ToXml writes only such layers.
            Return {Visibility, TOCHighlight, Selectable, Vertex, Edge, [End]}.Any(Function(v) v <> StepInfo.enumChangeState.Unset)
        End Get
    End Property

    ''' <summary>The settings that are not unset, e.g. "Visibility ON, Selectable OFF".</summary>
    Public Overrides Function ToString() As String
        ' Reads each property through TypeDescriptor. Name is a String, so the type test skips it.
        Return String.Join(", ", From p In TypeDescriptor.GetProperties(Me).Cast(Of PropertyDescriptor)() Let v = p.GetValue(Me)
                                 Where TypeOf v Is StepInfo.enumChangeState AndAlso CType(v, StepInfo.enumChangeState) <> StepInfo.enumChangeState.Unset
                                 Select p.Name & " " & v.ToString())
    End Function
End Class

''' <summary>The commands a step runs, in order.</summary>
Public Class StepCmdInfo
    Public Sub New(ByVal cmds As ArrayList)
        ' Copied into a typed list, so later changes to the ArrayList passed in do not reach the
        ' step; Cast throws for an element of another type.
        Commands = New List(Of ArcCommandItemConfig)(cmds.Cast(Of ArcCommandItemConfig))
    End Sub

    Public ReadOnly Property Commands As List(Of ArcCommandItemConfig)

    Public Overrides Function ToString() As String
        ' Display names joined in run order, for example Go, Pan; StepCmdInfoConverter matches
        ' typed text against this.
        Return String.Join(", ", From c In Commands Select c.DisplayName)
    End Function
End Class

''' <summary>An edit template (by data frame, layer and name) and the construction tool to use with it.</summary>
Public Class StepTemplateInfo
    Public Sub New(ByVal sMap As String, ByVal sLayer As String, ByVal sTemplate As String)
        DataFrame = sMap
        Layer = sLayer
        Template = sTemplate
    End Sub

    Public ReadOnly Property DataFrame As String
    Public ReadOnly Property Layer As String
    Public ReadOnly Property Template As String
    Public Property ConstructionTool As ConstructionToolItem

    Public Overrides Function ToString() As String
        ' For example, Roads/Local; StepTemplateConverter matches typed text against this form.
        Return Layer & "/" & Template
    End Function
End Class

''' <summary>A construction tool, by its class id without braces.</summary>
Public Class ConstructionToolItem
    Public Sub New(ByVal sGuid As String)
        ' The text is stored as given, without parsing.
        Guid = sGuid
    End Sub

    Public ReadOnly Property Guid As String
End Class

''' <summary>The layer, and subtype name, that new features go to.</summary>
Public Class TargetLayerItem
    Public Sub New(ByVal sLayerName As String, ByVal sSubtype As String)
        LayerName = sLayerName
        Subtype = sSubtype
    End Sub

    Public ReadOnly Property LayerName As String
    Public ReadOnly Property Subtype As String

    Public Overrides Function ToString() As String
        ' Roads with no subtype shows as Roads, and with subtype Local as Roads/Local;
        ' TargetLayerConverter matches typed text on this.
        If String.IsNullOrEmpty(Subtype) Then Return LayerName
        Return LayerName & "/" & Subtype
    End Function
End Class
