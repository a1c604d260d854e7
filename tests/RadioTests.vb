Imports System.IO
Imports InTheHand.Net.Bluetooth

''' <summary>
''' 未ペアリング, ペアリング済 and 詳細取得 through the real MainForm and its buttons, over the radio stand-in (stubs/bluetooth),
''' each test with its own stand-in file.
''' </summary>
Public Class RadioTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp file, which holds the device list read through
    ''' BTSTANDIN_FILE.
    ''' </summary>
    Private ReadOnly devicesFile As String = Path.GetTempFileName()
    Private form As MainForm

    Public Sub New()
        ' The form reads the log back on load, so deleting it first keeps the box free of earlier
        ' output.
        File.Delete(FormTests.LogPath)
        ' One radio line and four device lines, each with an address, a class or mode, flags and a
        ' name; only three devices carry inrange, and three carry paired.
        File.WriteAllLines(devicesFile, {
            "radio 00:1A:7D:DA:71:13 discoverable TEST-PC",
            "device 00:1B:66:A1:B2:C3 240404 paired,connected,inrange Headphones",
            "device 5C:F3:70:11:22:33 5a020c paired,inrange Phone",
            "device 00:25:DB:44:55:66 240404 inrange Headphones",
            "device 00:1E:35:AA:BB:CC 002580 paired Mouse"})
        ' The variable is set before the form is created, so every scan in the test reads this
        ' file.
        Environment.SetEnvironmentVariable("BTSTANDIN_FILE", devicesFile)
        form = FormTests.ShowForm()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is closed first, and only then are the variable and both files cleared.
        form.Close()
        Environment.SetEnvironmentVariable("BTSTANDIN_FILE", Nothing)
        File.Delete(devicesFile)
        File.Delete(FormTests.LogPath)
    End Sub

    Private Function Log() As String
        Return form.TextBoxBuffer.Text
    End Function

    ''' <summary>A click, then the window goes idle, as the running program's message loop lets it.</summary>
    Private Sub Click(button As Button)
        ' PerformClick runs the handler, DoEvents pumps what it posted, and RaiseIdle fires
        ' Application.Idle as an emptied message loop would; later clicks depend on that idle.
        button.PerformClick()
        Application.DoEvents()
        Application.RaiseIdle(EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub NotPairedListsTheRadioAndTheDevicesInRange()
        Click(form.ButtonNotPaired)
        ' Addresses are printed without colons; the discoverable radio shows as Discoverable.
        Assert.Contains("RADIO_NAME:TEST-PC" & Environment.NewLine & "RADIO_ADDR:001A7DDA7113" & Environment.NewLine & "RADIO_MODE:Discoverable", Log())
        Assert.Contains("MSG:未ペアリング", Log())
        ' The in-range devices are numbered in file order, so the unpaired Headphones is the
        ' third; Mouse has no inrange flag and is left out.
        Assert.Contains("DEVICE_ADDR(3):0025DB445566", Log())
        Assert.DoesNotContain("Mouse", Log())
        Assert.EndsWith(FormTests.Separator & Environment.NewLine, Log())
        ' Both Headphones lines give a single combo entry, so the names come out once each, in
        ' first-seen order.
        Assert.Equal({"Headphones", "Phone"}, form.ComboBoxDeviceName.Items.Cast(Of String)())
        Assert.True(form.ButtonNotPaired.Enabled)
    End Sub

    <Fact>
    Public Sub WithoutARadioTheScanSaysSoAndTheButtonsComeBack()
        ' The package keeps the first radio it finds; forget it, as a fresh start would.
        GetType(BluetoothRadio).GetField("s_default", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        ' With an empty device file no radio is found.
        File.WriteAllText(devicesFile, "")
        Click(form.ButtonNotPaired)
        ' The message is followed straight away by the separator, with no device lines.
        Assert.Contains("MSG: 無線機が見つかりません。" & Environment.NewLine & FormTests.Separator, Log())
        Assert.DoesNotContain("DEVICE", Log())
        Assert.True(form.ButtonNotPaired.Enabled And form.ButtonPaired.Enabled And form.ButtonGetDetail.Enabled And form.ButtonLogClear.Enabled)
    End Sub

    <Fact>
    Public Sub PairedListsThePairedDevicesConnectedOrNot()
        Click(form.ButtonPaired)
        Assert.Contains("MSG:ペアリング済", Log())
        ' Paired devices are numbered 1 to 3 in file order; the connected flag prints 接続中, its
        ' absence 切断.
        Assert.Contains("DEVICE_NAME(1):Headphones" & Environment.NewLine & "DEVICE_ADDR(1):001B66A1B2C3" & Environment.NewLine & "DEVICE_CONNECT(1):接続中", Log())
        Assert.Contains("DEVICE_NAME(3):Mouse" & Environment.NewLine & "DEVICE_ADDR(3):001E35AABBCC" & Environment.NewLine & "DEVICE_CONNECT(3):切断", Log())
        ' The in-range Headphones is not paired, so no fourth device appears.
        Assert.DoesNotContain("DEVICE_NAME(4)", Log())
    End Sub

    <Fact>
    Public Sub NoDevicesAreSaid()
        ' The radio is off and no device lines follow.
        File.WriteAllLines(devicesFile, {"radio 00:1A:7D:DA:71:13 off TEST-PC"})
        Click(form.ButtonPaired)
        Assert.Contains("RADIO_MODE:PowerOff", Log())
        Assert.Contains("MSG:デバイスがありませんでした。", Log())
        ' With no devices the combo stays empty.
        Assert.Equal(0, form.ComboBoxDeviceName.Items.Count)
    End Sub

    <Fact>
    Public Sub DetailsPrintTheClassOfEveryDeviceWithThePickedName()
        ' Before any scan the combo holds no names, so asking for details prints nothing.
        Click(form.ButtonGetDetail)
        Assert.Equal("", Log())

        Click(form.ButtonNotPaired)
        Dim scanned = Log()
        ' After the scan no name is picked yet, so the log is unchanged.
        Click(form.ButtonGetDetail)
        Assert.Equal(scanned, Log())

        ' The click after a scan, before the window is idle, is dropped.
        form.ButtonNotPaired.PerformClick()
        scanned = Log()
        form.ComboBoxDeviceName.SelectedItem = "Headphones"
        form.ButtonGetDetail.PerformClick()
        Assert.Equal(scanned, Log())

        ' Once the window has gone idle, clicks are taken again.
        Application.RaiseIdle(EventArgs.Empty)
        Click(form.ButtonGetDetail)
        ' Only the text added after the scan is compared.
        Dim details = Log().Substring(scanned.Length)
        ' Both devices named Headphones carry the same class value, so each prints this same
        ' block.
        Dim headset = "MSG:対象デバイス詳細" & Environment.NewLine & "DEVICE:AudioVideoHeadset" & Environment.NewLine &
            "MAJOR_DEVICE:AudioVideoUnclassified" & Environment.NewLine & "SERVICE:Rendering, Audio" & Environment.NewLine
        ' The picked name is printed once, then one block per device with that name, then the
        ' separator.
        Assert.Equal("MSG:対象デバイス名" & Environment.NewLine & "TARGET_DEVICE:Headphones" & Environment.NewLine &
            headset & headset & FormTests.Separator & Environment.NewLine, details)
    End Sub
End Class
