' One test for each job of the page, then the rules that they rest on.
Public Class PageTests
    Implements IClassFixture(Of Server)

    Private ReadOnly server As Server
    Private ReadOnly browser As Browser
    Private Const PasswordListPlaceholder As String = "-- Select Password List --"
    Private Const AccountPlaceholder As String = "-- Select Privileged Account Credential --"
    ''' <summary>
    ''' Job 1's row as server.Sql returns it as text, read before and after a save to tell whether
    ''' anything was stored.
    ''' </summary>
    Private Const Job1 As String = "SELECT * FROM DiscoveryJobs WHERE DiscoveryJobID = 1"

    ''' <summary>
    ''' xUnit builds a new PageTests for each test while IClassFixture shares one Server, so the
    ''' database is reset before every test. Each test also gets a new Browser whose HttpClient
    ''' keeps its own cookies, and so starts a new session.
    ''' </summary>
    Public Sub New(server As Server)
        Me.server = server
        server.ResetDatabase()
        browser = New Browser(server.Address)
    End Sub

    <Fact>
    Public Sub OpensAJobWithItsFieldsFilled()
        browser.Open("?DiscoveryJobID=1")
        Assert.Contains("Edit Windows Local Admin Accounts Discovery Job", browser.Html)
        Assert.Equal("Server Local Admins", browser.Value("JobName"))
        Assert.Equal("Administrators", browser.Value("AdminGroupName"))
        ' A leading * marks the chosen item. Internal comes first, ahead of the other sites in
        ' name order.
        Assert.Equal({"*Internal", "Branch Office", "Head Office"}, browser.Items("Sites"))
        Assert.Equal({"Linux Account Discovery", "*Windows Account Discovery"}, browser.Items("Scripts"))
        Assert.Equal({"*Windows"}, browser.Items("HostTypes"))
        Assert.Equal({"Windows 11", "*Windows Server 2019", "*Windows Server 2022"}, browser.Items("OperatingSystems"))
        Assert.Equal({PasswordListPlaceholder, "*\Windows Servers", "\IT\Databases"}, browser.Items("PasswordListComboBox"))
        Assert.Equal({AccountPlaceholder, "Database Admin", "*Domain Discovery Account"}, browser.Items("PrivilegedAccountCredential"))
        ' CheckInHour 02 and CheckInMin 30 come from the job's stored CheckInSchedule of 02:30,
        ' which also appears in the stored row checked after a save.
        Assert.Equal({"02", "05", "D", "02", "30"}, {browser.Value("DiscoveryHour"), browser.Value("DiscoveryMinute"), browser.Value("Interval"), browser.Value("CheckInHour"), browser.Value("CheckInMin")})
        ' Shows looks for the id in the markup, so these sections are left out of the page rather
        ' than just hidden. Only the daily section renders for interval D, and no maintenance
        ' window shows for the Internal site.
        Assert.True(browser.Shows("DailyDiv") And Not browser.Shows("WeeklyDiv") And Not browser.Shows("MaintenanceWindowDiv") And Not browser.Shows("NotificationImage"))
        ' &#39; is the encoded apostrophe; the save link posts back with SaveButton as its event
        ' target.
        Assert.Contains("href=""javascript:__doPostBack(&#39;SaveButton&#39;", browser.Html)
    End Sub

    <Fact>
    Public Sub ChangingTheSiteRebuildsItsListsAndShowsItsMaintenanceWindow()
        browser.Open("?DiscoveryJobID=1")
        ' Target and field are both Sites, as the list's own postback sends. The new site's lists
        ' replace the old ones, and since no item is marked, the form would send the placeholder,
        ' which is listed first.
        browser.PostBack("Sites", "Sites", "1")
        Assert.Equal({PasswordListPlaceholder, "\Head Office Servers", "\Network\Network Devices"}, browser.Items("PasswordListComboBox"))
        Assert.Equal({AccountPlaceholder, "Head Office Admin"}, browser.Items("PrivilegedAccountCredential"))
        ' Site 1 has a maintenance window, so that section now renders with its times.
        Assert.Contains("Starts at 22:00, and finishes at 23:00.", browser.Html)
        browser.PostBack("Sites", "Sites", "0")
        ' Back on site 0, the job's own list is chosen again, so the round trip through another
        ' site does not lose it.
        Assert.Equal({PasswordListPlaceholder, "*\Windows Servers", "\IT\Databases"}, browser.Items("PasswordListComboBox"))
        Assert.False(browser.Shows("MaintenanceWindowDiv"))
    End Sub

    <Fact>
    Public Sub ChoosingAPasswordListWarnsOfAnOffScheduleAndIsKeptAcrossSites()
        browser.Open("?DiscoveryJobID=1")
        browser.PostBack("PasswordListComboBox", "PasswordListComboBox", "2")
        ' The warning script is written into the page on the postback that chose list 2.
        Assert.Contains("ShowResetOptionsWarning();", browser.Html)
        browser.PostBack("Sites", "Sites", "1")
        browser.PostBack("Sites", "Sites", "0")
        ' List 2, \IT\Databases, stays chosen after leaving site 0 and coming back, and the
        ' warning is not written again on a site change.
        Assert.Equal({PasswordListPlaceholder, "\Windows Servers", "*\IT\Databases"}, browser.Items("PasswordListComboBox"))
        Assert.DoesNotContain("ShowResetOptionsWarning();", browser.Html)
    End Sub

    <Fact>
    Public Sub MySqlOperatingSystemsFollowTheCheckedHostTypes()
        browser.Open("?DiscoveryJobID=2")
        ' Job 2's list holds systems of both host types, with its stored Ubuntu ticked.
        Assert.Equal({"Red Hat Enterprise Linux", "*Ubuntu", "Windows 11", "Windows Server 2019", "Windows Server 2022"}, browser.Items("OperatingSystems"))
        ' PostBack drops every HostTypes field before adding the given ones, so this ticks Windows
        ' alone. The list narrows to Windows systems, and the Ubuntu tick goes with its item.
        browser.PostBack("HostTypes", "HostTypes", "Windows")
        Assert.Equal({"Windows 11", "Windows Server 2019", "Windows Server 2022"}, browser.Items("OperatingSystems"))
        ' Now Linux alone is ticked, so only Linux systems are listed, and Ubuntu comes back
        ' unticked because it was dropped on the step before.
        browser.PostBack("HostTypes", "HostTypes", "Linux")
        Assert.Equal({"Red Hat Enterprise Linux", "Ubuntu"}, browser.Items("OperatingSystems"))
    End Sub

    <Fact>
    Public Sub ChangingTheIntervalShowsItsSettings()
        browser.Open("?DiscoveryJobID=1")
        ' Interval_2 names the interval list's third radio button, as ASP.NET numbers a
        ' RadioButtonList's items from 0. The posted Interval value M picks the monthly section.
        browser.PostBack("Interval_2", "Interval", "M")
        Assert.True(browser.Shows("MonthlyDiv") And Not browser.Shows("DailyDiv") And Not browser.Shows("WeeklyDiv"))
    End Sub

    <Fact>
    Public Sub TheResetOptionFollowsPasswordResets()
        browser.Open("?DiscoveryJobID=1")
        ' An empty array posts no PasswordResetEnabled field, as a browser does for an unticked
        ' box; "on" is what a ticked box without a value sends.
        browser.PostBack("PasswordResetEnabled", "PasswordResetEnabled", New String() {})
        Assert.Equal("False", browser.Value("ResetPassword"))
        browser.PostBack("PasswordResetEnabled", "PasswordResetEnabled", "on")
        Assert.Equal("True", browser.Value("ResetPassword"))
    End Sub

    <Fact>
    Public Sub SaveStoresTheFormAndTheJobOpensWithIt()
        browser.Open("?DiscoveryJobID=1")
        browser.PostBack("Sites", "Sites", "1")
        browser.PostBack("Interval_1", "Interval", "W")
        ' One postback sets the fields and saves. DayOfWeek 4 with hour 07 and the unchanged
        ' minute 05, taken from Monday 30 November 2026 at 12:00, makes the next run Wednesday 2
        ' December at 07:05, since day 1 stands for Sunday here.
        browser.PostBack("SaveButton", "JobName", "Renamed", "PasswordListComboBox", "6", "PrivilegedAccountCredential", "5", "OperatingSystems", "Windows 11",
                         "DayOfWeek", "4", "DiscoveryHour", "07", "SimulationMode", "on", "ReportAllActivities", "False", "AdminGroupName", "Admins")
        ' A successful save redirects; Browser does not follow redirects, so Location holds the
        ' target.
        Assert.Equal("/passwords/discovery/default.aspx", browser.Location)
        ' The whole row is compared, so columns the save should not touch, such as CheckInSchedule
        ' 02:30, must keep their values. The posted hour "07" is stored as the integer 7.
        Assert.Equal("1|Windows Local Admin Accounts|Renamed|Local administrators on servers|1|1|1|0|Windows|Windows 11|srv*|||||Guest|Admins|1|0|6|1|1||" +
                     "Local Admin|Discovered local admin|5|0|0|02:30|W|7|5|4|1|2026-12-02 07:05:00", server.Sql(Job1))
        browser.Open("?DiscoveryJobID=1")
        ' Reopening shows every saved value in its field, with the hour padded back to 07.
        Assert.Equal({"Renamed", "1", "6", "5", "W", "4", "07", "on", "False"}, {"JobName", "Sites", "PasswordListComboBox", "PrivilegedAccountCredential", "Interval", "DayOfWeek", "DiscoveryHour", "SimulationMode", "ReportAllActivities"}.Select(AddressOf browser.Value))
        Assert.Equal({"*Windows 11", "Windows Server 2019", "Windows Server 2022"}, browser.Items("OperatingSystems"))
    End Sub

    <Fact>
    Public Sub CancelAndSaveGoBackWhereTheUserCameFrom()
        browser.Open("?DiscoveryJobID=1")
        ' A postback with no changed fields, only the button as event target.
        browser.PostBack("CancelButton")
        Assert.Equal("/passwords/discovery/default.aspx", browser.Location)
        ' The query string flag makes Global_asax mark the session, and the page then shows the
        ' administration notice.
        browser.Open("?DiscoveryJobID=1&NavigatedFromAdministration=True")
        Assert.Contains("You have navigated here from the Administration area", browser.Html)
        browser.PostBack("CancelButton")
        ' With the flag set, Cancel returns to the administration area, and Save does the same
        ' below.
        Assert.Equal("/admin/accountdiscovery", browser.Location)
        browser.Open("?DiscoveryJobID=1&NavigatedFromAdministration=True")
        browser.PostBack("SaveButton")
        Assert.Equal("/admin/accountdiscovery", browser.Location)
    End Sub

    <Fact>
    Public Sub HostTypesAndOperatingSystemsAreThoseOfTheOpenedJobsType()
        ' Job 3 is of another type, so its lists hold that type's host types and systems.
        ' Reopening job 1 in the same session sets the session's job type again, and the lists
        ' follow it.
        browser.Open("?DiscoveryJobID=3")
        Assert.Equal({"*Router", "Switch"}, browser.Items("HostTypes"))
        Assert.Equal({"*Cisco IOS"}, browser.Items("OperatingSystems"))
        browser.Open("?DiscoveryJobID=1")
        Assert.Equal({"*Windows"}, browser.Items("HostTypes"))
    End Sub

    <Fact>
    Public Sub ASiteWithoutPasswordListsOrAccountsWarns()
        browser.Open("?DiscoveryJobID=3")
        ' Job 3's site has no privileged account, so only the placeholder is listed, and chosen,
        ' and the page opens its warning window.
        Assert.Equal({"*" + AccountPlaceholder}, browser.Items("PrivilegedAccountCredential"))
        Assert.Contains("OpenPrivilegedAccountWarningWindow();", browser.Html)
        browser.Open("?DiscoveryJobID=1")
        ' This text matches both warning scripts, so the check shows that neither opens for job 1
        ' on its own site.
        Assert.DoesNotContain("WarningWindow();", browser.Html)
        browser.PostBack("Sites", "Sites", "2")
        ' Site 2 has no password lists, so only the placeholder is left, and the password list
        ' warning opens.
        Assert.Equal({PasswordListPlaceholder}, browser.Items("PasswordListComboBox"))
        Assert.Contains("OpenPasswordListWarningWindow();", browser.Html)
    End Sub

    <Fact>
    Public Sub SaveRefusesAPlaceholderOrAnEmptyCheckListAndStoresNothing()
        Dim before As String = server.Sql(Job1)
        browser.Open("?DiscoveryJobID=1")
        ' Posting 0 for the password list makes the save fail its placeholder check, so an alert
        ' shows and the page stays.
        browser.PostBack("SaveButton", "JobName", "Changed", "PasswordListComboBox", "0")
        Assert.Contains("alert(""You must select a Password List and Privileged Account Credential before saving."");", browser.Html)
        ' This postback puts list 1 back but posts no ticked OperatingSystems, so the host type
        ' and system check refuses the save instead. JobName Changed is still in the form from the
        ' refused save before.
        browser.PostBack("SaveButton", "PasswordListComboBox", "1", "OperatingSystems", New String() {})
        Assert.Contains("alert(""You must select at least one Host Type and Operating System before saving."");", browser.Html)
        ' Neither refused save redirected, and job 1's stored row is unchanged from before the
        ' test.
        Assert.Null(browser.Location)
        Assert.Equal(before, server.Sql(Job1))
    End Sub

    <Fact>
    Public Sub AnEmptyAdminGroupBecomesAdministratorsOnlyForWindowsLocalAdminJobs()
        browser.Open("?DiscoveryJobID=1")
        ' Job 1, whose heading names it a Windows Local Admin job, is saved with an empty group,
        ' and job 2 is saved unchanged.
        browser.PostBack("SaveButton", "AdminGroupName", "")
        browser.Open("?DiscoveryJobID=2")
        browser.PostBack("SaveButton")
        ' Only job 1's empty group is replaced with Administrators; job 2's stays empty.
        Assert.Equal("Administrators", server.Sql("SELECT AdminGroupName FROM DiscoveryJobs WHERE DiscoveryJobID = 1"))
        Assert.Equal("", server.Sql("SELECT AdminGroupName FROM DiscoveryJobs WHERE DiscoveryJobID = 2"))
    End Sub

    <Fact>
    Public Sub AJobTypeThePageDoesNotKnowGoesToRecordNotFound()
        ' server.Sql also runs statements; here it adds job 4, of a type the page has no form for.
        server.Sql("INSERT INTO DiscoveryJobs (DiscoveryJobID, JobType, JobName, ScriptID) VALUES (4, 'Unknown Accounts', 'Unknown', 1)")
        browser.Open("?DiscoveryJobID=4")
        ' Opening that job redirects to the not-found page instead of rendering.
        Assert.Equal("/error/recordnotfound.aspx", browser.Location)
    End Sub

    ' The server's clock stands at Monday 30 November 2026, 12:00.
    <Theory>
    <InlineData("D", "1", "02", "2026-12-01 02:00:00")>
    <InlineData("D", "1", "23", "2026-11-30 23:00:00")>
    <InlineData("W", "1", "02", "2026-12-06 02:00:00")>
    <InlineData("M", "31", "23", "2026-11-30 23:00:00")>
    <InlineData("M", "0", "02", "2026-12-31 02:00:00")>
    Public Sub SaveStoresTheNextRunTime(interval As String, day As String, hour As String, expected As String)
        ' Weekly on Sunday, a day earlier in the week; monthly on the 31st in November, or on the
        ' last day, once its time has passed.
        browser.Open("?DiscoveryJobID=1")
        ' The Interval postback renders the section for the chosen interval, so the following save
        ' posts into the day field that section shows.
        browser.PostBack("Interval", "Interval", interval)
        ' Monthly jobs take their day from DayOfMonth and the others from DayOfWeek. The minute is
        ' fixed at 00.
        browser.PostBack("SaveButton", If(interval = "M", "DayOfMonth", "DayOfWeek"), day, "DiscoveryHour", hour, "DiscoveryMinute", "00")
        ' From 12:00 on 30 November: daily at 02:00 has passed, so the next run is 1 December,
        ' while daily at 23:00 is still ahead, so it runs that evening. Weekly on day 1, Sunday,
        ' gives 6 December. Monthly on the 31st falls on 30 November at 23:00 in a 30-day month,
        ' and monthly on day 0 gives 31 December.
        Assert.Equal(expected, server.Sql("SELECT NextRunTime FROM DiscoveryJobs WHERE DiscoveryJobID = 1"))
    End Sub

End Class
