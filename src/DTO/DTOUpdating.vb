' Pairs a deferred Boolean check with an importance flag and a description. All three values are
' set once in the constructor and exposed read-only.
Namespace DTO
''' <summary>
''' DTO de critérios para execuções relacionadas com actualização ou não.
''' </summary>
Public Class DTOUpdating
    Private _TODO As Func(Of Boolean)
    Public ReadOnly Property TODO() As Func(Of Boolean)
        Get
            Return _TODO
        End Get
    End Property
    Private _Important As Boolean
    Public ReadOnly Property Important() As Boolean
        Get
            Return _Important
        End Get
    End Property
    Private _Description As String
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    Public Sub New(ByVal todo As Func(Of Boolean), ByVal important As Boolean, ByVal description As String)
        _TODO = todo
        _Important = important
        _Description = description
    End Sub
End Class
End Namespace
