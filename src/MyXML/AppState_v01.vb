Imports GalmelioMais.Core.Extensions

Namespace MyXML
    ''' <summary>
    ''' Migration step 1 for the AppState file. Run adds the Log and App elements under root only
    ''' when they are missing, so running it again on an already updated file adds nothing.
    ''' </summary>
    Friend Class AppState_v01 : Implements IUpdate

        Public Function File() As XML Implements IUpdate.File
            Return XML.AppState
        End Function

        Public Sub Run(path As String) Implements IUpdate.Run
            Dim doc = XDocument.Load(path)

            'Add Log
            If doc...<root>.<Log>.Count = 0 Then

                ' The descendant axis finds root at any depth, and First throws if the document
                ' contains no root element.
                Dim ChildTo = doc...<root>.First
                ' UltimoEnvio starts at the current local time, written with the To_ddmmyyyyhhmmss
                ' extension format.
                Dim elementLog = <Log>
                                     <UltimoEnvio><%= Now.To_ddmmyyyyhhmmss() %></UltimoEnvio>
                                 </Log>

                ChildTo.Add(elementLog)
            End If

            'Add App
            If doc...<root>.<App>.Count = 0 Then

                ' UltimaActualizacao is added here and removed again by AppState_v02.
                doc...<root>.First.Add(<App>
                                           <Update></Update>
                                           <UltimaActualizacao></UltimaActualizacao>
                                       </App>)
            End If

            ' The file is saved even when neither element was added.
            doc.Save(path)
        End Sub

        Public Function Version() As Integer Implements IUpdate.Version
            Return 1
        End Function
    End Class
End Namespace
