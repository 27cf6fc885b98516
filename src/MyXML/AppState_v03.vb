Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions

Namespace MyXML
    ''' <summary>
    ''' Migration step 3 adds a failed-update counter inside App.
    ''' </summary>
    Friend Class AppState_v03 : Implements IUpdate

        Public Function File() As XML Implements IUpdate.File
            Return XML.AppState
        End Function

        Public Sub Run(path As String) Implements IUpdate.Run
            Dim doc = XDocument.Load(path)

            ' The check leaves an existing count untouched. App.Load reads this element as
            ' FailedUpdateAttempts.
            If doc...<root>.<App>.<ActualizacoesFalhadas>.Count = 0 Then

                ' This relies on App already existing, as added by AppState_v01. First throws if
                ' root has no App child.
                Dim AppElement = doc...<root>.<App>.First

                ' New counters start at zero.
                Dim element = <ActualizacoesFalhadas>0</ActualizacoesFalhadas>

                AppElement.Add(element)
            End If

            doc.Save(path)
        End Sub

        Public Function Version() As Integer Implements IUpdate.Version
            Return 3
        End Function
    End Class
End Namespace
