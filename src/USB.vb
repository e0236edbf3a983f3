' Lists USB devices by querying WMI for Win32_USBControllerDevice instances and copies each one's
' DeviceID, Description and text form into a USBDevice. Each property read has its own empty
' Catch, so a failed read leaves that field at its default and the device is still added.
' MetersFound runs the whole query again on every call and counts the devices whose text contains
' a given substring.
Imports System.Management

Public Class USB
    Public Shared Function GetDevices() As List(Of USBDevice)
        Dim MyDevices As New List(Of USBDevice)
        ' Both the searcher and the result collection are listed in the Using, so End Using
        ' disposes both.
        Using Searcher As New ManagementObjectSearcher("Select * From Win32_USBControllerDevice"), col As ManagementObjectCollection = Searcher.Get
            For Each usbControllerDevice As ManagementBaseObject In col
                Try
                    Dim device As New USBDevice
                    Try
                        device.DeviceID = usbControllerDevice.GetPropertyValue("DeviceID")
                        If device.DeviceID = "" Then
                            ' The loop variable is reassigned here, so the Description and Text
                            ' reads below act on whatever object this leaves in place.
                            usbControllerDevice = usbControllerDevice.GetPropertyValue("Dependent")
                            device.DeviceID = usbControllerDevice.GetPropertyValue("DeviceID")
                        End If
                    Catch
                    End Try

                    Try
                        device.Description = usbControllerDevice.GetPropertyValue("Description")
                        If device.Description = "" Then
                            usbControllerDevice = usbControllerDevice.GetPropertyValue("Dependent")
                            device.Description = usbControllerDevice.GetPropertyValue("Description")
                        End If
                    Catch
                    End Try

                    Try
                        ' This text is what MetersFound searches.
                        device.Text = usbControllerDevice.ToString
                    Catch
                    End Try

                    MyDevices.Add(device)
                Catch ex As Exception
                    ' Only failures outside the inner Try blocks reach here, and they skip that
                    ' device.
                    Diag.WriteLine(ex.Message)
                End Try
            Next
            ' End Using releases the searcher and the WMI objects held by the query result, also when
            ' enumeration throws.
        End Using
        Return MyDevices
    End Function

    ' Count the connected devices containing the specified substring
    Public Shared Function MetersFound(DefineString As String) As Integer
        ' Each call starts a fresh WMI query; no device list is cached.
        Dim MyUSBDevices = USB.GetDevices
        Dim query = From x In MyUSBDevices
                    Where x.Text.Contains(DefineString)
        ' String.Contains is case-sensitive, and an empty DefineString matches every device, so
        ' with three devices the count would be 3.
        Return query.Count
    End Function
End Class
