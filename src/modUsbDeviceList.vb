' Lists the machine's USB hubs through a WMI query, returning each hub's identifiers and
' description as USBDeviceInfo objects, or Nothing after logging a failure.
Imports System.Management

Namespace TorreRio
Module modUsbDeviceList

    ''' <summary>
    ''' Holds the three strings read from one Win32_USBHub instance, passed to the constructor in
    ''' the order DeviceID, PnpDeviceID, Description.
    ''' </summary>
    Friend Class USBDeviceInfo
        Public Sub New(deviceID As String, pnpDeviceID As String, description As String)
            Me.DeviceID = deviceID
            Me.PnpDeviceID = pnpDeviceID
            Me.Description = description
        End Sub
        Public Property DeviceID As String
        Public Property PnpDeviceID As String
        Public Property Description As String
    End Class

    Public Function GetUSBDevices() As List(Of USBDeviceInfo)
        Try
            Dim devices = New List(Of USBDeviceInfo)()
            Dim collection As ManagementObjectCollection

            Using searcher = New ManagementObjectSearcher("Select * From Win32_USBHub")
                collection = searcher.Get()
            End Using

            ' Each WMI object becomes one list entry, so an empty query result yields an empty
            ' list rather than Nothing.
            For Each device As ManagementBaseObject In collection
                devices.Add(New USBDeviceInfo(
                    CStr(device.GetPropertyValue("DeviceID")),
                    CStr(device.GetPropertyValue("PNPDeviceID")),
                    CStr(device.GetPropertyValue("Description"))
                ))
            Next
            collection.Dispose()
            Return devices
        Catch ex As Exception
            ' The Catch block has no Return, so callers receive Nothing here and must check for
            ' it.
            frmDebug.subWriteLogs(" EXCEPTION in GetUSBDevices :  " & ex.ToString)
        End Try
    End Function

    Function USBDevices() As String

        Return ""
    End Function
End Module
End Namespace
