' Holds credential shapes. Credencial has domain, user and password. Access adds a path to these,
' and SQLSA holds only a user and password.
Imports System.Xml.Serialization
Imports Services.C.Config
Imports System.IO
Imports Services.DTO

Namespace MSSQL.DTO.UNC
Public Class Credencial
    Public Property Domain As String
    Public Property User As String
    Public Property Pass As String
End Class
Public Class Access
    Inherits Credencial
    Public Property Path As String
End Class
End Namespace
Namespace MSSQL.DTO.SA
Public Class SQLSA
    Public Property User As String
    Public Property Pass As String
End Class
End Namespace
