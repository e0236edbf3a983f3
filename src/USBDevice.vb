''' <summary>
''' Holds identifying strings for one USB device in public fields, set directly or through the
''' constructor, and renders them as one labelled line.
''' </summary>
Public Class USBDevice
    Public DeviceID As String
    Public PnpDeviceID As String
    Public Description As String
    Public Text As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Leaves Text Nothing. The parameterless constructor leaves every field Nothing.
    ''' </summary>
    Public Sub New(DevID As String, PnpDevID As String, Desc As String)
        DeviceID = DevID
        PnpDeviceID = PnpDevID
        Description = Desc
    End Sub

    Public Overrides Function ToString() As String
        ' The & operator treats Nothing as an empty string, so unset fields show as blank values
        ' instead of raising an error.
        Return "USBDevice: DeviceID=" & DeviceID & ", PnpDeviceID=" & PnpDeviceID & ", Description=" & Description & ", Text=" & Text
    End Function
End Class
