' Holds a school's name, email, client code and tax number. The constructor sets all four fields,
' and each property reads and writes its field without checks, so null or empty values pass
' through unchanged.
Namespace DTO
Public Class DTOEscola
    Private _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property
    Private _Email As String
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property
    Private _CodCliente As String
    Public Property CodCliente() As String
        Get
            Return _CodCliente
        End Get
        Set(ByVal value As String)
            _CodCliente = value
        End Set
    End Property
    Private _NIF As String
    Public Property NIF() As String
        Get
            Return _NIF
        End Get
        Set(ByVal value As String)
            _NIF = value
        End Set
    End Property

    ''' <summary>
    ''' The parameters map one-to-one onto the fields in the order name, email, client code, NIF.
    ''' Positional callers must keep that order.
    ''' </summary>
    Public Sub New(ByVal nome As String, ByVal email As String, ByVal codCliente As String, ByVal nif As String)
        _Nome = nome
        _Email = email
        _CodCliente = codCliente
        _NIF = nif
    End Sub
End Class
End Namespace
