' Upgrades the state file to version 6 by appending an empty root/LocalTasks section, which
' LocalTasks.SetLastRunned later fills with Task elements.
Namespace MyXML
    Friend Class AppState_v06 : Implements IUpdate

        Public Function File() As XML Implements IUpdate.File
            Return XML.AppState
        End Function

        Public Sub Run(path As String) Implements IUpdate.Run
            Dim doc = XDocument.Load(path)

            Dim root = doc...<root>.First
            root.Add(<LocalTasks></LocalTasks>)

            doc.Save(path)
        End Sub

        Public Function Version() As Integer Implements IUpdate.Version
            Return 6
        End Function
    End Class
End Namespace
