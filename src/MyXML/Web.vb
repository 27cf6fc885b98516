' Reads and writes an XML index of per-application update entries, keeping the last read in a
' shared dictionary keyed by application. Until Load(uri) runs, the other Load overloads and
' CanRead see only an empty cache. Save edits one entry in the file and writes the file back
' without touching the cache.
Imports System.Xml.Linq
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions

Namespace MyXML
Public Class Web

    Private Shared _Info As New Dictionary(Of AppItem, WebItem)

    ''' <summary>
    ''' Carrega um dicionário.
    ''' </summary>
    Public Shared Function Load() As Dictionary(Of AppItem, WebItem)
        Return _Info
    End Function

    Public Shared Function Load(app As AppItem) As WebItem
        Return _Info.Try(app, New WebItem("0.0.0.0", New Date(1900, 1, 1), "", UpdateType.Normal, app))
    End Function

    Public Shared Function Load(uri As String) As Dictionary(Of AppItem, WebItem)

        Dim _uri As String = uri.Replace("://", ":///").Replace("//", "/")
        ' A fresh GUID in the query makes every HTTP request URL unique, so no cached copy is
        ' served.
        If _uri.StartsWith("http") Then _uri = _uri & "?_=" & Guid.NewGuid().ToString()

        ' The cache is replaced before parsing, so a failed read leaves it empty and CanRead
        ' returns False.
        _Info = New Dictionary(Of AppItem, WebItem)
        Try
            Dim doc As XDocument = XDocument.Load(_uri)
            ' This visits every nested element, including the Assembly, Day, File and UpdateStatus
            ' children; the app check below drops those without a usable value attribute.
            For Each node In doc.Descendants(XName.Get("root", "")).Descendants()
                Dim [assembly] = node.Elements(XName.Get("Assembly")).Value.As(Of String)("0.0.0.0")
                Dim day = Extension.ToDate(node.Elements(XName.Get("Day")).Value, New Date(1900, 1, 1))
                Dim _file = node.Elements(XName.Get("File")).Value
                Dim updateStatus = node.Elements(XName.Get("UpdateStatus")).Value.As(Of UpdateType)(UpdateType.Normal)

                Dim app = node.@value.As(Of Integer)(-1)
                If app < 0 Then Continue For

                ' A later element with the same app number overwrites an earlier one.
                _Info(app) = New WebItem([assembly], day, _file, updateStatus, app)
            Next

        Catch ex As Exception
            Log.Write(ex, "Web.Load(string) " & uri)
        End Try

        Return _Info
    End Function

    Public Shared Function CanRead() As Boolean
        Return _Info.Count > 0
    End Function

    Public Shared Sub Save(uri As String, app As AppItem, item As WebItem)
        Try
            ' Unlike Load, the uri is used unchanged, and doc.Save writes back to it, so it must
            ' be a writable file path.
            Dim doc As XDocument = XDocument.Load(uri)

            Dim root = (From x In doc.Descendants(XName.Get("root", "")).Descendants()
                Where x.@value = app).FirstOrDefault()

            ' When no element matches this app, the file is left unchanged.
            If root Is Nothing Then
                Return
            End If

            'Acerto de conteudos.

            root.Elements(XName.Get("Assembly")).Value = item.Assembly
            root.Elements(XName.Get("Day")).Value = item.Day.To_ddmmyyyyhhmmss()
            root.Elements(XName.Get("File")).Value = item.File
            ' The status is stored as the enum's number, for example Forcada as 1.
            root.Elements(XName.Get("UpdateStatus")).Value = CInt(item.UpdateStatus)

            doc.Save(uri)
        Catch ex As Exception
            Log.Write(ex, "Web.Save(string, AppItem, WebItem)")
        End Try
    End Sub

    Public Class WebItem

        Public ReadOnly Property Assembly As String
        Public ReadOnly Property Day As Date
        Public ReadOnly Property File As String
        Public ReadOnly Property UpdateStatus As UpdateType
        ReadOnly _App As AppItem

        Public ReadOnly Property Log As String
            Get
                Dim down As WebFileDownloader = New WebFileDownloader()
                ' The log URL is rebuilt on each read, as the app's folder plus log.txt under the
                ' downloader's root URL.
                Return down.GetURLRootFolder(Utils.GetAppName(_App) & "/log.txt")
            End Get
        End Property

        Public Sub New(assembly As String, day As Date, [file] As String, updateStatus As UpdateType, app As AppItem)
            _Assembly = assembly
            _Day = day
            _File = file
            _UpdateStatus = updateStatus
            _App = app
        End Sub
    End Class
End Class
End Namespace
