' Lets the user pick a video capture driver, show its live preview inside a picture box, and grab
' still frames to the clipboard or to a bitmap file, all through an avicap32 capture window driven
' by Windows messages. LoadDeviceList fills the device list at load. btnStart opens a capture
' window for the selected index and keeps its handle in hHwnd, which the save, copy, dialog and
' close code all reuse. Button enabled states track whether a preview is open, and Form1_Closing
' reads btnStop's state to decide whether to disconnect.
Option Strict Off

Imports System.Drawing.Imaging

Public Class Form1

    'http://support.microsoft.com/kb/311649

    ' === \ SETTINGS =======================================================================================

    ' windows reserved word
    Public Structure POINTAPI
        ''' <summary>
        ''' Two 32-bit fields laid out like the Win32 POINT, so it can sit inside CAPSTATUS when the
        ''' driver fills that structure.
        ''' </summary>
        Dim x As Integer
        Dim y As Integer
    End Structure

    ' message constants
    Private Const WM_CAP = &H400S
    ''' <summary>
    ''' WM_CAP is the base of the capture message range, and the hex values below are that base plus
    ''' an offset, e.g. &amp;H402 is WM_CAP + 2 and &amp;H42D is WM_CAP + 45.
    ''' </summary>
    Private Const WM_CAP_SET_CALLBACK_ERROR As Integer = &H402
    Private Const WM_CAP_SET_CALLBACK_STATUS As Integer = &H403
    Private Const WM_CAP_SET_CALLBACK_YIELD As Integer = &H404
    Private Const WM_CAP_SET_CALLBACK_FRAME As Integer = &H405
    Private Const WM_CAP_SET_CALLBACK_VIDEOSTREAM As Integer = &H406
    Private Const WM_CAP_SET_CALLBACK_WAVESTREAM As Integer = &H407
    Private Const WM_CAP_SET_CALLBACK_CAPCONTROL As Integer = (WM_CAP + 85)
    Private Const WM_CAP_DRIVER_CONNECT As Integer = (WM_CAP + 10)
    Private Const WM_CAP_DRIVER_DISCONNECT As Integer = (WM_CAP + 11)
    Private Const WM_CAP_DRIVER_GET_CAPS As Integer = (WM_CAP + 14)
    Private Const WM_CAP_SAVEDIB As Integer = (WM_CAP + 25)
    Private Const WM_CAP_EDIT_COPY As Integer = (WM_CAP + 30)
    Private Const WM_CAP_DLG_VIDEOFORMAT As Integer = &H429
    Private Const WM_CAP_DLG_VIDEOSOURCE As Integer = &H42A
    Private Const WM_CAP_DLG_VIDEODISPLAY As Integer = &H42B
    Private Const WM_CAP_GET_VIDEOFORMAT As Integer = &H42C
    Private Const WM_CAP_SET_VIDEOFORMAT As Integer = &H42D
    Private Const WM_CAP_SET_PREVIEW As Integer = (WM_CAP + 50)
    Private Const WM_CAP_SET_OVERLAY As Integer = (WM_CAP + 51)
    Private Const WM_CAP_SET_PREVIEWRATE As Integer = (WM_CAP + 52)
    Private Const WM_CAP_SET_SCALE As Integer = (WM_CAP + 53)
    Private Const WM_CAP_GET_STATUS As Integer = (WM_CAP + 54)
    Private Const WM_CAP_GRAB_FRAME_NOSTOP As Integer = &H43D

    ''' <summary>
    ''' The style bits make the capture window a visible child of the picture box, and the SWP flags
    ''' tell SetWindowPos which of its arguments to ignore.
    ''' </summary>
    Private Const WS_CHILD = &H40000000
    Private Const WS_VISIBLE = &H10000000
    Private Const SWP_NOMOVE = &H2S
    Private Const SWP_NOSIZE = 1S
    Private Const SWP_NOZORDER = &H4S
    Private Const HWND_BOTTOM = 1S

    ' Structure for getting capture status
    Public Structure CAPSTATUS
        ''' <summary>
        ''' WM_CAP_GET_STATUS fills this in place, copying fields in declaration order, so the order
        ''' and 32-bit widths here decide where each value lands.
        ''' </summary>
        Dim uiImageWidth As Integer ' Width of the image
        Dim uiImageHeight As Integer ' Height of the image
        Dim fLiveWindow As Integer ' Now Previewing video?
        Dim fOverlayWindow As Integer ' Now Overlaying video?
        Dim fScale As Integer ' Scale image to client?
        Dim ptScroll As POINTAPI ' Scroll position
        Dim fUsingDefaultPalette As Integer ' Using default driver palette?
        Dim fAudioHardware As Integer ' Audio hardware present?
        Dim fCapFileExists As Integer ' Does capture file exist?
        Dim dwCurrentVideoFrame As Integer ' # of video frames cap'td
        Dim dwCurrentVideoFramesDropped As Integer ' # of dropped video frames
        Dim dwCurrentWaveSamples As Integer ' # of wave samples cap'td
        Dim dwCurrentTimeElapsedMS As Integer ' Elapsed capture duration
        Dim hPalCurrent As Integer ' Current palette in use
        Dim fCapturingNow As Integer ' Capture in progress?
        Dim dwReturn As Integer ' Error value after any operation
        Dim wNumVideoAllocated As Integer ' Actual number of video buffers
        Dim wNumAudioAllocated As Integer ' Actual number of audio buffers
    End Structure

    ' Variable declarations
    Dim DeviceID As Integer = 0
    ''' <summary>
    ''' Holds the capture window handle returned by capCreateCaptureWindowA; ClosePreviewWindow
    ''' destroys that window but leaves this value unchanged.
    ''' </summary>
    Dim hHwnd As Integer

    ' Function declarations
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As CAPSTATUS) As Boolean

    ''' <summary>
    ''' Passing a Boolean wParam selects this overload, as for WM_CAP_SET_SCALE and
    ''' WM_CAP_SET_PREVIEW; the other two forms take an Integer wParam with a CAPSTATUS or an
    ''' Integer by reference.
    ''' </summary>
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Boolean, ByRef lParam As Integer) As Boolean

    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Integer) As Boolean

    Public Declare Function SetWindowPos Lib "user32" Alias "SetWindowPos" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    Public Declare Function DestroyWindow Lib "user32" Alias "DestroyWindow" (ByVal hwnd As Integer) As Boolean

    ''' <summary>
    ''' Returns the new window's handle as an Integer; the height is a Short, and the 480 that
    ''' OpenPreviewWindow passes fits in it.
    ''' </summary>
    Public Declare Function capCreateCaptureWindowA Lib "avicap32.dll" (ByVal lpszWindowName As String, ByVal dwStyle As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Short, ByVal hWndParent As Integer, ByVal nID As Integer) As Integer

    ''' <summary>
    ''' Writes the name and version of driver wDriver into the two string buffers, up to the given
    ''' sizes, and returns False when that index has no driver.
    ''' </summary>
    Public Declare Function capGetDriverDescriptionA Lib "avicap32.dll" (ByVal wDriver As Short, ByVal lpszName As String, ByVal cbName As Integer, ByVal lpszVer As String, ByVal cbVer As Integer) As Boolean

    ' === / SETTINGS =======================================================================================

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '
        'Window opening state
        '
        LoadDeviceList()
        ' SelectedIndex 0 means driver index 0, because LoadDeviceList adds names in driver index
        ' order.
        If lstDevices.Items.Count > 0 Then
            btnStart.Enabled = True
            lstDevices.SelectedIndex = 0
            btnStart.Enabled = True
        Else
            ' The placeholder text keeps the list from looking empty, and btnStart stays disabled
            ' so this entry's index is never used as a device.
            lstDevices.Items.Add("No Capture Device")
            btnStart.Enabled = False
        End If
        ' Setting a minimum scroll size also turns on AutoScroll, so scrollbars appear once the
        ' client area is smaller than 100 by 100 pixels.
        Me.AutoScrollMinSize = New System.Drawing.Size(100, 100)

        btnStop.Enabled = False
        btnSave.Enabled = False
        btnCopytoclipboard.Enabled = False
        ' StretchImage makes a captured still fill the box at the box's size, whatever the camera
        ' resolution.
        picCapture.SizeMode = PictureBoxSizeMode.StretchImage
    End Sub

    ''' <summary>
    ''' Probes driver indexes 0, 1, 2 and so on, and stops at the first index whose description call
    ''' fails, so a gap in the numbering ends the list. The first call is always made, so with no
    ''' drivers the list stays empty.
    ''' </summary>
    Private Sub LoadDeviceList()
        '
        ' Retrieves names of all connected capture devices
        '
        Dim strName As String = Space(100)
        Dim strVer As String = Space(100)

        Dim bReturn As Boolean
        ' This is a Short because capGetDriverDescriptionA takes the driver index as a Short.
        Dim x As Short = 0

        Do
            ' The same 100-character buffers are reused on each pass, and the size arguments match
            ' their length.
            bReturn = capGetDriverDescriptionA(x, strName, 100, strVer, 100)
            If bReturn Then
                ' Trim removes the space padding left in the buffer after the name.
                lstDevices.Items.Add(strName.Trim)
            End If
            x = x + 1S
        Loop While (bReturn)
    End Sub

    ''' <summary>
    ''' Creates a 640 by 480 child capture window inside picCapture and connects it to driver
    ''' DeviceID. On success it turns on scaled preview at a 100 ms rate (about ten frames a second)
    ''' and resizes the window to the picture box. Because SWP_NOMOVE and SWP_NOZORDER are set,
    ''' SetWindowPos ignores both the 0,0 position and HWND_BOTTOM, so only the size changes.
    ''' </summary>
    Private Sub OpenPreviewWindow()
        '
        ' Opens a preview window for the selected device
        '
        ' Open preview window inside picturebox
        ' capCreateCaptureWindowA( sName, iStyle, x, y, width, height, ParentWindow, index);

        hHwnd = capCreateCaptureWindowA(DeviceID.ToString, WS_VISIBLE Or WS_CHILD, 0, 0, 640, 480, picCapture.Handle.ToInt32, 0)

        ' connect to the capture device
        SendMessage(hHwnd, WM_CAP_DRIVER_CONNECT, DeviceID, 0)

        ' Set the preview scale
        If (SendMessage(hHwnd, WM_CAP_DRIVER_CONNECT, DeviceID, 0)) Then
            ' With scaling on, the driver stretches each frame to the window size.
            SendMessage(hHwnd, WM_CAP_SET_SCALE, True, 0)

            ' Set the preview rate (ms)
            SendMessage(hHwnd, WM_CAP_SET_PREVIEWRATE, 100, 0)

            ' Start previewing the image
            SendMessage(hHwnd, WM_CAP_SET_PREVIEW, True, 0)


            ' resize window to fit in picturebox
            SetWindowPos(hHwnd, HWND_BOTTOM, 0, 0, picCapture.Width, picCapture.Height, (SWP_NOMOVE Or SWP_NOZORDER))

            ' enable buttons
            btnSave.Enabled = True
            ' An enabled Stop button is the "preview open" signal that Form1_Closing reads.
            btnStop.Enabled = True
            btnCopytoclipboard.Enabled = True
            btnStart.Enabled = False
        Else
            ' error connecting to device close window
            DestroyWindow(hHwnd)
            ' Start stays enabled on failure, so the user can choose another device and try again.
            btnSave.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Any exception thrown by the interop calls in OpenPreviewWindow is shown as a message instead
    ''' of ending the program. The status query below runs either way, and the image size it reports
    ''' goes only to debug output.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        '
        ' Open preview window
        ' Status-Aware
        ' http://support.microsoft.com/kb/311649
        '
        Dim CapStatusStruct As CAPSTATUS

        ' The list position equals the driver index, which both the window name and
        ' WM_CAP_DRIVER_CONNECT use.
        DeviceID = lstDevices.SelectedIndex
        Try
            OpenPreviewWindow()
        Catch ex As Exception
            MessageBox.Show("Problems with capture device." & vbNewLine & "Cannot open preview window.", "Video CAP", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Ask the capture driver for its status
        SendMessage(hHwnd, WM_CAP_GET_STATUS, Runtime.InteropServices.Marshal.SizeOf(CapStatusStruct), CapStatusStruct)
        ' A local Structure starts zeroed, so both sizes print as 0 if the message did not fill
        ' it.
        Debug.WriteLine(String.Format("Video Size {0} x {1}", CapStatusStruct.uiImageWidth, CapStatusStruct.uiImageHeight))

    End Sub

    ''' <summary>
    ''' Disconnects the driver, then destroys the window; both steps use hHwnd, so this must run
    ''' before a new OpenPreviewWindow replaces that handle.
    ''' </summary>
    Private Sub ClosePreviewWindow()
        ' Disable each driver
        SendMessage(hHwnd, WM_CAP_DRIVER_DISCONNECT, DeviceID, 0)

        ' Destroy the window (close it)
        DestroyWindow(hHwnd)
    End Sub

    ''' <summary>
    ''' Leaves the buttons in the same state Form1_Load sets when a device exists.
    ''' </summary>
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        ' Close the preview window
        ClosePreviewWindow()

        ' Update button states
        btnSave.Enabled = False
        btnStart.Enabled = True
        btnCopytoclipboard.Enabled = False
        btnStop.Enabled = False
    End Sub

    ''' <summary>
    ''' Grabs the current frame through the clipboard, replacing whatever the clipboard held. It
    ''' shows the frame as a still in picCapture, closes the preview, and then offers to save the
    ''' frame as a BMP. If the clipboard holds no bitmap after the copy, nothing else happens and
    ''' the preview keeps running.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        '
        ' Save image from selected WebCam
        '
        Dim bm As Bitmap
        Dim dt As System.DateTime
        ' The click-time timestamp supplies the suggested file name.
        dt = DateTime.Now
        Dim o As IDataObject

        ' copy image to clipboard

        SendMessage(hHwnd, WM_CAP_EDIT_COPY, 0, 0)

        'paste from clipboard
        o = Clipboard.GetDataObject()
        ' GetDataPresent checks for a bitmap format before GetData, so a failed copy never reaches
        ' the cast.
        If o.GetDataPresent(GetType(System.Drawing.Bitmap)) Then
            bm = CType(o.GetData(GetType(System.Drawing.Bitmap)), Bitmap)
            picCapture.Image = bm
            ' close/disconnect preview window
            ClosePreviewWindow()

            ' Update button states
            btnSave.Enabled = False
            btnStop.Enabled = False
            btnStart.Enabled = True
            btnCopytoclipboard.Enabled = False

            ' Get file name
            Trace.Assert(bm IsNot Nothing)
            sfdImage.Title = "Save capture as"
            ' The date parts are joined without zero padding, so month 1 with day 12 and month 11
            ' with day 2 both produce the digits 112.
            sfdImage.FileName = "snap" + dt.Year.ToString + dt.Month.ToString + dt.Day.ToString + dt.Hour.ToString + dt.Minute.ToString + dt.Second.ToString + ".bmp"
            ' The bitmap filter is listed first, so it is the default; bm is still written as BMP
            ' whatever extension the user types.
            sfdImage.Filter = "Picture bitmap|*.bmp|All files|*.*"

            If sfdImage.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' Save file
                Try
                    bm.Save(sfdImage.FileName, ImageFormat.Bmp)
                Catch ex As Exception
                    MessageBox.Show("File error." & vbNewLine & "Cannot save bitmap file.", "File I/O error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End If


    End Sub

    ''' <summary>
    ''' The capture window is closed only when a preview is open, judged by whether btnStop is
    ''' enabled.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Disconnect driver on exit
        If btnStop.Enabled = True Then
            ClosePreviewWindow()
        End If
    End Sub

    ''' <summary>
    ''' The driver shows its own format dialog for whichever window hHwnd holds; the source dialog
    ''' below works the same way.
    ''' </summary>
    Private Sub VideoFormatToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VideoFormatToolStripMenuItem.Click
        ' video format dialog
        SendMessage(hHwnd, WM_CAP_DLG_VIDEOFORMAT, 0, 0)
    End Sub

    Private Sub VideoSettingsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VideoSettingsToolStripMenuItem.Click
        'video source dialog
        SendMessage(hHwnd, WM_CAP_DLG_VIDEOSOURCE, 0, 0)
    End Sub

    ''' <summary>
    ''' The frame is only copied to the clipboard; unlike Save, this leaves the preview running.
    ''' </summary>
    Private Sub btnCopytoclipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopytoclipboard.Click
        'copy current frame to clipboard
        SendMessage(hHwnd, WM_CAP_EDIT_COPY, 0, 0)
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub SaveImageAsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveImageAsToolStripMenuItem.Click
        ' Reuses the Save button handler, passing the form as sender; the handler reads neither
        ' argument.
        btnSave_Click(Me, e)
    End Sub
End Class
