''' <summary>
''' The rules the jobs rest on, through Module1's functions.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Scans the devices that the lines describe, through the stand-in's device file.
    ''' </summary>
    Private Function Scan(deviceLines As String, table As Dictionary(Of String, Integer)) As Integer
        Dim devices = Path.GetTempFileName()
        File.WriteAllText(devices, deviceLines)
        ' The variable is set in the test process itself because the stub reads it anew on each
        ' call; assigning to Scan returns the function's result unchanged.
        Environment.SetEnvironmentVariable("COMSELECTLOGI_DEVICES", devices)
        Scan = cmf_COMリスト生成(table)
        File.Delete(devices)
    End Function

    <Fact>
    Public Sub ScanKeysEachLGTDeviceByItsOwnPortAndLeavesOthersOut()
        ' The LGT-000 entry is absent from the expected table, so the scan must drop entries that
        ' were there before.
        Dim table As New Dictionary(Of String, Integer) From {{"LGT-000", 1}}
        ' Only the COM10 device is kept. The modem has no DeviceID, the third device has no Name,
        ' and the printer's name carries no port.
        Assert.Equal(0, Scan("port COM1" & vbLf & "port COM10" & vbLf &
            "device USB Serial Device (COM10)|USB\VID_1234&PID_5678\LG-LGT456B" & vbLf &
            "device Modem (COM1)|" & vbLf &
            "device |USB\VID_1234&PID_5678\LG-LGT111A" & vbLf &
            "device Printer|USB\VID_1234&PID_5678\LG-LGT789C", table))
        Assert.Equal(New Dictionary(Of String, Integer) From {{"LGT-456", 10}}, table)
    End Sub

    <Fact>
    Public Sub ScanFailsForTwoDevicesWithOneKey()
        ' LG-LGT123A and LG-LGT123B both give the key LGT-123, so the scan returns -1.
        Assert.Equal(-1, Scan("port COM3" & vbLf & "port COM4" & vbLf &
            "device A (COM3)|USB\LG-LGT123A" & vbLf &
            "device B (COM4)|USB\LG-LGT123B", New Dictionary(Of String, Integer)))
    End Sub

    <Fact>
    Public Sub CIntGivesMaxValueForTextThatIsNoNumber()
        Assert.Equal(Int32.MaxValue, cmf_CInt("COM"))
    End Sub

    <Fact>
    Public Sub SaveOverwritesInModeZeroAppendsOtherwiseAndRefusesAnUnknownEncoding()
        Dim file1 = Path.GetTempFileName()
        ' The first two calls use the default mode and overwrite, the third (mode 1) appends, and
        ' the bytes read back as shift_jis give "日本語ポート".
        Assert.Equal(0, cmf_ファイルへデータの保存(file1, "古いデータ"))
        Assert.Equal(0, cmf_ファイルへデータの保存(file1, "日本語"))
        Assert.Equal(0, cmf_ファイルへデータの保存(file1, "ポート", 1))
        Assert.Equal("日本語ポート", Encoding.GetEncoding("shift_jis").GetString(File.ReadAllBytes(file1)))
        ' An unknown encoding name gives 1 instead of an exception.
        Assert.Equal(1, cmf_ファイルへデータの保存(file1, "A", 0, "NO-SUCH-ENCODING"))
        File.Delete(file1)
    End Sub

    <Fact>
    Public Sub MakingAFolderThatExistsSucceeds()
        Assert.Equal(0, cmf_ディレクトリの作成(Path.GetTempPath()))
    End Sub

End Class
