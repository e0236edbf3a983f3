''' <summary>
''' Saves a Routine to a file as XML and loads one back, using an XmlSerializer built for the
''' Routine type. Saving reports the outcome through its returned string: the file name on success,
''' or error text on failure. A caller tells the two apart by comparing the result with the name it
''' passed in. Loading shows a message box on failure and returns Nothing.
''' </summary>
Public Class Serializer
    ' Serialize the object as XML and save to disk
    Public Shared Function SerializeToXML(Routine As Routine, FileName As String) As String
        Dim Result As String = Nothing
        Try
            Dim X As System.Xml.Serialization.XmlSerializer
            X = New Xml.Serialization.XmlSerializer(GetType(Routine))
            ' FileMode.Create overwrites an existing file.
            Using writer As System.IO.Stream = New IO.FileStream(FileName, IO.FileMode.Create)
                X.Serialize(writer, Routine)
            End Using
            Result = FileName
        Catch ex As Exception
            ' Save error details potentially messy with exceptions and inner exceptions
            Result = ex.Message
            ' Up to three levels of inner exception are appended, each on a new line indented one
            ' tab deeper than the last; any deeper exceptions are left out.
            If ex.InnerException IsNot Nothing Then
                Result &= vbCrLf & vbTab & ex.InnerException.Message
                If ex.InnerException.InnerException IsNot Nothing Then
                    Result &= vbCrLf & vbTab & vbTab & ex.InnerException.InnerException.Message
                    If ex.InnerException.InnerException.InnerException IsNot Nothing Then
                        Result &= vbCrLf & vbTab & vbTab & vbTab & ex.InnerException.InnerException.InnerException.Message
                    End If
                End If
            End If
        End Try
        Return Result
    End Function
    ' Open and deserialize XML settings file
    Public Shared Function DeSerializeFromXML(FileName As String) As Routine
        Try
            Dim X As System.Xml.Serialization.XmlSerializer
            X = New Xml.Serialization.XmlSerializer(GetType(Routine))
            Using Reader As System.IO.Stream = New System.IO.FileStream(FileName, System.IO.FileMode.Open)
                ' Returning inside Using still closes the file stream.
                Return DirectCast(X.Deserialize(Reader), Routine)
            End Using
        Catch ex As Exception
            MsgBox("Error opening " & FileName & ": " & ex.Message)
            ' Callers must check for Nothing before using the result.
            Return Nothing
        End Try
    End Function
End Class
