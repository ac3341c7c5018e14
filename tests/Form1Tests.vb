' Drives the real Form1 the way a user does, with the capture-driver stand-in of stubs/ behind it.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random temp folder, so frame files from different tests
    ''' can't collide; Dispose deletes it and everything in it.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    ''' <summary>
    ''' Collects Form1's status lines; it is added to Trace.Listeners in the constructor and removed
    ''' in Dispose so later tests don't keep feeding it.
    ''' </summary>
    Private ReadOnly status As New StatusListener
    Private form As Form1

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        Trace.Listeners.Add(status)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Trace.Listeners.Remove(status)
        ' The form may be Nothing if a test failed before OpenForm, or already disposed after
        ' Exit, so only an open form is closed.
        If form IsNot Nothing AndAlso Not form.IsDisposed Then form.Close()
        IO.Directory.Delete(folder, True)
    End Sub

    ''' <summary>Writes one .bmp frame per size (a missing file where the size is Nothing) and
    ''' names them all in AVICAP32_FRAMES, in order.</summary>
    Private Function UseFrames(ParamArray sizes() As Size?) As String()
        Dim paths As New List(Of String)
        For Each frameSize In sizes
            ' Files are named by position, and a path is recorded even when no file is written, so
            ' the device names "cam0", "cam1" line up with the sizes passed in.
            Dim path = IO.Path.Combine(folder, "cam" & paths.Count & ".bmp")
            If frameSize.HasValue Then
                Using frame As New Bitmap(frameSize.Value.Width, frameSize.Value.Height, PixelFormat.Format24bppRgb)
                    frame.SetPixel(0, 0, Color.Red)
                    frame.Save(path, ImageFormat.Bmp)
                End Using
            End If
            paths.Add(path)
        Next
        ' Two sizes give "<folder>/cam0.bmp:<folder>/cam1.bmp"; the variable must be set before
        ' OpenForm, since each newly opened form lists devices from it.
        Environment.SetEnvironmentVariable("AVICAP32_FRAMES", String.Join(":", paths))
        Return paths.ToArray()
    End Function

    Private Sub OpenForm()
        form = New Form1
        form.Show()
        ' Pumps pending window messages so the shown form has finished settling before the test
        ' reads its controls.
        Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The tests expect Save, Copy and Stop to always share one enabled state, while Start takes
    ''' its own.
    ''' </summary>
    Private Sub AssertButtons(start As Boolean, others As Boolean)
        Assert.Equal(start, form.btnStart.Enabled)
        Assert.Equal(others, form.btnSave.Enabled)
        Assert.Equal(others, form.btnCopytoclipboard.Enabled)
        Assert.Equal(others, form.btnStop.Enabled)
    End Sub

    <Fact>
    Public Sub OpeningListsTheDevices()
        UseFrames(New Size(8, 6), New Size(4, 4))
        OpenForm()
        Assert.Equal(New Object() {"cam0", "cam1"}, form.lstDevices.Items.Cast(Of Object)())
        Assert.Equal(0, form.lstDevices.SelectedIndex)
        AssertButtons(start:=True, others:=False)
        form.Close()

        ' With no frame paths the list holds only the "No Capture Device" entry, and Start stays
        ' disabled.
        Environment.SetEnvironmentVariable("AVICAP32_FRAMES", "")
        OpenForm()
        Assert.Equal(New Object() {"No Capture Device"}, form.lstDevices.Items.Cast(Of Object)())
        Assert.False(form.btnStart.Enabled)
    End Sub

    <Fact>
    Public Sub StartPreviewsTheSelectedDevice()
        ' The third entry is Nothing, so no file exists for index 2; starting it must leave the
        ' buttons in the idle state.
        UseFrames(New Size(8, 6), New Size(40, 30), Nothing)
        OpenForm()
        form.lstDevices.SelectedIndex = 1
        form.btnStart.PerformClick()
        AssertButtons(start:=False, others:=True)
        ' 40 x 30 is the second frame's size, which proves the selected index 1 was previewed
        ' rather than the default 0.
        Assert.Contains("Video Size 40 x 30", status.Lines)
        form.Close()

        OpenForm()
        form.lstDevices.SelectedIndex = 2
        form.btnStart.PerformClick()
        AssertButtons(start:=True, others:=False)
    End Sub

    <Fact>
    Public Sub CopyPutsTheFrameOnTheClipboard()
        Dim paths = UseFrames(New Size(8, 6), New Size(12, 10))
        OpenForm()
        form.lstDevices.SelectedIndex = 1
        form.btnStart.PerformClick()
        form.btnCopytoclipboard.PerformClick()

        ' Reads the clipboard back through xclip as image/bmp, so this test needs xclip on the
        ' path and a running X display.
        Dim xclip As New ProcessStartInfo("xclip", "-selection clipboard -t image/bmp -o") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using reader = Process.Start(xclip), copied As New IO.MemoryStream
            reader.StandardOutput.BaseStream.CopyTo(copied)
            reader.WaitForExit()
            Assert.Equal(IO.File.ReadAllBytes(paths(1)), copied.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub StopClosesThePreview()
        UseFrames(New Size(8, 6))
        OpenForm()
        form.btnStart.PerformClick()
        form.btnStop.PerformClick()
        AssertButtons(start:=True, others:=False)

        ' A second Start after Stop must enable the preview buttons again.
        form.btnStart.PerformClick()
        AssertButtons(start:=False, others:=True)
    End Sub

    <Fact>
    Public Sub ExitClosesTheWindowWithAPreviewOpen()
        UseFrames(New Size(8, 6))
        OpenForm()
        form.btnStart.PerformClick()
        form.ExitToolStripMenuItem.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    ''' <summary>Keeps the lines that Form1 writes with Debug.WriteLine.</summary>
    Private Class StatusListener
        Inherits TraceListener

        Public ReadOnly Lines As New List(Of String)

        ''' <summary>
        ''' Partial writes are ignored, so Lines holds only whole messages, which Assert.Contains
        ''' matches exactly.
        ''' </summary>
        Public Overrides Sub Write(message As String)
        End Sub

        Public Overrides Sub WriteLine(message As String)
            Lines.Add(message)
        End Sub
    End Class
End Class
