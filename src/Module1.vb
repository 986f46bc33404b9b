' Runs a console loop that periodically lists serial ports belonging to devices whose Plug and
' Play DeviceID contains \LG-LGT, and writes label-to-COM-number pairs to Result.dat in a per-user
' folder under ApplicationData. Main builds the paths from the first command-line argument. Every
' five seconds it checks that IKITEMASU.dat still exists, and stops when it does not. cmf_COMリスト生成
' fills a dictionary by joining WMI Win32_PnPEntity names with SerialPort.GetPortNames, and Main
' rewrites the output only when the text changed or the file is missing. The other helpers wrap
' file and conversion calls so that failures come back as return values instead of exceptions.
Option Explicit On
Option Strict On

Imports System.IO.Ports.SerialPort

Imports System.Management

Imports System.IO
Imports System.Text
Module Module1

    Function GetTickCount() As Integer 'tick取得
        Return Environment.TickCount
    End Function

    Public Sub Main()

        Dim strCmdArgs() As String 'コマンドライン引数
        Dim ListNum As Integer
        Dim COMList As Dictionary(Of String, Integer)
        Dim UserID As String
        Dim ErrorMode As Integer
        Dim ErrorMsg As String
        Dim filefolder As String
        Dim ExeFolder As String
        Dim FileIn As String
        Dim FileOut As String
        Dim LogPath As String
        Dim End_flg As Integer

        Dim LastCheckTick As Integer
        Dim CheckInterval As Integer
        Dim Elapsed As Integer
        Dim WaitTime As Integer

        Dim COMStr2 As String
        Dim LastCOMStr As String

        Dim ckData As Integer

        strCmdArgs = System.Environment.GetCommandLineArgs() 'コマンドラインの数値を読み込む

        UserID = "LOGICPACKTEMP"

        If strCmdArgs.Count > 1 Then
            If strCmdArgs(1) <> "" Then
                ' Slashes are removed, so an argument such as /USER1 gives the folder name USER1;
                ' an empty first argument keeps the default ID.
                UserID = Replace(strCmdArgs(1), "/", "")
            End If
        Else

        End If

        ErrorMode = 0
        ErrorMsg = ""

        ExeFolder = System.Reflection.Assembly.GetExecutingAssembly.Location
        ExeFolder = System.IO.Path.GetDirectoryName(ExeFolder) 'exeのパスを取得

        filefolder = Environment.GetFolderPath( _
                                               Environment.SpecialFolder.ApplicationData)
        filefolder = filefolder + "\LogicPack\" + UserID

        ' CreateDirectory succeeds when the folder already exists, so a nonzero return means the
        ' path could not be made; the loop still runs and exits at the first check if
        ' IKITEMASU.dat is absent.
        If cmf_ディレクトリの作成(filefolder) <> 0 Then
            ErrorMode = 1
            ErrorMsg &= "フォルダ生成の失敗"
        End If

        '20151005 ★★ 認証ファイルパスを変更
        FileIn = filefolder & "\IKITEMASU.dat" 'ファイル名
        FileOut = filefolder & "\Result.dat"
        LogPath = ExeFolder & "\Log.log" 'ログファイル名
        End_flg = 0

        'COMポートリストの生成
        COMList = New Dictionary(Of String, Integer)
        COMStr2 = ""

        LastCheckTick = GetTickCount()
        CheckInterval = 5000
        ' WaitTime starts at zero so the first check happens on the first pass; after each check
        ' it becomes CheckInterval, giving a check about every 5000 ms while the 10 ms sleep keeps
        ' the loop from spinning.
        WaitTime = 0
        LastCOMStr = ""

        Do


            '【プログラム終了】フォルダがなくなったら、タスクキル処理を行う
            '正常にコマンドが呼び出されない場合、タスクキル処理が行われず、無限ループに陥るため
            ' The mask keeps the elapsed time right when the tick counter wraps past Int32.MaxValue.
            Elapsed = CInt((CLng(GetTickCount()) - LastCheckTick) And Integer.MaxValue)
            If Elapsed > WaitTime Then
                LastCheckTick = GetTickCount()
                WaitTime = CheckInterval

                ' The presence of IKITEMASU.dat keeps the monitor alive; once it is deleted, Exit
                ' Do leaves the loop and Main returns, ending the process.
                If cmf_ファイルの存在確認(FileIn) = True Then


                Else
                    Exit Do
                End If


                'データのチェック
                COMStr2 = ""
                ListNum = cmf_COMリスト生成(COMList)

                ' A failed enumeration returns -1, so the file text becomes ListMakeNG-1; no
                ' matching ports gives PortNon; otherwise each entry is one line such as LGT-123,5
                ' followed by CR LF.
                If ListNum <> 0 Then
                    COMStr2 = "ListMakeNG" & ListNum
                Else
                    If COMList.Count = 0 Then
                        COMStr2 = "PortNon"
                    Else

                        For Each dr In COMList
                            COMStr2 = COMStr2 & dr.Key & "," & dr.Value & vbCrLf
                        Next

                    End If
                End If


                ' ckData 1 means the list changed since the last check and 2 means the output file
                ' is missing, so a deleted Result.dat is recreated even when the list is
                ' unchanged.
                ckData = 0
                If cmf_ファイルの存在確認(FileOut) = True Then
                    If LastCOMStr <> COMStr2 Then
                        ckData = 1
                    End If
                Else
                    ckData = 2
                End If

                '前回と値が異なっていればディスクに出力する
                LastCOMStr = COMStr2
                If ckData <> 0 Then
                    ' A failed write clears the last list, so the next check writes again.
                    If cmf_ファイルへデータの保存(FileOut, COMStr2, 0) <> 0 Then LastCOMStr = ""
                End If

            End If

            System.Threading.Thread.Sleep(10) 'sleep

        Loop

    End Sub

    ''' <summary>
    ''' Clears PortsTable, then collects from WMI every device whose name contains (COM and whose
    ''' DeviceID contains \LG-LGT, keeping its name and a label at the same index of two parallel
    ''' lists. Returns 0 after filling the table, or -1 through the On Error handler when any step
    ''' raises, including Add with a label already present.
    ''' </summary>
    Public Function cmf_COMリスト生成(ByRef PortsTable As Dictionary(Of String, Integer)) As Integer

        Dim PortNumber As Integer
        Dim PortsNumStr As String
        Dim PnPEntityClass As New ManagementClass("Win32_PnPEntity")

        Dim managementObject1 As ManagementObject
        Dim NameValue As Object
        Dim DeviceText As String
        Dim DeviceIDText As String
        Dim DeviceIDValue As Object
        Dim LGTPos As Integer

        Dim LGTList As System.Collections.ArrayList
        Dim NameList As System.Collections.ArrayList
        Dim COMs As String()
        Dim COMCount As Integer
        Dim NameCount As Integer
        Dim COMIndex As Integer
        Dim NameIndex As Integer
        Dim LGTNo As String

        PortsTable.Clear()

        NameList = New ArrayList()
        LGTList = New ArrayList()

        On Error GoTo err

        Dim PnPEntities As ManagementObjectCollection = PnPEntityClass.GetInstances()
        For Each managementObject1 In PnPEntities
            NameValue = managementObject1.GetPropertyValue("Name")
            If NameValue IsNot Nothing Then
                DeviceText = NameValue.ToString

                If InStr(DeviceText, "(COM") > 0 Then

                    DeviceIDValue = managementObject1.GetPropertyValue("DeviceID")
                    If DeviceIDValue IsNot Nothing Then
                        DeviceIDText = DeviceIDValue.ToString

                        LGTPos = InStr(DeviceIDText, "\LG-LGT")
                        If LGTPos > 0 Then

                            ' \LG-LGT is seven characters, so LGTPos + 7 is the first character
                            ' after it; a DeviceID containing \LG-LGT123\ yields the label
                            ' LGT-123.
                            LGTNo = Mid(DeviceIDText, LGTPos + 7, 3)
                            LGTList.Add("LGT-" & LGTNo)
                            NameList.Add(DeviceText)
                        End If

                    Else
                    End If

                End If
            End If

        Next
        PnPEntities.Dispose()
        PnPEntityClass.Dispose()

        COMs = System.IO.Ports.SerialPort.GetPortNames()
        COMCount = COMs.Length
        NameCount = NameList.Count

        PortNumber = 1

        If COMs.Length > 0 And NameList.Count > 0 Then

            For COMIndex = 0 To COMCount - 1
                For NameIndex = 0 To NameCount - 1
                    ' Searching for the port name with both brackets keeps COM3 from matching a
                    ' device named (COM30).
                    If InStr(CStr(NameList(NameIndex)), "(" & COMs(COMIndex) & ")") > 0 Then
                        If InStr(COMs(COMIndex), "COM") > 0 Then

                            ' Drops the leading COM, so COM12 gives 12; the IsNumeric test keeps
                            ' names with other suffixes out of the table.
                            PortsNumStr = Mid(COMs(COMIndex), 4)
                            If IsNumeric(PortsNumStr) Then
                                PortNumber = cmf_CInt(PortsNumStr)
                                PortsTable.Add(CStr(LGTList(NameIndex)), PortNumber)
                            End If

                        End If

                    End If

                Next

            Next

        End If

        Return 0

err:

        Return -1

    End Function

    ''' <summary>
    ''' Returns Int32.MaxValue instead of raising when the text cannot be converted, for example
    ''' when it is outside the Integer range.
    ''' </summary>
    Public Function cmf_CInt(strData As String) As Integer

        On Error GoTo err

        Return CInt(strData)

err:

        Return Int32.MaxValue

    End Function

    ''' <summary>
    ''' Same pattern as cmf_CInt, with Int64.MaxValue as the failure value.
    ''' </summary>
    Public Function cmf_CLng(strData As String) As Long

        On Error GoTo err

        Return CLng(strData)

err:

        Return Int64.MaxValue

    End Function

    ''' <summary>
    ''' Returns 0 when the whole text was written and 1 on any exception; iMode 0 overwrites the
    ''' file and any other value appends.
    ''' </summary>
    Public Function cmf_ファイルへデータの保存(strPath As String, strSetData As String, _
                                   Optional iMode As Integer = 0, Optional strCName As String = "SHIFT-JIS") As Integer

        Dim ret As Integer
        Dim objWriteStream As System.IO.StreamWriter = Nothing

        ret = 0
        ' Registering the code-pages provider makes SHIFT-JIS available to GetEncoding on runtimes
        ' that ship only the base encodings.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        Try

            Dim ObjEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(strCName)

            ' For these two names the encoding is replaced with an instance that writes no byte
            ' order mark; UNICODE gives little-endian UTF-16.
            If strCName = "UTF-8" Then
                ObjEncoding = New UTF8Encoding(False)
            ElseIf strCName = "UNICODE" Then
                ObjEncoding = New UnicodeEncoding(False, False)
            End If

            If iMode = 0 Then '新規作成
                objWriteStream = New StreamWriter(strPath, False, ObjEncoding)
            Else
                objWriteStream = New StreamWriter(strPath, True, ObjEncoding) '追記
            End If

            objWriteStream.Write(strSetData)

        Catch ex As Exception

            ret = 1

        Finally
            If objWriteStream IsNot Nothing Then
                ' Closing flushes the buffered text and releases the file handle, and it runs even
                ' after an exception so the next write can open the file.
                objWriteStream.Close()
            End If

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Any exception while checking the path is reported as False, the same as a missing folder.
    ''' </summary>
    Public Function cmf_ディレクトリの存在確認(strPath As String) As Boolean

        Try
            If System.IO.Directory.Exists(strPath) = True Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when the folder exists afterwards, including when it already existed, and -1 if
    ''' creation threw.
    ''' </summary>
    Public Function cmf_ディレクトリの作成(strPath As String) As Integer
        Try
            System.IO.Directory.CreateDirectory(strPath)

        Catch ex As Exception
            Return -1
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Any exception while checking the path is reported as False, so Main treats it like a missing
    ''' file.
    ''' </summary>
    Public Function cmf_ファイルの存在確認(strPath As String) As Boolean

        Try
            If System.IO.File.Exists(strPath) = True Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function


End Module
