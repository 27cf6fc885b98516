' Applies versioned update steps to an XML file, first writing an empty root document when the
' file is missing or zero-length. Run instantiates each non-interface IUpdate in the assembly that
' declares IUpdate whose File matches, sorts them by Version and runs each newer than the Version
' element stored under root, saving its number after each step.
Imports System.IO
Imports System.Reflection
Imports GalmelioMais.Core

Namespace MyXML

    Friend Class Builder

        Public Shared Sub Run(path As String, file As MyXML.XML)

            If Not IO.File.Exists(path) OrElse (New FileInfo(path)).Length = 0 Then
                Dim xml_d = New XDocument()
                xml_d.Add(<root></root>)
                xml_d.Save(path)
            End If

            Dim t = GetType(IUpdate)
            Dim asm = Assembly.GetAssembly(t)
            Dim classes = From type In asm.GetTypes() Where t.IsAssignableFrom(type) AndAlso Not type.IsInterface
            Dim list = New List(Of IUpdate)

            For Each cls In classes
                Dim x As IUpdate = Activator.CreateInstance(cls)
                If x.File() <> file Then Continue For
                list.Add(x)
            Next

            Dim versions = list.Select(Function(x) x.Version())
            ' Any repeated version number stops everything: only a message box is shown and no
            ' step runs.
            If versions.Count() <> versions.Distinct().Count() Then
                MsgBox("Há classes com o mesmo número de versão")
            Else
                For Each x In list.OrderBy(Function(i) i.Version())
                    ' The stored version is reloaded before each step, so with stored 2 and steps
                    ' 1, 2, 3 only step 3 runs.
                    If Not GetVersion(path) < x.Version() Then Continue For
                    x.Run(path)
                    SaveVersion(path, x.Version())
                Next
            End If
        End Sub

        Private Shared Sub SaveVersion(configPath As String, version As Integer)
            Dim xml = XDocument.Load(configPath)
            Dim list = xml.Descendants(XName.Get("root")).Descendants()
            Dim xVersion = list.FirstOrDefault(Function(x) x.Name = "Version")
            If xVersion Is Nothing Then
                ' The new element is placed before the first existing element inside root.
                Dim root = list.First()
                Dim e = <Version>1</Version>
                root.AddBeforeSelf(e)
                ' The query is lazy, so re-running it finds the element just inserted.
                xVersion = list.FirstOrDefault(Function(x) x.Name = "Version")
            End If
            xVersion.Value = version
            xml.Save(configPath)
        End Sub

        Private Shared Function GetVersion(configPath As String) As Integer
            Dim xml = XDocument.Load(configPath)
            Dim list = xml.Descendants(XName.Get("root")).Descendants()
            Dim xVersion = list.FirstOrDefault(Function(x) x.Name = "Version")
            ' A file with no Version element counts as version 0.
            If xVersion Is Nothing Then Return 0
            Return CInt(xVersion.Value)
        End Function

    End Class
End Namespace
