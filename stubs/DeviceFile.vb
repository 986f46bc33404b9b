' Stand-in for the Windows host: the devices plugged into this machine, as one text file named by
' the environment variable COMSELECTLOGI_DEVICES and read anew at every call. A line
' "port COM5" lists a port; a line "device Name|DeviceID" lists a device, where an empty Name or
' DeviceID means the device lacks it. Other lines are passed over.
Friend Module DeviceFile

    ''' <summary>
    ''' The rest of each line that starts with prefix. Throws when the file cannot be read.
    ''' </summary>
    Function ReadLines(prefix As String) As List(Of String)
        Dim found As New List(Of String)
        For Each line In IO.File.ReadAllLines(Environment.GetEnvironmentVariable("COMSELECTLOGI_DEVICES"))
            If line.StartsWith(prefix) Then found.Add(line.Substring(prefix.Length))
        Next
        Return found
    End Function

End Module
