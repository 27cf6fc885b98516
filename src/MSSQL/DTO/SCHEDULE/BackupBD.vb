' Describes a backup schedule: the hour to run and the databases to back up, each with its own
' interval in days.
Imports System.Xml.Serialization

Namespace MSSQL.DTO.SCHEDULE
Public Class Backup
    Public Property Hour As Integer
    Public Property BDs As List(Of ItemBD)
End Class
Public Class ItemBD
    Public Property BD As GalmelioMais.Core.Shared.BdItem
    Public Property BDName As String
    Public Property DaysInterval As Integer
End Class
End Namespace
