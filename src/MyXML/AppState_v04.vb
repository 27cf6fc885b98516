' Upgrades the state file to version 4 by adding a root/SQLLastBAK section. It holds one child for
' each BdItem value other than 0, named by GetName, with the numeric value as its value attribute
' and a last-copy date as its text.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Shared

Namespace MyXML
    Friend Class AppState_v04 : Implements IUpdate

        Public Function File() As XML Implements IUpdate.File
            Return XML.AppState
        End Function

        Public Sub Run(path As String) Implements IUpdate.Run
            Dim doc = XDocument.Load(path)

            Dim elements As New List(Of XElement)
            Dim app = doc...<root>.<App>.First

            For Each bd As BdItem In [Enum].GetValues(GetType(BdItem))
                If bd = 0 Then Continue For

                Dim lastBak = Now.AddDays(-1)
                ' Imagens keeps its old LastImagensBackup time, which is removed once read, while
                ' every other item starts one day before now.
                If bd = BdItem.Imagens Then lastBak = app.<LastImagensBackup>.Value.ToDate(Now.AddDays(-1))

                elements.Add(<<%= bd.GetName() %> value=<%= CInt(bd) %>><%= lastBak.To_ddmmyyyyhhmmss %></>)
            Next

            doc...<root>.First.Add(<SQLLastBAK><%= elements %></SQLLastBAK>)
            app.<LastImagensBackup>.Remove()

            doc.Save(path)
        End Sub

        Public Function Version() As Integer Implements IUpdate.Version
            Return 4
        End Function
    End Class
End Namespace
