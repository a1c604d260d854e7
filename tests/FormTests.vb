Imports System.IO
Imports System.Text

''' <summary>
''' The window, the log kept across runs, and クリア, through the real MainForm.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' The tests below expect the form to end each run of output in the log with exactly this line.
    ''' </summary>
    Friend Const Separator As String = "--------------------"

    ''' <summary>
    ''' Each test starts with no log file, so the form reads back only what that test wrote.
    ''' </summary>
    Public Sub New()
        File.Delete(LogPath)
    End Sub

    ''' <summary>
    ''' Removes the log the form wrote on close, so the next test begins without one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(LogPath)
    End Sub

    ''' <summary>The form's log file: <c>&lt;exe name&gt;.log</c> beside the running exe (here the test runner's).</summary>
    Friend Shared ReadOnly Property LogPath As String
        Get
            Return Path.ChangeExtension(Application.ExecutablePath, ".log")
        End Get
    End Property

    ''' <summary>
    ''' Pumps pending messages once after Show, so the form's load and layout have run before a test
    ''' looks at its controls.
    ''' </summary>
    Friend Shared Function ShowForm() As MainForm
        Dim form As New MainForm
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub StartShowsTitleIconTabOrderAndResizes()
        Dim form = ShowForm()
        Assert.Equal("BluetoothChecker Ver1.0.0", form.Text)
        Assert.Equal(32, form.Icon.Width)
        ' Tab order must follow this list exactly, with indexes 0 through 5.
        Dim order = {form.ButtonNotPaired, form.ButtonPaired, form.ComboBoxDeviceName, form.ButtonGetDetail, form.TextBoxBuffer, form.ButtonLogClear}
        For i = 0 To order.Length - 1
            Assert.Equal(i, order(i).TabIndex)
        Next

        ' After a resize the box keeps 43 less than the form's width and 255 less than its height;
        ' at 700 by 600 that is 657 by 345.
        form.Size = New Size(700, 600)
        Application.DoEvents()
        Assert.Equal(New Size(form.Width - 43, form.Height - 255), form.TextBoxBuffer.Size)
        ' The clear button sits 30 in from the form's right edge and 15 below the box.
        Assert.Equal(New Point(form.Width - form.ButtonLogClear.Width - 30, form.TextBoxBuffer.Bottom + 15), form.ButtonLogClear.Location)
        form.Close()
    End Sub

    <Fact>
    Public Sub LogIsReadBackCutAtItsLastSeparatorAndWrittenOnClose()
        ' Two separators and then a fragment: the form keeps text up to and including the last
        ' separator, so "cut" is dropped.
        File.WriteAllText(LogPath, "A" & vbCrLf & Separator & vbCrLf & "B" & vbCrLf & Separator & vbCrLf & "cut", Encoding.UTF8)
        Dim form = ShowForm()
        ' After the kept separator the form adds Environment.NewLine, not the vbCrLf that followed
        ' it in the file.
        Dim expected = "A" & vbCrLf & Separator & vbCrLf & "B" & vbCrLf & Separator & Environment.NewLine
        Assert.Equal(expected, form.TextBoxBuffer.Text)

        form.Close()
        ' Closing writes the box back, so the file then holds exactly the trimmed text.
        Assert.Equal(expected, File.ReadAllText(LogPath, Encoding.UTF8))
    End Sub

    <Fact>
    Public Sub LongLogKeepsItsTailFromTheTailsFirstSeparator()
        ' 12582912 x's make the log long enough that only its tail is used; the kept text starts
        ' at the tail's first separator, so the head is gone and "C" is cut after the last
        ' separator.
        Dim head As New String("x"c, 12582912)
        File.WriteAllText(LogPath, head & vbCrLf & Separator & vbCrLf & "B" & vbCrLf & Separator & vbCrLf & "C", Encoding.UTF8)
        Dim form = ShowForm()
        Assert.Equal(Separator & vbCrLf & "B" & vbCrLf & Separator & Environment.NewLine, form.TextBoxBuffer.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub NothingLoadedAddsNoSeparatorAndAnEmptyBoxLeavesTheFile()
        ' Nothing stands before the only separator, so the box stays blank and no separator is
        ' added.
        File.WriteAllText(LogPath, Separator & vbCrLf & "cut", Encoding.UTF8)
        Dim form = ShowForm()
        Assert.Equal("", form.TextBoxBuffer.Text)

        ' An empty box leaves the file as it was on close, "cut" included.
        form.Close()
        Assert.Equal(Separator & vbCrLf & "cut", File.ReadAllText(LogPath, Encoding.UTF8))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheBoxAndComboAndDeletesTheFile()
        File.WriteAllText(LogPath, "A" & vbCrLf & Separator & vbCrLf, Encoding.UTF8)
        Dim form = ShowForm()
        ' An item is added so the test can see the clear button empty the combo too.
        form.ComboBoxDeviceName.Items.Add("Phone")
        form.ButtonLogClear.PerformClick()

        Assert.Equal("", form.TextBoxBuffer.Text)
        Assert.Equal(0, form.ComboBoxDeviceName.Items.Count)
        Assert.False(File.Exists(LogPath))
        form.Close()
        ' Closing after a clear writes no new log file.
        Assert.False(File.Exists(LogPath))
    End Sub
End Class
