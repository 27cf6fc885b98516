' Supplies the pick-lists for the update settings, each as a two-column pk/value DataTable, and
' maps each application to the databases it backs up. Backup(app) dispatches to one BackupX
' method, which passes a fixed database list to Backup(bds). That overload consults the app-state
' check for each database and hands the rest, in list order, to one backup manager.
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core
Imports GalmelioMais.Core.SQL

Public Class Service

    ''' <summary>
    ''' Codes 0 to 3 run from fully automatic installation down to never checking; the labels are
    ''' user-facing Portuguese text.
    ''' </summary>
    Public Function PreencheFrequencia() As DataTable

        Using table As New DataTable
            table.Columns.Add("pk", GetType(Integer))
            table.Columns.Add("value", GetType(String))
            table.AcceptChanges()

            table.Rows.Add(0, "Instalar atualizações automáticamente (Recomendado)")
            table.Rows.Add(1, "Transferir atualizações sem instalar (Indique a pasta a gravar o(s) ficheiro(s))")
            table.Rows.Add(2, "Apenas avisar da existência de novas atualizações (Avançado)")
            table.Rows.Add(3, "Nunca procurar atualizações (Não Recomendado)")

            ' Calling AcceptChanges after the rows leaves every row Unchanged rather than Added.
            table.AcceptChanges()

            Return table
        End Using
    End Function

    ''' <summary>
    ''' 0 means every day, and 1 to 7 run from Sunday to Saturday.
    ''' </summary>
    Public Function PreencheDias() As DataTable

        Using table As New DataTable
            table.Columns.Add("pk", GetType(Integer))
            table.Columns.Add("value", GetType(String))
            table.AcceptChanges()

            table.Rows.Add(0, "Todas os Dias")
            table.Rows.Add(1, "Todos Domingos")
            table.Rows.Add(2, "Todas Segundas")
            table.Rows.Add(3, "Todas Terças")
            table.Rows.Add(4, "Todas Quartas")
            table.Rows.Add(5, "Todas Quintas")
            table.Rows.Add(6, "Todas Sextas")
            table.Rows.Add(7, "Todos Sábados")

            table.AcceptChanges()

            Return table
        End Using
    End Function

    ''' <summary>
    ''' -1 stands for every hour; 0 to 23 follow with unpadded labels, e.g. 9 gives "9:00".
    ''' </summary>
    Public Function PreencheHoras() As DataTable

        Using table As New DataTable
            table.Columns.Add("pk", GetType(Integer))
            table.Columns.Add("value", GetType(String))
            table.AcceptChanges()
            table.Rows.Add(-1, "Todas")

            For hourOfDay = 0 To 23
                table.Rows.Add(hourOfDay, hourOfDay & ":00")
            Next

            table.AcceptChanges()
            Return table
        End Using
    End Function

#Region "BACKUP"

    ''' <summary>
    ''' Backups run one after another in the order given.
    ''' </summary>
    Public Sub Backup(bds As IEnumerable(Of BdItem))
        Dim manager = New MSSQL.Backup.Manager

        For Each bd As BdItem In bds
            ' Databases refused by the app-state check are skipped, while the rest still back up.
            If Not MyXML.AppStateHelper.CheckIfCanMakeSQLBak(bd, True) Then
                Continue For
            End If

            manager.BackupDataBase(bd)
        Next

    End Sub

    ''' <summary>
    ''' Apps with no case here back up nothing. Some cases share or cross targets: InovarIMCORREIO
    ''' runs BackupInovarProfij, InovarIMSMS runs BackupInovarCorreio, InovarASEMODULAR runs
    ''' BackupConsultaAlunos, and ISSM shares BackupInovarCIBE with ISS.
    ''' </summary>
    Public Sub Backup(app As AppItem)
        Select Case app
            Case AppItem.ConsultaAlunos
                BackupConsultaAlunos()
            Case AppItem.InovarAlunos
                BackupInovarAlunos()
            Case AppItem.InovarASE
                BackupInovarASE()
            Case AppItem.ISS
                BackupInovarCIBE()
            Case AppItem.InovarEFA
                BackupInovarEFA()
            Case AppItem.InovarFModulares
                BackupInovarFModulares()
            Case AppItem.InovarFSE
                BackupInovarFSE()
            Case AppItem.InovarPessoal
                BackupInovarPessoal()
            Case AppItem.InovarPessoalRH
                BackupInovarPessoalRH()
            Case AppItem.InovarProfissional
                BackupInovarProfissional()
            Case AppItem.CadernetaAluno
                BackupCadernetaAluno()
            Case AppItem.InovarRecorrente
                BackupInovarRecorrente()
            Case AppItem.InovarContabilidade
                BackupInovarContabilidade()
            Case AppItem.InovarIMCORREIO
                BackupInovarProfij()
            Case AppItem.InovarIMSMS
                BackupInovarCorreio()
            Case AppItem.InovarASEMODULAR
                BackupConsultaAlunos()
            Case AppItem.ISSM
                BackupInovarCIBE()
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same list as BackupInovarAlunos and BackupCadernetaAluno.
    ''' </summary>
    Public Sub BackupInovarProfij()
        Backup({BdItem.Profij, BdItem.InovarMaisFinance, BdItem.Copiadora, BdItem.DocentesExternos, BdItem.CadernetaAlunoInovar})
    End Sub

    ''' <summary>
    ''' This is the only list without CadernetaAlunoInovar; every other non-empty list ends with it.
    ''' </summary>
    Public Sub BackupInovarCorreio()
        Backup({BdItem.InovarMaisCorreio})
    End Sub

    Public Sub BackupInovarAlunos()
        Backup({BdItem.Profij, BdItem.InovarMaisFinance, BdItem.Copiadora, BdItem.DocentesExternos, BdItem.CadernetaAlunoInovar})
    End Sub

    ''' <summary>
    ''' The body is empty, so ConsultaAlunos and InovarASEMODULAR back up no database.
    ''' </summary>
    Public Sub BackupConsultaAlunos()
    End Sub

    Public Sub BackupInovarProfissional()
        Backup({BdItem.InovarProfissional, BdItem.InovarMaisFinance, BdItem.CadernetaAlunoInovar})
    End Sub

    Public Sub BackupInovarPessoal()
        Backup({BdItem.DocentesExternos, BdItem.InovarPessoal, BdItem.CadernetaAlunoInovar})
    End Sub

    ''' <summary>
    ''' Uses the identical list to BackupInovarPessoal.
    ''' </summary>
    Public Sub BackupInovarPessoalRH()
        Backup({BdItem.DocentesExternos, BdItem.InovarPessoal, BdItem.CadernetaAlunoInovar})
    End Sub

    Public Sub BackupInovarASE()
        Backup({BdItem.Copiadora, BdItem.DocentesExternos, BdItem.InovarASE, BdItem.InovarMaisFinance, BdItem.CadernetaAlunoInovar})
    End Sub

    Public Sub BackupInovarEFA()
        Backup({BdItem.InovarEfa, BdItem.InovarMaisFinance, BdItem.CadernetaAlunoInovar})
    End Sub

    Public Sub BackupInovarFModulares()
        Backup({BdItem.InovarFormacaoModular, BdItem.CadernetaAlunoInovar})
    End Sub

    Public Sub BackupInovarFSE()
        Backup({BdItem.InovarFSE, BdItem.CadernetaAlunoInovar})
    End Sub

    Public Sub BackupInovarCIBE()
        ' Shared by ISS and ISSM.
        Backup({BdItem.InovarMAISEQUALITY, BdItem.CadernetaAlunoInovar})
    End Sub

    Public Sub BackupCadernetaAluno()
        Backup({BdItem.Profij, BdItem.InovarMaisFinance, BdItem.Copiadora, BdItem.DocentesExternos, BdItem.CadernetaAlunoInovar})
    End Sub

    ''' <summary>
    ''' Backs up the ConsultaAlunos database together with the finance and caderneta databases.
    ''' </summary>
    Public Sub BackupInovarRecorrente()
        Backup({BdItem.ConsultaAlunos, BdItem.InovarMaisFinance, BdItem.CadernetaAlunoInovar})
    End Sub

    Public Sub BackupInovarContabilidade()
        Backup({BdItem.InovarContab, BdItem.CadernetaAlunoInovar})
    End Sub


#End Region

End Class
