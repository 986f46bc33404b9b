' Stand-in for the Windows host: the COM port names, read from the device file that
' COMSELECTLOGI_DEVICES names (see DeviceFile.vb).
Namespace System.IO.Ports

    Public Class SerialPort

        Public Shared Function GetPortNames() As String()
            Return DeviceFile.ReadLines("port ").ToArray()
        End Function

    End Class

End Namespace
