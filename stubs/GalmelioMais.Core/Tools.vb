' Stand-ins for the helpers of the maker's core library (GalmelioMais.Core): encryption of stored
' passwords, network-share access and isolated application domains.
Imports System.Security.Cryptography
Imports System.Text

Namespace GalmelioMais.Core

    ''' <summary>
    ''' Reversible AES encryption of short texts, as base 64. Text that is not its cipher text
    ''' decrypts to "".
    ''' </summary>
    Public Class CrypTool
        Private Shared ReadOnly Key As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("GalmelioMais.Core.CrypTool"))

        Public Function Encrypt(text As String) As String
            Using aes As Aes = Aes.Create()
                aes.Key = Key
                aes.GenerateIV()
                Using encryptor = aes.CreateEncryptor()
                    Dim plain = Encoding.UTF8.GetBytes(If(text, ""))
                    Dim cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length)
                    Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
                End Using
            End Using
        End Function

        Public Function Decrypt(text As String) As String
            Try
                Dim data = Convert.FromBase64String(text)
                Using aes As Aes = Aes.Create()
                    aes.Key = Key
                    aes.IV = data.Take(16).ToArray()
                    Using decryptor = aes.CreateDecryptor()
                        Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
                    End Using
                End Using
            Catch
                Return ""
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Stand-in for a Windows network connection (net use): this machine has no shares, so a share
    ''' path \\server\X$\folder names the folder X:\folder (on Unix, the path after the server) on
    ''' this machine, and the connection succeeds when that folder exists.
    ''' </summary>
    Public Class UNCAccessWithCredentials
        Implements IDisposable

        Public Property LastError As Integer

        Public Function NetUseWithCredentials(uncPath As String, user As String, domain As String, password As String) As Boolean
            Dim path = If(uncPath, "").TrimStart("\"c)
            Dim slash = path.IndexOf("\"c)
            path = If(slash < 0, "", path.Substring(slash + 1).Replace("$", ":"))
            If path <> "" AndAlso IO.Directory.Exists(path) Then Return True
            LastError = 67 ' ERROR_BAD_NET_NAME
            Return False
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' An instance of T made in a new application domain, which Dispose unloads.
    ''' </summary>
    Public NotInheritable Class Isolated(Of T As MarshalByRefObject)
        Implements IDisposable

        Private _domain As AppDomain

        Public ReadOnly Property Instance As T

        Public Sub New()
            _domain = AppDomain.CreateDomain("Isolated " & GetType(T).Name & " " & Guid.NewGuid().ToString(), Nothing, AppDomain.CurrentDomain.SetupInformation)
            _Instance = CType(_domain.CreateInstanceAndUnwrap(GetType(T).Assembly.FullName, GetType(T).FullName), T)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _domain Is Nothing Then Return
            AppDomain.Unload(_domain)
            _domain = Nothing
        End Sub
    End Class

End Namespace
