' Stand-in for the host application's API (ESRI.ArcGIS.esriSystem): class ids, component
' categories and extensions, kept in memory. The host itself is not rebuilt.
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace ESRI.ArcGIS.esriSystem

    ''' <summary>A class id. Setting Value to a ProgID stores the "{GUID}" of the class that carries it.</summary>
    Public Class UID
        Private mValue As Object

        Public Property Value As Object
            Get
                Return mValue
            End Get
            Set(ByVal value As Object)
                Dim sValue As String = TryCast(value, String)
                Dim parsed As Guid
                ' ArcObjects resolves a ProgID through the registry. This stub instead searches
                ' the loaded program classes for a matching ProgId attribute and stores "{GUID}"
                ' in upper case; a ProgID that no such class carries is stored unchanged.
                If sValue IsNot Nothing AndAlso Not Guid.TryParse(sValue, parsed) Then
                    Dim t As Type = ComponentCategoryManager.FindClass(sValue)
                    If t IsNot Nothing Then value = "{" & t.GUID.ToString().ToUpper() & "}"
                End If
                mValue = value
            End Set
        End Property

        Public Property SubType As Integer
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

    Public Interface IEnumUID
        Sub Reset()
        Function [Next]() As UID
    End Interface

    Public Interface IComponentCategoryInfo
        Function GetComponentsInCategory(ByVal catID As UID) As IEnumUID
    End Interface

    Public Interface IComponentCategoryManager
    End Interface

    ''' <summary>
    ''' The machine's component categories: which classes belong to which category id. Classes are
    ''' found among the loaded assemblies by their Guid and ProgId attributes.
    ''' </summary>
    Public Class ComponentCategoryManager
        Implements IComponentCategoryManager, IComponentCategoryInfo

        ''' <summary>
        ''' Shared by all instances and filled only by Register, so a category that nothing
        ''' registered has no classes. The real manager reads component categories from the
        ''' registry.
        ''' </summary>
        Private Shared ReadOnly mCategories As New Dictionary(Of Guid, List(Of Type))

        Public Shared Sub Register(ByVal sCategoryID As String, ByVal ParamArray classes() As Type)
            Dim id As New Guid(sCategoryID)
            If Not mCategories.ContainsKey(id) Then mCategories(id) = New List(Of Type)
            mCategories(id).AddRange(classes)
        End Sub

        Public Shared Sub Unregister(ByVal sCategoryID As String)
            mCategories.Remove(New Guid(sCategoryID))
        End Sub

        Public Shared Function ClassesInCategory(ByVal sCategoryID As String) As List(Of Type)
            Dim list As List(Of Type) = Nothing
            If mCategories.TryGetValue(New Guid(sCategoryID), list) Then Return New List(Of Type)(list)
            Return New List(Of Type)
        End Function

        Public Function GetComponentsInCategory(ByVal catID As UID) As IEnumUID Implements IComponentCategoryInfo.GetComponentsInCategory
            Dim ids As New List(Of UID)
            For Each t As Type In ClassesInCategory(catID.Value.ToString())
                ids.Add(New UID With {.Value = "{" & t.GUID.ToString() & "}"})
            Next
            Return New EnumUID(ids)
        End Function

        ''' <summary>The class of the program's own assemblies whose Guid attribute is clsid, or Nothing.</summary>
        Public Shared Function FindClass(ByVal clsid As Guid) As Type
            Return ProgramClasses().FirstOrDefault(Function(t) t.IsDefined(GetType(GuidAttribute), False) AndAlso t.GUID = clsid)
        End Function

        ''' <summary>The class whose ProgId attribute is sProgID (case ignored), or Nothing.</summary>
        Public Shared Function FindClass(ByVal sProgID As String) As Type
            Return ProgramClasses().FirstOrDefault(Function(t) String.Equals(ProgIdOf(t), sProgID, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Shared Function ProgIdOf(ByVal t As Type) As String
            Dim attr As ProgIdAttribute = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
            If attr Is Nothing Then Return Nothing
            Return attr.Value
        End Function

        ''' <summary>
        ''' Only loaded assemblies outside the global assembly cache that are not dynamic are
        ''' searched. A class in an assembly that is not yet loaded is not found, where a COM lookup
        ''' would find it through the registry.
        ''' </summary>
        Private Shared Function ProgramClasses() As IEnumerable(Of Type)
            Dim types As New List(Of Type)
            For Each a As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If a.GlobalAssemblyCache OrElse a.IsDynamic Then Continue For
                Try
                    types.AddRange(a.GetTypes())
                Catch ex As ReflectionTypeLoadException
                    types.AddRange(ex.Types.Where(Function(t) t IsNot Nothing))
                End Try
            Next
            Return types.Where(Function(t) t.IsClass AndAlso Not t.IsAbstract)
        End Function
    End Class

    Friend Class EnumUID
        Implements IEnumUID
        Private ReadOnly mItems As List(Of UID)
        Private mIndex As Integer

        Public Sub New(ByVal items As List(Of UID))
            mItems = items
        End Sub

        Public Sub Reset() Implements IEnumUID.Reset
            mIndex = 0
        End Sub

        Public Function [Next]() As UID Implements IEnumUID.Next
            If mIndex >= mItems.Count Then Return Nothing
            mIndex += 1
            Return mItems(mIndex - 1)
        End Function
    End Class

    ''' <summary>Creates one object of each class of a category in turn.</summary>
    Public Class CategoryFactory
        Private mClasses As New List(Of Type)
        Private mIndex As Integer

        Public WriteOnly Property CategoryID As UID
            Set(ByVal value As UID)
                mClasses = ComponentCategoryManager.ClassesInCategory(value.Value.ToString())
                mIndex = 0
            End Set
        End Property

        Public Function CreateNext() As Object
            If mIndex >= mClasses.Count Then Return Nothing
            mIndex += 1
            Return Activator.CreateInstance(mClasses(mIndex - 1))
        End Function
    End Class

    Public Interface IExtension
        ReadOnly Property Name As String
    End Interface

    Public Enum esriExtensionState
        esriESEnabled = 1
        esriESDisabled = 2
        esriESUnavailable = 4
    End Enum

    Public Interface IExtensionConfig
        Property State As esriExtensionState
    End Interface

    ''' <summary>An extension of the host, found by its class id or its name.</summary>
    Public Class Extension
        Implements IExtension, IExtensionConfig

        Public Sub New(ByVal sName As String, ByVal sCLSID As String, ByVal eState As esriExtensionState)
            Name = sName
            CLSID = New Guid(sCLSID)
            State = eState
        End Sub

        Public ReadOnly Property Name As String Implements IExtension.Name
        Public ReadOnly Property CLSID As Guid
        Public Property State As esriExtensionState Implements IExtensionConfig.State
    End Class

    Public Interface ISet
        Sub Reset()
        Function [Next]() As Object
        Sub Add(ByVal unk As Object)
    End Interface

    Public Class SetClass
        Implements ISet
        Private ReadOnly mItems As New List(Of Object)
        Private mIndex As Integer

        Public Sub Add(ByVal unk As Object) Implements ISet.Add
            mItems.Add(unk)
        End Sub

        Public Sub Reset() Implements ISet.Reset
            mIndex = 0
        End Sub

        Public Function [Next]() As Object Implements ISet.Next
            If mIndex >= mItems.Count Then Return Nothing
            mIndex += 1
            Return mItems(mIndex - 1)
        End Function
    End Class

    Public Interface IName
        Function Open() As Object
    End Interface

    Public Interface IArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(ByVal index As Integer) As Object
        Sub Add(ByVal unk As Object)
    End Interface

    Public Class ArrayClass
        Implements IArray
        Private ReadOnly mItems As New List(Of Object)

        Public ReadOnly Property Count As Integer Implements IArray.Count
            Get
                Return mItems.Count
            End Get
        End Property

        Public ReadOnly Property Element(ByVal index As Integer) As Object Implements IArray.Element
            Get
                Return mItems(index)
            End Get
        End Property

        Public Sub Add(ByVal unk As Object) Implements IArray.Add
            mItems.Add(unk)
        End Sub
    End Class

End Namespace
