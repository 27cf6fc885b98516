' Finds task classes in every GalmelioTasks.dll under each configured application path and runs
' those scheduled for a given hour. Both discovery functions walk the ItemPath list from
' MyXML.Config.Pathes and load each matching assembly by reflection. They keep every concrete
' ITaskGalmelio type whose instance reports that same application, returning either types or full
' names. ExecuteInstalledAndSchedulledTasksByName joins those names with schedule.dat, adding
' unknown tasks with a default schedule, then loads and runs the matching tasks with the database
' connections.
Imports System.Reflection
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions

Public Class TaskUtilities
    Inherits MarshalByRefObject

    Private Const TaskDLL As String = "GalmelioTasks.dll"

    ''' <summary>
    ''' Returns one (application, type) pair per task type; a type name already kept is skipped, so
    ''' the first matching application wins. A failure in Assembly.LoadFrom is not caught here and
    ''' ends the whole scan.
    ''' </summary>
    Public Shared Function LoadInstalledTasks() As IEnumerable(Of Tuple(Of [Shared].AppItem, Type))
        Dim taskInterface As Type = GetType([Shared].ITaskGalmelio)
        Dim jaCarregados As New List(Of String)

        Dim ListaDeTaskComIAppItem As New List(Of Tuple(Of [Shared].AppItem, Type))

        For Each app As MyXML.Config.Pathes.ItemPath In New MyXML.Config.Pathes().LoadAsList(True)
            StreamsManager.ClearStreamsOn(app.AppPath)

            For Each arquivoTarefa As String In Utils.GetFilesRecursive(app.AppPath, TaskDLL)

                Dim appItem As [Shared].AppItem = app.App
                Dim myAssembly As Assembly = Assembly.LoadFrom(arquivoTarefa)
                Dim types As IEnumerable(Of Type)

                ' When some types fail to load, the exception still carries the loadable ones,
                ' with Nothing for the rest, which the loop skips.
                Try
                    types = myAssembly.GetTypes
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types
                End Try
                myAssembly.TryDispose()

                For Each t As Type In types
                    If t Is Nothing Then
                        Continue For
                    End If
                    If (t.IsAbstract) Then Continue For
                    If (Not t.Implements(taskInterface)) Then Continue For
                    If (jaCarregados.Contains(t.FullName)) Then Continue For
                    If (t.FullName.Contains(".MigraParametros")) Then Continue For

                    ' Each candidate is built with its parameterless constructor only to read
                    ' Application; it is kept only if that equals the application whose path held
                    ' the DLL.
                    Dim task As [Shared].ITaskGalmelio = TryCast(Activator.CreateInstance(t), [Shared].ITaskGalmelio)
                    If (task.Application = appItem) Then
                        [Shared].FileLogger.Log("Task found: " & t.FullName)
                        jaCarregados.Add(t.FullName)

                        ListaDeTaskComIAppItem.Add(Tuple.Create(appItem, t))
                    End If
                    task.TryDispose()
                    task = Nothing
                Next
            Next
        Next

        Return ListaDeTaskComIAppItem
    End Function

    ''' <summary>
    ''' Same scan as LoadInstalledTasks but returns full type names, and any other load failure
    ''' skips that DLL instead of aborting.
    ''' </summary>
    Private Function LoadInstalledTasksByName() As IEnumerable(Of Tuple(Of [Shared].AppItem, String))
        Dim taskInterface As Type = GetType([Shared].ITaskGalmelio)
        Dim jaCarregados As New List(Of String)

        Dim ListaDeTaskComIAppItem As New List(Of Tuple(Of [Shared].AppItem, String))

        For Each app As MyXML.Config.Pathes.ItemPath In New MyXML.Config.Pathes().LoadAsList(True)

            StreamsManager.ClearStreamsOn(app.AppPath)

            For Each arquivoTarefa As String In Utils.GetFilesRecursive(app.AppPath, TaskDLL)
                Dim appItem As [Shared].AppItem = app.App
                Dim types As IEnumerable(Of Type)

                Try
                    Dim myAssembly As Assembly = Assembly.LoadFrom(arquivoTarefa)
                    types = myAssembly.GetTypes
                    myAssembly.TryDispose()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types
                Catch ex As Exception
                    Continue For
                End Try
                For Each t As Type In types
                    If t Is Nothing Then
                        Continue For
                    End If
                    If (t.IsAbstract) Then Continue For
                    If (Not t.Implements(taskInterface)) Then Continue For
                    If (jaCarregados.Contains(t.FullName)) Then Continue For
                    If (t.FullName.Contains(".MigraParametros")) Then Continue For

                    Dim task As [Shared].ITaskGalmelio = TryCast(Activator.CreateInstance(t), [Shared].ITaskGalmelio)
                    If (task.Application = appItem) Then
                        [Shared].FileLogger.Log("Task found: " & t.FullName)
                        jaCarregados.Add(t.FullName)

                        ListaDeTaskComIAppItem.Add(Tuple.Create(appItem, t.FullName))
                    End If
                    task.TryDispose()
                    task = Nothing
                Next
            Next
        Next

        Return ListaDeTaskComIAppItem
    End Function

    Public Sub ExecuteInstalledAndSchedulledTasksByName(ByVal hourOfDay As Integer)
        Dim persistenceLayer As New TaskSchedulesFileDictionary
        Dim bdList As Dictionary(Of [Shared].BdItem, String) = MSSQL.ConnectionString.GetToBdItem()
        Dim schedules As Dictionary(Of String, String) = persistenceLayer.LoadDictionary()
        Dim dicPesquisaPath As Dictionary(Of [Shared].AppItem, MyXML.Config.Pathes.ItemPath) = New MyXML.Config.Pathes().LoadAsDictionary(True)

        For Each tarefa As Tuple(Of [Shared].AppItem, String) In LoadInstalledTasksByName()

            Dim appItem As [Shared].AppItem = tarefa.Item1
            Dim tarefaNomeCompleto As String = tarefa.Item2
            Dim sch As String

            ' A newly found task gets schedule "4" and the file is rewritten at once, so it runs
            ' at hour 4 by default and shows up in schedule.dat for editing.
            If Not schedules.ContainsKey(tarefaNomeCompleto) Then
                schedules.Add(tarefaNomeCompleto, "4")
                persistenceLayer.PersistDictionary(schedules)
            End If

            ' For example, "4,16" splits into "4" and "16", so the task runs at hours 4 and 16;
            ' "04" never matches hour 4 because the hour is compared as "4".
            sch = schedules(tarefaNomeCompleto)

            ' The schedule's hours are its runs of digits, so "14" matches hour 14 only.
            If Not (Text.RegularExpressions.Regex.Split(sch, "\D+").Contains(CStr(hourOfDay))) Then
                'Not scheduled this hour
                Continue For
            End If

            Try
                ' The task runs from {AppPath}\bin\GalmelioTasks.dll only, though discovery
                ' searched subfolders too. A failure here, including an unknown application or
                ' type name, is logged and the next task still runs.
                Dim myAssembly As Assembly = Assembly.LoadFrom(IO.Path.Combine(dicPesquisaPath(appItem).AppPath, "bin", TaskDLL))
                Dim task = TryCast(myAssembly.CreateInstance(tarefaNomeCompleto), [Shared].ITaskGalmelio)
                task.SetupDataConnections(bdList)
                task.Run()
                task.TryDispose()
                myAssembly.TryDispose()
            Catch ex As Exception
                GalmelioMais.Core.Shared.FileLogger.Log(ex)
            End Try
        Next
    End Sub


End Class
