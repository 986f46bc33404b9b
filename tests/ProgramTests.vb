''' <summary>
''' Starts the built program as its caller does, with XDG_CONFIG_HOME on a temporary folder and the
''' stand-in's device file.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temporary root, and Dispose deletes it with all it holds, so no
    ''' device file, marker or result outlives a test.
    ''' </summary>
    Private ReadOnly root As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly config As String = Directory.CreateDirectory(Path.Combine(root, "config")).FullName
    Private ReadOnly devices As String = Path.Combine(root, "devices.txt")
    Private program As Process
    Private launcher As String() = {"dotnet"}

    ''' <summary>
    ''' Three ports, two devices whose IDs carry LG-LGT codes on COM5 and COM10, and a COM1 device
    ''' without one; TwoLines is the expected output, one "key,port" line for each LG device and
    ''' none for COM1.
    ''' </summary>
    Private Const TwoDevices As String = "port COM1" & vbLf & "port COM5" & vbLf & "port COM10" & vbLf &
        "device USB Serial Device (COM5)|USB\VID_1234&PID_5678\LG-LGT123A" & vbLf &
        "device USB Serial Device (COM10)|USB\VID_1234&PID_5678\LG-LGT456B" & vbLf &
        "device Communications Port (COM1)|ACPI\PNP0501\1"
    Private Const TwoLines As String = "LGT-123,5" & vbCrLf & "LGT-456,10" & vbCrLf

    ''' <summary>
    ''' Writes the device file and the marker, then starts the program; returns the user's folder.
    ''' </summary>
    Private Function Start(deviceLines As String, userId As String, ParamArray args() As String) As String
        Dim folder = config & "\LogicPack\" & userId
        File.WriteAllText(devices, deviceLines)
        Directory.CreateDirectory(folder)
        ' The empty marker keeps the program running; DeletingTheMarkerEndsTheProgram shows that
        ' removing it makes the program exit.
        File.WriteAllText(folder & "\IKITEMASU.dat", "")
        Dim info As New ProcessStartInfo(launcher(0))
        ' The first launcher entry is the executable, and the others come before the dll path and
        ' then the test's arguments: by default "dotnet COMSelectLogi.dll /USER1", and in the wrap
        ' test "unshare ... dotnet COMSelectLogi.dll /USER1".
        For Each arg In launcher.Skip(1).Append(Path.Combine(AppContext.BaseDirectory, "COMSelectLogi.dll")).Concat(args)
            info.ArgumentList.Add(arg)
        Next
        ' These variables are set only for the child process, so the test process's own
        ' environment stays unchanged.
        info.Environment("XDG_CONFIG_HOME") = config
        info.Environment("COMSELECTLOGI_DEVICES") = devices
        program = Process.Start(info)
        Return folder
    End Function

    ''' <summary>
    ''' Waits up to 8 seconds, one 5-second wait and the start, for Result.dat to hold the text.
    ''' </summary>
    Private Sub AssertResult(folder As String, expected As String)
        Dim resultPath = folder & "\Result.dat"
        Dim actual As String = Nothing
        Dim watch = Stopwatch.StartNew()
        ' The file is reread every 100 ms, so a read made while the program is still writing is
        ' replaced by a later one. Nothing compares equal to "" in VB, so an empty expected text
        ' would end the loop before any read.
        Do While actual <> expected AndAlso watch.ElapsedMilliseconds < 8000
            Threading.Thread.Sleep(100)
            If File.Exists(resultPath) Then actual = File.ReadAllText(resultPath)
        Loop
        Assert.Equal(expected, actual)
    End Sub

    <Fact>
    Public Sub TwoDevicesGiveTheirTwoLines()
        AssertResult(Start(TwoDevices, "USER1", "/USER1"), TwoLines)
    End Sub

    <Fact>
    Public Sub AnEditOfTheDeviceFileIsWrittenAtTheNextCheck()
        Dim folder = Start(TwoDevices, "USER1", "/USER1")
        AssertResult(folder, TwoLines)
        ' Only the second device's ID changes, so only its line should change, from LGT-456 to
        ' LGT-789.
        File.WriteAllText(devices, TwoDevices.Replace("LG-LGT456B", "LG-LGT789C"))
        AssertResult(folder, "LGT-123,5" & vbCrLf & "LGT-789,10" & vbCrLf)
    End Sub

    <Fact>
    Public Sub TheChecksGoOnWhenTheTickCounterWraps()
        ' A time namespace sets the monotonic clock 3 to 4 seconds before Environment.TickCount
        ' passes Int32.MaxValue, as after 24.8 days of uptime.
        Dim offset = ((2147483648L - 3000 - Environment.TickCount64) Mod 4294967296L + 4294967296L) Mod 4294967296L
        ' The user namespace with a mapped root lets unshare make a time namespace without
        ' privilege. --fork is needed because the new clock offset applies only to children.
        ' --kill-child makes Dispose's Kill of unshare end dotnet too.
        launcher = {"unshare", "--user", "--map-root-user", "--time", "--fork", "--kill-child", "--monotonic", CStr(offset \ 1000), "dotnet"}
        Dim folder = Start(TwoDevices, "USER1", "/USER1")
        AssertResult(folder, TwoLines)
        ' Once the counter has wrapped, no LG device is left, and the PortNon result proves that
        ' the checks still run.
        File.WriteAllText(devices, "port COM1")
        AssertResult(folder, "PortNon")
    End Sub

    <Fact>
    Public Sub NoDeviceGivesPortNon()
        AssertResult(Start("port COM1", "USER1", "/USER1"), "PortNon")
    End Sub

    <Fact>
    Public Sub NoArgumentUsesLOGICPACKTEMP()
        AssertResult(Start(TwoDevices, "LOGICPACKTEMP"), TwoLines)
    End Sub

    <Fact>
    Public Sub DeletingTheMarkerEndsTheProgram()
        Dim folder = Start(TwoDevices, "USER1", "/USER1")
        AssertResult(folder, TwoLines)
        File.Delete(folder & "\IKITEMASU.dat")
        Assert.True(program.WaitForExit(8000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The test waits for the process to exit before deleting root, so the program holds no
        ' file in the folder when it is removed.
        If Not program.HasExited Then program.Kill()
        program.WaitForExit()
        Directory.Delete(root, True)
    End Sub

End Class
