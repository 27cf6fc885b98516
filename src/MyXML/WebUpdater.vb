' Reads the updater's own version file and exposes its assembly version and beta flag. Load fills
' the fields and returns the same instance for chaining. CanRead reports whether the last Load
' succeeded; after a failure, the other properties may keep earlier values.
Imports System.Xml.Linq

Namespace MyXML
Public Class WebUpdater

    Private _Assembly As String
    Private _Beta As Boolean
    Private _CanRead As Boolean

    Public ReadOnly Property [Assembly] As String
        Get
            Return _Assembly
        End Get
    End Property

    Public ReadOnly Property Beta As Boolean
        Get
            Return _Beta
        End Get
    End Property

    Public ReadOnly Property CanRead As Boolean
        Get
            Return _CanRead
        End Get
    End Property

    Public Function Load() As WebUpdater
        Dim down As WebFileDownloader = New WebFileDownloader()
        Return Load(down.GetURLUpdaterFolder(C.Config.WEB_MyVersionFile))
    End Function

    Public Function Load(uri As String) As WebUpdater

        Try
            ' Uses the same slash normalization and cache-busting query as Web.Load.
            Dim _uri As String = uri.Replace("://", ":///").Replace("//", "/")
            If _uri.StartsWith("http") Then _uri = _uri & "?_=" & Guid.NewGuid().ToString()

            Dim doc As XDocument = XDocument.Load(_uri)
            ' First throws when there is no root element, which is caught below and sets CanRead
            ' to False.
            Dim elem As XElement = doc.Descendants(XName.Get("root", "")).First()

            _Assembly = elem.Elements(XName.Get("Assembly")).@version
            ' Beta is set only when the text is exactly "1".
            _Beta = elem.Elements(XName.Get("Beta")).Value = "1"

            _CanRead = True

        Catch ex As Exception
            Log.Write(ex, "WebUpdater.Load(string)")
            _CanRead = False
        End Try

        Return Me

    End Function

End Class
End Namespace
