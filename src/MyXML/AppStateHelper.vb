' Reads and writes stored application-state records to decide whether periodic jobs are due, and
' to record when they ran. Each check loads a record, compares a stored date or version with Now
' or a given value, and returns whether the job may run. The matching stamp method writes the new
' value and saves it. Calling a check, running the job and then calling its stamp spaces the job
' out over time. No state is held between calls, because every method loads its own record.
Imports Services.MyXML
Imports System.Security.Permissions
Imports GalmelioMais.Core

Namespace MyXML
Public Class AppStateHelper

    ''' <summary>
    ''' True when at least 30 whole days separate Now and the date written by SendedLogs. Taking Min
    ''' and Max keeps the difference non-negative even if the stored date is later than Now. For
    ''' example, a last send on 1 March and Now on 31 March give 30, so the result is True.
    ''' </summary>
    Public Shared Function CheckIfCanSendLogs() As Boolean
        Dim al = New AppState.Log().Load
        Dim lastDt As Date = al.UltimoEnvio
        If IsDate(lastDt) = False Then Return True
        Dim dates As Date() = {Now, lastDt}
        Dim nrDays = DateDiff(DateInterval.Day, dates.Min, dates.Max)

        Return nrDays >= 30
    End Function

    Public Shared Sub SendedLogs()
        Dim al = New AppState.Log().Load
        al.UltimoEnvio = Now
        al.Save()
    End Sub

    ''' <summary>
    ''' Stores the name of the given AutoUpdaterCalled value in the app record's Update field.
    ''' </summary>
    Public Shared Sub SetIsBeenUpdated(id As AutoUpdaterCalled)
        Dim AS_APP = New AppState.App().Load
        AS_APP.Update = id.GetName
        AS_APP.Save()
    End Sub
   
    Public Shared Sub ResetFailedUpdateCount()
        Dim AS_APP = New AppState.App().Load
        AS_APP.FailedUpdateAttempts = 0
        AS_APP.Save()
    End Sub

    Public Shared Sub UpdateLastLicenceWarning()
        Dim a = New AppState.App().Load
        a.ExpiraLicencaAviso = Now
        a.Save()
    End Sub

    ''' <summary>
    ''' Allows at most one licence warning per day, paired with UpdateLastLicenceWarning. A stored
    ''' date from yesterday gives a difference of 1 or more, so the result is True.
    ''' </summary>
    Public Shared Function CheckIfCanSendWarningLicence() As Boolean
        Dim AS_LIC = New AppState.App().Load
        Dim lastDt As Date = AS_LIC.ExpiraLicencaAviso
        If IsDate(lastDt) = False Then Return True
        Dim dates As Date() = {Now, lastDt}
        Dim nrDays = DateDiff(DateInterval.Day, dates.Min, dates.Max)

        Return nrDays >= 1
    End Function

    ''' <summary>
    ''' Same 30-day rule as CheckIfCanSendLogs, applied to the date stamped by BackupManagerWorked.
    ''' </summary>
    Public Shared Function CheckIfCanWorkOnBackups() As Boolean
        Dim AS_APP = New AppState.App().Load
        Dim lastDt As Date = AS_APP.BackupManagerWorked
        If IsDate(lastDt) = False Then Return True
        Dim dates As Date() = {Now, lastDt}
        Dim nrDays = DateDiff(DateInterval.Day, dates.Min, dates.Max)

        Return nrDays >= 30
    End Function

    Public Shared Sub BackupManagerWorked()
        Dim AS_APP = New AppState.App().Load
        AS_APP.BackupManagerWorked = Now
        AS_APP.Save()
    End Sub

    ''' <summary>
    ''' Once BeforeUpdateRunned stores a version, the pre-update step runs again only for a strictly
    ''' higher version. For example, stored "2.1" with "2.1" passed gives False, and "2.2" passed
    ''' gives True.
    ''' </summary>
    Public Shared Function CheckIfCanRunBeforeUpdate(version As String) As Boolean

        Dim AS_LOG = New AppState.Log().Load
        ' Versions compare part by part, e.g. "3.0.0.0" is above "2.10.0.0".
        Dim storedVersion As System.Version = Nothing
        Dim currentVersion As System.Version = Nothing

        If System.Version.TryParse(AS_LOG.BeforeUpdateVersion, storedVersion) = False Then Return True
        If System.Version.TryParse(version, currentVersion) = False Then Return False

        Return currentVersion > storedVersion

    End Function

    Public Shared Sub BeforeUpdateRunned(version As String)
        Dim AS_LOG = New AppState.Log().Load
        AS_LOG.BeforeUpdateVersion = version
        AS_LOG.Save()
    End Sub

    ''' <summary>
    ''' Decides whether database bd is due for a SQL copy. A database with no configured interval is
    ''' always due. An interval of 0 means copy only when the app has a new version. Otherwise a
    ''' copy is due once enough days have passed, and only during the configured hour. For example,
    ''' with an interval of 15, a last copy 20 days ago and CopyHour 3, the result is True only
    ''' between 3:00 and 3:59.
    ''' </summary>
    Public Shared Function CheckIfCanMakeSQLBak(bd As [Shared].BdItem, appHasNewVersion As Boolean) As Boolean
        Dim cfg_sql = New Config.SQLServer().Load()
        Dim AS_SQL = New AppState.SQLLastBAK().Load()

        If cfg_sql.CopyDays.ContainsKey(bd) = False Then Return True

        Dim nrDaysConfig = cfg_sql.CopyDays(bd).DaysOfInterval
        If nrDaysConfig = 0 AndAlso appHasNewVersion Then Return True

        If nrDaysConfig = 0 Then Return False

        ' With no recorded copy, a copy is due at once, whatever the interval.
        Dim lastDt As Date = Date.MinValue
        If AS_SQL.LastCopy.ContainsKey(bd) Then lastDt = AS_SQL.LastCopy(bd)

        Dim dates As Date() = {Now, lastDt}
        Dim nrDays = DateDiff(DateInterval.Day, dates.Min, dates.Max)

        Return nrDays >= nrDaysConfig AndAlso (Now.Hour = cfg_sql.CopyHour)
    End Function

End Class
End Namespace
