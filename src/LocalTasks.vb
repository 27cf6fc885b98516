''' <summary>
''' Finds every concrete type in this assembly that implements ImLocalTasks and creates one instance
''' of each through its parameterless constructor. It runs each task whose HourToRun equals the
''' current hour, skipping run-once tasks that AppState already marks as run. A task is marked only
''' when its Run returns True, and any exception is logged with the task's TaskID.
''' </summary>
Public Class LocalTasks
    Public Sub Run()
        Dim interfaceType As Type = GetType(ImLocalTasks)
        Dim s As Reflection.Assembly = Reflection.Assembly.GetAssembly(interfaceType)

        Dim t = From x In s.GetTypes
                Where interfaceType.IsAssignableFrom(x) AndAlso Not x.IsInterface

        Dim list As New List(Of ImLocalTasks)
        For Each taskType In t
            list.Add(Activator.CreateInstance(taskType))
        Next

        Dim ctrl As New MyXML.AppState.LocalTasks
        For Each localTask In list
            Try
                'Not now, wait for the correct hour
                If Not Now.Hour = localTask.HourToRun Then
                    Continue For
                End If

                'Already runned by this machine today; Skip!
                If localTask.RunOnlyOnce AndAlso ctrl.TaskAsRunned(localTask.TaskID) Then
                    Continue For
                End If

                'Something went wrong; Skip! (Reset and try again tomorow)
                If Not localTask.Run Then
                    ' Because a failed run is not marked, a run-once task stays eligible on a
                    ' later call.
                    Continue For
                End If

                'Done well
                ctrl.SetTaskAsRunned(localTask.TaskID)

            Catch ex As Exception
                Log.Write(ex, "LocalTask: " & localTask.TaskID)
            End Try
        Next
    End Sub

    Public Interface ImLocalTasks
        ReadOnly Property RunOnlyOnce As Boolean

        ReadOnly Property HourToRun As Integer

        ReadOnly Property TaskID As String

        ''' <summary>
        ''' Returning True is the only way a task gets marked as run.
        ''' </summary>
        Function Run() As Boolean
    End Interface

End Class
