' Stand-in for WMI's System.Management, which Mono does not implement. A query for
' Win32_USBControllerDevice lists this machine's USB devices from sysfs, or from the folder of the
' same layout that USB_DEVICES_DIR names; each device's text holds VID_xxxx&PID_yyyy as Windows
' writes it.
Namespace Global.System.Management

    Public Class ManagementObjectSearcher
        Implements IDisposable
        Private ReadOnly Query As String

        Public Sub New(QueryString As String)
            Query = QueryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim Devices As New ManagementObjectCollection
            Dim Folder As String = If(Environment.GetEnvironmentVariable("USB_DEVICES_DIR"), "/sys/bus/usb/devices")
            If Query.Contains("Win32_USBControllerDevice") AndAlso IO.Directory.Exists(Folder) Then
                For Each Device As String In IO.Directory.GetDirectories(Folder)
                    Dim VendorFile As String = IO.Path.Combine(Device, "idVendor")
                    Dim ProductFile As String = IO.Path.Combine(Device, "idProduct")
                    If IO.File.Exists(VendorFile) AndAlso IO.File.Exists(ProductFile) Then
                        Dim PnpID As String = "USB\VID_" & IO.File.ReadAllText(VendorFile).Trim.ToUpper & "&PID_" & IO.File.ReadAllText(ProductFile).Trim.ToUpper & "\" & IO.Path.GetFileName(Device)
                        Dim Dependent As String = "Win32_PnPEntity.DeviceID=""" & PnpID.Replace("\", "\\") & """"
                        Devices.Add(New ManagementBaseObject("Win32_USBControllerDevice.Dependent=""" & Dependent.Replace("""", "\""") & """", Dependent))
                    End If
                Next
            End If
            Return Devices
        End Function

        ' Holds nothing to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementBaseObject)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' A Win32_USBControllerDevice entry: its text is its WMI path, and Dependent names the device.
    Public Class ManagementBaseObject
        Private ReadOnly Path As String
        Private ReadOnly Properties As New Dictionary(Of String, Object)

        Public Sub New(ObjectPath As String, Dependent As String)
            Path = ObjectPath
            Properties("Dependent") = Dependent
        End Sub

        Public Function GetPropertyValue(PropertyName As String) As Object
            If Not Properties.ContainsKey(PropertyName) Then Throw New ArgumentException("Not found: " & PropertyName)
            Return Properties(PropertyName)
        End Function

        Public Overrides Function ToString() As String
            Return Path
        End Function
    End Class
End Namespace
