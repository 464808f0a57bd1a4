' Keeps a list of user roles in an XML file under the install path's Data, resources and Config
' folders, and answers whether the current user is a designer. ReadParams loads the file once per
' instance, and every member that reads calls it first. Designers, RemoveDesigners and WriteParams
' all share those cached parameters. Removals stay in memory until WriteParams saves them.
Imports System
Imports System.IO
Imports Esri.Apf.Windows.WinForms
Imports Esri.Apf.Common.Interop
Imports Esri.Apf.Common.Security
Imports Esri.Apf.Common.Config
Imports Esri.Apf.Common.IO
Imports Esri.Apf.Common.Logging

Public Class TAMUsers
    Private Const msFileName As String = "TaskAssistantUsers.xml"
    Private msUserFile As String = ""
    Private mbReadFile As Boolean
    Private mpParams As ConfigParameters = Nothing
    Private mUserUtil As New UserUtil

    Public Sub New()
        mpParams = Nothing
        Dim regHelper As New TAMRegistryHelper
        Dim installPath As String = regHelper.GetInstallPath
        regHelper = Nothing
        msUserFile = installPath & "\\" & "Data" & "\\" & "resources" & "\\" & "Config" & "\\" & msFileName

        mbReadFile = False
    End Sub
    ''' <summary> Get whether the current user is a designer
    '''</summary>
    Public ReadOnly Property CurrentUserIsDesigner() As Boolean
        Get
            ' If the current user is an administrator, they are a designer
            Dim bIsDesigner As Boolean = mUserUtil.CurrentUserIsAdministrator
            ' Administrators return early, so the file is never read for them.
            If Not bIsDesigner Then
                ' See if the user is a designer
                ReadParams()
                ' When the file does not exist, mpParams stays Nothing and a user who is not an
                ' administrator is never a designer.
                If Not mpParams Is Nothing Then
                    ' Only an entry valued "Designer" counts, as in Designers.
                    If mpParams.ReadString(mUserUtil.FullCurrentUserName) = "Designer" Then
                        bIsDesigner = True
                    End If
                End If
            End If
            Return bIsDesigner
        End Get
    End Property
    ''' <summary> Get the users xml file parameters
    '''</summary>
    Public ReadOnly Property Params() As ConfigParameters
        Get
            ReadParams()
            Return mpParams
        End Get
    End Property
    ''' <summary> Get a collection of designers
    '''</summary>
    Public ReadOnly Property Designers() As Specialized.StringCollection
        Get
            Dim strs As New Specialized.StringCollection
            ReadParams()
            Dim s1 As String
            Dim s2 As String
            If Not mpParams Is Nothing Then
                ' Keys are user names. Only the value "Designer" selects a key: with
                ' "a"="Designer" and "b"="User", the result holds only "a".
                For Each s2 In mpParams.RawParameters.Keys
                    s1 = mpParams.ReadString(s2)
                    If s1 = "Designer" Then
                        strs.Add(s2)
                    End If
                Next
            End If
            Return strs
        End Get
    End Property
    ''' <summary> Remove designers
    '''</summary>
    Public Sub RemoveDesigners()
        ' The names are gathered first so that the parameters are not changed while their keys are
        ' being enumerated. If no file was loaded, the list is empty and the loop does nothing.
        Dim designerList As Specialized.StringCollection = Me.Designers
        For Each designer As String In designerList
            mpParams.Remove(designer)
        Next
        designerList = Nothing
    End Sub
    ''' <summary> Read users xml file
    '''</summary>
    Private Sub ReadParams()
        If mbReadFile Then
            Exit Sub
        End If
        If mpParams Is Nothing Then
            If File.Exists(msUserFile) Then
                mpParams = ConfigParameters.ReadFromXMLFile("Users", msUserFile)
            End If
            ' The flag is set even when the file is missing, so the file is never checked again
            ' for the life of this instance.
            mbReadFile = True
        End If
    End Sub
    ''' <summary> Write users xml file
    '''</summary>
    Public Sub WriteParams()
        Dim strMsg As String
        Dim s As String = ""
        strMsg = ""
        ' A failure to serialize is swallowed, which leaves s empty, so nothing is written and no
        ' exception is raised.
        Try
            If Not mpParams Is Nothing Then
                s = mpParams.WriteToXML(True)
            End If
        Catch e1 As Exception
        End Try
        If s.Length > 0 Then
            Try
                TextFileIO.PutFileAsString(msUserFile, s)
            Catch e1 As Exception
                strMsg = e1.Message
            End Try
        End If
        ' A failed file write is reported after the catch as an ApplicationException carrying the
        ' original message.
        If strMsg.Length > 0 Then Throw New ApplicationException(strMsg)
    End Sub
End Class
