Imports System.DirectoryServices
Imports System.DirectoryServices.Protocols
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text


Module Module1

    ''' <summary>
    ''' Runs the diagnostic from start to finish. It reads the settings, turns the string switches
    ''' into flags and then runs three stages in order: raw TCP reachability, a plain LDAP bind and
    ''' listing, and an LDAPS bind and listing. A user group lookup can follow. Each stage handles
    ''' and prints its own errors, so a failed stage does not stop the later ones. The final ReadKey
    ''' keeps the console window open until a key is pressed.
    ''' </summary>
    Public Sub Main()

        ' The dictionary is case-insensitive, so the keys below match whatever capitalisation the
        ' settings file uses. Reading a key that is missing throws KeyNotFoundException, so every
        ' key read with Settings(...) directly is required.
        Dim Settings As Dictionary(Of String, String) = LoadSettings()
        Dim LDAPServer As String = Settings("adldapssrvaddress")
        ' This key and the next are optional. When they are absent they become empty strings,
        ' which later selects the "list from the server root" path and turns child listing off.
        Dim LDAPSearchDN As String = If(Settings.ContainsKey("ldapsuserssearchdn"), Settings("ldapsuserssearchdn"), String.Empty)
        Dim strListChildDNs As String = If(Settings.ContainsKey("ldaps_listalldns"), Settings("ldaps_listalldns"), String.Empty)
        ' Integer.Parse throws on a blank or non-numeric port value, which ends Main before any
        ' test runs.
        Dim LDAPPort As Integer = Integer.Parse(Settings("ldapsldapport"))
        Dim LDAPSPort As Integer = Integer.Parse(Settings("ldapsldapsport"))
        Dim LDAPSAdminId As String = Settings("ldapsadminid")
        Dim LDAPSAdminPassword As String = Settings("ldapsadminpassword")
        Dim strTestLDAPConnection As String = Settings("ldap_canconnect")
        Dim strTestLDAPSConnection As String = Settings("ldaps_usingdns_canconnect")
        Dim strTestGroupMemberships As String = Settings("ldaps_getgroups")
        Dim LDAPSUserId As String = Settings("ldapsuserid")
        Dim LDAPSPassword As String = Settings("ldapsuserpassword")

        Dim bListChildDNs As Boolean = False
        ' A switch counts as on only when its trimmed value is "true" in any letter case. Any
        ' other value, such as "yes" or "1", leaves the flag False.
        If String.Compare(strListChildDNs.Trim().ToLower(), "true", True) = 0 Then
            bListChildDNs = True
        End If

        Dim bTestLDAPConnection As Boolean = False
        If String.Compare(strTestLDAPConnection.Trim().ToLower(), "true", True) = 0 Then
            bTestLDAPConnection = True
        End If

        Dim bTestLDAPSConnection As Boolean = False
        If String.Compare(strTestLDAPSConnection.Trim().ToLower(), "true", True) = 0 Then
            bTestLDAPSConnection = True
        End If

        Dim bTestGroupMemberships As Boolean = False
        If String.Compare(strTestGroupMemberships.Trim().ToLower(), "true", True) = 0 Then
            bTestGroupMemberships = True
        End If

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Console.WriteLine("------------------------------------")
        Console.WriteLine("Testing Connectivity")
        Console.WriteLine("------------------------------------")

        ' The TCP probe only reports a failure. The LDAP steps below still run afterwards and will
        ' show their own error if the port is closed.
        If bTestLDAPConnection Then
            If (Not TestNetworkConnectivity(LDAPServer, LDAPPort)) Then
                Console.WriteLine("    FAIL: LDAP connection did not work.")
            End If
        End If

        If bTestLDAPSConnection Then
            If (Not TestNetworkConnectivity(LDAPServer, LDAPSPort)) Then
                Console.WriteLine("    FAIL: LDAPS connection using IP address did not work.")
            End If
        End If

        If bTestLDAPConnection Then
            Console.WriteLine("Testing LDAP connection -> Authenticating")
            Console.WriteLine("    Authenticating administrator user")
            Console.WriteLine("")

            TestLDAPConnection(String.Format("LDAP://{0}:{1}", LDAPServer, LDAPPort), LDAPSAdminId, LDAPSAdminPassword)

            ' When no search DN is configured, the code lists the children of the server's default
            ' naming context, recursively if the child switch is on. Otherwise it lists only the
            ' one level under the given DN.
            If String.IsNullOrEmpty(LDAPSearchDN) Then
                ListAllDNs(String.Format("LDAP://{0}:{1}", LDAPServer, LDAPPort), LDAPSAdminId, LDAPSAdminPassword, bListChildDNs)
            Else
                ListLDAPDNs(String.Format("LDAP://{0}:{1}/{2}", LDAPServer, LDAPPort, LDAPSearchDN), LDAPSAdminId, LDAPSAdminPassword)
            End If
        End If

        If bTestLDAPSConnection Then
            Console.WriteLine("Testing LDAPS Connection using DNS -> Authenticating")
            Console.WriteLine("    Authenticating administrator user")
            Console.WriteLine("")

            ' The scheme is written as LDAPS here because TestLDAPSConnection and
            ' ValidateSSLCertificate parse this string with Uri to recover the host and port.
            TestLDAPSConnection(String.Format("LDAPS://{0}:{1}", LDAPServer, LDAPSPort), LDAPSearchDN, LDAPSAdminId, LDAPSAdminPassword)

            If String.IsNullOrEmpty(LDAPSearchDN) Then
                ListAllDNs(String.Format("LDAP://{0}:{1}", LDAPServer, LDAPSPort), LDAPSAdminId, LDAPSAdminPassword, bListChildDNs, AuthenticationTypes.ServerBind Or AuthenticationTypes.SecureSocketsLayer)
            Else
                ListLDAPSDNs(LDAPServer, LDAPSPort, LDAPSearchDN, LDAPSAdminId, LDAPSAdminPassword)
            End If
        End If

        Console.WriteLine("")
        Console.WriteLine("Testing LDAPS connection -> Getting group memberships")
        Console.WriteLine("")

        If bTestGroupMemberships Then
            Dim arraylistLDAPSUserGroups As New ArrayList()
            ' The group lookup binds as the end user rather than the administrator, so the user's
            ' password is checked here as well. Groups collected in the list are printed inside
            ' the call.
            If (Not GetUserGroupsOnAuthentication(LDAPServer, LDAPSPort, LDAPSearchDN, LDAPSUserId, LDAPSPassword, arraylistLDAPSUserGroups)) Then
                Console.WriteLine("    FAIL")
            End If
        End If

        Console.WriteLine("Test complete. Press a key to terminate.")
        Console.ReadKey()
    End Sub
    ''' <summary>
    ''' Builds the settings from an INI-style file placed next to the executable, using one
    ''' key=value pair per line. A missing file throws, which stops Main before any test runs.
    ''' </summary>
    Private Function LoadSettings() As Dictionary(Of String, String)
        Dim strSettingsFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "kkLDAPSTester.ini")

        Dim dictSettings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        If (Not File.Exists(strSettingsFile)) Then
            Throw New Exception("Unable to find [kkLDAPSTester.ini] settings file.")
        End If

        Dim strArray = File.ReadAllLines(strSettingsFile, Encoding.UTF8)
        For i As Integer = 0 To strArray.Length - 1     'Default of For loop will increment by one per iteration...
            Dim sLine As String = strArray(i).Trim()     'Remove all leading and trailing blank spaces

            ' Blank lines, and lines starting with an apostrophe or a semicolon, are skipped after
            ' trimming, so indented comments are ignored too.
            If (String.IsNullOrEmpty(sLine)) Then
                Continue For
            End If

            'Ignore comments (any line starting with the apostrophe or semicolon comment delimiter)
            If (sLine.StartsWith("'")) Then
                Continue For
            End If

            If (sLine.StartsWith(";")) Then
                Continue For
            End If

            ' The limit of 2 splits only at the first "=", so values may contain "=". For example,
            ' "ldapsadminpassword = a=b" gives the key "ldapsadminpassword" and the value "a=b". A
            ' line with no "=" yields one part and is skipped.
            Dim KeyValue As String() = sLine.Split(New Char() {"="c}, 2, StringSplitOptions.None)        'Key and the Value should be delimited by "="
            If (KeyValue.Length <> 2) Then
                Continue For
            End If

            Dim strKey As String = KeyValue(0).Trim()
            Dim strValue As String = KeyValue(1).Trim()
            ' The indexer assignment means a key that appears again later in the file replaces the
            ' earlier value instead of throwing.
            dictSettings(strKey) = strValue
        Next

        Return dictSettings
    End Function
    ''' <summary>
    ''' Checks only that a TCP connection to host:port can be opened within two seconds. No LDAP
    ''' traffic is exchanged, so True says nothing about credentials or TLS.
    ''' </summary>
    Private Function TestNetworkConnectivity(ByVal hostname As String, ByVal port As Integer) As Boolean

        Try
            Console.WriteLine(vbCrLf & String.Format("[Connection attempt, LDAPServer:{0}, Port:{1}]", hostname, port))

            Using client As New TcpClient()

                client.SendTimeout = 2000
                client.ReceiveTimeout = 2000

                ' Wait returns False when the connect is still pending after 2000 ms. A refused
                ' connection or a DNS failure instead makes Wait throw an AggregateException,
                ' which the Catch below turns into False.
                If (client.ConnectAsync(hostname, port).Wait(2000)) Then
                    Console.WriteLine("    Network connection succeeded.")
                    Return True
                End If

                Console.WriteLine("    Network connection timed out.")
                Return False

            End Using

        Catch exComm As Exception

            Console.WriteLine(String.Format("Network problem. Exception: {0}", exComm.ToString()))
            Return False

        End Try
    End Function
    Private Sub TestLDAPConnection(ByVal server As String, ByVal username As String, ByVal password As String)

        Try
            Console.WriteLine(vbCrLf & String.Format("[Connection attempt, LDAPServer:{0}]", server))

            Using entry As New DirectoryEntry(server)
                entry.Username = username
                entry.Password = password

                entry.AuthenticationType = AuthenticationTypes.ServerBind

                Console.WriteLine("    Binding")
                ' DirectoryEntry binds lazily. Reading NativeObject forces the bind now, so bad
                ' credentials or an unreachable server raise an exception at this point rather
                ' than during the search.
                Dim nativeObject As Object = entry.NativeObject
                Console.WriteLine("    LDAP bind succeeded.")

                Console.WriteLine("    Getting child entries")

                '## Search the child objects of the domain for users and groups.
                Using searcher As New DirectorySearcher(entry)
                    searcher.Filter = "(objectClass=*)"

                    searcher.SearchScope = DirectoryServices.SearchScope.OneLevel   'Searches only the child entries in the container

                    ' A non-zero PageSize makes the searcher use paged results. Containers with
                    ' more children than the server's per-request size limit are then still
                    ' returned in full.
                    searcher.PageSize = 1000

                    Using results As SearchResultCollection = searcher.FindAll()

                        Console.WriteLine("        Connection succeeded.")

                        '## Show child entries
                        For Each result As SearchResult In results
                            ' Without PropertiesToLoad the searcher returns every attribute, so
                            ' distinguishedname is present for each entry. Only its first value is
                            ' printed.
                            Console.WriteLine(String.Format("        Group: {0}", result.Properties("distinguishedname")(0)))
                        Next
                    End Using

                End Using

            End Using

        Catch ex As Exception
            DisplayDetailedError("LDAP", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Checks LDAPS in three steps: a separate TLS handshake to report the server certificate, a
    ''' Basic bind over SSL with System.DirectoryServices.Protocols, and then a one-level search
    ''' under baseDN. Bind failures and search failures are caught and reported separately.
    ''' </summary>
    Private Sub TestLDAPSConnection(ByVal server As String, ByVal baseDN As String, ByVal username As String, ByVal password As String)

        Try
            Console.WriteLine(vbCrLf & String.Format("[Connection attempt, LDAPServer:{0}]", server))

            Dim sDomain As String = String.Format("LDAP://{0}", New Uri(server).Host)

            Console.WriteLine(String.Format("    Binding to    [{0}]", sDomain))
            Console.WriteLine("    Validating server certificate")
            ' ValidateSSLCertificate catches its own exceptions, so a failed handshake here is
            ' printed and the bind below is still attempted.
            ValidateSSLCertificate(server)
            Console.WriteLine("    Creating LDAPS connection")

            Using ldapConnection As LdapConnection = New LdapConnection(New LdapDirectoryIdentifier(New Uri(server).Host, New Uri(server).Port))

                ldapConnection.AuthType = AuthType.Basic
                ldapConnection.SessionOptions.SecureSocketLayer = True
                ldapConnection.Credential = New NetworkCredential(username, password)

                Console.WriteLine("    Connecting")
                ' An explicit Bind makes credential or TLS failures surface here as an
                ' LdapException, which is handled by the outer Catch rather than the search Catch.
                ldapConnection.Bind()

                Console.WriteLine("    LDAPS Connection succeeded.")
                Console.WriteLine("    Getting child entries of the base DN")

                ' The search returns only distinguishedName for each direct child of baseDN, which
                ' keeps responses small.
                Dim request As New SearchRequest(baseDN, "(objectClass=*)", Protocols.SearchScope.OneLevel, New String() {"distinguishedName"})

                Try
                    ' SendRequest throws DirectoryOperationException when the server returns a
                    ' non-success result, for example when baseDN does not exist. That is handled
                    ' by the inner Catch while the connection stays in use.
                    Dim response As SearchResponse = CType(ldapConnection.SendRequest(request), SearchResponse)

                    If response.Entries.Count > 0 Then

                        Console.WriteLine("        Connection succeeded.")

                        '## Show child entries
                        For Each entry As SearchResultEntry In response.Entries
                            Console.WriteLine(String.Format("        Group: {0}", entry.Attributes("distinguishedName")(0)))
                        Next

                    Else
                        Console.WriteLine("No error")
                    End If


                Catch exOperation As DirectoryOperationException
                    Console.WriteLine("Error")
                    Console.WriteLine(String.Format("    Exception: {0}", exOperation.ToString()))
                    ' Response can be Nothing on this exception. The null-conditional operator
                    ' together with If(...) then prints "(none)" instead of throwing inside the
                    ' handler.
                    Console.WriteLine(String.Format("        Response.ErrorMessage: {0}", If(exOperation.Response?.ErrorMessage, "(none)")))
                    Console.WriteLine(String.Format("        Response.MatchedDN: {0}", If(exOperation.Response?.MatchedDN, "(none)")))

                End Try

            End Using

        Catch le As LdapException
            ' LdapException carries the client-side LDAP error code, which is printed alongside
            ' the full exception text.
            Console.WriteLine("Error - LDAPS problem")
            Console.WriteLine(String.Format("        Error Code: {0}, ErrorMessage: {1}", le.ErrorCode, le.ToString()))

        Catch ex As Exception
            DisplayDetailedError("LDAPS", ex)
        End Try
    End Sub

    Private Sub ListLDAPDNs(ByVal server As String, ByVal username As String, ByVal password As String)

        Try
            Using entry As New DirectoryEntry(server)
                entry.Username = username
                entry.Password = password

                entry.AuthenticationType = AuthenticationTypes.ServerBind

                '## Search the child objects of the domain for users and groups.
                Using searcher As New DirectorySearcher(entry)
                    searcher.Filter = "(objectClass=*)"

                    searcher.SearchScope = DirectoryServices.SearchScope.OneLevel   'Searches only the child entries in the container

                    Console.WriteLine("    Binding to")
                    Console.WriteLine("        " & server)
                    Console.WriteLine("    Getting child entries")

                    Using results As SearchResultCollection = searcher.FindAll()

                        For Each result As SearchResult In results
                            ' result.Path is the full ADsPath, including the server and port of
                            ' the parent entry, not just the distinguished name.
                            Console.WriteLine(String.Format("    Group: {0}", result.Path))
                        Next
                    End Using

                End Using

            End Using

        Catch ex As Exception
            Console.WriteLine("LDAP problem: " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Lists the direct children of baseDN over LDAPS using a fresh connection. It does not call
    ''' ValidateSSLCertificate.
    ''' </summary>
    Private Sub ListLDAPSDNs(ByVal server As String, ByVal port As Integer, ByVal baseDN As String, ByVal username As String, ByVal password As String)

        Try
            '## Setting up a secure connection using LdapConnection
            '##   https://msdn.microsoft.com/en-us/library/ms180936(v=vs.80).aspx

            Using ldapConnection As LdapConnection = New LdapConnection(New LdapDirectoryIdentifier(server, port))

                ldapConnection.AuthType = AuthType.Basic
                ldapConnection.SessionOptions.SecureSocketLayer = True
                ldapConnection.Credential = New NetworkCredential(username, password)

                Console.WriteLine("Testing LDAPS -> Getting child entries")
                Console.WriteLine("        " & baseDN)

                Dim request As New SearchRequest(baseDN, "(objectClass=*)", Protocols.SearchScope.OneLevel, New String() {"distinguishedName"})

                ' No explicit Bind is made. The connection binds with the Credential set above
                ' when this first request is sent, so credential errors and search errors both
                ' reach the single Catch.
                Dim response As SearchResponse = CType(ldapConnection.SendRequest(request), SearchResponse)

                Console.WriteLine("")

                For Each entry As SearchResultEntry In response.Entries
                    Console.WriteLine(String.Format("    Group: {0}", entry.Attributes("distinguishedName")(0)))
                Next

            End Using

        Catch ex As Exception
            Console.WriteLine("LDAPS problem: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Lists the direct children of the bound object and prints each ADsPath. When bShowChild is
    ''' True it walks every branch below them through ListChildDNs. authType defaults to ServerBind
    ''' for plain LDAP; Main passes ServerBind Or SecureSocketsLayer for the LDAPS port.
    ''' </summary>
    Private Sub ListAllDNs(ByVal server As String, ByVal username As String, ByVal password As String, ByVal bShowChild As Boolean, Optional ByVal authType As AuthenticationTypes = AuthenticationTypes.ServerBind)

        Try
            Using entry As New DirectoryEntry(server)
                entry.Username = username
                entry.Password = password

                entry.AuthenticationType = authType

                '## Search the child objects of the domain for users and groups.
                Using searcher As New DirectorySearcher(entry)
                    searcher.Filter = "(objectClass=*)"

                    searcher.SearchScope = DirectoryServices.SearchScope.OneLevel   'Searches only the child entries in the container

                    Console.WriteLine("    Listing DNs")

                    Using results As SearchResultCollection = searcher.FindAll()

                        For Each result As SearchResult In results
                            Console.WriteLine(String.Format("    Group: {0}", result.Path))

                            If bShowChild Then
                                ' The child's ADsPath already names the same server and port, so
                                ' passing the same credentials and authType keeps the whole walk
                                ' on one protocol.
                                ListChildDNs(result.Path, username, password, authType)
                            End If

                        Next
                    End Using

                End Using

            End Using

        Catch ex As Exception
            Console.WriteLine("LDAP problem: " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Depth-first listing. It prints each direct child of parentDN and then recurses into it,
    ''' stopping at entries whose search returns no children.
    ''' </summary>
    Private Sub ListChildDNs(ByVal parentDN As String, ByVal username As String, ByVal password As String, ByVal authType As AuthenticationTypes)

        Try
            Using entry As New DirectoryEntry(parentDN)
                entry.Username = username
                entry.Password = password

                entry.AuthenticationType = authType

                '## Search the child objects of the domain for users and groups.
                Using searcher As New DirectorySearcher(entry)
                    searcher.Filter = "(objectClass=*)"

                    searcher.SearchScope = DirectoryServices.SearchScope.OneLevel   'Searches only the child entries in the container

                    Using results As SearchResultCollection = searcher.FindAll()

                        For Each result As SearchResult In results
                            Console.WriteLine(String.Format("    Groups: {0}", result.Path))

                            ' Each level has its own Try, so an error in one branch is printed and
                            ' the loop continues with the next sibling.
                            ListChildDNs(result.Path, username, password, authType)

                        Next
                    End Using

                End Using

            End Using

        Catch ex As Exception
            Console.WriteLine("LDAP problem: " & ex.ToString())
        End Try

    End Sub

    Private Function ValidateCertificate(ByVal conn As LdapConnection, ByVal certificate As X509Certificate) As Boolean
        Console.WriteLine("    Skipping server certificate validation.")

        Return True
    End Function
    ''' <summary>
    ''' Opens a raw TLS session to the LDAPS host and port and prints the issuer, subject and expiry
    ''' of the certificate the server presents. The outcome is decided by
    ''' ValidateCertificateCallback during the handshake.
    ''' </summary>
    Private Sub ValidateSSLCertificate(ByVal server As String)
        Try
            Dim srvUri As Uri = New Uri(server.Replace("LDAPS://", "https://"))

            Using client As New TcpClient(srvUri.Host, srvUri.Port)
                ' Passing True for leaveInnerStreamOpen leaves the network stream to the enclosing
                ' TcpClient, whose Using block closes it afterwards.
                Using stream As New SslStream(client.GetStream(), True, New RemoteCertificateValidationCallback(AddressOf ValidateCertificateCallback))

                    ' The host name passed here is the target name the certificate is checked
                    ' against. Policy errors found in the check are handed to the callback, and
                    ' the handshake fails if the callback returns False.
                    stream.AuthenticateAsClient(srvUri.Host)

                    'Get the peer's raw certificate
                    Dim cert As X509Certificate = stream.RemoteCertificate

                    If (cert IsNot Nothing) Then
                        'If you get this far, then the AuthenticateAsClient() call succeeded and 
                        'you can examine the state of the X509Certificate to determine if you
                        'want to allow it as valid.
                        Console.WriteLine("SSL negotiation succeeded.")

                        Console.WriteLine(String.Format("    Certificate Issuer ->  {0}", cert.Issuer))
                        Console.WriteLine(String.Format("    Certificate Subject -> {0}", cert.Subject))

                        ' GetExpirationDateString formats the date in local time using the current
                        ' culture, so DateTime.Parse under the same culture reads it back to the
                        ' same value.
                        Dim dtExpirationDate As DateTime = DateTime.Parse(cert.GetExpirationDateString())
                        Console.WriteLine(String.Format("    Certificate Expiration date: {0}", dtExpirationDate))

                    Else
                        Console.WriteLine("SSL negotiation failed? Dont have a certificate yet? No AuthenticateAsClient() performed.")
                    End If

                End Using
            End Using

        Catch ex As Exception
            Console.WriteLine("    SSL problem: " & ex.ToString())
        End Try
    End Sub
    Private Function ValidateCertificateCallback(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal policyErrors As SslPolicyErrors) As Boolean
        If policyErrors = SslPolicyErrors.None Then
            Console.WriteLine("    Skipping server certificate validation.")

            Return True
        End If

        Console.WriteLine(String.Format("    Ignoring certificate validation. Accepting certificate, if you can read the message. {0}", policyErrors))

        Return True
    End Function
    Private Sub DisplayDirectoryInfo(ByVal result As SearchResult)
        Try
            Console.WriteLine("Fetching properties")

            For Each sProp As Object In result.Properties.PropertyNames

                '## Print the values of each attribute in the collection
                Console.WriteLine(String.Format("    {0}: {1}", sProp, String.Join(", ", result.Properties(sProp.ToString()).Cast(Of Object)())))

            Next

        Catch ex As Exception
            Console.WriteLine("LDAP problem: " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Prints one exception in a fixed layout: the type, the message and the HResult, plus one
    ''' level of inner exception. Deeper inner exceptions appear only inside the ToString text.
    ''' </summary>
    Private Sub DisplayDetailedError(connectionType As String, ex As Exception)
        Console.WriteLine(String.Format("Error - {0} problem", connectionType))
        Console.WriteLine(String.Format("    Exception: {0}", ex.ToString()))
        Console.WriteLine(String.Format("    Exception Type: {0}", ex.GetType().FullName))
        Console.WriteLine(String.Format("    Error Details: {0}", ex.Message))
        ' Only COMException, which DirectoryEntry binds and searches raise, gets an HResult. It is
        ' printed as eight hex digits, so an ErrorCode of -1 shows as "FFFFFFFF".
        Dim hResultValue As String = If(TypeOf ex Is COMException, CType(ex, COMException).ErrorCode.ToString("X8"), "(none)")
        Console.WriteLine(String.Format("    HResult: {0}", hResultValue))
        If ex.InnerException IsNot Nothing Then
            Console.WriteLine("    InnerException:")
            Console.WriteLine(String.Format("        Exception: {0}", ex.InnerException.ToString()))
            Console.WriteLine(String.Format("        Exception Type: {0}", ex.InnerException.GetType().FullName))
            Console.WriteLine(String.Format("        Error Details: {0}", ex.InnerException.Message))
        End If
        Console.WriteLine(String.Format("    Source: {0}", ex.Source))    'Thrower
    End Sub
    ''' <summary>
    ''' Checks the user's password with one bind, then opens a second connection as the
    ''' administrator to look up the user and return the short names of the user's groups. The
    ''' return value reflects only whether the user's bind succeeded.
    ''' </summary>
    Public Function AuthenticateUserAndRetrieveGroups(ByVal ldapServer As String, ByVal ldapPort As Integer, ByVal baseDN As String, ByVal ldapUserId As String, ByVal ldapPassword As String, ByVal adminUserId As String, ByVal adminPassword As String, ByRef arraylistLDAPSUserGroups As ArrayList) As Boolean
        Dim bIsAuthenticated As Boolean = False

        ' The ByRef list is emptied first, so the caller sees only groups from this call. If an
        ' exception occurs partway through the group loop, the list holds just the groups added
        ' before it.
        arraylistLDAPSUserGroups.Clear()

        Try
            ' The filter is taken from the first comma-separated part of the user id. For
            ' "CN=svc01,OU=Staff,DC=example,DC=com" that gives "CN=svc01", which is later searched
            ' as "(CN=svc01)".
            Dim sEndUser As String = ldapUserId.Split(New Char() {","c})(0)
            ' The two False arguments mean the server name is not treated as fully qualified and
            ' that TCP is used, not connectionless UDP. The same identifier is reused by both
            ' connections below.
            Dim directoryid As New LdapDirectoryIdentifier(ldapServer, ldapPort, False, False)

            Using ldapConnection As LdapConnection = New LdapConnection(directoryid)

                ldapConnection.AuthType = AuthType.Basic
                ldapConnection.SessionOptions.SecureSocketLayer = True
                ldapConnection.Credential = New NetworkCredential(ldapUserId, ldapPassword)

                Console.WriteLine("---- Authenticating user ----")
                ldapConnection.Bind()

                Console.WriteLine("    Successfully authenticated user: " & ldapUserId)
                ' The flag is set right after a successful bind. A later failure in the admin
                ' search still leaves it True, while a failed bind throws first and leaves it
                ' False.
                bIsAuthenticated = True
            End Using
            ' This second connection runs the search under the administrator credentials, so the
            ' lookup does not depend on what the end user is allowed to read.
            Using ldapConnection As LdapConnection = New LdapConnection(directoryid)

                ldapConnection.AuthType = AuthType.Basic
                ldapConnection.SessionOptions.SecureSocketLayer = True
                ldapConnection.Credential = New NetworkCredential(adminUserId, adminPassword)

                Console.WriteLine("---- Searching for user's groups ----")
                ldapConnection.Bind()
                Console.WriteLine("    Searching for the user")

                ' A Subtree scope searches everything below baseDN. Only distinguishedName and
                ' memberOf are requested.
                Dim request As New SearchRequest(baseDN, String.Format("({0})", sEndUser), Protocols.SearchScope.Subtree, New String() {"distinguishedName", "memberOf"})
                Dim response As SearchResponse = CType(ldapConnection.SendRequest(request), SearchResponse)

                If (response.Entries.Count > 0) Then
                    ' Only the first match is used, even when the filter matches several entries.
                    Dim sEntry As SearchResultEntry = response.Entries.Item(0)
                    Console.WriteLine("    Entry: " & sEntry.DistinguishedName)

                    Console.WriteLine("    ---------- search results ----------")
                    For Each sAttrName As String In sEntry.Attributes.AttributeNames
                        Console.WriteLine(String.Format("        {0}: {1}", sAttrName, String.Join(", ", sEntry.Attributes(sAttrName).GetValues(GetType(String)))))
                    Next

                    If sEntry.Attributes.Contains("memberOf") Then
                        Dim arrGroups As Object() = sEntry.Attributes("memberOf").GetValues(GetType(String))
                        For i As Integer = 0 To arrGroups.Length - 1
                            Dim sGroup As String = CStr(arrGroups(i))
                            ' The first RDN value is kept. "CN=Sales,OU=Groups,DC=example,DC=com"
                            ' splits on commas to "CN=Sales", and splitting that at the first "="
                            ' gives "Sales".
                            Dim strGroup As String = sGroup.Split(New Char() {","c})(0).Split(New Char() {"="c}, 2)(1)
                            arraylistLDAPSUserGroups.Add(strGroup)
                        Next
                        Console.WriteLine("List of user groups: " & String.Join(",", arraylistLDAPSUserGroups.ToArray()) & "    |    sEndUser=" & sEndUser)
                    Else
                        Console.WriteLine("    The user has no group memberships.")
                    End If

                Else
                    Console.WriteLine("We did not find that user")
                End If

            End Using

        Catch exLDAP As LdapException
            Console.WriteLine("LDAPS problem: " & exLDAP.ToString())

        Catch exGen As Exception
            Console.WriteLine("General problem: " & exGen.ToString())

        End Try

        If bIsAuthenticated Then
            Console.WriteLine("The user is authenticated.")

            For Each sGroup As String In arraylistLDAPSUserGroups
                Console.WriteLine("User has group: " & sGroup)
            Next

        End If

        ' False means only that the user's bind did not succeed. An empty group list with True can
        ' mean either no memberships or a failed search.
        Return bIsAuthenticated
    End Function
    ''' <summary>
    ''' Binds as the end user and then, on the same connection and under the user's own rights,
    ''' searches for that user's entry and collects the short names of its groups. The return value
    ''' reflects only the bind.
    ''' </summary>
    Public Function GetUserGroupsOnAuthentication(ByVal ldapServer As String, ByVal ldapPort As Integer, ByVal baseDN As String, ByVal ldapUserId As String, ByVal ldapPassword As String, ByRef arraylistLDAPSUserGroups As ArrayList) As Boolean
        Dim bIsAuthenticated As Boolean = False

        arraylistLDAPSUserGroups.Clear()

        Try
            Dim sEndUser As String = ldapUserId.Split(New Char() {","c})(0)
            Dim directoryid As New LdapDirectoryIdentifier(ldapServer, ldapPort, False, False)

            Using ldapConnection As LdapConnection = New LdapConnection(directoryid)

                ldapConnection.AuthType = AuthType.Basic
                ldapConnection.SessionOptions.SecureSocketLayer = True
                ldapConnection.Credential = New NetworkCredential(ldapUserId, ldapPassword)

                Console.WriteLine("---- Authenticate ----")
                ldapConnection.Bind()

                Console.WriteLine("    Successfully authenticated user: " & ldapUserId)
                ' The flag is set before the search, so a search failure is printed but the method
                ' still returns True.
                bIsAuthenticated = True

                ' The filter comes from the first comma-separated part of ldapUserId, as in
                ' AuthenticateUserAndRetrieveGroups. When Main's search DN is empty, baseDN here
                ' is empty too.
                Dim request As New SearchRequest(baseDN, String.Format("({0})", sEndUser), Protocols.SearchScope.Subtree, New String() {"distinguishedName", "memberOf"})
                Dim response As SearchResponse = CType(ldapConnection.SendRequest(request), SearchResponse)

                If (response.Entries.Count > 0) Then
                    Dim sEntry As SearchResultEntry = response.Entries.Item(0)
                    Console.WriteLine("    Entry: " & sEntry.DistinguishedName)

                    Console.WriteLine("    ---------- search results for " & sEndUser)
                    For Each sAttrName As String In sEntry.Attributes.AttributeNames
                        Console.WriteLine(String.Format("        {0}: {1}", sAttrName, String.Join(", ", sEntry.Attributes(sAttrName).GetValues(GetType(String)))))
                    Next

                    If sEntry.Attributes.Contains("memberOf") Then
                        Dim arrGroups As Object() = sEntry.Attributes("memberOf").GetValues(GetType(String))
                        For i As Integer = 0 To arrGroups.Length - 1
                            Dim sGroup As String = CStr(arrGroups(i))
                            ' For example, "CN=Sales,OU=Groups,DC=example,DC=com" gives "Sales",
                            ' the value of the first RDN.
                            Dim strGroup As String = sGroup.Split(New Char() {","c})(0).Split(New Char() {"="c}, 2)(1)
                            arraylistLDAPSUserGroups.Add(strGroup)
                        Next
                        Console.WriteLine("List of user groups: " & String.Join(",", arraylistLDAPSUserGroups.ToArray()) & "    |    sEndUser=" & sEndUser)
                    Else
                        Console.WriteLine("    The user has no group memberships.")
                    End If

                Else
                    Console.WriteLine("We did not find that user")
                End If

            End Using

        Catch exLDAP As LdapException
            Console.WriteLine("LDAPS problem: " & exLDAP.ToString())

        Catch exGen As Exception
            Console.WriteLine("General problem: " & exGen.ToString())

        End Try

        If bIsAuthenticated Then
            For Each sGroup As String In arraylistLDAPSUserGroups
                Console.WriteLine("User has group: " & sGroup)
            Next
        End If

        ' The list was filled through ByRef. It is empty whenever the bind failed, the user was
        ' not found, or the entry had no memberOf attribute.
        Return bIsAuthenticated
    End Function

End Module
