Public Class UploadMonitor
    ' CareLink page status codes by pixel colour at x=27,y=260
    Public Enum UploadStatus
        Unknown
        Green
        Blue
        Red
        NA      ' Not Available
    End Enum

    Public Shared Function GetStatus() As UploadStatus
        ' Upload progress status by pixel colour at x=27 and y=260
        Dim MyStatuses() As System.Drawing.Color = New System.Drawing.Color() {Color.FromArgb(255, 154, 200, 153),
                                                                                Color.FromArgb(255, 204, 204, 255),
                                                                                Color.FromArgb(255, 238, 152, 151)}
        Dim _Bmp As Bitmap = frmBrowser.GetControlImage(frmBrowser.Browser)
        ' Comes back as Nothing (Color.Empty) when the captured control is still smaller than the
        ' point.
        Dim PixelColour As Color = UploadMonitor.PixelColour(27, 260)
        ' Upload progress colour range is unknown if pixel colour is blank
        If PixelColour = Nothing Then
            _Bmp.Dispose()
            Return UploadStatus.Unknown
        End If
        Dim StatusIndex = 0
        Dim StatusCount As Integer = MyStatuses.Count
        ' A match exits with its 1-based position. With no match the loop ends at StatusCount+1 = 4,
        ' which is NA.
        For StatusIndex = 1 To StatusCount
            If PixelColour = MyStatuses(StatusIndex - 1) Then
                Exit For
            End If
        Next
        ' Red: the capture and log go beside the executable, and failures while saving are
        ' ignored.
        If StatusIndex = UploadStatus.Red Then
            Try
                _Bmp.Save(IO.Path.Combine(My.Application.Info.DirectoryPath, "Upload_Error.bmp"))
                Diag.WriteLine("Upload_Error.bmp saved")
                Diag.Save("Diag.txt")
            Catch
            End Try
        End If
        _Bmp.Dispose()
        Return StatusIndex
    End Function

    Public Shared Function CareLinkLoaded() As Boolean
        Dim PixelColour As Color = UploadMonitor.PixelColour(67, 29)
        If PixelColour = Nothing Then
            Return False
        End If
        ' The page counts as loaded once this pixel is anything but opaque white.
        Return Not (PixelColour = Color.FromArgb(255, 255, 255, 255))
    End Function

    ' Returns colour of pixel at x, y
    Public Shared Function PixelColour(ByVal x As Integer, ByVal y As Integer) As Color
        ' Get a bitmap of the WebBrowser control
        Dim _Bmp As Bitmap = frmBrowser.GetControlImage(frmBrowser.Browser)
        ' Get screen and/or browser control dimensions
        Dim ScreenHeight As Integer = _Bmp.Height
        ' Coordinates are zero-based, so a width of 27 cannot hold x=27.
        Dim ScreenWidth As Integer = _Bmp.Width
        ' Exit Function if bitmap is not big enough yet
        If ScreenWidth <= x Or ScreenHeight <= y Then
            _Bmp.Dispose()
            Return Nothing
        End If
        ' Get screen pixel colours
        Dim MyPixel As Color = _Bmp.GetPixel(x, y)
        _Bmp.Dispose()
        Return MyPixel
    End Function

    Public Shared Function StatusFromString(Name As String) As UploadStatus
        Dim Status As UploadStatus
        ' TryParse is case-sensitive and also accepts numeric text, so "3" gives Red.
        If [Enum].TryParse(Name, Status) Then
            Return Status
        Else
            Return UploadStatus.Unknown
        End If
    End Function
End Class
