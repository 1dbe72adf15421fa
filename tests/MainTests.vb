'## Runs the program's Main as a child process against the stand-in server (stubs/ldap/start.sh), with LDAPTLS_CACERT set.
'## Each test writes kkLDAPSTester.ini beside the program from the shipped one, with some keys changed.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests share one ini file beside the program, so they must run one at a time; the assembly
''' attribute above turns off parallel test runs.
''' </summary>
Public Class MainTests

    Private Shared ReadOnly sProgramFolder As String = AppContext.BaseDirectory
    Private Shared ReadOnly sIniFile As String = Path.Combine(sProgramFolder, "kkLDAPSTester.ini")
    ''' <summary>
    ''' Read once when the class loads, so expected ports, users and passwords follow whatever the
    ''' shipped ini holds.
    ''' </summary>
    Private Shared ReadOnly shippedLines As String() = File.ReadAllLines(Path.Combine(sProgramFolder, "shipped.ini"))

    Private Shared Function Shipped(ByVal sKey As String) As String
        ' Takes the text after the first "key=" line, so a line ldapsldapport=389 gives "389";
        ' First throws if no line starts with that key.
        Return shippedLines.First(Function(l) l.StartsWith(sKey & "=")).Substring(sKey.Length + 1)
    End Function

    '## Writes the ini with the given key=value changes (the three tests false unless named) and returns what Main prints.
    Private Shared Function RunMain(ParamArray changes As String()) As String
        ' Every run starts with all three tests off, so each test turns on only the ones it names.
        Dim dictChanges As New Dictionary(Of String, String)
        For Each sKey In {"ldap_canconnect", "ldaps_usingdns_canconnect", "ldaps_getgroups"}
            dictChanges(sKey) = "false"
        Next
        For Each sChange In changes
            ' Splitting into at most two parts keeps later '=' signs in the value, so
            ' "ldapsuserssearchdn=ou=Users,dc=example,dc=com" keeps the whole DN, and
            ' "ldapsuserssearchdn=" gives an empty value.
            Dim kv = sChange.Split(New Char() {"="c}, 2)
            dictChanges(kv(0)) = kv(1)
        Next
        Dim lines As New List(Of String)
        For Each sLine In shippedLines
            ' Lines without '=' are copied unchanged, and only keys already in the shipped file
            ' are replaced, so a change for any other key has no effect.
            Dim sKey = sLine.Split("="c)(0)
            lines.Add(If(sLine.Contains("="c) AndAlso dictChanges.ContainsKey(sKey), sKey & "=" & dictChanges(sKey), sLine))
        Next
        File.WriteAllLines(sIniFile, lines)
        Return RunProgram()
    End Function

    Private Shared Function RunProgram() As String
        ' Starts the built program through the dotnet host, in the same folder as the ini it
        ' reads.
        Dim info As New ProcessStartInfo("dotnet", Path.Combine(sProgramFolder, "kkLDAPSTester.dll"))
        ' With input redirected, any read from the console gets the end of the stream instead of
        ' waiting on a terminal.
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using proc As Process = Process.Start(info)
            ' Error output is read in the background while standard output is read to its end, so
            ' neither pipe can fill and block the child process; the error text is appended after
            ' the output.
            Dim errTask = proc.StandardError.ReadToEndAsync()
            Dim sOutput As String = proc.StandardOutput.ReadToEnd()
            Assert.True(proc.WaitForExit(60000), "the program did not end")
            Return sOutput & errTask.Result
        End Using
    End Function

    <Fact>
    Public Sub MissingSettingsFileStopsTheProgram()
        ' No ini is written here, unlike RunMain, so the program finds no settings file.
        File.Delete(sIniFile)
        Assert.Contains("Unable to find [kkLDAPSTester.ini] settings file.", RunProgram())
    End Sub

    <Fact>
    Public Sub ConnectivityReportsBothPortsAndAClosedOne()
        Dim sOutput = RunMain("ldap_canconnect=true", "ldaps_usingdns_canconnect=true")
        Assert.Contains(String.Format("Port:{0}]{1}    Network connection succeeded.", Shipped("ldapsldapport"), Environment.NewLine), sOutput)
        Assert.Contains(String.Format("Port:{0}]{1}    Network connection succeeded.", Shipped("ldapsldapsport"), Environment.NewLine), sOutput)
        Assert.DoesNotContain("FAIL", sOutput)

        ' Port 1 is taken to have no listener, so the plain LDAP connection must fail.
        Assert.Contains("FAIL: LDAP connection did not work.", RunMain("ldap_canconnect=true", "ldapsldapport=1"))
    End Sub

    <Fact>
    Public Sub LdapBindListsTheChildrenOfTheBase()
        ' The search base points at ou=Users, so ou=Groups shows only as a bare DN line and never
        ' as a full path among the children listed.
        Dim sOutput = RunMain("ldap_canconnect=true", "ldapsuserssearchdn=ou=Users,dc=example,dc=com")
        Dim sServer = String.Format("LDAP://127.0.0.1:{0}/", Shipped("ldapsldapport"))
        Assert.Contains("LDAP bind succeeded.", sOutput)
        Assert.Contains("        Group: ou=Users,dc=example,dc=com", sOutput)
        Assert.Contains("        Group: ou=Groups,dc=example,dc=com", sOutput)
        Assert.Contains("    Group: " & sServer & "cn=John Smith,ou=Users,dc=example,dc=com", sOutput)
        Assert.DoesNotContain("    Group: " & sServer & "ou=Groups,dc=example,dc=com", sOutput)
    End Sub

    <Fact>
    Public Sub ListAllDNsShowsChildrenOverLdapAndLdaps()
        ' An empty search DN makes DirectoryEntry fall back to the naming context from the root
        ' DSE; the listing is then checked on both ports.
        Dim sOutput = RunMain("ldap_canconnect=true", "ldaps_usingdns_canconnect=true", "ldapsuserssearchdn=", "ldaps_listalldns=true")
        Assert.DoesNotContain("problem", sOutput)
        For Each sServer In {"LDAP://127.0.0.1:" & Shipped("ldapsldapport"), "LDAP://127.0.0.1:" & Shipped("ldapsldapsport")}
            Assert.Contains("    Group: " & sServer & "/ou=Users,dc=example,dc=com", sOutput)
            Assert.Contains("    Groups: " & sServer & "/cn=John Smith,ou=Users,dc=example,dc=com", sOutput)
            Assert.Contains("    Groups: " & sServer & "/cn=Staff,ou=Groups,dc=example,dc=com", sOutput)
        Next
    End Sub

    <Fact>
    Public Sub WrongAdministratorPasswordIsReportedAsLdapProblem()
        ' A wrong administrator password fails the bind; the program prints the HResult and the
        ' LDAP library's message, which is carried through the COMException.
        Dim sOutput = RunMain("ldap_canconnect=true", "ldapsadminpassword=wrong")
        Assert.Contains("Error - LDAP problem", sOutput)
        Assert.Contains("    HResult: ", sOutput)
        Assert.Contains("The supplied credential is invalid.", sOutput)
        Assert.DoesNotContain("LDAP bind succeeded.", sOutput)
    End Sub

    <Fact>
    Public Sub LdapsShowsTheCertificateBindsAndListsTheChildren()
        Dim sOutput = RunMain("ldaps_usingdns_canconnect=true")
        Assert.Contains("SSL negotiation succeeded.", sOutput)
        Assert.Contains("    Certificate Subject -> CN=127.0.0.1", sOutput)
        Assert.Contains("LDAPS Connection succeeded.", sOutput)
        Assert.Contains("        Group: ou=Users,dc=example,dc=com", sOutput)
        Assert.Contains("Testing LDAPS -> Getting child entries", sOutput)
        Assert.Contains("    Group: ou=Groups,dc=example,dc=com", sOutput)
        Assert.DoesNotContain("problem", sOutput)
    End Sub

    <Fact>
    Public Sub GroupMembershipsOfTheUser()
        Dim sOutput = RunMain("ldaps_getgroups=true")
        Assert.Contains("Successfully authenticated user: " & Shipped("ldapsuserid"), sOutput)
        Assert.Contains("memberof: cn=Admins,ou=Groups,dc=example,dc=com, cn=Staff,ou=Groups,dc=example,dc=com", sOutput)
        Assert.Contains("User has group: Admins" & Environment.NewLine, sOutput)
        Assert.Contains("User has group: Staff" & Environment.NewLine, sOutput)
        Assert.DoesNotContain("FAIL", sOutput)

        ' Only the user's password is wrong, so the administrator bind still works and only the
        ' user check fails.
        Assert.Contains("    FAIL", RunMain("ldaps_getgroups=true", "ldapsuserpassword=wrong"))
    End Sub

    <Fact>
    Public Sub AuthenticateUserAndRetrieveGroupsChecksThePassword()
        ' The method fills this list with the names of the user's groups.
        Dim listGroups As New ArrayList()
        Dim sServer = Shipped("adldapssrvaddress")
        Dim intPort = Integer.Parse(Shipped("ldapsldapsport"))
        Dim sBaseDN = Shipped("ldapsuserssearchdn")
        Dim sUser = Shipped("ldapsuserid")
        Dim sAdmin = Shipped("ldapsadminid")
        Dim sAdminPassword = Shipped("ldapsadminpassword")

        Assert.True(Module1.AuthenticateUserAndRetrieveGroups(sServer, intPort, sBaseDN, sUser, Shipped("ldapsuserpassword"), sAdmin, sAdminPassword, listGroups))
        ' The list holds each group's CN in memberof order, not the full DN.
        Assert.Equal(New Object() {"Admins", "Staff"}, listGroups.ToArray())

        ' The list is reused without being cleared; this call checks only the return value.
        Assert.False(Module1.AuthenticateUserAndRetrieveGroups(sServer, intPort, sBaseDN, sUser, "wrong", sAdmin, sAdminPassword, listGroups))
    End Sub

End Class
