' Stand-in for the maker's core library (GalmelioMais.Core), which no registry serves: the shared
' enums and types that the update service and the apps' task plug-ins exchange.
Imports System.Configuration

Namespace GalmelioMais.Core.Shared

    ''' <summary>
    ''' The applications. The numbers are stored in configs.xml and in the update server's version
    ''' list; the names are URL segments and folder names.
    ''' </summary>
    Public Enum AppItem
        Any = -2
        UNDEFINED = -1
        Nenhum = 0
        InovarProfissional = 1
        InovarAlunos = 2
        ConsultaAlunos = 4
        InovarPessoal = 5
        InovarPessoalRH = 6
        InovarASE = 7
        InovarEFA = 8
        InovarFModulares = 9
        InovarFSE = 10
        ISS = 11
        CadernetaAluno = 12
        InovarContabilidade = 13
        InovarRecorrente = 14
        InovarIMCORREIO = 15
        InovarIMSMS = 16
        InovarASEMODULAR = 17
        ISSM = 18
        InovarPAA = 19
        ProMove = 20
        INO_MEDIA
        PRIMARY
        INO_DOCENTE
        INO_SAF
        INO_SERV_ALT
        ALLOWNCE
        INO_CLIENTS_TOKEN
        BI
        BI_ADMIN
        BI_STAGING
        INO_TESTES
        SHARED_FILES
        MSGWS
        MSG_BACK
        Instalador_Caderneta
        Instalador_BasicoSecundario
        Instalador_Pre_Escolar
        Instalador_Nivel_Elementar
        Instalador_Formador_Tec
        Instalador_Atec
        Sinc_Sonae_Profij
        Sinc_Sonae_BasicoSecundario
        Sinc_Sonae_Pre_Escolar
        Sinc_Sonae_Formador_Tec
        Sinc_Sonae_SNCP_OLD
        Sinc_Sonae_Nivel_Elementar
        Sinc_Profij
        Web_Principal
        Web_Secundario
        AccessUpgrade
        Galmelio_AD
        WebPE
    End Enum

    ''' <summary>
    ''' The databases. Each name is the database's name on the server.
    ''' </summary>
    Public Enum BdItem
        None = 0
        DraMaster
        SyncGeneric
        EmailData
        BoltGalmelio
        BoltAdmin
        Imagens
        Contabilidade
        Profij
        InovarMaisFinance
        Copiadora
        DocentesExternos
        CadernetaAlunoInovar
        InovarMaisCorreio
        InovarProfissional
        InovarPessoal
        InovarASE
        InovarEfa
        InovarFormacaoModular
        InovarFSE
        InovarMAISEQUALITY
        ConsultaAlunos
        InovarContab
        PRIMARY
        GIAC
        SCC
        SERV_ALT
        ALLOWNCE
        CLIENTS_TOKEN
        BI_GALMELIO
        BI_ADMIN
        SHARED_FILES
        MSGWS_BD
        MSGADMIN_BD
    End Enum

    ''' <summary>
    ''' A task that an app ships in its GalmelioTasks.dll.
    ''' </summary>
    Public Interface ITaskGalmelio
        ReadOnly Property Application As AppItem
        Sub SetupDataConnections(connections As Dictionary(Of BdItem, String))
        Sub Run()
    End Interface

    ''' <summary>
    ''' Appends to FileLogger.txt in the folder the current domain runs from.
    ''' </summary>
    Public Class FileLogger
        Public Shared Sub Log(text As String)
            SyncLock GetType(FileLogger)
                IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FileLogger.txt"),
                                      String.Format("{0:s} {1}{2}", Now, text, Environment.NewLine))
            End SyncLock
        End Sub

        Public Shared Sub Log(ex As Exception)
            Log(ex.ToString())
        End Sub
    End Class

    ''' <summary>
    ''' A licence key as the licence service issues it. The key format is the maker's and cannot be
    ''' read here, so no key is ever Valid or TemporallyValid: an empty key is Invalid, any other
    ''' NotVerifyable.
    ''' </summary>
    Public Class LicenseWeb
        Public Enum State
            Valid
            TemporallyValid
            Invalid
            NotVerifyable
        End Enum

        ''' <summary>
        ''' The licence service's address, from the setting ServiceUrl of the application's config.
        ''' </summary>
        Public Shared ReadOnly Property ServiceUrl As String
            Get
                Return ConfigurationManager.AppSettings("ServiceUrl")
            End Get
        End Property

        Public ReadOnly Property LicenseState As State
        Public ReadOnly Property Version As Integer
        Public ReadOnly Property StateEndDate As Date
        Public ReadOnly Property NIFEscola As String = ""
        Public ReadOnly Property SchoolName As String = ""

        Public Sub New(key As String)
            _LicenseState = If(String.IsNullOrWhiteSpace(key), State.Invalid, State.NotVerifyable)
        End Sub
    End Class

End Namespace
