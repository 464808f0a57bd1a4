' Supplies the property grid with choices and child entries for a step's properties, drawn from
' StepConfiguration.Instance each time the grid asks. ChoiceConverter turns a picked or typed text
' into one of the choice objects by comparing it with each choice's ToString, so a subclass only
' says what the choices are. Its data-frame helper makes the layer and template choices follow the
' step's DataFrame. The two expandable converters instead build one ItemDescriptor per name, with
' getter and setter closures that read and write the step's LayerInfo or SnapInfo directly.
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Drop-down choices for a step's property in the designer grid, filled from the step
''' configuration. A typed text is taken when it matches a choice; an empty text clears the value.
''' </summary>
Friend MustInherit Class ChoiceConverter
    Inherits TypeConverter

    ''' <summary>
    ''' Called anew for each drop-down and each conversion, so configuration changes show at once;
    ''' ipStep is Nothing when the grid supplies no StepInfo.
    ''' </summary>
    Protected MustOverride Function Choices(ByVal ipStep As StepInfo) As IEnumerable(Of Object)

    ''' <summary>The step's data frame, or the first one configured.</summary>
    Protected Shared Function DataFrameOf(ByVal ipStep As StepInfo) As DataFrameConfig
        ' A step without a DataFrame, or no step at all, falls back to the first configured frame;
        ' with no frames configured the result is Nothing.
        Dim sName As String = If(ipStep Is Nothing, Nothing, ipStep.DataFrame)
        If String.IsNullOrEmpty(sName) Then sName = StepConfiguration.Instance.GetDataFrameNames.Cast(Of String).FirstOrDefault()
        Return StepConfiguration.Instance.GetDataFrame(sName)
    End Function

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        ' GetStandardValuesExclusive is not overridden, so the list is offered but the text stays
        ' editable; ConvertFrom then rejects text that matches no choice.
        Return True
    End Function

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Return New StandardValuesCollection(Choices(TryCast(context?.Instance, StepInfo)).ToList())
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        Dim sText As String = TryCast(value, String)
        If sText Is Nothing Then Return MyBase.ConvertFrom(context, culture, value)
        ' Empty text clears the property to Nothing.
        If sText.Length = 0 Then Return Nothing
        ' Text is matched against each choice's ToString. When two choices read the same, for
        ' example two commands both shown as Go, the first one wins.
        Dim choice As Object = Choices(TryCast(context?.Instance, StepInfo)).FirstOrDefault(Function(c) c.ToString() = sText)
        If choice Is Nothing Then Throw New ArgumentException("'" & sText & "' is not one of the choices.")
        Return choice
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        ' Nothing shows as an empty cell, which ConvertFrom turns back into Nothing.
        If destinationType Is GetType(String) Then Return If(value Is Nothing, "", value.ToString())
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class

Friend Class DataFrameConverter
    Inherits ChoiceConverter
    Protected Overrides Function Choices(ByVal ipStep As StepInfo) As IEnumerable(Of Object)
        Return StepConfiguration.Instance.GetDataFrameNames.Cast(Of Object)
    End Function
End Class

Friend Class EditTaskConverter
    Inherits ChoiceConverter
    Protected Overrides Function Choices(ByVal ipStep As StepInfo) As IEnumerable(Of Object)
        Return StepConfiguration.Instance.GetAllEditTaskNames.Cast(Of Object)
    End Function
End Class

Friend Class StepCmdInfoConverter
    Inherits ChoiceConverter
    Protected Overrides Function Choices(ByVal ipStep As StepInfo) As IEnumerable(Of Object)
        ' Each choice wraps one command, so picking one replaces the step's whole command list
        ' with that single command.
        Return From c In StepConfiguration.Instance.GetAllCommandItems Select New StepCmdInfo(New ArrayList({c}))
    End Function
End Class

Friend Class TargetLayerConverter
    Inherits ChoiceConverter
    Protected Overrides Function Choices(ByVal ipStep As StepInfo) As IEnumerable(Of Object)
        Dim map As DataFrameConfig = DataFrameOf(ipStep)
        If map Is Nothing Then Return New Object() {}
        ' One entry per layer and subtype. DefaultIfEmpty gives a layer without subtypes one entry
        ' with subtype "", which shows as the bare layer name. Roads with subtypes Local and
        ' Highway gives Roads/Local and Roads/Highway, but no plain Roads.
        Return From l In map.Layers, s In l.Subtypes.DefaultIfEmpty("") Select New TargetLayerItem(l.Name, s)
    End Function
End Class

Friend Class StepTemplateConverter
    Inherits ChoiceConverter
    Protected Overrides Function Choices(ByVal ipStep As StepInfo) As IEnumerable(Of Object)
        Dim map As DataFrameConfig = DataFrameOf(ipStep)
        If map Is Nothing Then Return New Object() {}
        ' Only templates of the step's data frame are offered; each construction tool is built
        ' from the template's Tool GUID.
        Return From l In map.Layers, t In l.LayerTemplates
               Select New StepTemplateInfo(map.Name, l.Name, t.Name) With {.ConstructionTool = New ConstructionToolItem(t.Tool.ToString())}
    End Function
End Class

''' <summary>Shows one entry per layer of the step's data frame; each expands to the layer's settings.</summary>
Friend Class StepLayerInfoConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As Attribute) As PropertyDescriptorCollection
        Dim layers As StepLayerInfo = CType(value, StepLayerInfo)
        ' The frame is the step's DataFrame when the grid supplies a step, and otherwise the one
        ' stored in the StepLayerInfo.
        Dim map As DataFrameConfig = StepConfiguration.Instance.GetDataFrame(If(TryCast(context?.Instance, StepInfo)?.DataFrame, layers.DataFrame))
        ' Layers the step already holds come first, then configured layers it lacks, so settings
        ' for a layer no longer configured stay visible.
        Dim names As IEnumerable(Of String) = (From l In layers.Layers Select l.Name).Union(If(map Is Nothing, New String() {}, From l In map.Layers Select l.Name))
        ' No setter is given, so each entry is read-only as a whole; its LayerInfo is edited
        ' through its own expanded properties.
        Return New PropertyDescriptorCollection((From n In names Select New ItemDescriptor(n, GetType(LayerInfo), GetType(StepLayerInfo),
            Function(o) LayerOf(CType(o, StepLayerInfo), n), Nothing)).ToArray())
    End Function

    ''' <summary>The step's entry for the layer, made (with nothing set) when it has none.</summary>
    Private Shared Function LayerOf(ByVal layers As StepLayerInfo, ByVal sName As String) As LayerInfo
        ' Reading an entry adds an empty LayerInfo to the step. StepInfo.ToXml writes only layers
        ' that have settings, so these empty ones are not saved.
        Dim layer As LayerInfo = layers.GetLayer(sName)
        If layer Is Nothing Then
            layer = New LayerInfo(sName)
            layers.Layers.Add(layer)
        End If
        Return layer
    End Function
End Class

''' <summary>Shows one ON/OFF/Unset choice per snap agent or snap command the configuration lists.</summary>
Friend Class SnapInfoConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As Attribute) As PropertyDescriptorCollection
        Dim snaps As SnapInfo = CType(value, SnapInfo)
        Dim configured As IEnumerable(Of String)
        If snaps.Kind = SnapInfo.enumSnapKind.SnapAgents Then
            configured = StepConfiguration.Instance.GetAllSnapAgentNames
        Else
            ' Snap commands are keyed by caption, the same key SnapInfo stores.
            configured = From c In StepConfiguration.Instance.GetAllSnapCmds.Cast(Of SnapCommandItemConfig) Select c.msCaption
        End If
        ' Names already set on the step come first, then configured names not yet set. Choosing
        ' Unset removes a name from the SnapInfo.
        Return New PropertyDescriptorCollection((From n In snaps.Names.Union(configured) Select New ItemDescriptor(n, GetType(StepInfo.enumChangeState), GetType(SnapInfo),
            Function(o) CType(o, SnapInfo).GetSnapping(n), Sub(o, v) CType(o, SnapInfo).SetSnapping(n, CType(v, StepInfo.enumChangeState)))).ToArray())
    End Function
End Class

''' <summary>A grid entry read and written through the given functions.</summary>
Friend Class ItemDescriptor
    Inherits PropertyDescriptor
    Private ReadOnly mType, mComponentType As Type
    Private ReadOnly mGet As Func(Of Object, Object)
    Private ReadOnly mSet As Action(Of Object, Object)

    Public Sub New(ByVal sName As String, ByVal propertyType As Type, ByVal componentType As Type, ByVal getter As Func(Of Object, Object), ByVal setter As Action(Of Object, Object))
        ' No attributes are passed on, so the entries carry no category or description.
        MyBase.New(sName, Nothing)
        mType = propertyType
        mComponentType = componentType
        mGet = getter
        mSet = setter
    End Sub

    Public Overrides ReadOnly Property ComponentType As Type
        Get
            Return mComponentType
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
        Get
            Return mType
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            ' An entry without a setter shows as read-only.
            Return mSet Is Nothing
        End Get
    End Property

    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return mGet(component)
    End Function

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        mSet(component, value)
        ' Raises the value-changed event after the setter runs, so the descriptor's listeners
        ' learn of the change.
        OnValueChanged(component, EventArgs.Empty)
    End Sub

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        ' The grid offers no reset, and ShouldSerializeValue below keeps designer serialization
        ' from writing these values.
        Return False
    End Function

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False
    End Function
End Class
