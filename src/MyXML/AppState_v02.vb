' Upgrades the state file to version 2 by editing it with XmlDocument: Run loads the file, applies
' five steps in turn and saves once at the end. Each step checks for its element first, so a step
' whose element is already present, or already absent for the removal, does nothing. Run catches
' nothing, so a missing root, App or Log element throws to the caller and the file is not saved.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions

Namespace MyXML
    Friend Class AppState_v02 : Implements IUpdate

        Public Function File() As XML Implements IUpdate.File
            Return XML.AppState
        End Function

        Public Sub Run(path As String) Implements IUpdate.Run
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.Load(path)

            Me.CreateUltimoAvisoLicencaElement(xmlDoc)
            Me.CreateBackupManagerWorkedElement(xmlDoc)
            Me.RemoveUltimaActualizacaoElement(xmlDoc)

            Me.CreateBeforeUpdateVersionElement(xmlDoc)

            Me.CreateLastImagensBackupElement(xmlDoc)

            xmlDoc.Save(path)
        End Sub

        Private Sub CreateUltimoAvisoLicencaElement(ByRef doc As System.Xml.XmlDocument)
            Dim app As System.Xml.XmlElement = doc("root")("App")
            If app("ExpiraLicencaAviso") IsNot Nothing Then Return

            Dim element As System.Xml.XmlElement = doc.CreateElement("ExpiraLicencaAviso")
            ' The warning time is seeded as one day before now.
            element.InnerText = (Now.AddDays(-1)).To_ddmmyyyyhhmmss
            app.AppendChild(element)
        End Sub

        Private Sub CreateBackupManagerWorkedElement(ByRef doc As System.Xml.XmlDocument)
            Dim app As System.Xml.XmlElement = doc("root")("App")
            If app("BackupManagerWorked") IsNot Nothing Then Return

            Dim element As System.Xml.XmlElement = doc.CreateElement("BackupManagerWorked")
            ' An empty value is what App.Load reads as Date.MinValue.
            element.InnerText = ""
            app.AppendChild(element)
        End Sub

        Private Sub RemoveUltimaActualizacaoElement(ByRef doc As System.Xml.XmlDocument)
            Dim app As System.Xml.XmlElement = doc("root")("App")
            If app("UltimaActualizacao") Is Nothing Then Return

            ' App.Load no longer reads UltimaActualizacao, so it is dropped.
            app.RemoveChild(app("UltimaActualizacao"))
        End Sub

        Private Sub CreateBeforeUpdateVersionElement(ByRef doc As System.Xml.XmlDocument)
            Dim app As System.Xml.XmlElement = doc("root")("Log")
            If app("BeforeUpdateVersion") IsNot Nothing Then Return

            Dim element As System.Xml.XmlElement = doc.CreateElement("BeforeUpdateVersion")
            element.InnerText = "0.0.0.0"
            app.AppendChild(element)
        End Sub

        Private Sub CreateLastImagensBackupElement(ByRef doc As System.Xml.XmlDocument)
            Dim app As System.Xml.XmlElement = doc("root")("App")
            If app("LastImagensBackup") IsNot Nothing Then Return

            Dim element As System.Xml.XmlElement = doc.CreateElement("LastImagensBackup")
            ' LastImagensBackup is seeded with now and is later read and removed by AppState_v04.
            element.InnerText = (Now).To_ddmmyyyyhhmmss
            app.AppendChild(element)
        End Sub

        Public Function Version() As Integer Implements IUpdate.Version
            Return 2
        End Function
    End Class
End Namespace
