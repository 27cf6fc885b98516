Namespace MyXML
    ''' <summary>
    ''' Migration step 5 appends an SQL section to the AppState file.
    ''' </summary>
    Friend Class AppState_v05 : Implements IUpdate

        Public Function File() As XML Implements IUpdate.File
            Return XML.AppState
        End Function

        Public Sub Run(path As String) Implements IUpdate.Run
            Dim doc = XDocument.Load(path)

            ' The SQL element goes under the first root found. Its Utilizadores child gets the
            ' value attribute 12, written as text.
            Dim parent = doc...<root>.First
            ' SQL.Load reads the version attribute, which starts at 0.
            parent.Add(<SQL><Utilizadores value=<%= 12 %> version="0"/></SQL>)

            doc.Save(path)
        End Sub

        Public Function Version() As Integer Implements IUpdate.Version
            Return 5
        End Function
    End Class
End Namespace
