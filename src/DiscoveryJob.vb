Namespace Passwordstate

    ''' <summary>
    ''' Shared methods that read and write rows of DiscoveryJobs through the Database module's Query
    ''' and Execute, each matching the job by DiscoveryJobID sent as a parameter.
    ''' </summary>
    Public Class DiscoveryJob

        ''' <summary>
        ''' The job's site, or "" when there is no such job.
        ''' </summary>
        Public Shared Function GetDiscoveryJobSiteID(discoveryJobID As Integer) As String
            ' Only the first returned row is read. The ID goes in as a parameter, so it is never
            ' spliced into the SQL text.
            Dim table As DataTable = Query("SELECT SiteID FROM DiscoveryJobs WHERE DiscoveryJobID = @DiscoveryJobID", "@DiscoveryJobID", discoveryJobID)
            ' A job whose SiteID is DBNull also gives "", as DBNull's ToString returns an empty
            ' string, so a caller cannot tell a missing job from one without a site.
            Return If(table.Rows.Count = 0, "", table.Rows(0)("SiteID").ToString())
        End Function

        ''' <summary>
        ''' Returns all columns of the job, or an empty table for an unknown ID. Global_asax reads
        ''' JobType from its first row on each GET that names a DiscoveryJobID, after VB converts
        ''' the query string text to Integer.
        ''' </summary>
        Public Shared Function QueryDiscoveryJobs(discoveryJobID As Integer) As DataTable
            Return Query("SELECT * FROM DiscoveryJobs WHERE DiscoveryJobID = @DiscoveryJobID", "@DiscoveryJobID", discoveryJobID)
        End Function

        ''' <summary>
        ''' Overwrites the stored job with the given values in one UPDATE. JobType and
        ''' DiscoveryJobID are not among the columns set, so a save never changes a job's type. An
        ''' ID with no row updates nothing and raises no error, as Execute drops the row count.
        ''' </summary>
        Public Shared Sub EditAccountsDiscoveryJob(discoveryJobID As Integer, jobName As String, jobDescription As String, initialPassword As String, title As String, description As String, passwordListID As Integer, privilegedAccountID As Integer, operatingSystems As String, discoveryHour As Integer, discoveryMinute As Integer, interval As String, dayOfWeek As Integer, dayOfMonth As Integer, simulationMode As Boolean, accountsToDiscover As String, accountsToExclude As String, passwordResetEnabled As Boolean, heartbeatEnabled As Boolean, requiresCheckOut As Boolean, changeOnCheckin As Boolean, checkInSchedule As String, genRandomPassword As Boolean, resetPassword As Boolean, hostTypes As String, incHostName As String, incTagName As String, excHostName As String, excTagName As String, siteID As Integer, nextRunTime As DateTime, adminGroupName As String, reportAllActivities As Boolean, scriptID As Integer)
            ' Each @name in the SQL has one pair of the same name. The pairs start with
            ' @DiscoveryJobID though it comes last in the SQL, which relies on the provider
            ' binding parameters by name rather than by position. A column added here needs both a
            ' SET entry and a pair.
            Execute("UPDATE DiscoveryJobs SET JobName = @JobName, JobDescription = @JobDescription, InitialPassword = @InitialPassword, Title = @Title, Description = @Description, " +
                    "PasswordListID = @PasswordListID, PrivilegedAccountID = @PrivilegedAccountID, OperatingSystems = @OperatingSystems, DiscoveryHour = @DiscoveryHour, " +
                    "DiscoveryMinute = @DiscoveryMinute, Interval = @Interval, DayOfWeek = @DayOfWeek, DayOfMonth = @DayOfMonth, SimulationMode = @SimulationMode, " +
                    "AccountsToDiscover = @AccountsToDiscover, AccountsToExclude = @AccountsToExclude, PasswordResetEnabled = @PasswordResetEnabled, " +
                    "HeartbeatEnabled = @HeartbeatEnabled, RequiresCheckOut = @RequiresCheckOut, ChangeOnCheckin = @ChangeOnCheckin, CheckInSchedule = @CheckInSchedule, " +
                    "GenRandomPassword = @GenRandomPassword, ResetPassword = @ResetPassword, HostTypes = @HostTypes, IncHostName = @IncHostName, IncTagName = @IncTagName, " +
                    "ExcHostName = @ExcHostName, ExcTagName = @ExcTagName, SiteID = @SiteID, NextRunTime = @NextRunTime, AdminGroupName = @AdminGroupName, " +
                    "ReportAllActivities = @ReportAllActivities, ScriptID = @ScriptID WHERE DiscoveryJobID = @DiscoveryJobID",
                    "@DiscoveryJobID", discoveryJobID, "@JobName", jobName, "@JobDescription", jobDescription, "@InitialPassword", initialPassword, "@Title", title,
                    "@Description", description, "@PasswordListID", passwordListID, "@PrivilegedAccountID", privilegedAccountID, "@OperatingSystems", operatingSystems,
                    "@DiscoveryHour", discoveryHour, "@DiscoveryMinute", discoveryMinute, "@Interval", interval, "@DayOfWeek", dayOfWeek, "@DayOfMonth", dayOfMonth,
                    "@SimulationMode", simulationMode, "@AccountsToDiscover", accountsToDiscover, "@AccountsToExclude", accountsToExclude,
                    "@PasswordResetEnabled", passwordResetEnabled, "@HeartbeatEnabled", heartbeatEnabled, "@RequiresCheckOut", requiresCheckOut,
                    "@ChangeOnCheckin", changeOnCheckin, "@CheckInSchedule", checkInSchedule, "@GenRandomPassword", genRandomPassword, "@ResetPassword", resetPassword,
                    "@HostTypes", hostTypes, "@IncHostName", incHostName, "@IncTagName", incTagName, "@ExcHostName", excHostName, "@ExcTagName", excTagName,
                    "@SiteID", siteID, "@NextRunTime", nextRunTime, "@AdminGroupName", adminGroupName, "@ReportAllActivities", reportAllActivities, "@ScriptID", scriptID)
        End Sub

    End Class

End Namespace
