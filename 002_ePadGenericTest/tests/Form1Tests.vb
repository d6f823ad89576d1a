Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 as the program shows it: its buttons clicked, a script as the pad's user, and
''' what the pad showed (its lines on standard error), the window's controls and the strokes in
''' the picture box's bitmap read back.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private Const Library As Integer = 2
    ''' <summary>
    ''' Index of the third provider in cmbDeviceList, the library entry listed in the first test;
    ''' the theories run each case with entry 0 and with this one.
    ''' </summary>
    Private ReadOnly pad As New StringWriter()
    ''' <summary>
    ''' Taken when the test instance is created, before Start swaps standard error, so Dispose can
    ''' restore the real writer.
    ''' </summary>
    Private ReadOnly stderr As TextWriter = Console.Error
    Private form As Form1
    ''' <summary>
    ''' Text of the last message box that Click closed; it stays Nothing when no box appeared, which
    ''' the busy test expects for entry 0.
    ''' </summary>
    Private message As String

    ''' <summary>
    ''' The script file, the EPAD_SCRIPT variable and the error redirect are all in place before
    ''' Form1 is constructed, and the provider is picked only after Show; entry defaults to 0, the
    ''' first provider.
    ''' </summary>
    Private Sub Start(script As String, Optional entry As Integer = 0)
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, script)
        Environment.SetEnvironmentVariable("EPAD_SCRIPT", path)
        ' Wrapped so writes from any thread are serialized while tests read pad.ToString(); the
        ' assembly attribute turns off parallel tests, so swapping the global error stream and
        ' environment variable cannot mix tests.
        Console.SetError(TextWriter.Synchronized(pad))
        form = New Form1()
        form.Show()
        form.cmbDeviceList.SelectedIndex = entry
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        Console.SetError(stderr)
    End Sub

    ''' <summary>Clicks the button, closing the message box that it may show and keeping its text.</summary>
    Private Sub Click(button As Button)
        ' Tick is raised from the message loop, which a modal message box keeps pumping, so this
        ' handler can find and close the box while PerformClick is still blocked inside it.
        Dim watcher As New Timer With {.Interval = 300}
        AddHandler watcher.Tick,
            Sub()
                ' A copy is taken because closing a form changes OpenForms during the loop.
                For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                    ' Only forms with a private msgbox_text field count as message boxes; other
                    ' open forms are left alone.
                    Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    If text IsNot Nothing Then
                        message = CStr(text.GetValue(box))
                        box.Close()
                    End If
                Next
            End Sub
        watcher.Start()
        button.PerformClick()
        ' Disposing stops the timer once the click returns, so it cannot fire during later steps.
        watcher.Dispose()
    End Sub

    ''' <summary>Pumps the window's messages until the pad shows the line, then a little longer.</summary>
    Private Sub PumpUntil(line As String)
        Dim started As Integer = Environment.TickCount
        ' Gives up silently after 5000 ms; the test's asserts then decide the outcome.
        Do Until Environment.TickCount - started > 5000 OrElse pad.ToString().Contains(line)
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        ' About 300 ms more pumping lets the form draw the sample whose line has just appeared on
        ' standard error.
        For i As Integer = 1 To 30
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    ''' <summary>Whether the bitmap is dark where the pad's point x, y falls.</summary>
    Private Function Inked(x As Integer, y As Integer) As Boolean
        ' Read by reflection on every call, so the current bitmap is checked.
        Dim bmp As Bitmap = CType(GetType(Form1).GetField("g_bmp", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), Bitmap)
        ' Maps a 2000 by 1200 pad range onto the bitmap; on a 520 by 312 bitmap, point 1000, 300
        ' gives pixel 260, 78.
        Dim px As Integer = CInt(bmp.Width * x / 2000), py As Integer = CInt(bmp.Height * y / 1200)
        ' A 3 by 3 neighbourhood allows for rounding that puts a thin stroke one pixel off; red
        ' below 128 counts as dark.
        For dx As Integer = -1 To 1
            For dy As Integer = -1 To 1
                If bmp.GetPixel(px + dx, py + dy).R < 128 Then Return True
            Next
        Next
        Return False
    End Function

    <Fact>
    Public Sub ProvidersAreListedAndThePickedOneOpens()
        ' Entry 1 is the USB provider, so the opened line names the second GUID.
        Start("", 1)

        Assert.Equal({"{5B2E61D0-7C3A-4F1B-9E2D-3A6C0B1D2E01} - Signature pad stand-in serial provider",
                      "{5B2E61D0-7C3A-4F1B-9E2D-3A6C0B1D2E02} - Signature pad stand-in USB provider",
                      "{AC57EF90-C108-417f-A43B-E01613A93BD5} - Signature pad stand-in library provider"},
                     form.cmbDeviceList.Items.Cast(Of String)())
        Click(form.cmdOpenDevice)

        Assert.Contains("provider {5B2E61D0-7C3A-4F1B-9E2D-3A6C0B1D2E02} opened", pad.ToString())
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(Library)>
    Public Sub SelectingAProviderListsItsPads(entry As Integer)
        Start("devices 2", entry)

        ' The first click opens the provider; the button then offers to open a pad, with the first
        ' pad selected.
        Click(form.cmdOpenDevice)

        Assert.Equal({"Dev -0", "Dev -1"}, form.cmbDeviceNum.Items.Cast(Of String)())
        Assert.Equal(0, form.cmbDeviceNum.SelectedIndex)
        Assert.Equal("Open Device", form.cmdOpenDevice.Text)
        Assert.True(form.cmdClear.Enabled AndAlso form.cmdReset.Enabled)
        Assert.False(form.cmbDeviceList.Enabled)
    End Sub

    <Fact>
    Public Sub AProviderWithNoPadIsClosedAgain()
        Start("devices 0")

        ' With no pads the provider is closed at once and provider selection stays open.
        Click(form.cmdOpenDevice)

        Assert.Contains("provider {5B2E61D0-7C3A-4F1B-9E2D-3A6C0B1D2E01} closed", pad.ToString())
        Assert.True(form.cmbDeviceList.Enabled)
        Assert.Empty(form.cmbDeviceNum.Items)
        Assert.NotEqual("Open Device", form.cmdOpenDevice.Text)
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(Library)>
    Public Sub OpeningAPadSizesThePictureBox(entry As Integer)
        Start("", entry)

        ' The first click opens the provider and the second opens the pad.
        Click(form.cmdOpenDevice)
        Click(form.cmdOpenDevice)

        Assert.Equal("Device is 5.2 inches by 3.1 inches", form.lblInfo.Text)
        Assert.Equal("---", form.cmdOpenDevice.Text)
        ' The box takes half the form's width and keeps the 5.2 by 3.1 ratio; a 400 pixel width
        ' gives a height of CInt(238.46) = 238.
        Dim width As Integer = CInt(form.Width / 2)
        Assert.Equal(width, form.picSignature.Width)
        Assert.Equal(CInt(width * 3.1 / 5.2), form.picSignature.Height)
    End Sub

    <Theory>
    <InlineData(0, Nothing)>
    <InlineData(Library, "ePadVision Open failed")>
    Public Sub ABusyPadDisablesOpeningUntilReset(entry As Integer, expected As String)
        ' Entry 0 shows no message box and the library entry does, yet both leave opening disabled
        ' until Reset.
        Start("busy", entry)

        Click(form.cmdOpenDevice)
        Click(form.cmdOpenDevice)

        Assert.Equal(expected, message)
        Assert.False(form.cmdOpenDevice.Enabled)
        Click(form.cmdReset)
        Assert.True(form.cmdOpenDevice.Enabled)
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(Library)>
    Public Sub PenSamplesAreDrawnAsStrokes(entry As Integer)
        ' Two horizontal strokes at y 300 and 900, each ended by a sample whose last field is 0.
        Start("pen 400 300 1" & vbLf & "pen 1600 300 1" & vbLf & "pen 1600 300 0" & vbLf &
              "pen 400 900 1" & vbLf & "pen 1600 900 1" & vbLf & "pen 1600 900 0", entry)
        Click(form.cmdOpenDevice)
        Click(form.cmdOpenDevice)

        PumpUntil("pen 1600 900 0")

        Assert.True(Inked(1000, 300) AndAlso Inked(1000, 900))
        ' Point 1000, 600 is the midpoint of the segment from 1600, 300 to 400, 900, so it is dark
        ' only if the pen-up failed to break the stroke.
        Assert.False(Inked(1000, 600), "pen-up must start a new stroke")
    End Sub

    <Fact>
    Public Sub SamplesOutsideTheBoxAreDropped()
        ' The middle sample's y of 1900 lies past the 1200 range.
        Start("pen 400 300 1" & vbLf & "pen 400 1900 1" & vbLf & "pen 1600 300 1")
        Click(form.cmdOpenDevice)
        Click(form.cmdOpenDevice)

        PumpUntil("pen 1600 300 1")

        Assert.True(Inked(1000, 300), "the next sample joins the last one inside")
        ' Point 400, 900 lies on the line toward the dropped sample, so ink there would mean that
        ' sample was drawn.
        Assert.False(Inked(400, 900))
    End Sub

    <Fact>
    Public Sub ClearClearsThePictureBox()
        Start("pen 400 300 1" & vbLf & "pen 1600 900 1")
        Click(form.cmdOpenDevice)
        Click(form.cmdOpenDevice)
        PumpUntil("pen 1600 900 1")
        ' Reads the screen rather than the bitmap, so the window must be visible and uncovered;
        ' only red below 64 counts.
        Dim area As Rectangle = form.picSignature.RectangleToScreen(form.picSignature.ClientRectangle)
        Dim dark = Function() As Integer
                       Using shot As New Bitmap(area.Width, area.Height), g As Graphics = Graphics.FromImage(shot)
                           g.CopyFromScreen(area.Location, Point.Empty, area.Size)
                           Return (From x In Enumerable.Range(0, area.Width) From y In Enumerable.Range(0, area.Height)
                                   Where shot.GetPixel(x, y).R < 64).Count()
                       End Using
                   End Function
        Assert.NotEqual(0, dark())

        Click(form.cmdClear)

        Assert.Equal(0, dark())
    End Sub

    <Theory>
    <InlineData(0, 0)>
    <InlineData(0, 1)>
    <InlineData(0, 2)>
    <InlineData(Library, 1)>
    <InlineData(Library, 2)>
    Public Sub ResetReturnsToProviderSelection(entry As Integer, clicks As Integer)
        Start("", entry)
        ' Zero clicks resets before any provider is open, one after the provider opens and two
        ' after the pad opens; only two clicks leave a pad for Reset to close.
        For i As Integer = 1 To clicks
            Click(form.cmdOpenDevice)
        Next

        Click(form.cmdReset)

        Assert.Equal("Select Provider", form.cmdOpenDevice.Text)
        Assert.True(form.cmbDeviceList.Enabled AndAlso form.cmdOpenDevice.Enabled)
        Assert.False(form.cmbDeviceNum.Enabled OrElse form.cmdClear.Enabled)
        Assert.Equal("", form.lblInfo.Text)
        Assert.Equal(clicks = 2, pad.ToString().Contains("pad: closed"))
        ' After Reset, one click opens a provider again.
        Click(form.cmdOpenDevice)
        Assert.Equal("Open Device", form.cmdOpenDevice.Text)
    End Sub

    <Theory>
    <InlineData(0, "pad: closed" & vbLf & "pad: provider {5B2E61D0-7C3A-4F1B-9E2D-3A6C0B1D2E01} closed")>
    <InlineData(Library, "pad: closed")>
    Public Sub ClosingTheWindowClosesThePadAndProvider(entry As Integer, expected As String)
        Start("", entry)
        Click(form.cmdOpenDevice)
        Click(form.cmdOpenDevice)

        form.Close()

        ' Carriage returns are removed and trailing space trimmed, so the vbLf-joined expectation
        ' matches the last lines whatever newline the writer used.
        Assert.EndsWith(expected, pad.ToString().Replace(vbCr, "").TrimEnd())
    End Sub
End Class
