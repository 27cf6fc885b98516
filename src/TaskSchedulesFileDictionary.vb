' Stores each task's schedule as key:value lines in schedule.dat, resolved against the current
' working directory. LoadDictionary creates an empty file when none exists and then parses it, and
' PersistDictionary rewrites the whole file from a dictionary. The two round-trip only while keys
' and values contain no colon.
Imports GalmelioMais.Core.Extensions
Imports System.IO

Imports System.Text

Public Class TaskSchedulesFileDictionary
    Private Const PERSISTENCE_FILE As String = "schedule.dat"

    Public Function LoadDictionary() As Dictionary(Of String, String)
        If Not IO.File.Exists(PERSISTENCE_FILE) Then
            IO.File.WriteAllText(PERSISTENCE_FILE, "")
        End If

        Dim dic As New Dictionary(Of String, String)
        Dim content As String() = IO.File.ReadAllLines(PERSISTENCE_FILE)

        For Each line As String In content
            If line.NullOrEmpty Then
                Continue For
            End If
            ' A further colon cuts the value, so "A:1:2" loads as A → "1"; a repeated key keeps
            ' its last value.
            Dim pieces As String() = line.Split(":"c)
            If pieces.Count < 2 Then
                Continue For  'invalid line
            End If
            If pieces(0).NullOrWhiteSpace Then
                Continue For  'key must not be null
            End If
            If pieces(1).NullOrWhiteSpace Then
                Continue For  'value must not be null
            End If
            dic(pieces(0)) = pieces(1)
        Next

        Return dic
    End Function

    Public Function PersistDictionary(ByVal dic As Dictionary(Of String, String)) As Boolean
        Dim content As New StringBuilder

        For Each kv In dic
            content.AppendLine(kv.Key & ":" & kv.Value)
        Next

        IO.File.WriteAllText(PERSISTENCE_FILE, content.ToString())

        Return True
    End Function
End Class
