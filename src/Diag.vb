' Keeps timestamped diagnostic lines in memory and returns them as one block or as the newest
' entry, or saves them to a file beside the application.
Imports System.IO

Public Class Diag
    Public History As New List(Of String)

    Public Sub Clear()
        History.Clear()
    End Sub

    Public Sub WriteLine(Line As String)
        History.Add(Now.ToLongTimeString & ": " & Line)
    End Sub

    Public Function Text() As String
        Dim OS As String = ""
        For Each S In History
            OS &= S & vbCrLf
        Next
        ' The trim drops the final CRLF, and also any CR or LF ending the last entry.
        Return OS.TrimEnd(vbCrLf.ToCharArray())
    End Function

    Public Function LastLine() As String
        ' This throws when History is empty.
        Return History(History.Count - 1)
    End Function

    Public Function Save(Optional FileName As String = "Diag.txt") As String
        Try
            Dim FN As String = Path.Combine(My.Application.Info.DirectoryPath, FileName)
            ' False makes the writer overwrite the file instead of appending.
            Dim SW As New StreamWriter(FN, False)
            For Each S In History
                SW.WriteLine(S)
            Next
            SW.Close()
            Return FN
        Catch ex As Exception
            ' Failure comes back as text, so callers must check for the "Failed: " prefix.
            Return "Failed: " & ex.Message
        End Try
    End Function


End Class
