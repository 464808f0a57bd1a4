' Stand-in for the framework library (Esri.Apf.Common.Security): the current user's name and
' whether the platform counts the user as an administrator.
Imports System.Security.Principal

Namespace Esri.Apf.Common.Security

    Public Class UserUtil

        ''' <summary>"DOMAIN\user" from the environment.</summary>
        Public ReadOnly Property FullCurrentUserName As String
            Get
                Return Environment.UserDomainName & "\" & Environment.UserName
            End Get
        End Property

        ''' <summary>Whether the current principal is in the Administrator role; False when the platform cannot tell.</summary>
        Public ReadOnly Property CurrentUserIsAdministrator As Boolean
            Get
                Try
                    Using identity As WindowsIdentity = WindowsIdentity.GetCurrent()
                        Return New WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator)
                    End Using
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

    End Class

End Namespace
