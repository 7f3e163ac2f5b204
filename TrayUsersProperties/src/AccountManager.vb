' Finds and unlocks directory accounts through a given domain controller, binding either as the
' current user or with an explicit user name and password. FindAccountNames first asks
' GetLockoutFilter for a filter built from the domain's password policy, then searches with it and
' returns the matching sAMAccountNames. UnlockAccount looks up one account by its escaped
' sAMAccountName and clears its lockoutTime. Failures come back as False or Nothing. The shared
' trayApp form's IsReady flag limits error notices to one until it is set again.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory

Friend Class AccountManager

    ''' <summary>
    ''' Shared by every instance; GetLockoutFilter and FindAccountNames read and clear its IsReady
    ''' flag to show each kind of error once.
    ''' </summary>
    Public Shared trayApp As DomainSwitcherForm

    Public Function UnlockAccount(ByVal dc As DomainController, ByVal szAccount As String, ByVal szUser As String, ByVal szPwd As String) As Boolean
        Dim filter As String = "(sAMAccountName=" + EscapeFilterValue(szAccount) + ")"

        Dim Search As DirectorySearcher = Nothing
        If szUser Is Nothing Then
            ' use current user
            Try
                Search = dc.GetDirectorySearcher
            Catch
                Return False
            End Try
        Else
            ' use credentials provided
            Try
                Dim de As DirectoryEntry = _
                    New DirectoryEntry("LDAP://" + dc.Name, szUser, szPwd)
                ' Reading NativeObject forces the bind, so bad credentials throw here inside the
                ' Try instead of later during the search.
                Dim o As Object = de.NativeObject

                Search = New DirectorySearcher(de)
            Catch
                Return False
            End Try
        End If

        'search for account
        Dim res As SearchResult
        Dim de2 As DirectoryEntry
        Try
            Search.Filter = filter
            Search.CacheResults = False
            ' Exactly one match is needed; no match returns False without writing anything.
            res = Search.FindOne
            If (res Is Nothing) Then
                Return False
            End If

            de2 = res.GetDirectoryEntry
            ' Setting lockoutTime to 0 is how the directory clears a lockout; True is returned
            ' only after CommitChanges succeeds.
            de2.Properties("lockoutTime").Value = 0
            de2.CommitChanges()
        Catch
            Return False
        End Try

        Return True
    End Function

    ' escapes the characters that have a meaning in an LDAP filter
    Private Shared Function EscapeFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        ' Backslash is replaced first so the backslashes added by later escapes are not escaped
        ' again, e.g. "a*b" becomes "a\2ab".
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    ''' <summary>
    ''' Returns String.Empty when the domain or its policy cannot be read, which makes
    ''' FindAccountNames skip the search.
    ''' </summary>
    Private Function GetLockoutFilter(ByVal dc As DomainController, ByVal szUser As String, ByVal szPwd As String) As String
        Dim filter As String = String.Empty


        Try
            Dim sDomain As String = dc.Domain.Name
            Dim dce As New DirectoryContext(DirectoryContextType.Domain, sDomain, szUser, szPwd)
            Dim d As Domain = Domain.GetDomain(dce)
            Dim de As DirectoryEntry = d.GetDirectoryEntry
            Dim policy As New DomainPasswordPolicy(de)

            ' Matches person entries with a nonzero lockoutTime, excluding those whose
            ' userAccountControl has the bit with value 2 set.
            filter = "(&(objectClass=User)(objectCategory=person)(!userAccountControl:1.2.840.113556.1.4.803:=2)" _
                                     + "(lockoutTime>=1))"
            Dim sp As TimeSpan = policy.MaxPasswordAge
            If sp <> TimeSpan.MaxValue Then
                ' With a MaxPasswordAge of 42 days, only accounts whose last bad password falls
                ' within the past 42 days match; the cutoff is written as a FILETIME number to
                ' compare with badPasswordTime.
                Dim dt As DateTime = (DateTime.Now.Subtract(sp))
                filter = System.String.Format("(&(objectClass=User)(objectCategory=person)" _
                    + "(badPasswordTime>={0})(!userAccountControl:1.2.840.113556.1.4.803:=2)" _
                     + "(lockoutTime>=1))", dt.ToFileTime)
            End If

        Catch
            If trayApp.IsReady Then
                trayApp.TrayIcon.ShowBalloonTip(15, "Error", "Error getting global policy for determining lockout conditions.", ToolTipIcon.Error)
                trayApp.IsReady = False
            End If
        End Try

        Return filter
    End Function

    ''' <summary>
    ''' Returns the sAMAccountName of each match sorted ascending, or Nothing when nothing matches or
    ''' the filter or connection fails.
    ''' </summary>
    Public Function FindAccountNames(ByVal dc As DomainController, ByVal szUser As String, ByVal szPwd As String) As String()
        ' The filter is built before the dc check below, using the same credentials as the search.
        Dim filter As String = GetLockoutFilter(dc, szUser, szPwd)

        Dim Search As DirectorySearcher = Nothing
        Dim accounts As String() = Nothing

        If dc Is Nothing Then Return accounts

        Dim sBuffer As String = ""
        If szUser Is Nothing Then
            ' use current user
            Try
                Search = dc.GetDirectorySearcher
            Catch
                MessageBox.Show("Cannot connect to domain controller " + dc.Name + ".", "Error")
                Return Nothing
            End Try
        Else
            ' use credentials provided
            Try
                Dim de As DirectoryEntry = _
                    New DirectoryEntry("LDAP://" + dc.Name, szUser, szPwd)
                Dim o As Object = de.NativeObject

                Search = New DirectorySearcher(de)
            Catch
                If trayApp.IsReady Then

                    MessageBox.Show("Connection to domain controller " + dc.Name + " failed.  Provide valid credentials through Options menu.", "Error")

                    trayApp.IsReady = False
                End If

                Return Nothing
            End Try
        End If

        'search for accounts
        Dim res As SearchResultCollection
        If filter <> String.Empty Then

            Try


                Search.Filter = filter
                Search.PropertiesToLoad.Add("userPrincipalName")
                Search.PropertiesToLoad.Add("sAMAccountName")
                ' A page size turns on paged retrieval, so results beyond a single server page are
                ' still returned.
                Search.PageSize = 1000
                Search.ServerPageTimeLimit = TimeSpan.FromSeconds(3)
                Search.Sort = New SortOption("sAMAccountName", SortDirection.Ascending)

                res = Search.FindAll

                Try
                    For Each result As SearchResult In res
                        ' Names are joined with "%" separators and split apart afterwards, e.g.
                        ' "alice%bob%" becomes {"alice", "bob"}.
                        sBuffer = sBuffer & result.Properties("sAMAccountName")(0) & "%"
                    Next
                Finally
                    ' Disposing the collection releases the underlying search results even when
                    ' reading a result throws.
                    If res IsNot Nothing Then
                        res.Dispose()
                    End If
                End Try

            Catch
            End Try

            ' Any search error is swallowed, so names gathered before the failure are still
            ' returned and an empty buffer gives Nothing.
            If sBuffer.Length > 0 Then
                ' chop off last %
                sBuffer = sBuffer.Substring(0, sBuffer.Length - 1)

                ' split into array and return
                Dim sep(0) As Char
                sep(0) = "%"c

                accounts = sBuffer.Split(sep)
                Return accounts
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

End Class
