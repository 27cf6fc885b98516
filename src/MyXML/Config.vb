' Reads and writes sections of an XML configuration file found at C.Config.ConfPath. Escola,
' Configs, Pathes and SQLServer each map one child of the root element to properties. Each class
' reloads the whole file on every Load or Save, so a Save rewrites only its own section and keeps
' whatever the other sections hold on disk at that moment. Errors are logged and never thrown:
' Load returns the object as it stands and the failure shows up only in Erro.
Imports System.IO
Imports System.Linq
Imports GalmelioMais.Core.Shared

Namespace MyXML
#Region "CONFIG"
Public Class Config
  ''' <summary>
  ''' Returns the whole file as formatted XML text, or the exception's text if loading fails, so
  ''' callers can tell the two apart only by the content.
  ''' </summary>
  Public Function AsString() As String
    Try
      Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)
      Return configDoc.ToString
    Catch ex As Exception
      Log.Write(ex, "Config.AsString()")
      Return ex.ToString
    End Try
  End Function

  ''' <summary>
  ''' Holds the school section: a Load copies each child element into a property, and a Save writes
  ''' the properties back to the matching elements.
  ''' </summary>
  Public Class Escola
    Public Property Nome As String
    Public Property NomeImpressao As String
    Public Property Cod_Cliente As String
    Public Property Email As String
    Public Property EmailResp As String
    Public Property RecebeAvisos As Boolean
    Public Property NomeImpressaoProfissional As String
    Public Property NIF As String

    ''' <summary>
    ''' Filled only by Load, from EmailResp, and never written back by Save.
    ''' </summary>
    Public Property EmailsResp As IEnumerable(Of String)

    Private _Erro As String
    ''' <summary>
    ''' Set to empty at the start of each Load or Save and to the exception message when that call
    ''' fails, so it reflects only the most recent call.
    ''' </summary>
    Public ReadOnly Property Erro As String
      Get
        Return _Erro
      End Get
    End Property

    ''' <summary>
    ''' Every constructor in this file makes the same Builder.Run call with the config path before
    ''' any Load or Save can run on the instance.
    ''' </summary>
    Public Sub New()
      Builder.Run(C.Config.ConfPath, XML.Config)
    End Sub

    Public Function Load() As Escola
      _Erro = ""
      Try
        Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)
        ' First throws when the file has no root/Escola element; the catch then records the error
        ' and the properties keep their earlier values.
        Dim conf As XElement = configDoc...<root>.<Escola>.First

        Nome = conf.<Nome>.Value
        NomeImpressao = conf.<NomeImpressao>.Value
        Cod_Cliente = conf.<Cod_Cliente>.Value
        Email = conf.<Email>.Value
        EmailResp = conf.<EmailResp>.Value
        ' Any mix of comma, semicolon, colon, space or bar separates addresses, and empty pieces
        ' are dropped, so "ana,rui; luis" gives the three items ana, rui and luis.
        EmailsResp = EmailResp.Split({","c, ";"c, ":"c, " "c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
        ' Only the exact text "1" counts as true; "true" or "yes" load as False.
        RecebeAvisos = conf.<RecebeAvisos>.Value = "1"
        NomeImpressaoProfissional = conf.<NomeImpressaoProfissional>.Value
        NIF = conf.<NIF>.Value

      Catch ex As Exception
        Log.Write(ex, "Escola.Load()")
        _Erro = ex.Message
      End Try
      ' Returned even after a failure, so check Erro rather than the return value.
      Return Me
    End Function

    ''' <summary>
    ''' Unlike the other Save methods, this one also reports success as True or False.
    ''' </summary>
    Public Function Save() As Boolean
      _Erro = ""
      Try
        Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)
        Dim conf As XElement = configDoc...<root>.<Escola>.First

        conf.<Nome>.Value = Nome
        conf.<NomeImpressao>.Value = NomeImpressao
        conf.<Cod_Cliente>.Value = Cod_Cliente
        conf.<Email>.Value = Email
        conf.<EmailResp>.Value = EmailResp
        ' Written as "1"/"0" to match the exact "1" test in Load.
        conf.<RecebeAvisos>.Value = If(RecebeAvisos, "1", "0")
        conf.<NomeImpressaoProfissional>.Value = NomeImpressaoProfissional
        conf.<NIF>.Value = NIF

        ' The file is loaded fresh just above, so sections changed on disk since this object's
        ' Load are kept.
        configDoc.Save(C.Config.ConfPath)
      Catch ex As Exception
        Log.Write(ex, "Escola.Save()")
        _Erro = ex.Message
        Return False
      End Try
      Return True
    End Function
  End Class

  Public Class Configs
    Public Property Frequencia As Integer
    Public Property Dias As Integer
    Public Property Horas As Integer
    Public Property Caminho As String
    Public Property EnableMultiService As Boolean
    Public Property DownloadBetasVersion As Boolean
    Public Property IoTxTimeoutMinutes As Integer

    Private _Erro As String
    Public ReadOnly Property Erro As String
      Get
        Return _Erro
      End Get
    End Property

    Public Sub New()
      Builder.Run(C.Config.ConfPath, XML.Config)
    End Sub

    Public Function Load() As Configs
      _Erro = ""
      Try
        Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)
        Dim conf As XElement = configDoc...<root>.<Configs>.First
        ' The element text is converted implicitly to Integer; text that is not numeric throws,
        ' and the catch leaves the properties assigned before that point with their new values and
        ' the rest unchanged.
        Frequencia = conf.<Frequencia>.Value
        Dias = conf.<Dias>.Value
        Horas = conf.<Horas>.Value
        Caminho = conf.<Caminho>.Value
        ' As in Escola, only "1" is read as True.
        EnableMultiService = conf.<EnableMultiService>.Value = "1"
        DownloadBetasVersion = conf.<DownloadBetasVersion>.Value = "1"
        IoTxTimeoutMinutes = conf.<IoTxTimeoutMinutes>.Value
      Catch ex As Exception
        Log.Write(ex, "Configs.Load()")
        _Erro = ex.Message
      End Try
      Return Me
    End Function

    ''' <summary>
    ''' Reports failure only through Erro, since it returns nothing.
    ''' </summary>
    Public Sub Save()
      _Erro = ""
      Try
        Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)
        Dim conf As XElement = configDoc...<root>.<Configs>.First
        ' The integers are stored as their text form, which the implicit conversions in Load read
        ' back.
        conf.<Frequencia>.Value = Frequencia
        conf.<Dias>.Value = Dias
        conf.<Horas>.Value = Horas
        conf.<Caminho>.Value = Caminho
        conf.<EnableMultiService>.Value = If(EnableMultiService, "1", "0")
        conf.<DownloadBetasVersion>.Value = If(DownloadBetasVersion, "1", "0")
        conf.<IoTxTimeoutMinutes>.Value = IoTxTimeoutMinutes
        configDoc.Save(C.Config.ConfPath)
      Catch ex As Exception
        Log.Write(ex, "Configs.Save()")
        _Erro = ex.Message
      End Try
    End Sub
  End Class

  Public Class Pathes
    ''' <summary>
    ''' One entry per path element: the number in its value attribute, the element name and the path
    ''' text.
    ''' </summary>
    Public Class ItemPath
      Public Property App As AppItem
      Public Property AppName As String
      Public Property AppPath As String
    End Class
    Public Property InovarProfissional As String
    Public Property InovarAlunos As String
    Public Property ConsultaAlunos As String
    Public Property InovarPessoal As String
    Public Property InovarPessoal_RH As String
    Public Property InovarASE As String
    Public Property InovarEFA As String
    Public Property InovarFModulares As String
    Public Property InovarFSE As String
    Public Property InovarCIBE As String
    Public Property InovarContabilidade As String
    Public Property InovarRecorrente As String
    Public Property CadernetaAluno As String
    Public Property InovarProfij As String
    Public Property InovarCorreio As String
    Public Property InovarInventario As String
    Public Property ConsultaAlunos_v2 As String
    Public Property InovarPAA As String

    Private _Erro As String
    Public ReadOnly Property Erro As String
      Get
        Return _Erro
      End Get
    End Property

    Public Sub New()
      Builder.Run(C.Config.ConfPath, XML.Config)
    End Sub

    Public Function Load() As Pathes
      _Erro = ""
      Try
        Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)
        ' The named properties read only the listed elements, while LoadAsList reads every element
        ' under Pathes.
        Dim pathesElement As XElement = configDoc...<root>.<Pathes>.First
        InovarProfissional = pathesElement.<InovarProfissional>.Value
        InovarAlunos = pathesElement.<InovarAlunos>.Value
        ConsultaAlunos = pathesElement.<ConsultaAlunos>.Value
        InovarPessoal = pathesElement.<InovarPessoal>.Value
        InovarPessoal_RH = pathesElement.<InovarPessoal_RH>.Value
        InovarASE = pathesElement.<InovarASE>.Value
        InovarEFA = pathesElement.<InovarEFA>.Value
        InovarFModulares = pathesElement.<InovarFModulares>.Value
        InovarFSE = pathesElement.<InovarFSE>.Value
        InovarCIBE = pathesElement.<InovarCIBE>.Value
        InovarContabilidade = pathesElement.<InovarContabilidade>.Value
        InovarRecorrente = pathesElement.<InovarRecorrente>.Value
        CadernetaAluno = pathesElement.<CadernetaAluno>.Value
        InovarProfij = pathesElement.<InovarProfij>.Value
        InovarCorreio = pathesElement.<InovarCorreio>.Value
        InovarInventario = pathesElement.<InovarInventario>.Value
        ConsultaAlunos_v2 = pathesElement.<ConsultaAlunos_v2>.Value
        InovarPAA = pathesElement.<InovarPAA>.Value

      Catch ex As Exception
        Log.Write(ex, "Pathes.Load()")
        _Erro = ex.Message
      End Try
      Return Me
    End Function

    Public Function LoadAsList() As List(Of ItemPath)
      _Erro = ""
      Dim items As New List(Of ItemPath)
      Try
        Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)

        ' Descendants walks every nested element of Pathes, not only direct children. Each element
        ' must have a numeric value attribute, or CInt throws and the partly filled list is still
        ' returned.
        For Each p In configDoc...<root>.<Pathes>.Descendants
          items.Add(New ItemPath With {
                    .App = CInt(p.@value),
                    .AppName = p.Name.ToString,
                    .AppPath = p.Value})
        Next

      Catch ex As Exception
        Log.Write(ex, "Pathes.LoadAsList()")
        _Erro = ex.Message
      End Try
      ' Declared outside the Try, so after a failure the caller gets the entries read so far, plus
      ' Erro.
      Return items
    End Function

    Public Function LoadAsList(installed As Boolean) As List(Of ItemPath)
      Dim items = LoadAsList()
      ' An empty path text marks an app that is not installed: True keeps the entries with a path,
      ' and False keeps only the empty ones.
      If installed Then
        items.RemoveAll(Function(x) x.AppPath = "")
      Else
        items.RemoveAll(Function(x) x.AppPath <> "")
      End If
      Return items
    End Function

    Public Function LoadAsDictionary() As Dictionary(Of AppItem, ItemPath)
      Dim items = LoadAsList()
      ' ToDictionary throws if two elements share the same App value, and this method does not
      ' catch that.
      Return items.ToDictionary(Function(k) k.App, Function(v) v)
    End Function

    Public Function LoadAsDictionary(installed As Boolean) As Dictionary(Of AppItem, ItemPath)
      Dim items = LoadAsList(installed)
      Return items.ToDictionary(Function(k) k.App, Function(v) v)
    End Function

    ''' <summary> If it is the path of a specific app returns the AppItem else returns nothing. </summary>
    Public Function TryGetAppItemByPath(appPath As String) As AppItem
      ' Rereads the file on each call and matches whole paths case-insensitively through ToLower,
      ' so "C:\App" matches "c:\app" but not "C:\App\".
      Dim pathItem = LoadAsList(installed:=True).FirstOrDefault(Function(x) x.AppPath.ToLower = appPath.ToLower)
      If pathItem Is Nothing Then Return Nothing
      Return pathItem.App
    End Function

    Public Sub Save()
      _Erro = ""
      Try
        Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)
        Dim pathesElement As XElement = configDoc...<root>.<Pathes>.First
        pathesElement.<InovarProfissional>.Value = InovarProfissional
        pathesElement.<InovarAlunos>.Value = InovarAlunos
        pathesElement.<ConsultaAlunos>.Value = ConsultaAlunos
        pathesElement.<InovarPessoal>.Value = InovarPessoal
        pathesElement.<InovarPessoal_RH>.Value = InovarPessoal_RH
        pathesElement.<InovarASE>.Value = InovarASE
        pathesElement.<InovarEFA>.Value = InovarEFA
        pathesElement.<InovarFModulares>.Value = InovarFModulares
        pathesElement.<InovarFSE>.Value = InovarFSE
        pathesElement.<InovarCIBE>.Value = InovarCIBE
        pathesElement.<InovarContabilidade>.Value = InovarContabilidade
        pathesElement.<InovarRecorrente>.Value = InovarRecorrente
        pathesElement.<CadernetaAluno>.Value = CadernetaAluno
        pathesElement.<InovarProfij>.Value = InovarProfij
        pathesElement.<InovarCorreio>.Value = InovarCorreio
        pathesElement.<InovarInventario>.Value = InovarInventario
        pathesElement.<ConsultaAlunos_v2>.Value = ConsultaAlunos_v2
        pathesElement.<InovarPAA>.Value = InovarPAA
        configDoc.Save(C.Config.ConfPath)
      Catch ex As Exception
        Log.Write(ex, "Pathes.Save()")
        _Erro = ex.Message
      End Try
    End Sub
  End Class

  ''' <summary>
  ''' Holds the SQL Server section: login fields, the copy hour from the horas attribute of Copia,
  ''' and a per-database interval taken from each element under Copia.
  ''' </summary>
  Public Class SQLServer
    Public Class CopyBDItem
      Public Property BD As BdItem
      Public Property DaysOfInterval As Integer
    End Class
    Public Property Domain As String
    Public Property User As String
    Public Property Pass As String
    Public Property SAUser As String
    Public Property SAPass As String
    Public Property CopyHour As Integer
    ''' <summary>
    ''' Filled by Load and never cleared, so keys that were loaded earlier stay even if a later Load
    ''' no longer finds them.
    ''' </summary>
    Public Property CopyDays As New Dictionary(Of BdItem, CopyBDItem)

    Private _Erro As String
    Public ReadOnly Property Erro As String
      Get
        Return _Erro
      End Get
    End Property

    Public Sub New()
      Builder.Run(C.Config.ConfPath, XML.Config)
    End Sub

    Public Function Load() As SQLServer
      _Erro = ""
      Try
        Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)
        Dim sql As XElement = configDoc...<root>.<SQLServer>.First
        Domain = sql.<Domain>.Value
        User = sql.<User>.Value
        Pass = sql.<Pass>.Value
        SAUser = sql.<SAUser>.Value
        SAPass = sql.<SAPass>.Value

        Dim copy = sql.<Copia>.First
        ' The horas attribute is converted implicitly to Integer; a missing or non-numeric
        ' attribute throws and ends the Load.
        CopyHour = copy.@horas
        ' Each element under Copia gives one entry keyed by its value attribute; a repeated key
        ' overwrites the earlier entry.
        For Each element In copy.Descendants
          Dim value = element.@value
          Dim key = CInt(value)
          CopyDays(key) = New CopyBDItem With {
            .BD = CInt(value),
            .DaysOfInterval = If(IsNumeric(element.Value), element.Value, 0)}
        Next

      Catch ex As Exception
        Log.Write(ex, "SQLServer.Load()")
        _Erro = ex.Message
      End Try
      Return Me
    End Function

    Public Sub Save()
      _Erro = ""
      Try
        Dim configDoc As XDocument = XDocument.Load(C.Config.ConfPath)
        Dim sql As XElement = configDoc...<root>.<SQLServer>.First
        sql.<Domain>.Value = Domain
        sql.<User>.Value = User
        sql.<Pass>.Value = Pass
        sql.<SAUser>.Value = SAUser
        sql.<SAPass>.Value = SAPass

        Dim copy = sql.<Copia>.First
        copy.@horas = CopyHour
        ' Each dictionary entry updates the first element under Copia whose value attribute
        ' matches its key.
        For Each item In CopyDays
          Dim element = copy.Descendants().FirstOrDefault(Function(x) x.@value = item.Key)
          ' Entries with no matching element are skipped, so Save updates existing elements and
          ' never adds new ones.
          If element Is Nothing Then Continue For
          element.Value = item.Value.DaysOfInterval
        Next
        configDoc.Save(C.Config.ConfPath)
      Catch ex As Exception
        Log.Write(ex, "SQLServer.Save()")
        _Erro = ex.Message
      End Try
    End Sub
  End Class

End Class
#End Region
End Namespace
