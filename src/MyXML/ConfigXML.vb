' Upgrade steps for the Config XML file, each tied to XML.Config and carrying a Version number.
' Run loads the file at path, adds or adjusts elements, and saves it. Later steps rely on elements
' created by earlier ones: Config_v02 and Config_v04 need the SQLServer element made by
' Config_v01_1, and the Pathes steps need Pathes to have children. Most steps check before adding,
' so a rerun leaves the file as it is. Config_v02, Config_v04 and Config_v07 add without checking,
' so each run appends another copy.
Imports System.Xml.Linq
Imports GalmelioMais.Core

Namespace MyXML

''' <summary>
''' Adds the Escola, Configs and Pathes sections when missing, with empty or default children. It
''' then saves and passes the same file to Config_v01_1.
''' </summary>
Class Config_v01
    Implements IUpdate


    Public Function [File]() As XML Implements IUpdate.File
        Return XML.Config
    End Function

    Public Sub Run(path As String) Implements IUpdate.Run
        Dim xdoc = XDocument.Load(path)
        Dim newElmt As XElement

        If xdoc...<root>.<Escola>.Count = 0 Then

            ' First throws when the file has no root element.
            Dim root = xdoc...<root>.First
            
            newElmt = <Escola/>
            newElmt.Add(<Nome></Nome>)
            newElmt.Add(<NomeImpressao></NomeImpressao>)
            newElmt.Add(<Cod_Cliente></Cod_Cliente>)
            newElmt.Add(<Email></Email>)
            newElmt.Add(<EmailResp></EmailResp>)
            newElmt.Add(<RecebeAvisos>0</RecebeAvisos>)
            newElmt.Add(<NIF>0</NIF>)

            root.Add(newElmt)
        End If

        If xdoc...<root>.<Configs>.Count = 0 Then

            Dim root = xdoc...<root>.First
            
            newElmt = <Configs/>
            newElmt.Add(<Frequencia>0</Frequencia>)
            newElmt.Add(<Dias>0</Dias>)
            newElmt.Add(<Horas>3</Horas>)
            newElmt.Add(<Caminho></Caminho>)

            root.Add(newElmt)
        End If

        If xdoc...<root>.<Pathes>.Count = 0 Then

            Dim root = xdoc...<root>.First
            newElmt = <Pathes/>
            newElmt.Add(<InovarProfissional></InovarProfissional>)
            newElmt.Add(<InovarAlunos></InovarAlunos>)
            newElmt.Add(<ConsultaAlunos></ConsultaAlunos>)
            newElmt.Add(<InovarPessoal></InovarPessoal>)
            newElmt.Add(<InovarASE></InovarASE>)
            newElmt.Add(<InovarEFA></InovarEFA>)
            newElmt.Add(<InovarFModulares></InovarFModulares>)
            newElmt.Add(<InovarFSE></InovarFSE>)
            newElmt.Add(<InovarCIBE></InovarCIBE>)

            root.Add(newElmt)
        End If

        ' The save must come before Config_v01_1 runs, because that step reloads the file from
        ' path. Without it, its lookups of Escola, Pathes and Configs would see the old content
        ' and get Nothing.
        xdoc.Save(path)

        Dim v11 As New Config_v01_1()
        v11.Run(path)
    End Sub

    Public Function Version() As Integer Implements IUpdate.Version
        Return 1
    End Function
End Class

''' <summary>
''' Runs only through Config_v01 and does not implement IUpdate. Each helper reaches its section
''' through the XmlNode indexer, which returns the first child element with that name or Nothing. A
''' missing section therefore causes a NullReferenceException rather than a skip.
''' </summary>
Class Config_v01_1
    Public Sub Run(path As String)
        Dim xDoc As New System.Xml.XmlDocument()
        xDoc.Load(path)

        ' Each helper checks whether its node already exists, so running this sequence twice
        ' changes nothing. CreateSQLServerElement must run here so that Config_v02 and Config_v04
        ' can find SQLServer.
        CreateNomeImpressaoProElement(xDoc)
        RemoveConsultaProElement(xDoc)
        CreateInovarContabilidadeElement(xDoc)
        CreateInovarRecorrenteElement(xDoc)
        CreateCadernetaAlunoElement(xDoc)
        RemoveInovarPessoal_RHElement(xDoc)
        CreateEnableMultiServiceElement(xDoc)
        CreateDownloadBetasVersionElement(xDoc)
        CreateSQLServerElement(xDoc)

        xDoc.Save(path)
    End Sub

    ''' <summary>
    ''' Copies the current NomeImpressao text into the new NomeImpressaoProfissional element, so the
    ''' new field starts with the existing print name.
    ''' </summary>
    Private Sub CreateNomeImpressaoProElement(ByRef doc As System.Xml.XmlDocument)
        Const NodeName As String = "NomeImpressaoProfissional"
        Dim root = doc("root")

        Dim escola = root("Escola")

        If escola(NodeName) IsNot Nothing Then Exit Sub

        Dim nodeInserted = doc.CreateElement(NodeName)
        ' Escola must already contain NomeImpressao, or this line throws.
        nodeInserted.InnerText = escola("NomeImpressao").InnerText

        escola.AppendChild(nodeInserted)
    End Sub

    ''' <summary>
    ''' Removes ConsultaProfissional from Pathes when present and does nothing otherwise.
    ''' </summary>
    Private Sub RemoveConsultaProElement(ByRef doc As System.Xml.XmlDocument)
        Const NodeName As String = "ConsultaProfissional"
        Dim root = doc("root")

        Dim pathes = root("Pathes")
        If pathes(NodeName) Is Nothing Then Exit Sub

        pathes.RemoveChild(pathes(NodeName))

    End Sub

    ''' <summary>
    ''' Adds an empty Pathes child when missing. CreateInovarRecorrenteElement and
    ''' CreateCadernetaAlunoElement follow the same pattern.
    ''' </summary>
    Private Sub CreateInovarContabilidadeElement(ByRef doc As System.Xml.XmlDocument)
        Const NodeName As String = "InovarContabilidade"

        Dim root = doc("root")
        Dim pathes = root("Pathes")

        If pathes(NodeName) IsNot Nothing Then Exit Sub

        Dim nodeInserted = doc.CreateElement(NodeName)
        nodeInserted.InnerText = ""
        pathes.AppendChild(nodeInserted)

    End Sub

    Private Sub CreateInovarRecorrenteElement(ByRef doc As System.Xml.XmlDocument)
        Const NodeName As String = "InovarRecorrente"

        Dim root = doc("root")
        Dim pathes = root("Pathes")

        If pathes(NodeName) IsNot Nothing Then Exit Sub

        Dim nodeInserted = doc.CreateElement(NodeName)
        nodeInserted.InnerText = ""
        pathes.AppendChild(nodeInserted)
    End Sub

    Private Sub CreateCadernetaAlunoElement(ByRef doc As System.Xml.XmlDocument)
        Const NodeName As String = "CadernetaAluno"

        Dim root = doc("root")
        Dim pathes = root("Pathes")

        If pathes(NodeName) IsNot Nothing Then Exit Sub

        Dim nodeInserted = doc.CreateElement(NodeName)
        nodeInserted.InnerText = ""
        pathes.AppendChild(nodeInserted)
    End Sub

    ''' <summary>
    ''' Config_v08 later adds back an element with this name, carrying value 6.
    ''' </summary>
    Private Sub RemoveInovarPessoal_RHElement(ByRef doc As System.Xml.XmlDocument)
        Const NodeName As String = "InovarPessoal_RH"

        Dim root = doc("root")
        Dim pathes = root("Pathes")
        If pathes(NodeName) Is Nothing Then Exit Sub

        pathes.RemoveChild(pathes(NodeName))
    End Sub

    ''' <summary>
    ''' Configs flags are added with a default of "0". CreateDownloadBetasVersionElement follows the
    ''' same pattern.
    ''' </summary>
    Private Sub CreateEnableMultiServiceElement(ByRef doc As System.Xml.XmlDocument)
        Const NodeName As String = "EnableMultiService"

        Dim root = doc("root")
        Dim configs = root("Configs")
        If configs(NodeName) IsNot Nothing Then Exit Sub

        Dim nodeInserted = doc.CreateElement(NodeName)
        nodeInserted.InnerText = "0"
        configs.AppendChild(nodeInserted)

    End Sub

    Private Sub CreateDownloadBetasVersionElement(ByRef doc As System.Xml.XmlDocument)
        Const NodeName As String = "DownloadBetasVersion"

        Dim root = doc("root")
        Dim configs = root("Configs")
        If configs(NodeName) IsNot Nothing Then Exit Sub

        Dim nodeInserted = doc.CreateElement(NodeName)
        nodeInserted.InnerText = "0"
        configs.AppendChild(nodeInserted)
    End Sub

    ''' <summary>
    ''' Creates SQLServer with empty Domain, User and Pass children. The whole block is skipped when
    ''' SQLServer already exists, so an existing SQLServer that lacks some of these children is left
    ''' as it is.
    ''' </summary>
    Private Sub CreateSQLServerElement(ByRef doc As System.Xml.XmlDocument)
        Const NodeName As String = "SQLServer"
        Dim root = doc("root")
        If root(NodeName) IsNot Nothing Then Exit Sub

        Dim nodeInserted = doc.CreateElement(NodeName)
        root.AppendChild(nodeInserted)
        ' The indexer returns the first SQLServer child, which is the node just appended, because
        ' the check above showed none existed before.
        Dim sql = root(NodeName)


        Dim nodeInsertedSub = doc.CreateElement("Domain")
        nodeInsertedSub.InnerText = ""
        sql.AppendChild(nodeInsertedSub)

        nodeInsertedSub = doc.CreateElement("User")
        nodeInsertedSub.InnerText = ""
        sql.AppendChild(nodeInsertedSub)

        nodeInsertedSub = doc.CreateElement("Pass")
        nodeInsertedSub.InnerText = ""
        sql.AppendChild(nodeInsertedSub)
    End Sub

End Class

''' <summary>
''' Appends SAUser and SAPass to the first SQLServer element anywhere in the file. First throws if
''' there is none.
''' </summary>
Class Config_v02
    Implements IUpdate

    Public Function [File]() As XML Implements IUpdate.File
        Return XML.Config
    End Function

    Public Sub Run(path As String) Implements IUpdate.Run
        Dim xdoc = XDocument.Load(path)

        Dim sql = xdoc...<SQLServer>.First

        sql.Add(New XElement("SAUser", "sqladmin"))
        sql.Add(New XElement("SAPass", "<ENCRYPTED_SA_PASSWORD>"))
        xdoc.Save(path)
    End Sub

    Public Function Version() As Integer Implements IUpdate.Version
        Return 2
    End Function
End Class

''' <summary>
''' Gives each Pathes entry whose name matches an AppItem member a value attribute holding that
''' member's number. For example, InovarAlunos gets value="2". Elements not named in the enum are
''' left untouched, and enum names with no matching element are skipped.
''' </summary>
Class Config_v03
    Implements IUpdate

    Public Function [File]() As XML Implements IUpdate.File
        Return XML.Config
    End Function

    Public Sub Run(path As String) Implements IUpdate.Run
        Dim xDoc = XDocument.Load(path)
        ' Descendants returns every nested level under Pathes, not only direct children.
        Dim xPathes = xDoc.Descendants(XName.Get("Pathes")).Descendants()


        For Each item As AppItem In [Enum].GetValues(GetType(AppItem))
            Dim node = [Enum].GetName(GetType(AppItem), item)

            Dim xAddable = xPathes.FirstOrDefault(Function(x) x.Name = node)

            If xAddable Is Nothing Then Continue For

            ' Setting @value creates the attribute or overwrites an existing one, so reruns give
            ' the same result.
            xAddable.@value = CStr(CInt(item))
        Next

        xDoc.Save(path)
    End Sub

    Public Function Version() As Integer Implements IUpdate.Version
        Return 3
    End Function

    ''' <summary>
    ''' These numbers become the written values. Config_v08 writes the same 6 for InovarPessoal_RH,
    ''' and Config_v05 and Config_v06 continue from 15 to 19.
    ''' </summary>
    Private Enum AppItem
        InovarProfissional = 1
        InovarAlunos = 2
        GestRecP = 3
        ConsultaAlunos = 4
        InovarPessoal = 5
        InovarPessoal_RH = 6
        InovarASE = 7
        InovarEFA = 8
        InovarFModulares = 9
        InovarFSE = 10
        InovarCIBE = 11
        CadernetaAluno = 12
        InovarContabilidade = 13
        InovarRecorrente = 14
    End Enum
End Class

''' <summary>
''' Adds a Copia element under SQLServer with horas="3". It holds one child per BdItem except None.
''' Each child is named by GetName, carries the numeric value as an attribute, and holds a day count
''' as text: 15 for Contabilidade and 0 for the rest.
''' </summary>
Class Config_v04
    Implements IUpdate

    Public Function [File]() As XML Implements IUpdate.File
        Return XML.Config
    End Function

    Public Sub Run(path As String) Implements IUpdate.Run
        Dim xDoc = XDocument.Load(path)

        Dim sql = xDoc...<SQLServer>.First


        Dim bds As New List(Of XElement)
        For Each bd As [Shared].BdItem In [Enum].GetValues(GetType([Shared].BdItem))
            If bd = [Shared].BdItem.None Then Continue For

            Dim dias As Integer = 0
            If bd = [Shared].BdItem.Contabilidade Then dias = 15

            ' The embedded expression supplies the element name. For example, an item named X with
            ' number 2 and 0 days becomes <X value="2">0</X>.
            bds.Add(<<%= bd.GetName %> value=<%= CInt(bd) %>><%= dias %></>)
        Next

        sql.Add(
            <Copia horas="3">
                <%= bds %>
            </Copia>
        )

        xDoc.Save(path)
    End Sub

    Public Function Version() As Integer Implements IUpdate.Version
        Return 4
    End Function

End Class

''' <summary>
''' Appends a Pathes entry for each AppItem member not already present, with a value attribute from
''' the enum.
''' </summary>
Class Config_v05
    Implements IUpdate

    Public Function [File]() As XML Implements IUpdate.File
        Return XML.Config
    End Function

    Public Sub Run(path As String) Implements IUpdate.Run
        Dim xDoc = XDocument.Load(path)


        Dim xpathes = xDoc.Descendants(XName.Get("Pathes")).Descendants() 'config/pathes

        For Each item As AppItem In [Enum].GetValues(GetType(AppItem))
            Dim node = [Enum].GetName(GetType(AppItem), item)

            If xpathes.FirstOrDefault(Function(x) x.Name = node) IsNot Nothing Then
                Continue For
            End If

            ' xpathes is a lazy query, so Last is evaluated again on each pass and picks up the
            ' element added the pass before. New entries therefore land in enum order. Last is the
            ' final descendant in document order, and it throws if Pathes has no descendants.
            Dim lastpath = xpathes.Last
            lastpath.AddAfterSelf(
                                    <<%= node %> value=<%= CInt(item) %>></>
                                 )

        Next

        xDoc.Save(path)
    End Sub

    Public Function Version() As Integer Implements IUpdate.Version
        Return 5
    End Function

    Private Enum AppItem
        InovarProfij = 15
        InovarCorreio = 16
        InovarInventario = 17
        ConsultaAlunos_v2 = 18
    End Enum
End Class

''' <summary>
''' Adds back the InovarPessoal_RH entry removed by Config_v01_1, with value 6, unless an entry with
''' that name is already present.
''' </summary>
Class Config_v08
    Implements IUpdate

    Public Function [File]() As XML Implements IUpdate.File
        Return XML.Config
    End Function

    Public Sub Run(path As String) Implements IUpdate.Run
        Dim xDoc = XDocument.Load(path)


        Dim xpathes = xDoc.Descendants(XName.Get("Pathes")).Descendants() 'config/pathes

        Dim ap = [Enum].GetName(GetType(AppItem), AppItem.InovarPessoal_RH)

        If xpathes.FirstOrDefault(Function(x) x.Name = ap) IsNot Nothing Then _
            Exit Sub

        Dim lastpath = xpathes.Last
        lastpath.AddAfterSelf(
                                <<%= ap %> value=<%= CInt(AppItem.InovarPessoal_RH) %>></>
                             )


        xDoc.Save(path)
    End Sub

    Public Function Version() As Integer Implements IUpdate.Version
        Return 8
    End Function

    Private Enum AppItem
        InovarPessoal_RH = 6
    End Enum
End Class

''' <summary>
''' Appends IoTxTimeoutMinutes with the value 10 to the first Configs element.
''' </summary>
Class Config_v07
    Implements IUpdate

    Public Function [File]() As XML Implements IUpdate.File
        Return XML.Config
    End Function

    Public Sub Run(path As String) Implements IUpdate.Run
        Dim xDoc = XDocument.Load(path)

        Dim xConfigs = xDoc...<Configs>.First

        xConfigs.Add(
                        <IoTxTimeoutMinutes>10</IoTxTimeoutMinutes>
                    )

        xDoc.Save(path)
    End Sub

    Public Function Version() As Integer Implements IUpdate.Version
        Return 7
    End Function
End Class

''' <summary>
''' Uses the same pattern as Config_v05 to add a single InovarPAA entry with value 19.
''' </summary>
Class Config_v06
    Implements IUpdate

    Public Function [File]() As XML Implements IUpdate.File
        Return XML.Config
    End Function

    Public Sub Run(path As String) Implements IUpdate.Run
        Dim xDoc = XDocument.Load(path)


        Dim xpathes = xDoc.Descendants(XName.Get("Pathes")).Descendants() 'config/pathes

        For Each item As AppItem In [Enum].GetValues(GetType(AppItem))
            Dim node = [Enum].GetName(GetType(AppItem), item)

            If xpathes.FirstOrDefault(Function(x) x.Name = node) IsNot Nothing Then
                Continue For
            End If

            Dim lastpath = xpathes.Last
            lastpath.AddAfterSelf(
                                    <<%= node %> value=<%= CInt(item) %>></>
                                 )

        Next

        xDoc.Save(path)
    End Sub

    Public Function Version() As Integer Implements IUpdate.Version
        Return 6
    End Function

    Private Enum AppItem
        InovarPAA = 19
    End Enum
End Class

End Namespace
