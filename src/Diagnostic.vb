''' <summary>
''' Keeps an in-memory, time-stamped log. Callers append lines, read it back whole or last-only, and
''' save it to a file beside the executable.
''' </summary>
Public Class Diagnostic
    Public History As New List(Of String)

    Public Sub Clear()
        History.Clear()
    End Sub

    Public Sub WriteLine(Line As String)
        History.Add(Now.ToLongTimeString & ": " & Line)
    End Sub

    Public Function Text() As String
        Dim s As String = ""
        For Each line As String In History
            s = s & line & vbCrLf
        Next
        ' Every entry carries a time prefix, so trimming CR and LF removes only the final
        ' separator.
        Return s.TrimEnd(vbCrLf.ToCharArray)
    End Function

    Public Function LastLine() As String
        ' Throws ArgumentOutOfRangeException when History is empty.
        Return History(History.Count - 1)
    End Function

    ''' <summary>
    ''' Overwrites the file and returns its full path. On any failure it returns text starting with
    ''' "Failed: " instead.
    ''' </summary>
    Public Function Save(Optional FileName As String = "Diag.txt") As String
        Try
            Dim OutputFile As String = IO.Path.Combine(My.Application.Info.DirectoryPath, FileName)
            Using SW As New IO.StreamWriter(OutputFile, False)
                For Each line As String In History
                    SW.WriteLine(line)
                Next
            End Using
            Return OutputFile
        Catch ex As Exception
            Return "Failed: " & ex.Message
        End Try
    End Function

End Class
