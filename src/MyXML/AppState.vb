' Keeps the application's runtime state in one XML file at C.Config.StatePath, with root sections
' Log, App, SQLLastBAK, SQL and LocalTasks, each served by one nested class. Every constructor
' first passes that path and XML.AppState to Builder.Run. Load reads the file into properties, and
' Save reloads the file, overwrites only its own section and writes the whole document back, so
' the other sections survive. Every method catches and logs its own exceptions rather than
' throwing.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions

Namespace MyXML
    Public Class AppState
        Public Class Log
            Public Property UltimoEnvio As Date
            Public Property BeforeUpdateVersion As String

            Sub New()
                Builder.Run(C.Config.StatePath, XML.AppState)
            End Sub

            ''' <summary>
            ''' Reads the file afresh on each call. If root/Log is missing, First throws, the error
            ''' is logged and Me returns with its previous values, so New Log().Load() still yields
            ''' an object.
            ''' </summary>
            Function Load() As Log
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    Dim logElement = xmlDoc...<root>.<Log>.First

                    ' The argument is the fallback, so a missing UltimoEnvio reads as one day
                    ' before now.
                    UltimoEnvio = logElement.<UltimoEnvio>.Value.ToDate(Now.AddDays(-1))
                    BeforeUpdateVersion = logElement.<BeforeUpdateVersion>.Value.As(Of String)("0.0.0.0")

                Catch ex As Exception : Services.Log.Write(ex, "Log.Load()")
                End Try

                Return Me
            End Function

            ''' <summary>
            ''' Call Load first: a fresh instance holds Date's default and Nothing, and Save would
            ''' write those over the stored values.
            ''' </summary>
            Sub Save()
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    Dim logElement = xmlDoc...<root>.<Log>.First

                    logElement.<UltimoEnvio>.Value = UltimoEnvio.To_ddmmyyyyhhmmss()
                    logElement.<BeforeUpdateVersion>.Value = BeforeUpdateVersion

                    xmlDoc.Save(C.Config.StatePath)

                Catch ex As Exception : Services.Log.Write(ex, "Log.Save()")
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' State under root/App: the pending update text, the licence-expiry warning time, the last
        ''' backup-manager run and a failed-update counter.
        ''' </summary>
        Public Class App
            Public Property Update As String
            Public Property ExpiraLicencaAviso As Date
            Public Property BackupManagerWorked As Date
            Public Property FailedUpdateAttempts As Integer

            Sub New()
                Builder.Run(C.Config.StatePath, XML.AppState)
            End Sub

            Function Load() As App
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    Dim appElement = xmlDoc...<root>.<App>.First

                    Me.Update = appElement.<Update>.Value.As(Of String)("")
                    Me.ExpiraLicencaAviso = appElement.<ExpiraLicencaAviso>.Value.ToDate(Now)
                    Me.BackupManagerWorked = appElement.<BackupManagerWorked>.Value.ToDate(Date.MinValue) ' empty: never, so the first tick archives the logs
                    ' The counter is stored in the element ActualizacoesFalhadas, and Save writes
                    ' it back to that same element.
                    Me.FailedUpdateAttempts = appElement.<ActualizacoesFalhadas>.Value.As(Of Integer)(0)

                Catch ex As Exception : Services.Log.Write(ex, "App.Load()")
                End Try

                Return Me
            End Function

            Sub Save()
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    Dim appElement = xmlDoc...<root>.<App>.First

                    appElement.<Update>.Value = Me.Update
                    appElement.<ExpiraLicencaAviso>.Value = Me.ExpiraLicencaAviso.To_ddmmyyyyhhmmss()
                    appElement.<BackupManagerWorked>.Value = Me.BackupManagerWorked.To_ddmmyyyyhhmmss()
                    appElement.<ActualizacoesFalhadas>.Value = Me.FailedUpdateAttempts

                    xmlDoc.Save(C.Config.StatePath)

                Catch ex As Exception : Services.Log.Write(ex, "App.Save()")
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Last copy time per BdItem, with one child of root/SQLLastBAK per item, laid out as
        ''' AppState_v04 creates them.
        ''' </summary>
        Public Class SQLLastBAK
            Public Property LastCopy As New Dictionary(Of BdItem, Date)

            Sub New()
                Builder.Run(C.Config.StatePath, XML.AppState)
            End Sub

            Function Load() As SQLLastBAK
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    ' Each child's value attribute holds the item's numeric value and becomes the
                    ' key. A repeated value overwrites the earlier entry, and a date that fails to
                    ' parse ends the loop with the earlier entries kept.
                    For Each element In xmlDoc...<root>.<SQLLastBAK>.Descendants
                        LastCopy(element.@value) = Date.Parse(element.Value, Globalization.CultureInfo.InvariantCulture)
                    Next

                Catch ex As Exception : Services.Log.Write(ex, "SQLLastBAK.Load()")
                End Try

                Return Me
            End Function

            ''' <summary>
            ''' Only existing children are updated: an entry with no matching value attribute is
            ''' skipped, so Save never adds items.
            ''' </summary>
            Sub Save()
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    Dim bakInfoSQLState = xmlDoc...<root>.<SQLLastBAK>.First

                    For Each item In LastCopy
                        Dim Element = bakInfoSQLState.Descendants.FirstOrDefault(Function(x) x.@value = item.Key)
                        If Element Is Nothing Then Continue For
                        Element.Value = item.Value.To_ddmmyyyyhhmmss()
                    Next

                    xmlDoc.Save(C.Config.StatePath)

                Catch ex As Exception : Services.Log.Write(ex, "SQLLastBAK.Save()")
                End Try
            End Sub
        End Class


        Public Class SQL
            Public Property UtilizadoresVersion As Integer

            Sub New()
                Builder.Run(C.Config.StatePath, XML.AppState)
            End Sub

            Function Load() As SQL
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    Dim SQLUpdate = xmlDoc...<root>.<SQL>.First

                    ' A missing or unreadable version attribute loads as 0.
                    Me.UtilizadoresVersion = SQLUpdate.<Utilizadores>.@version.As(Of Integer)(0)

                Catch ex As Exception : Services.Log.Write(ex, "SQL.Load()")
                End Try

                Return Me
            End Function

            Sub Save()
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    Dim SQLUpdate = xmlDoc...<root>.<SQL>.First

                    SQLUpdate.<Utilizadores>.@version = Me.UtilizadoresVersion

                    xmlDoc.Save(C.Config.StatePath)

                Catch ex As Exception : Services.Log.Write(ex, "SQL.Save()")
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' One Task element per id under root/LocalTasks, read and written straight from the file
        ''' on every call.
        ''' </summary>
        Public Class LocalTasks
            Sub New()
                Builder.Run(C.Config.StatePath, XML.AppState)
            End Sub

            ''' <summary>
            ''' Counts as run only when the stored date is after 1900. An unknown id gets the
            ''' 1900-01-01 sentinel, whose year is 1900, so the result is False.
            ''' </summary>
            Function TaskAsRunned(taskID As String) As Boolean
                Return GetLastRunned(taskID).Year > 1900
            End Function

            ''' <summary>
            ''' The first matching id wins. No match, an unparsable date or a load failure all end
            ''' at 1900-01-01.
            ''' </summary>
            Function GetLastRunned(taskID As String) As Date
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    For Each x In xmlDoc...<root>.<LocalTasks>.Descendants
                        If taskID = x.@id Then
                            Return Date.Parse(x.Value, Globalization.CultureInfo.InvariantCulture)
                        End If
                    Next
                Catch ex As Exception : Services.Log.Write(ex, "LocalTasks.GetLastRunned()")
                End Try

                Return New Date(1900, 1, 1)
            End Function

            Sub SetTaskAsRunned(taskID As String)
                SetLastRunned(taskID, Now)
            End Sub

            Sub SetLastRunned(taskID As String, lastRunned As Date)
                Try
                    Dim xmlDoc = System.Xml.Linq.XDocument.Load(C.Config.StatePath)
                    ' root/LocalTasks is added by AppState_v06; without it First throws and
                    ' nothing is saved.
                    Dim parent = xmlDoc...<root>.<LocalTasks>.First

                    ' A missing id gets a new Task element appended, so repeated calls for one id
                    ' update a single element.
                    Dim element = parent.Descendants.FirstOrDefault(Function(x) x.@id = taskID)
                    If element Is Nothing Then
                        element = <Task id=<%= taskID %>></Task>
                        parent.Add(element)
                    End If

                    element.Value = lastRunned.To_ddmmyyyyhhmmss()

                    xmlDoc.Save(C.Config.StatePath)

                Catch ex As Exception : Services.Log.Write(ex, "LocalTasks.SetLastRunned()")
                End Try
            End Sub
        End Class

    End Class
End Namespace
