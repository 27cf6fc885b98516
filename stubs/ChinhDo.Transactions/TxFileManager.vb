' Stand-in for ChinhDo.Transactions (TxFileManager), which no registry serves: deletions that join
' the ambient System.Transactions transaction.
Imports System.IO
Imports System.Transactions

Namespace ChinhDo.Transactions

    ''' <summary>
    ''' Outside a transaction a deletion is immediate. Inside one, the file or folder goes at once
    ''' (set aside), comes back if the transaction rolls back, and stays gone when it completes.
    ''' </summary>
    Public Class TxFileManager

        Public Sub Delete(path As String)
            Remove(path, False)
        End Sub

        Public Sub DeleteDirectory(path As String)
            Remove(path, True)
        End Sub

        Private Shared Sub Remove(path As String, isDirectory As Boolean)
            Dim current = Transaction.Current
            If current Is Nothing Then
                If isDirectory Then Directory.Delete(path, True) Else File.Delete(path)
                Return
            End If

            ' Set aside beside itself, on the same volume, until the transaction ends.
            Dim aside = IO.Path.Combine(IO.Path.GetDirectoryName(path), ".txdel-" & Guid.NewGuid().ToString("N"))
            If isDirectory Then Directory.Move(path, aside) Else File.Move(path, aside)
            current.EnlistVolatile(New Deletion With {.Original = path, .Aside = aside, .IsDirectory = isDirectory}, EnlistmentOptions.None)
        End Sub

        Private Class Deletion
            Implements IEnlistmentNotification

            Public Original As String
            Public Aside As String
            Public IsDirectory As Boolean

            Public Sub Prepare(preparingEnlistment As PreparingEnlistment) Implements IEnlistmentNotification.Prepare
                preparingEnlistment.Prepared()
            End Sub

            Public Sub Commit(enlistment As Enlistment) Implements IEnlistmentNotification.Commit
                If IsDirectory Then Directory.Delete(Aside, True) Else File.Delete(Aside)
                enlistment.Done()
            End Sub

            Public Sub Rollback(enlistment As Enlistment) Implements IEnlistmentNotification.Rollback
                ' What was written at the path since goes, for what was there before.
                If Directory.Exists(Original) Then Directory.Delete(Original, True)
                If File.Exists(Original) Then File.Delete(Original)
                If IsDirectory Then Directory.Move(Aside, Original) Else File.Move(Aside, Original)
                enlistment.Done()
            End Sub

            Public Sub InDoubt(enlistment As Enlistment) Implements IEnlistmentNotification.InDoubt
                Rollback(enlistment)
            End Sub
        End Class

    End Class

End Namespace
