' Stand-in for the Windows host: WMI's Win32_PnPEntity class, read from the device file that
' COMSELECTLOGI_DEVICES names (see DeviceFile.vb).
Namespace System.Management

    Public Class ManagementClass
        Implements IDisposable

        Public Sub New(path As String)
            If path <> "Win32_PnPEntity" Then Throw New ArgumentException("Only Win32_PnPEntity is served: " & path)
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            Dim devices As New ManagementObjectCollection
            For Each line In DeviceFile.ReadLines("device ")
                Dim parts = line.Split("|"c)
                devices.Add(New ManagementObject(parts(0), If(parts.Length > 1, parts(1), "")))
            Next
            Return devices
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ManagementObject

        Private ReadOnly properties As New Dictionary(Of String, Object)

        Friend Sub New(name As String, deviceID As String)
            If name <> "" Then properties("Name") = name
            If deviceID <> "" Then properties("DeviceID") = deviceID
        End Sub

        ''' <summary>
        ''' Returns Nothing for a property that the device lacks.
        ''' </summary>
        Public Function GetPropertyValue(propertyName As String) As Object
            ' Any property name, even one Win32_PnPEntity does not define, gives Nothing here,
            ' unlike WMI, which throws a ManagementException for a name the class lacks.
            Dim value As Object = Nothing
            properties.TryGetValue(propertyName, value)
            Return value
        End Function

    End Class

End Namespace
