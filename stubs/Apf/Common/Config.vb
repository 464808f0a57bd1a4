' Stand-in for the framework library (Esri.Apf.Common.Config): key/value settings kept as
' <add key=".." value=".."/> elements under a named element of an XML file.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Xml

Namespace Esri.Apf.Common.Config

    ''' <summary>
    ''' Settings read from the section named by Init in the file ConfigFile &amp; ".config". ConfigFile
    ''' defaults to the path of the assembly that defines the settings class. Writes save the file.
    ''' </summary>
    Public Class BaseAppConfig
        Protected mpParams As ConfigParameters
        Private msConfigFile As String
        Private msSection As String = ""

        Public Sub New()
            msConfigFile = Me.GetType().Assembly.Location
            mpParams = New ConfigParameters("")
        End Sub

        Protected Property ConfigFile As String
            Get
                Return msConfigFile
            End Get
            Set(ByVal value As String)
                msConfigFile = value
            End Set
        End Property

        ''' <summary>Reads the &lt;add&gt; elements under the first element named sSection; no file or no section gives no parameters.</summary>
        Protected Sub Init(ByVal sSection As String)
            msSection = sSection
            mpParams = New ConfigParameters(sSection, Me)
            Dim sFile As String = msConfigFile & ".config"
            If Not File.Exists(sFile) Then Return
            Dim doc As New XmlDocument
            Try
                doc.Load(sFile)
            Catch ex As XmlException
                Logging.NewLogger.DefaultLogger.LogException("BaseAppConfig: unable to read '" & sFile & "'", ex)
                Return
            End Try
            mpParams.ReadAddElements(TryCast(doc.GetElementsByTagName(sSection).Item(0), XmlElement))
        End Sub

        Public Function HasParameter(ByVal sName As String) As Boolean
            Return mpParams.HasParameter(sName)
        End Function

        ''' <summary>Writes the parameters back into the section of the file, keeping the rest of it.</summary>
        Friend Sub Save()
            Dim sFile As String = msConfigFile & ".config"
            Try
                Dim doc As New XmlDocument
                If File.Exists(sFile) Then
                    doc.Load(sFile)
                Else
                    doc.AppendChild(doc.CreateElement("configuration"))
                End If
                Dim section As XmlElement = TryCast(doc.GetElementsByTagName(msSection).Item(0), XmlElement)
                If section Is Nothing Then
                    section = doc.CreateElement(msSection)
                    doc.DocumentElement.AppendChild(section)
                End If
                mpParams.WriteAddElements(section)
                doc.Save(sFile)
            Catch ex As IOException
                Logging.NewLogger.DefaultLogger.LogException("BaseAppConfig: unable to save '" & sFile & "'", ex)
            Catch ex As UnauthorizedAccessException
                Logging.NewLogger.DefaultLogger.LogException("BaseAppConfig: unable to save '" & sFile & "'", ex)
            End Try
        End Sub
    End Class

    ''' <summary>Key/value pairs (keys ignore case) read from and written as &lt;add&gt; elements under a root element.</summary>
    Public Class ConfigParameters
        Private ReadOnly mParams As New OrderedDictionary(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly msRootName As String
        Private ReadOnly mOwner As BaseAppConfig

        Friend Sub New(ByVal sRootName As String, Optional ByVal owner As BaseAppConfig = Nothing)
            msRootName = sRootName
            mOwner = owner
        End Sub

        Public Shared Function ReadFromXMLFile(ByVal sRootName As String, ByVal sFile As String) As ConfigParameters
            Dim params As New ConfigParameters(sRootName)
            Dim doc As New XmlDocument
            doc.Load(sFile)
            params.ReadAddElements(TryCast(doc.GetElementsByTagName(sRootName).Item(0), XmlElement))
            Return params
        End Function

        Public ReadOnly Property RawParameters As IDictionary
            Get
                Return mParams
            End Get
        End Property

        Public Function HasParameter(ByVal sName As String) As Boolean
            Return mParams.Contains(sName)
        End Function

        ''' <summary>The value, or "" when the key is missing.</summary>
        Public Function ReadString(ByVal sName As String) As String
            If Not mParams.Contains(sName) Then Return ""
            Return CStr(mParams(sName))
        End Function

        Public WriteOnly Property WriteString(ByVal sName As String) As String
            Set(ByVal value As String)
                mParams(sName) = value
                If mOwner IsNot Nothing Then mOwner.Save()
            End Set
        End Property

        Public WriteOnly Property WriteBoolean(ByVal sName As String) As Boolean
            Set(ByVal value As Boolean)
                WriteString(sName) = value.ToString()
            End Set
        End Property

        Public Sub Remove(ByVal sName As String)
            mParams.Remove(sName)
            If mOwner IsNot Nothing Then mOwner.Save()
        End Sub

        ''' <summary>The parameters as &lt;Root&gt;&lt;add key=".." value=".."/&gt;&lt;/Root&gt;, without an XML declaration.</summary>
        Public Function WriteToXML(ByVal bIndent As Boolean) As String
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.CreateElement(msRootName)
            doc.AppendChild(root)
            WriteAddElements(root)
            Dim settings As New XmlWriterSettings With {.Indent = bIndent, .OmitXmlDeclaration = True}
            Using sw As New StringWriter
                Using xw As XmlWriter = XmlWriter.Create(sw, settings)
                    doc.Save(xw)
                End Using
                Return sw.ToString()
            End Using
        End Function

        Friend Sub ReadAddElements(ByVal parent As XmlElement)
            If parent Is Nothing Then Return
            For Each el As XmlElement In parent.ChildNodes.OfType(Of XmlElement)()
                If el.Name = "add" AndAlso el.HasAttribute("key") Then mParams(el.GetAttribute("key")) = el.GetAttribute("value")
            Next
        End Sub

        ''' <summary>Replaces the &lt;add&gt; children of parent with the parameters.</summary>
        Friend Sub WriteAddElements(ByVal parent As XmlElement)
            For Each el As XmlElement In parent.ChildNodes.OfType(Of XmlElement)().Where(Function(x) x.Name = "add").ToList()
                parent.RemoveChild(el)
            Next
            For Each entry As DictionaryEntry In mParams
                Dim el As XmlElement = parent.OwnerDocument.CreateElement("add")
                el.SetAttribute("key", CStr(entry.Key))
                el.SetAttribute("value", CStr(entry.Value))
                parent.AppendChild(el)
            Next
        End Sub
    End Class

End Namespace
