' Defines get and set access to SQL Server backup settings: the backup path, the UNC share path
' and credentials, the SA credentials, and the schedule of databases to back up. Both credential
' setters have one overload taking a DTO and one taking its loose fields.
Imports Services.MSSQL.DTO.UNC
Imports Services.MSSQL.DTO.SA

Namespace MSSQL.Backup.Contracts
Public Interface ISQLServerBackup
    Function GetBackupPath() As String
    Function GetUNCCredencials() As Credencial
    Function GetUNCPath() As String
    Function GetSACredencials() As SQLSA
    Sub SetUNCCredencials(sharedFolderPath As String, domainUser As String, password As String)
    Sub SetUNCCredencials(data As Credencial)
    Sub SetSACredencials(credencials As SQLSA)
    Sub SetSACredencials(user As String, password As String)
    Function GetScheduleBDsToBackup() As DTO.SCHEDULE.Backup
    Sub SetScheduleBdsToBackup(schedule As DTO.SCHEDULE.Backup)
End Interface
End Namespace
