' Edits an existing account discovery job, identified by the DiscoveryJobID query string, and
' saves it back through Passwordstate.DiscoveryJob. On the first request Page_Load fills the site,
' script, host type, operating system, privileged account and password list combo boxes, then
' PopulateFields copies the stored job into them, so every list must already hold its items before
' a stored value is selected. The session values JobType, JobPasswordListID and
' NavigatedFromAdministration are shared between the handlers and decide the filtering, the
' restored password list and the page to return to. Changing the site reloads the site-filtered
' lists, and changing the host types reloads the operating systems. Saving checks the required
' choices, joins the checked values with colons, works out the next run time and redirects back to
' the page the user came from.
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports Telerik.Web.UI
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web.UI.HtmlControls


Public Class passwords_discovery_editaccountjob
    Inherits System.Web.UI.Page

    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents JobTypeLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents NotificationImage As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Notification As Global.System.Web.UI.WebControls.Label
    Protected WithEvents RadTabStrip1 As Global.Telerik.Web.UI.RadTabStrip
    Protected WithEvents JobName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents JobDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label11 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Each site item carries MaintenanceStart and MaintenanceFinish attributes, which the site
    ''' handler and PopulateFields read to show the maintenance window.
    ''' </summary>
    Protected WithEvents Sites As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents SimulationMode As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ReportAllActivities As Global.System.Web.UI.WebControls.RadioButtonList
    ''' <summary>
    ''' Checked host type values are restored from, and saved as, one colon-separated string.
    ''' </summary>
    Protected WithEvents HostTypes As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents OperatingSystems As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents IncHostName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents IncTagName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ExcHostName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ExcTagName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents AccountsToDiscover As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents AccountsToExclude As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents AdminGroupName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents LocalAdminGroupDIV As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PasswordResetEnabled As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents HeartbeatEnabled As Global.System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Each item carries an EnablePasswordResetSchedule attribute, which the selection handler
    ''' reads to decide whether to warn the user.
    ''' </summary>
    Protected WithEvents PasswordListComboBox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents GenRandomPassword As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents InitialPassword As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ResetPassword As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents RequiresCheckOut As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ChangeOnCheckin As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CheckInHour As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents CheckInMin As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents Title_Field As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Description As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Scripts As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents Div2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PrivilegedAccountCredential As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents Div3 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DiscoveryJobSettingsPage As Global.Telerik.Web.UI.RadPageView
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents MaintenanceWindow As Global.System.Web.UI.WebControls.Label
    Protected WithEvents MaintenanceWindowDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DiscoveryHour As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents DiscoveryMinute As Global.Telerik.Web.UI.RadComboBox
    ''' <summary>
    ''' Holds "D", "W" or any other value, which ShowIntervalSettings and GetNextAgentSchedule treat
    ''' as daily, weekly and monthly.
    ''' </summary>
    Protected WithEvents Interval As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents DailyDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DayOfWeek As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents WeeklyDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DayOfMonth As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents MonthlyDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents SchedulePage As Global.Telerik.Web.UI.RadPageView
    Protected WithEvents RadMultiPage1 As Global.Telerik.Web.UI.RadMultiPage
    Protected WithEvents SaveButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents CancelButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents MainPanel As Global.Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator5 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator6 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ValidationSummary1 As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm


    ''' <summary>
    ''' Everything runs on the first request only; on postbacks the controls keep their items from
    ''' view state and the change handlers refresh only the lists they affect.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = System.Environment.NewLine + Passwordstate.Common.ReturnCSSStyling()

            If Session("NavigatedFromAdministration") = "True" Then
                NotificationImage.Visible = True
                Notification.Text = "You have navigated here from the Administration area, and have full access.</br ></br >"
            Else
                NotificationImage.Visible = False
                Notification.Visible = False
            End If


            ' A passive node can view the job but not save it, so the save link is disabled and
            ' its client-side click script is removed.
            If Session("PassiveNode") = True Then
                SaveButton.Enabled = False
                SaveButton.OnClientClick = Nothing
                SaveButton.CssClass = "stLink2_Disabled"
            End If


            ' Sites must be filled and given the job's site before the password lists and
            ' privileged accounts are queried, because both filter on Sites.SelectedValue.
            QuerySites()
            Dim siteID As String = Passwordstate.DiscoveryJob.GetDiscoveryJobSiteID(Request.QueryString("DiscoveryJobID"))
            Sites.SelectedValue = siteID

            QueryScripts()
            ' Host types come before operating systems, since the MySQL branch of
            ' QueryOperatingSystems reads the checked host types; none are checked yet, so at this
            ' point it loads both Linux and Windows systems.
            QueryHostTypes()

            QueryOperatingSystems()

            QueryPrivilegedAccounts()
            QueryPasswordLists()

            ' Runs last so that each stored value can be matched against items that already exist
            ' in the combo boxes.
            PopulateFields()
            JobName.Focus()

        End If
    End Sub

    ''' <summary>
    ''' Fills the Scripts combo box with the scripts returned by Passwordstate.Script.QueryScripts
    ''' and sorts them by name.
    ''' </summary>
    Sub QueryScripts()

        Dim dataTable As DataTable = Passwordstate.Script.QueryScripts("", True, False, True)
        Dim x As Integer = 0


        For Each dataRow As DataRow In dataTable.Rows

            Dim item As New RadComboBoxItem
            item.Text = dataRow("ScriptName").ToString()
            item.Value = dataRow("ScriptID")
            item.ToolTip = dataRow("ScriptDescription").ToString()

            ' Items are appended in row order, with x tracking the next free position.
            Scripts.Items.Insert(x, item)
            x = x + 1

        Next

        ' Sorting only happens when at least one script was added; no default item is inserted, so
        ' an empty list stays empty.
        If x > 0 Then
            Scripts.DataBind()
            Scripts.Sort = RadComboBoxSort.Ascending
            Scripts.SortItems()
        End If

    End Sub

    ''' <summary>
    ''' Fills the Sites combo box with every site location and puts an "Internal" site with value
    ''' "0" in front of them.
    ''' </summary>
    Sub QuerySites()

        Dim dataTable As DataTable = Passwordstate.SiteLocation.QuerySiteLocations("")
        Dim i As Integer = 0

        For Each dataRow As DataRow In dataTable.Rows

            Dim item As New RadComboBoxItem
            item.Text = dataRow("SiteLocation").ToString()
            item.Value = dataRow("SiteID")

            item.Attributes.Add("MaintenanceStart", dataRow("MaintenanceStart").ToString())
            item.Attributes.Add("MaintenanceFinish", dataRow("MaintenanceFinish").ToString())

            Sites.Items.Insert(i, item)
            i = i + 1
        Next


        ' The default site has empty maintenance attributes, so choosing it hides the maintenance
        ' window; Page_Load then replaces its selection with the job's own site.
        Dim defaultItem As New RadComboBoxItem
        defaultItem.Text = "Internal"
        defaultItem.Value = "0"
        defaultItem.Selected = True
        defaultItem.Attributes.Add("MaintenanceStart", "")
        defaultItem.Attributes.Add("MaintenanceFinish", "")
        Sites.Items.Insert(0, defaultItem)

        Sites.DataBind()
        dataTable.Dispose()

    End Sub

    ''' <summary>
    ''' Reloads the site-filtered lists and shows the new site's maintenance window, built from
    ''' whole hours: a start of "22" and a finish of "2" read "Starts at 22:00, and finishes at
    ''' 2:00."
    ''' </summary>
    Private Sub Sites_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles Sites.SelectedIndexChanged

        RefreshSiteIDFilters()

        '' Refresh Maintenance Details
        If Sites.SelectedItem.Attributes("MaintenanceStart") <> "" Then
            MaintenanceWindowDiv.Visible = True
            MaintenanceWindow.Text = "Starts at " + Sites.SelectedItem.Attributes("MaintenanceStart") + ":00, and finishes at " + Sites.SelectedItem.Attributes("MaintenanceFinish") + ":00."
        Else
            MaintenanceWindowDiv.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the password list and privileged account lists for the newly chosen site.
    ''' </summary>
    Sub RefreshSiteIDFilters()

        PasswordListComboBox.Items.Clear()
        ' QueryPrivilegedAccounts only inserts and never clears, so without this clear a site
        ' change would append a second copy of the accounts.
        PrivilegedAccountCredential.Items.Clear()

        QueryPasswordLists()
        QueryPrivilegedAccounts()

        ' Reselects the password list chosen earlier; it only takes effect when that list also
        ' belongs to the new site, otherwise the default entry stays in front.
        PasswordListComboBox.SelectedValue = Session("JobPasswordListID")

    End Sub

    ''' <summary>
    ''' Fills HostTypes with the host types that suit the job type held in Session("JobType").
    ''' </summary>
    Sub QueryHostTypes()

        Dim x As Integer = 0
        Dim datatable As New DataTable
        Dim jobType As String = ""

        datatable = Passwordstate.HostType.QueryHostTypes("")
        ' With no host types at all the page records the failing page and method in
        ' Session("FunctionCall") and redirects to the record-not-found page; passing False lets
        ' the rest of the request continue rather than ending the response there.
        If datatable.Rows.Count = 0 Then
            System.Web.HttpContext.Current.Session("FunctionCall") = "Page = " + Page.Request.Url.AbsolutePath + ", Method = " + System.Reflection.MethodBase.GetCurrentMethod.Name
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else

            jobType = Session("JobType")

            For Each row As DataRow In datatable.Rows

                Dim item As New RadComboBoxItem
                item.Text = row("HostType").ToString()
                item.Value = row("HostType").ToString()

                ' A job type not listed below adds no host types, which leaves the host type check
                ' in SaveButton_Click impossible to satisfy.
                Select Case jobType

                    ' Network device jobs accept Router and Switch hosts.
                    Case "Cisco IOS Accounts"
                        If row("HostType").ToString() = "Router" Or row("HostType").ToString() = "Switch" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "Fortigate Accounts"
                        If row("HostType").ToString() = "Firewall" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "HP H3C Accounts"
                        If row("HostType").ToString() = "Router" Or row("HostType").ToString() = "Switch" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "Juniper Junos Accounts"
                        If row("HostType").ToString() = "Router" Or row("HostType").ToString() = "Switch" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "Linux And Mac Accounts"
                        If row("HostType").ToString() = "Linux" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    ' Only the MS SQL and Windows local admin jobs are limited to Windows hosts;
                    ' MariaDB, MySQL, Oracle and PostgreSQL accept both Linux and Windows.
                    Case "MS SQL Database Accounts"
                        If row("HostType").ToString() = "Windows" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "MariaDB Database Accounts"
                        If row("HostType").ToString() = "Linux" Or row("HostType").ToString() = "Windows" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "MySQL Database Accounts"
                        If row("HostType").ToString() = "Linux" Or row("HostType").ToString() = "Windows" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "Oracle Database Accounts"
                        If row("HostType").ToString() = "Linux" Or row("HostType").ToString() = "Windows" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "PostgreSQL Database Accounts"
                        If row("HostType").ToString() = "Linux" Or row("HostType").ToString() = "Windows" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "SonicWALL Accounts"
                        If row("HostType").ToString() = "Firewall" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                    Case "Windows Local Admin Accounts"
                        If row("HostType").ToString() = "Windows" Then
                            HostTypes.Items.Insert(x, item)
                            x = x + 1
                        End If

                End Select

            Next

        End If

        ' Disposes the table returned by QueryHostTypes, since the empty one created with New was
        ' replaced.
        datatable.Dispose()

    End Sub

    ''' <summary>
    ''' Refills OperatingSystems with the systems that match the job type and, for MySQL jobs, the
    ''' checked host types.
    ''' </summary>
    Sub QueryOperatingSystems()

        Dim x As Integer = 0
        Dim datatable As New DataTable
        Dim jobType As String

        ' The list is cleared because the host type handler calls this again; checks made before
        ' the refill are not carried over.
        OperatingSystems.Items.Clear()

        jobType = Session("JobType")

        Select Case jobType

            ' Device jobs look systems up by operating system name, while database and server jobs
            ' look them up by host type.
            Case "Cisco IOS Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByOperatingSystem("Cisco IOS")

            Case "Fortigate Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByOperatingSystem("Fortigate")

            Case "HP H3C Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByOperatingSystem("HP H3C")

            Case "Juniper Junos Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByOperatingSystem("Junos")

            Case "Linux And Mac Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByHostType("Linux")

            Case "MS SQL Database Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByHostType("Windows")


            Case "MariaDB Database Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByHostType("Linux", "Windows")


            Case "MySQL Database Accounts"

                Dim windowsHost As Boolean = False
                Dim linuxHost As Boolean = False

                ' Only the MySQL case narrows its systems by the host types currently checked.
                For Each checkedItem As Telerik.Web.UI.RadComboBoxItem In HostTypes.CheckedItems

                    If checkedItem.Value = "Windows" Then
                        windowsHost = True
                    End If

                    If checkedItem.Value = "Linux" Then
                        linuxHost = True
                    End If

                Next

                ' Neither host or both hosts checked load both families; for example checking only
                ' Windows takes the next branch and loads Windows systems alone.
                If (Not windowsHost And Not linuxHost) Or (windowsHost And linuxHost) Then
                    datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByHostType("Linux", "Windows")
                End If

                If windowsHost And Not linuxHost Then
                    datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByHostType("Windows")
                End If

                If Not windowsHost And linuxHost Then
                    datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByHostType("Linux")
                End If


            Case "Oracle Database Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByHostType("Linux", "Windows")

            Case "PostgreSQL Database Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByHostType("Linux", "Windows")

            Case "SonicWALL Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByOperatingSystem("SonicWALL")

            Case "Windows Local Admin Accounts"
                datatable = Passwordstate.OperatingSystem.QueryOperatingSystemsByHostType("Windows")

        End Select

        ' An unknown job type leaves the empty table created with New in place, so it ends here in
        ' the same redirect as an empty query result.
        If datatable.Rows.Count = 0 Then
            System.Web.HttpContext.Current.Session("FunctionCall") = "Page = " + Page.Request.Url.AbsolutePath + ", Method = " + System.Reflection.MethodBase.GetCurrentMethod.Name
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else

            For Each row As DataRow In datatable.Rows

                Dim item As New RadComboBoxItem
                item.Text = row("OperatingSystem").ToString()
                item.Value = row("OperatingSystem").ToString()

                ' Two named Windows versions are never offered, so a job that stored them loses
                ' them the next time it is saved.
                If row("OperatingSystem").ToString() <> "Windows Server 2003" And row("OperatingSystem").ToString() <> "Windows Small Business Server 2003" Then
                    OperatingSystems.Items.Insert(x, item)
                    x = x + 1
                End If

            Next

        End If

        datatable.Dispose()

    End Sub


    ''' <summary>
    ''' Host type changes only matter to the MySQL branch above, but every job type reloads its
    ''' operating systems here.
    ''' </summary>
    Private Sub HostTypes_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles HostTypes.SelectedIndexChanged

        QueryOperatingSystems()

    End Sub

    ''' <summary>
    ''' Copies the stored job into the form controls and sets the page heading from the job type.
    ''' </summary>
    Sub PopulateFields()

        Dim dataTable As DataTable = Passwordstate.DiscoveryJob.QueryDiscoveryJobs(Request.QueryString("DiscoveryJobID"))

        For Each row As DataRow In dataTable.Rows

            Dim jobType As String = row("JobType").ToString()

            ' The Windows local admin job is the only type that shows the local admin group field.
            Select Case jobType

                Case "Cisco IOS Accounts"
                    JobTypeLabel.Text = "Edit Cisco IOS Accounts Discovery Job"

                Case "Fortigate Accounts"
                    JobTypeLabel.Text = "Edit Fortigate Accounts Discovery Job"

                Case "HP H3C Accounts"
                    JobTypeLabel.Text = "Edit HP H3C Accounts Discovery Job"

                Case "Juniper Junos Accounts"
                    JobTypeLabel.Text = "Edit Juniper Junos Accounts Discovery Job"

                Case "Linux And Mac Accounts"
                    JobTypeLabel.Text = "Edit Linux and Mac Accounts Discovery Job"

                Case "MS SQL Database Accounts"
                    JobTypeLabel.Text = "Edit MS SQL Database Accounts Discovery Job"

                Case "MariaDB Database Accounts"
                    JobTypeLabel.Text = "Edit MariaDB Database Accounts Discovery Job"

                Case "MySQL Database Accounts"
                    JobTypeLabel.Text = "Edit MySQL Database Accounts Discovery Job"

                Case "Oracle Database Accounts"
                    JobTypeLabel.Text = "Edit Oracle Database Accounts Discovery Job"

                Case "PostgreSQL Database Accounts"
                    JobTypeLabel.Text = "Edit PostgreSQL Database Accounts Discovery Job"

                Case "SonicWALL Accounts"
                    JobTypeLabel.Text = "Edit SonicWALL Accounts Discovery Job"

                Case "Windows Local Admin Accounts"
                    JobTypeLabel.Text = "Edit Windows Local Admin Accounts Discovery Job"
                    LocalAdminGroupDIV.Visible = True

            End Select

            Scripts.SelectedValue = row("ScriptID")
            JobName.Text = row("JobName").ToString()
            JobDescription.Text = row("JobDescription").ToString()
            SimulationMode.Checked = row("SimulationMode")

            ' Sets the site again from the job row, after Page_Load already filtered the
            ' site-dependent lists by the value from GetDiscoveryJobSiteID.
            Sites.SelectedValue = row("SiteID").ToString()

            ReportAllActivities.SelectedValue = row("ReportAllActivities").ToString()

            ' Stored systems are colon-separated, so "Ubuntu:Debian" checks both items; a value
            ' with no matching item, such as one of the two excluded Windows versions, is skipped
            ' without notice.
            Dim strArray() As String = row("OperatingSystems").Split(New Char() {":"c})
            Dim i As Integer

            For i = 0 To strArray.Count - 1
                If OperatingSystems.FindItemByValue(strArray(i)) IsNot Nothing Then
                    OperatingSystems.SelectedValue = strArray(i)
                    OperatingSystems.SelectedItem.Checked = True
                End If
            Next

            Dim strArray2() As String = row("HostTypes").Split(New Char() {":"c})
            Dim j As Integer

            ' Host types are restored the same way, by selecting each matching item and then
            ' checking it.
            For j = 0 To strArray2.Count - 1
                If HostTypes.FindItemByValue(strArray2(j)) IsNot Nothing Then
                    HostTypes.SelectedValue = strArray2(j)
                    HostTypes.SelectedItem.Checked = True
                End If
            Next

            IncHostName.Text = row("IncHostName").ToString()
            IncTagName.Text = row("IncTagName").ToString()
            ExcHostName.Text = row("ExcHostName").ToString()
            ExcTagName.Text = row("ExcTagName").ToString()

            AccountsToDiscover.Text = row("AccountsToDiscover").ToString()
            AccountsToExclude.Text = row("AccountsToExclude").ToString()
            AdminGroupName.Text = row("AdminGroupName").ToString()

            GenRandomPassword.SelectedValue = row("GenRandomPassword")

            ResetPassword.SelectedValue = row("ResetPassword")
            PasswordResetEnabled.Checked = row("PasswordResetEnabled")
            HeartbeatEnabled.Checked = row("HeartbeatEnabled")

            ' Kept in the session so RefreshSiteIDFilters can reselect this list after a site
            ' change.
            Session("JobPasswordListID") = row("PasswordListID").ToString()
            PasswordListComboBox.SelectedValue = row("PasswordListID").ToString()

            InitialPassword.Text = row("InitialPassword").ToString()

            Title_Field.Text = row("Title").ToString()
            Description.Text = row("Description").ToString()
            PrivilegedAccountCredential.SelectedValue = row("PrivilegedAccountID").ToString()

            RequiresCheckOut.Checked = row("RequiresCheckOut")
            ChangeOnCheckin.Checked = row("ChangeOnCheckin")

            ' The check-in schedule is stored as hour and minute, so "13:30" selects hour "13" and
            ' minute "30"; an empty value falls back to 01:00.
            If row("CheckInSchedule").ToString <> "" Then
                Dim strArray3() As String = row("CheckInSchedule").Split(New Char() {":"c})
                CheckInHour.SelectedValue = strArray3(0)
                CheckInMin.SelectedValue = strArray3(1)
            Else
                CheckInHour.SelectedValue = "01"
                CheckInMin.SelectedValue = "00"
            End If


            Interval.SelectedValue = row("Interval").ToString()

            ' Stored hours and minutes may have a single digit, while the combo boxes use
            ' two-digit values, so 7 becomes "07" before it is selected.
            If row("DiscoveryHour").ToString().Length = 1 Then
                DiscoveryHour.SelectedValue = "0" + row("DiscoveryHour").ToString()
            Else
                DiscoveryHour.SelectedValue = row("DiscoveryHour").ToString()
            End If

            If row("DiscoveryMinute").ToString().Length = 1 Then
                DiscoveryMinute.SelectedValue = "0" + row("DiscoveryMinute").ToString()
            Else
                DiscoveryMinute.SelectedValue = row("DiscoveryMinute").ToString()
            End If

            DayOfWeek.SelectedValue = row("DayOfWeek").ToString()
            DayOfMonth.SelectedValue = row("DayOfMonth").ToString()

            ' Shows the daily, weekly or monthly panel that matches the restored interval.
            ShowIntervalSettings()

            ' Refresh Maintenance Details
            If Sites.SelectedItem.Attributes("MaintenanceStart") <> "" Then
                MaintenanceWindowDiv.Visible = True
                MaintenanceWindow.Text = "Starts at " + Sites.SelectedItem.Attributes("MaintenanceStart") + ":00, and finishes at " + Sites.SelectedItem.Attributes("MaintenanceFinish") + ":00."
            Else
                MaintenanceWindowDiv.Visible = False
            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns without saving to the administration area or to the discovery jobs page, depending
    ''' on where the user came from.
    ''' </summary>
    Protected Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelButton.Click

        If Session("NavigatedFromAdministration") = "True" Then
            Response.Redirect("/admin/accountdiscovery")
        Else
            Response.Redirect("/passwords/discovery/default.aspx")
        End If

    End Sub

    Protected Sub Interval_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Interval.SelectedIndexChanged

        ShowIntervalSettings()

    End Sub

    ''' <summary>
    ''' "D" shows the daily settings, "W" the weekly ones, and any other value, including none,
    ''' shows the monthly settings.
    ''' </summary>
    Sub ShowIntervalSettings()

        If Interval.SelectedValue = "D" Then
            DailyDiv.Visible = True
            WeeklyDiv.Visible = False
            MonthlyDiv.Visible = False
        Else
            If Interval.SelectedValue = "W" Then
                DailyDiv.Visible = False
                WeeklyDiv.Visible = True
                MonthlyDiv.Visible = False
            Else
                DailyDiv.Visible = False
                WeeklyDiv.Visible = False
                MonthlyDiv.Visible = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the password list combo box with the lists of the selected site that are not folders,
    ''' have password resets enabled and are not private, and puts a default entry in front.
    ''' </summary>
    Sub QueryPasswordLists()

        PasswordListComboBox.Items.Clear()

        Dim siteID As String = ""
        Dim x As Integer = 0
        Dim dataTable As DataTable

        dataTable = Passwordstate.PasswordList.GetBasicPasswordListInformation()

        siteID = Sites.SelectedValue

        For Each dataRow As DataRow In dataTable.Rows
            ' The flags are compared as text, so a row only qualifies when Folder reads "False",
            ' PasswordResetEnabled reads "True" and PrivatePasswordList reads "False".
            If (siteID = dataRow("SiteID")) AndAlso ((dataRow("Folder").ToString() = "False") And (dataRow("PasswordResetEnabled") = "True") And (dataRow("PrivatePasswordList") = "False")) Then

                Dim item As New RadComboBoxItem
                ' Lists at the root show as "\Name", while a list under "\Finance" shows as
                ' "\Finance\Name", with the separator added only when the path is not the root.
                If (dataRow("TreePath").ToString() = "\") Then
                    item.Text = dataRow("TreePath").ToString() & dataRow("PasswordList")
                Else
                    item.Text = dataRow("TreePath").ToString() + "\" & dataRow("PasswordList")
                End If
                item.Value = dataRow("PasswordListID")
                item.ToolTip = dataRow("Description") & Chr(13) & "(Tree Path = " & dataRow("TreePath").ToString() & ")"

                item.Attributes.Add("EnablePasswordResetSchedule", dataRow("EnablePasswordResetSchedule").ToString())

                ' Lists without their own image use the key bullet image.
                If dataRow("ImageFileName").ToString() = "" Then
                    item.ImageUrl = "~/images/bullet_key.png"
                Else
                    item.ImageUrl = "/images/LookupImages/" + dataRow("ImageFileName").ToString()
                End If


                PasswordListComboBox.Items.Insert(x, item)
                x = x + 1

            End If
        Next

        ' The default entry has value "0", which SaveButton_Click rejects, and its schedule
        ' attribute reads "False" so it still has the attribute that the selection handler looks
        ' up.
        Dim defaultItem As New RadComboBoxItem
        defaultItem.Text = "-- Select Password List --"
        defaultItem.Value = "0"
        defaultItem.Attributes.Add("EnablePasswordResetSchedule", "False")
        PasswordListComboBox.Items.Insert(0, defaultItem)

        ' When no password list qualifies the browser opens a warning window once the response
        ' loads.
        If x = 0 Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "JavaScript", "OpenPasswordListWarningWindow();", True)
        End If

    End Sub

    ''' <summary>
    ''' Fills the privileged account combo box with the accounts the current user can access at the
    ''' selected site, sorted, with a default entry first.
    ''' </summary>
    Sub QueryPrivilegedAccounts()

        Dim siteID As String = ""
        Dim x As Integer = 0
        Dim dataTable As DataTable

        dataTable = Passwordstate.PrivilegedAccount.QueryUserAccessToPrivilegedAccounts(Session("UserID"), True, False)

        siteID = Sites.SelectedValue

        For Each dataRow As DataRow In dataTable.Rows
            ' Accounts at any other site are skipped, so changing the site needs a fresh call
            ' after the list is cleared.
            If (siteID = dataRow("SiteID")) Then
                Dim item As New RadComboBoxItem
                item.Text = dataRow("Description").ToString()
                item.Value = dataRow("PrivilegedAccountID")
                item.ToolTip = "UserName = " + dataRow("UserName").ToString()
                PrivilegedAccountCredential.Items.Insert(x, item)
                x = x + 1
            End If
        Next


        If x > 0 Then
            PrivilegedAccountCredential.DataBind()
            PrivilegedAccountCredential.Sort = RadComboBoxSort.Ascending
            PrivilegedAccountCredential.SortItems()
        End If

        ' Inserted after sorting so the default entry stays at the top.
        Dim defaultItem As New RadComboBoxItem
        defaultItem.Text = "-- Select Privileged Account Credential --"
        defaultItem.Value = "0"
        PrivilegedAccountCredential.Items.Insert(0, defaultItem)

        ' With no account for this site the browser is told to open a warning window.
        If x = 0 Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "JavaScript", "OpenPrivilegedAccountWarningWindow();", True)
        End If

    End Sub

    ''' <summary>
    ''' Validates the form, builds the colon-separated values and the next run time, saves the job
    ''' and leaves the page.
    ''' </summary>
    Protected Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveButton.Click

        ' Both default entries use value "0", so either one still selected stops the save.
        If PasswordListComboBox.SelectedValue = "0" Or PrivilegedAccountCredential.SelectedValue = "0" Then
            RadAjaxManager1.Alert("You must select a Password List and Privileged Account Credential before saving.")
            Exit Sub
        End If


        If HostTypes.CheckedItems.Count = 0 Or OperatingSystems.CheckedItems.Count = 0 Then
            RadAjaxManager1.Alert("You must select at least one Host Type and Operating System before saving.")
            Exit Sub
        End If

        ' Checked values are joined with colons and the trailing colon trimmed, so checking
        ' "Ubuntu" and "Debian" gives "Ubuntu:Debian", the format PopulateFields splits again.
        Dim operatingSystemList As String = ""
        For Each checkedItem As Telerik.Web.UI.RadComboBoxItem In OperatingSystems.CheckedItems
            operatingSystemList = operatingSystemList + checkedItem.Value + ":"
        Next
        operatingSystemList = operatingSystemList.TrimEnd(":")


        ' Saved as two-digit hour and minute joined by a colon, for example "01:00".
        Dim checkinSchedule As String = CheckInHour.SelectedValue + ":" + CheckInMin.SelectedValue

        Dim hostTypeList As String = ""
        For Each checkedItem As Telerik.Web.UI.RadComboBoxItem In HostTypes.CheckedItems
            hostTypeList = hostTypeList + checkedItem.Value + ":"
        Next
        hostTypeList = hostTypeList.TrimEnd(":")

        Dim nextAgentSchedule As DateTime = GetNextAgentSchedule()
        Dim localAdminGroup As String = AdminGroupName.Text

        ' Uses Session("JobType") rather than the stored job row; a Windows local admin job with
        ' no group name is saved with "Administrators".
        If Session("JobType") = "Windows Local Admin Accounts" And localAdminGroup = "" Then
            localAdminGroup = "Administrators"
        End If

        ' The argument order must match EditAccountsDiscoveryJob's parameter list, since every
        ' value is passed by position.
        Passwordstate.DiscoveryJob.EditAccountsDiscoveryJob(Request.QueryString("DiscoveryJobID"), JobName.Text, JobDescription.Text, InitialPassword.Text, Title_Field.Text, Description.Text, PasswordListComboBox.SelectedValue, PrivilegedAccountCredential.SelectedValue, operatingSystemList, DiscoveryHour.SelectedValue, DiscoveryMinute.SelectedValue, Interval.SelectedValue, DayOfWeek.SelectedValue, DayOfMonth.SelectedValue, SimulationMode.Checked, AccountsToDiscover.Text, AccountsToExclude.Text, PasswordResetEnabled.Checked, HeartbeatEnabled.Checked, RequiresCheckOut.Checked, ChangeOnCheckin.Checked, checkinSchedule, GenRandomPassword.SelectedValue, ResetPassword.SelectedValue, hostTypeList, IncHostName.Text, IncTagName.Text, ExcHostName.Text, ExcTagName.Text, Sites.SelectedValue, nextAgentSchedule, localAdminGroup, ReportAllActivities.SelectedValue, Scripts.SelectedValue)


        If Session("NavigatedFromAdministration") = "True" Then
            Response.Redirect("/admin/accountdiscovery")
        Else
            Response.Redirect("/passwords/discovery/default.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Works out the first run at the chosen time that is not already past, from the interval,
    ''' hour, minute and day settings; with none of the three intervals recognised it returns an
    ''' unset DateTime.
    ''' </summary>
    Function GetNextAgentSchedule() As DateTime

        ' The schedule is laid on today's date at midnight; the comparisons below use the current time.
        Dim nextAgentDate As DateTime = Passwordstate.Common.GetCurrentDateTime().Date

        Dim nextDateTime As New DateTime()

        ' Daily: today at the chosen time, or tomorrow when that time has passed; at 14:00 a 09:30
        ' schedule gives 09:30 tomorrow.
        If Interval.SelectedValue = "D" Then
            nextDateTime = nextAgentDate.AddHours(DiscoveryHour.SelectedValue).AddMinutes(DiscoveryMinute.SelectedValue)
            If nextDateTime < Passwordstate.Common.GetCurrentDateTime() Then
                nextDateTime = nextDateTime.AddDays(1)
            End If
        End If

        ' Weekly: the selected value minus one is compared with .NET's DayOfWeek, where Sunday is
        ' 0; on a Wednesday (3) the value "6" moves 5 - 3 = 2 days ahead to Friday, and "2" moves
        ' back to Monday, which has passed, so seven days are added.
        If Interval.SelectedValue = "W" Then
            nextAgentDate = nextAgentDate.AddDays(CInt(DayOfWeek.SelectedValue - 1) - nextAgentDate.DayOfWeek)
            nextDateTime = nextAgentDate.AddHours(DiscoveryHour.SelectedValue).AddMinutes(DiscoveryMinute.SelectedValue)
            If nextDateTime < Passwordstate.Common.GetCurrentDateTime() Then
                nextDateTime = nextDateTime.AddDays(7)
            End If
        End If

        ' Monthly: the run falls in the current month if its time is still ahead, otherwise in the
        ' next month.
        If Interval.SelectedValue = "M" Then

            Dim year As Integer = nextAgentDate.Year
            Dim month As Integer = nextAgentDate.Month

            Dim strDate As String
            Dim isValidDate As Boolean

            ' A day value of "0" means the last day of the month; passing month + 1 also works in
            ' December, because DateSerial rolls month 13 into January of the next year.
            If DayOfMonth.SelectedValue = "0" Then
                nextAgentDate = GetLastDayOfMonth(month, year)
                nextDateTime = nextAgentDate.AddHours(DiscoveryHour.SelectedValue).AddMinutes(DiscoveryMinute.SelectedValue)
                If nextDateTime < Passwordstate.Common.GetCurrentDateTime() Then
                    nextDateTime = GetLastDayOfMonth(month + 1, year).AddHours(DiscoveryHour.SelectedValue).AddMinutes(DiscoveryMinute.SelectedValue)
                End If
            Else

                ' A day the month lacks, such as day 30 in February, fails IsDate and is replaced
                ' by the month's last day.
                strDate = year.ToString() + "-" + month.ToString() + "-" + DayOfMonth.SelectedValue
                isValidDate = IsDate(strDate)

                If isValidDate = True Then
                    ' The text just accepted by IsDate is converted to a Date implicitly here.
                    nextAgentDate = year & "-" & month & "-" & DayOfMonth.SelectedValue
                Else
                    nextAgentDate = GetLastDayOfMonth(month, year)
                End If

                nextDateTime = nextAgentDate.AddHours(DiscoveryHour.SelectedValue).AddMinutes(DiscoveryMinute.SelectedValue)
                If nextDateTime < Passwordstate.Common.GetCurrentDateTime() Then
                    ' The chosen day of the next month, or its last day when that month is shorter.
                    ' For example, the 31st moved on from month 4 lands on 31 May, and from month 1
                    ' on the last day of month 2.
                    nextDateTime = DateSerial(year, month + 1, Math.Min(CInt(DayOfMonth.SelectedValue), GetLastDayOfMonth(month + 1, year).Day)).AddHours(DiscoveryHour.SelectedValue).AddMinutes(DiscoveryMinute.SelectedValue)
                End If
            End If
        End If

        Return nextDateTime


    End Function

    ''' <summary>
    ''' DateSerial treats day 0 as the day before the first of the month, so asking for month + 1
    ''' gives the last day of intMonth; month 2 of 2024 gives DateSerial(2024, 3, 0), which is 29
    ''' February 2024.
    ''' </summary>
    Function GetLastDayOfMonth(ByVal intMonth As Integer, ByVal intYear As Integer) As Date
        GetLastDayOfMonth = DateSerial(intYear, intMonth + 1, 0)
    End Function

    ''' <summary>
    ''' Warns when the chosen list has no password reset schedule and remembers the choice for later
    ''' site changes; choosing the default entry does neither.
    ''' </summary>
    Protected Sub PasswordListComboBox_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles PasswordListComboBox.SelectedIndexChanged

        If PasswordListComboBox.SelectedValue <> "0" Then
            If PasswordListComboBox.SelectedItem.Attributes("EnablePasswordResetSchedule") = "False" Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "JavaScript", "ShowResetOptionsWarning();", True)
            End If

            Session("JobPasswordListID") = PasswordListComboBox.SelectedValue

        End If

    End Sub

    ''' <summary>
    ''' Keeps ResetPassword in step with the checkbox; comparing the Boolean with "False" relies on
    ''' Visual Basic's implicit conversion between text and Boolean.
    ''' </summary>
    Private Sub PasswordResetEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles PasswordResetEnabled.CheckedChanged
        If PasswordResetEnabled.Checked = "False" Then
            ResetPassword.SelectedValue = "False"
        Else
            ResetPassword.SelectedValue = "True"
        End If
    End Sub

End Class
