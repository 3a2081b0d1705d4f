Namespace Passwordstate

    ' The lists that the discovery job page offers. A name filter of "" matches every row.

    Public Class Script
        ''' <summary>
        ''' The name is wrapped in % signs, so "Disc" matches "Windows Account Discovery", and any %
        ''' or _ inside the name also act as wildcards. A script is kept only when its type's flag
        ''' is set: with both flags False nothing matches, and with both True both types do. With
        ''' enabledOnly False the Enabled test is dropped; the Boolean flags are compared with 1 and
        ''' 0.
        ''' </summary>
        Public Shared Function QueryScripts(scriptName As String, discoveryScripts As Boolean, resetScripts As Boolean, enabledOnly As Boolean) As DataTable
            Return Query("SELECT ScriptID, ScriptName, ScriptDescription FROM Scripts WHERE ScriptName LIKE '%' || @ScriptName || '%' " +
                         "AND ((@DiscoveryScripts = 1 AND ScriptType = 'Discovery') OR (@ResetScripts = 1 AND ScriptType = 'Reset')) AND (@EnabledOnly = 0 OR Enabled = 1)",
                         "@ScriptName", scriptName, "@DiscoveryScripts", discoveryScripts, "@ResetScripts", resetScripts, "@EnabledOnly", enabledOnly)
        End Function
    End Class

    Public Class SiteLocation
        Public Shared Function QuerySiteLocations(siteLocation As String) As DataTable
            ' Each row carries the site's ID and name together with its maintenance start and
            ' finish, sorted by name; the name filter works like the one for scripts.
            Return Query("SELECT SiteID, SiteLocation, MaintenanceStart, MaintenanceFinish FROM SiteLocations WHERE SiteLocation LIKE '%' || @SiteLocation || '%' ORDER BY SiteLocation",
                         "@SiteLocation", siteLocation)
        End Function
    End Class

    Public Class HostType
        Public Shared Function QueryHostTypes(hostType As String) As DataTable
            Return Query("SELECT HostType FROM HostTypes WHERE HostType LIKE '%' || @HostType || '%' ORDER BY HostType", "@HostType", hostType)
        End Function
    End Class

    Public Class OperatingSystem
        Public Shared Function QueryOperatingSystemsByOperatingSystem(operatingSystem As String) As DataTable
            Return Query("SELECT OperatingSystem FROM OperatingSystems WHERE OperatingSystem LIKE '%' || @OperatingSystem || '%' ORDER BY OperatingSystem",
                         "@OperatingSystem", operatingSystem)
        End Function

        Public Shared Function QueryOperatingSystemsByHostType(ParamArray hostTypes() As String) As DataTable
            Dim namesAndValues As New List(Of Object)
            For i As Integer = 0 To hostTypes.Length - 1
                namesAndValues.AddRange({"@HostType" & i, hostTypes(i)})
            Next
            ' These names must match those built in the loop above one for one; both number from 0
            ' in the same order.
            Dim names As String = String.Join(", ", Enumerable.Range(0, hostTypes.Length).Select(Function(i) "@HostType" & i))
            Return Query("SELECT OperatingSystem FROM OperatingSystems WHERE HostType IN (" + names + ") ORDER BY OperatingSystem",
                         namesAndValues.ToArray())
        End Function
    End Class

    Public Class PasswordList
        ''' <summary>
        ''' Returns every password list, with no filter on site or user. Ordering by TreePath then
        ''' by name keeps the lists of one folder together.
        ''' </summary>
        Public Shared Function GetBasicPasswordListInformation() As DataTable
            Return Query("SELECT PasswordListID, PasswordList, Description, TreePath, SiteID, Folder, PasswordResetEnabled, PrivatePasswordList, " +
                         "EnablePasswordResetSchedule, ImageFileName FROM PasswordLists ORDER BY TreePath, PasswordList")
        End Function
    End Class

    Public Class PrivilegedAccount
        ''' <summary>
        ''' The privileged accounts that the user may use, or every one with allAccounts.
        ''' </summary>
        Public Shared Function QueryUserAccessToPrivilegedAccounts(userID As String, enabledOnly As Boolean, allAccounts As Boolean) As DataTable
            ' With allAccounts True the permission test is skipped. Otherwise only accounts with a
            ' permission row for userID are returned, and IN keeps an account once even if it has
            ' several such rows. With enabledOnly False, disabled accounts are returned as well.
            Return Query("SELECT PrivilegedAccountID, Description, UserName, SiteID FROM PrivilegedAccounts WHERE (@EnabledOnly = 0 OR Enabled = 1) " +
                         "AND (@AllAccounts = 1 OR PrivilegedAccountID IN (SELECT PrivilegedAccountID FROM PrivilegedAccountPermissions WHERE UserID = @UserID))",
                         "@UserID", userID, "@EnabledOnly", enabledOnly, "@AllAccounts", allAccounts)
        End Function
    End Class

End Namespace
