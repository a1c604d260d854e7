' Lists the computer's Bluetooth radio and either its paired devices or the devices found by an
' inquiry scan, writing the results to a text box that also serves as a persistent log, and shows
' class-of-device details for a device picked from a combo box. Each scan fills the combo box with
' unique names, stores the BluetoothDeviceInfo objects in the array for that kind of scan, and
' records the kind in processTarget. The details button then searches that array by the selected
' name, so a scan must run before details can be shown. The log is kept in a .log file beside the
' executable: it is restored on Load, marked with a separator on Shown, and written back on
' FormClosed unless loading failed. isProcessing is set by each handler and cleared only when the
' application goes idle, which blocks re-entry while a handler runs.
Imports InTheHand.Net.Bluetooth
Imports InTheHand.Net.Sockets
Public Class MainForm
    Private targetDeviceName As String '対象デバイス名
    Private logFileName As String 'ログファイル名
    ''' <summary>
    ''' Set at the start of each button handler and cleared only by ApplicationIdle. Clicks queued
    ''' while a synchronous Bluetooth call blocks the UI thread are dispatched before the queue
    ''' empties, so they still see True and exit at the guard.
    ''' </summary>
    Private isProcessing As Boolean
    Private isLogUnread As Boolean 'ログ読込失敗フラグ（終了時に上書きしない）
    Private processTarget As Integer '処理対象（0=未ペアリング,1=ペアリング済み）
    Private TargetNotPaired As Integer = 0 '処理対象:未ペアリング
    Private TargetPaired As Integer = 1 '処理対象:ペアリング済み
    ''' <summary>
    ''' Compared with string Length, so this limit counts characters, not bytes. An oversized log
    ''' keeps only its last this-many characters on load.
    ''' </summary>
    Private MaxLogSize As Integer = 12582912 '定数:ログファイルのサイズ
    ''' <summary>
    ''' Both arrays stay Nothing until a scan runs. Each scan resets its array to one element
    ''' holding Nothing, so a Nothing at index 0 means that scan found no devices. Entries with
    ''' duplicate names are all kept here, although the combo box shows each name once.
    ''' </summary>
    Private pairedDevices() As BluetoothDeviceInfo 'ペアリング済デバイス情報
    Private notPairedDevices() As BluetoothDeviceInfo '未ペアリングデバイス情報

    <STAThread()>
    Public Shared Sub Main()
        Application.Run(My.Forms.MainForm)
    End Sub

    ''' <summary>
    ''' Builds the log path from the executable path with a .log extension, calls MainForm_Resize
    ''' directly for the initial layout, subscribes ApplicationIdle, and then restores the saved log
    ''' into the text box.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Me.Icon = My.Resources.DorlaLin
            Me.Text = Application.ProductName & " Ver" & Application.ProductVersion


            isProcessing = False '処理中フラグクリア
            processTarget = TargetNotPaired

            Dim allLog As String = ""
            Dim tailLog As String = ""
            Dim seekpos As Integer = 0

            'ログファイル名
            logFileName = IO.Path.GetDirectoryName(Application.ExecutablePath) & IO.Path.DirectorySeparatorChar & IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath) & ".log"
            'コンボボックス初期化
            ComboBoxDeviceName.Items.Clear()
            'TextBox初期化
            TextBoxBuffer.Text = ""

            'フォームリサイズ
            MainForm_Resize(Nothing, Nothing)

            'フォーカスの順序を設定
            ButtonNotPaired.TabIndex = 0
            ButtonPaired.TabIndex = 1
            ComboBoxDeviceName.TabIndex = 2
            ButtonGetDetail.TabIndex = 3
            TextBoxBuffer.TabIndex = 4
            ButtonLogClear.TabIndex = 5


            '処理中フラグクリア
            AddHandler Application.Idle, AddressOf ApplicationIdle
            '-------------------------------------------------
            'ログファイルが存在する場合、読み込み
            '-------------------------------------------------
            If IO.File.Exists(logFileName) = True Then
                'ログ全部を取得
                allLog = IO.File.ReadAllText(logFileName, New System.Text.UTF8Encoding(False, True))
                ' When the file is oversized, the restored text runs from the first separator
                ' inside the tail up to the last separator. For example, with a 100-character
                ' limit, a 150-character file keeps characters 50 to 149, and any partial block
                ' before the first separator is dropped.
                If allLog.Length > MaxLogSize Then
                    'ログが大きい場合末尾を取得
                    tailLog = allLog.Substring(allLog.Length - MaxLogSize)

                    '処理済み行を探す
                    seekpos = tailLog.IndexOf("--------------------")
                    '処理済み行が見つかった場合
                    If seekpos > -1 Then
                        ' tailLog now begins with a separator, so the text never starts partway
                        ' through a block.
                        tailLog = tailLog.Substring(seekpos)
                        '最終が処理済み行の場合カット
                        seekpos = tailLog.LastIndexOf("--------------------")
                        ' The trailing separator is cut because MainForm_Shown appends one again.
                        ' For example, "A⏎----⏎B⏎----⏎" is shown as "A⏎----⏎B⏎", and Shown then
                        ' adds "----", so sessions end up divided by a single separator.
                        If seekpos > -1 Then
                            'カット
                            TextBoxBuffer.Text = tailLog.Substring(0, seekpos)
                        Else
                            TextBoxBuffer.Text = tailLog
                        End If
                    Else
                        ' No separator was found in the tail, so the raw tail is shown, possibly
                        ' starting mid-line.
                        TextBoxBuffer.Text = tailLog
                    End If
                Else
                    ' A file within the limit is only cut at its last separator, for the same
                    ' reason as above.
                    tailLog = allLog
                    '処理済み行
                    seekpos = tailLog.LastIndexOf("--------------------")
                    If seekpos > -1 Then
                        'カット
                        TextBoxBuffer.Text = tailLog.Substring(0, seekpos)
                    Else
                        TextBoxBuffer.Text = tailLog
                    End If
                End If
            End If
        Catch ex As Exception
            ' A log that could not be read is not saved over on close.
            isLogUnread = True
            ' Any failure in Load sets isLogUnread, including invalid bytes in the file, because
            ' the UTF8Encoding built with throwOnInvalidBytes=True makes ReadAllText throw.
            ' FormClosed then leaves the file as it is. Newlines in the message are replaced with
            ' spaces so the error fits on one log line.
            AppendLog("ERR:" & Replace(ex.Message, Environment.NewLine, Space(1)))
        End Try
    End Sub

    '[ペアリング済]ボタン処理
    Private Sub ButtonPaired_Click(sender As Object, e As EventArgs) Handles ButtonPaired.Click
        ' Lists the radio and the paired devices, fills the combo box and pairedDevices, and sets
        ' processTarget so that ButtonGetDetail searches this array.
        Dim radio As BluetoothRadio '無線機
        Dim chk As Boolean = False

        If isProcessing = True Then Exit Sub '処理中なら処理しない
        ' Created outside the Try so that the Finally block can always close it.
        Dim client As New BluetoothClient
        Try
            ' The Handles clause already subscribes these handlers. Removing them here and adding
            ' them back in Finally leaves exactly one subscription each, while blocking clicks
            ' during the scan.
            RemoveHandler ButtonPaired.Click, AddressOf ButtonPaired_Click
            RemoveHandler ButtonNotPaired.Click, AddressOf ButtonNotPaired_Click
            'ボタン押下禁止
            ButtonPaired.Enabled = False
            ButtonNotPaired.Enabled = False
            ButtonGetDetail.Enabled = False
            ButtonLogClear.Enabled = False

            processTarget = TargetPaired '処理対象:ペアリング済み
            isProcessing = True '処理中フラグセット
            Dim i As Integer = 0 'デバイス数
            targetDeviceName = ""
            ' Clears results from any earlier scan and leaves the Nothing placeholder that
            ' ButtonGetDetail checks.
            ReDim pairedDevices(0)

            radio = Nothing
            'コンボボックスクリア
            ComboBoxDeviceName.Items.Clear()

            ' The Date is converted implicitly to a string using the current culture's format.
            AppendLog(DateTime.Now)

            '無線機を取得
            Try
                ' An exception here is swallowed and treated the same as having no radio.
                radio = BluetoothRadio.Default
            Catch ex As Exception
            End Try

            If IsNothing(radio) = True Then
                AppendLog("MSG: 無線機が見つかりません。")
                ' Exit Try skips the device listing, but the Finally block still writes the
                ' separator and re-enables the buttons.
                Exit Try
            Else
                AppendLog("MSG: 無線機")
                AppendLog("RADIO_NAME:" & radio.Name())
                AppendLog("RADIO_ADDR:" & radio.LocalAddress.ToString)
                AppendLog("RADIO_MODE:" & radio.Mode.ToString)
                AppendLog(Environment.NewLine)
            End If

            AppendLog("MSG:ペアリング済")
            For Each device In client.PairedDevices
                If IsNothing(device) = False Then
                    i = i + 1
                    AppendLog("DEVICE_NAME(" & i & "):" & device.DeviceName)
                    AppendLog("DEVICE_ADDR(" & i & "):" & device.DeviceAddress.ToString())
                    AppendLog("DEVICE_CONNECT(" & i & "):" & IIf(device.Connected = True, "接続中", "切断"))

                    'コンボボックス作成
                    chk = False
                    'コンボボックス重複判定
                    For Each item In ComboBoxDeviceName.Items
                        ' Names are compared ordinally and case-sensitively, so "Mouse" and
                        ' "mouse" both appear in the list.
                        If CStr(item).Equals(device.DeviceName) = True Then
                            chk = True
                        End If
                    Next
                    '重複なし
                    If chk = False Then
                        ComboBoxDeviceName.Items.Add(device.DeviceName) 'デバイス名設定
                    End If

                    'デバイス情報取得
                    ReDim Preserve pairedDevices(i - 1)
                    ' The array grows by one for each device. The first device (i=1) overwrites
                    ' the placeholder at index 0, and after three devices the array holds indexes
                    ' 0 to 2.
                    pairedDevices(i - 1) = device
                End If
            Next
            '発見数ゼロの場合
            If i = 0 Then
                AppendLog("MSG:デバイスがありませんでした。")
            End If
        Catch ex As Exception
            AppendLog("ERR:" & Replace(ex.Message, Environment.NewLine, Space(1)))
            AppendLog(Environment.NewLine)
        Finally
            ' Written on every exit path, including errors and a missing radio, so each
            ' operation's block ends with a separator. Load uses this when it trims the log.
            AppendLog("--------------------")
            'クライアント解放
            client.Close()
            AddHandler ButtonPaired.Click, AddressOf ButtonPaired_Click
            AddHandler ButtonNotPaired.Click, AddressOf ButtonNotPaired_Click
            'ボタン押下許可
            ButtonPaired.Enabled = True
            ButtonNotPaired.Enabled = True
            ButtonGetDetail.Enabled = True
            ButtonLogClear.Enabled = True

        End Try
    End Sub

    ''' <summary>
    ''' Every log line goes through here and gets a newline appended. Passing Environment.NewLine
    ''' therefore produces a blank line. Exceptions from the text box are ignored.
    ''' </summary>
    Private Sub AppendLog(message As String)
        Try
            TextBoxBuffer.AppendText(message & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        'TextBox変更
        TextBoxBuffer.Size = New Size(Me.Width - 43, Me.Height - 255)
        ' Right-aligns the clear button 30 px from the form edge and 15 px below the box.
        ButtonLogClear.Location = New Point(Me.Width - ButtonLogClear.Width - 30, TextBoxBuffer.Location.Y + TextBoxBuffer.Height + 15)
    End Sub

    '[クリア]ボタン処理
    Private Sub ButtonLogClear_Click(sender As Object, e As EventArgs) Handles ButtonLogClear.Click
        ' Clears the screen state and deletes the log file.
        If isProcessing = True Then Exit Sub '処理中なら処理しない
        Try
            '初期化
            targetDeviceName = ""
            ' Items cannot be changed while a DataSource is bound, so the binding is removed
            ' first.
            ComboBoxDeviceName.DataSource = Nothing
            ComboBoxDeviceName.Items.Clear()
            TextBoxBuffer.Clear()

            '削除
            IO.File.Delete(logFileName)
            ' Once the old file is gone, the next close may write a fresh file. If Delete throws,
            ' the Catch exits before this line and the flag keeps its value.
            isLogUnread = False
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    '[コンボボックス]決定(リストにマウスポインタがある状態でマウスをクリックすると発生）
    Private Sub ComboBoxDeviceName_SelectedValueChanged(sender As Object, e As EventArgs) Handles ComboBoxDeviceName.SelectedValueChanged
        ' Only names are stored in the combo box, so the selected text is the key that
        ' ButtonGetDetail matches against the device arrays.
        Try
            'デバイス名を設定
            targetDeviceName = ComboBoxDeviceName.Text
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    '[未ペアリング]ボタン処理
    Private Sub ButtonNotPaired_Click(sender As Object, e As EventArgs) Handles ButtonNotPaired.Click
        ' Works like ButtonPaired_Click, but runs an inquiry scan and fills notPairedDevices
        ' instead.
        Dim radio As BluetoothRadio '無線機
        Dim chk As Boolean = False

        If isProcessing = True Then Exit Sub '処理中なら処理しない
        Dim client As New BluetoothClient

        Try
            RemoveHandler ButtonPaired.Click, AddressOf ButtonPaired_Click
            RemoveHandler ButtonNotPaired.Click, AddressOf ButtonNotPaired_Click

            'ボタン押下禁止
            ButtonPaired.Enabled = False
            ButtonNotPaired.Enabled = False
            ButtonGetDetail.Enabled = False
            ButtonLogClear.Enabled = False

            processTarget = TargetNotPaired '処理対象:未ペアリング
            isProcessing = True '処理中

            Dim i As Integer = 0 'デバイス数
            targetDeviceName = ""
            ReDim notPairedDevices(0)

            radio = Nothing
            'コンボボックスクリア
            ComboBoxDeviceName.Items.Clear()

            AppendLog(DateTime.Now)

            '無線機を取得
            Try
                radio = BluetoothRadio.Default
            Catch ex As Exception
            End Try

            If IsNothing(radio) = True Then
                AppendLog("MSG: 無線機が見つかりません。")
                Exit Try
            Else
                AppendLog("MSG: 無線機")
                AppendLog("RADIO_NAME:" & radio.Name())
                AppendLog("RADIO_ADDR:" & radio.LocalAddress.ToString)
                AppendLog("RADIO_MODE:" & radio.Mode.ToString)
                AppendLog(Environment.NewLine)
            End If

            '走査
            AppendLog("MSG:未ペアリング")
            ' DiscoverDevices blocks the UI thread until the inquiry finishes. This is why buttons
            ' are disabled and isProcessing stays set until idle.
            For Each device In client.DiscoverDevices()
                If IsNothing(device) = False Then
                    i = i + 1
                    AppendLog("DEVICE_NAME(" & i & "):" & device.DeviceName)
                    AppendLog("DEVICE_ADDR(" & i & "):" & device.DeviceAddress.ToString())
                    'コンボボックス作成
                    chk = False
                    'コンボボックス重複判定
                    For Each item In ComboBoxDeviceName.Items
                        If CStr(item).Equals(device.DeviceName) = True Then
                            chk = True
                        End If
                    Next
                    '重複なし
                    If chk = False Then
                        ComboBoxDeviceName.Items.Add(device.DeviceName) 'デバイス名設定
                    End If

                    'デバイス情報取得
                    ReDim Preserve notPairedDevices(i - 1)
                    ' Same growth pattern as pairedDevices: the first device replaces the index-0
                    ' placeholder.
                    notPairedDevices(i - 1) = device
                End If
            Next
            '発見数ゼロの場合
            If i = 0 Then
                AppendLog("MSG:デバイスがありませんでした。")
            End If
        Catch ex As Exception
            AppendLog("ERR:" & Replace(ex.Message, Environment.NewLine, Space(1)))
            AppendLog(Environment.NewLine)
        Finally
            ' Always ends the block with a separator, whatever the outcome of the scan.
            AppendLog("--------------------")
            client.Close()

            AddHandler ButtonPaired.Click, AddressOf ButtonPaired_Click
            AddHandler ButtonNotPaired.Click, AddressOf ButtonNotPaired_Click

            'ボタン押下許可
            ButtonPaired.Enabled = True
            ButtonNotPaired.Enabled = True
            ButtonGetDetail.Enabled = True
            ButtonLogClear.Enabled = True
        End Try
    End Sub

    '[詳細取得]ボタン処理
    Private Sub ButtonGetDetail_Click(sender As Object, e As EventArgs) Handles ButtonGetDetail.Click
        ' Logs class-of-device details for every entry in the last scan's array whose name equals
        ' the selected name.
        Dim deviceClass As ClassOfDevice
        Dim putflg As Boolean = False '出力判定

        If isProcessing = True Then Exit Sub '処理中なら処理しない

        Try
            isProcessing = True '処理中
            putflg = False
            ' processTarget holds the kind of the most recent scan, so only that scan's results
            ' are searched.
            Select Case processTarget
                Case TargetNotPaired
                    ' No scan of this kind has run yet, so nothing is logged.
                    If IsNothing(notPairedDevices) = True Then
                        Exit Try
                    End If
                    If String.IsNullOrEmpty(targetDeviceName) = False Then
                        AppendLog("MSG:対象デバイス名")
                        AppendLog("TARGET_DEVICE:" & targetDeviceName)
                    Else
                        Exit Try
                    End If

                    ' The placeholder is still in place, so the last scan found nothing.
                    If IsNothing(notPairedDevices(0)) = True Then
                        AppendLog("MSG:デバイスがありません。")
                        Exit Try
                    End If

                    For Each info In notPairedDevices
                        ' An ordinal, case-sensitive match. Devices sharing a name are each
                        ' logged, and putflg stays False if nothing matches.
                        If String.Equals(info.DeviceName, targetDeviceName) = True Then
                            deviceClass = info.ClassOfDevice
                            AppendLog("MSG:対象デバイス詳細")
                            AppendLog("DEVICE:" & deviceClass.Device.ToString)
                            AppendLog("MAJOR_DEVICE:" & deviceClass.MajorDevice.ToString)
                            AppendLog("SERVICE:" & deviceClass.Service.ToString)
                            putflg = True
                        End If
                    Next
                Case TargetPaired
                    If IsNothing(pairedDevices) = True Then
                        Exit Try
                    End If
                    If String.IsNullOrEmpty(targetDeviceName) = False Then
                        AppendLog("MSG:対象デバイス名")
                        AppendLog("TARGET_DEVICE:" & targetDeviceName)
                    Else
                        Exit Try
                    End If

                    If IsNothing(pairedDevices(0)) = True Then
                        AppendLog("MSG:デバイスがありません。")
                        Exit Try
                    End If
                    For Each info In pairedDevices
                        If String.Equals(info.DeviceName, targetDeviceName) = True Then
                            ' The device is reported as not paired, but its details are still
                            ' logged.
                            If info.Authenticated = False Then
                                AppendLog("MSG:対象とペアリングしていません。")
                            End If
                            deviceClass = info.ClassOfDevice
                            AppendLog("MSG:対象デバイス詳細")
                            AppendLog("DEVICE:" & deviceClass.Device.ToString)
                            AppendLog("MAJOR_DEVICE:" & deviceClass.MajorDevice.ToString)
                            AppendLog("SERVICE:" & deviceClass.Service.ToString)
                            putflg = True
                        End If
                    Next
            End Select

        Catch ex As Exception
        Finally
            ' A separator is written only when details were logged. An early exit or no match
            ' leaves the block open.
            If putflg = True Then
                AppendLog("--------------------")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs once the message queue is empty. At that point any clicks queued during a blocking scan
    ''' have already been rejected by the guard.
    ''' </summary>
    Private Sub ApplicationIdle(sender As Object, e As EventArgs)
        Try
            isProcessing = False
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub


    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The box is written back in UTF-8 only when it has text and Load read the file
        ' successfully. Otherwise an existing file is left untouched.
        Try
            'ログファイル保存
            If TextBoxBuffer.Text.Length > 0 And isLogUnread = False Then
                ' An empty box, or a log that could not be read, leaves the existing file untouched.
                IO.File.WriteAllText(logFileName, TextBoxBuffer.Text, System.Text.Encoding.UTF8)
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Marks the start of this session with a separator when a restored log is present,
        ' replacing the one trimmed off during Load.
        Try
            '起動ログ
            If TextBoxBuffer.Text.Length > 0 Then
                AppendLog("--------------------")
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
