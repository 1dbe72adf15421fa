'## Stand-in for Windows' System.DirectoryServices (ADSI), which throws PlatformNotSupportedException off Windows.
'## It holds only the members that kkLDAPSTester calls and hands the LDAP work on to System.DirectoryServices.Protocols.

Public Enum AuthenticationTypes
    SecureSocketsLayer = 2
    ServerBind = 512
End Enum

Public Enum SearchScope
    OneLevel = 1
End Enum

'## An object of the directory, named by an ADsPath: "LDAP://host:port/DN"; the SecureSocketsLayer flag binds over SSL.
'## Without a DN the path stands for the server's naming context.
Public Class DirectoryEntry
    Implements IDisposable

    Public Property Username As String
    Public Property Password As String
    Public Property AuthenticationType As AuthenticationTypes

    Private ReadOnly sScheme As String
    Private ReadOnly sServer As String
    Private sDN As String
    Private ldapConnection As LdapConnection

    Public Sub New(ByVal path As String)
        Dim intSchemeEnd As Integer = path.IndexOf("://")
        sScheme = path.Substring(0, intSchemeEnd)

        Dim sRest As String = path.Substring(intSchemeEnd + 3)
        Dim intSlash As Integer = sRest.IndexOf("/"c)
        If intSlash < 0 Then
            sServer = sRest
        Else
            sServer = sRest.Substring(0, intSlash)
            sDN = sRest.Substring(intSlash + 1)
        End If
    End Sub

    '## Binds with Username and Password (simple bind, LDAP version 3) and returns the bound connection.
    '## A path of any provider but LDAP fails, as ADSI has no other for a directory server.
    Public ReadOnly Property NativeObject As Object
        Get
            If ldapConnection Is Nothing Then
                If String.Compare(sScheme, "LDAP", True) <> 0 Then
                    Throw New COMException(String.Format("Unknown provider in the path: {0}", sScheme), &H80005000)
                End If
                Dim bSSL As Boolean = (AuthenticationType And AuthenticationTypes.SecureSocketsLayer) <> 0
                Dim hostPort As String() = sServer.Split(":"c)
                Dim intPort As Integer = If(hostPort.Length > 1, Integer.Parse(hostPort(1)), If(bSSL, 636, 389))

                Dim conn As New LdapConnection(New LdapDirectoryIdentifier(hostPort(0), intPort))
                conn.AuthType = AuthType.Basic
                conn.SessionOptions.ProtocolVersion = 3
                conn.SessionOptions.SecureSocketLayer = bSSL
                conn.Credential = New NetworkCredential(Username, Password)

                Try
                    conn.Bind()
                Catch ex As DirectoryException
                    conn.Dispose()
                    Throw New COMException(ex.Message, ex)
                End Try
                ldapConnection = conn
            End If
            Return ldapConnection
        End Get
    End Property

    '## The entry's DN; for a path without one, the naming context of the server's root DSE.
    Friend Function DistinguishedName() As String
        If String.IsNullOrEmpty(sDN) Then
            Dim request As New SearchRequest("", "(objectClass=*)", Protocols.SearchScope.Base, "defaultNamingContext", "namingContexts")
            Dim rootDSE As SearchResultEntry = CType(Send(request), SearchResponse).Entries(0)
            Dim sName As String = If(rootDSE.Attributes.Contains("defaultNamingContext"), "defaultNamingContext", "namingContexts")
            sDN = CStr(rootDSE.Attributes(sName)(0))
        End If
        Return sDN
    End Function

    '## The ADsPath of another entry on the same server.
    Friend Function PathOf(ByVal dn As String) As String
        Return String.Format("{0}://{1}/{2}", sScheme, sServer, dn)
    End Function

    Friend Function Send(ByVal request As DirectoryRequest) As DirectoryResponse
        Dim conn As LdapConnection = CType(NativeObject, LdapConnection)
        Try
            Return conn.SendRequest(request)
        Catch ex As DirectoryException
            Throw New COMException(ex.Message, ex)
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ldapConnection?.Dispose()
        ldapConnection = Nothing
    End Sub
End Class
