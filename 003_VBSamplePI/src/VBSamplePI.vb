Option Strict On

Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports VBSamplePI.Albetec

#Region " Import from Windows structs missing from PrintDocument. "
'***************************************************************************
'* The following structures define the BITMAPFILEHEADER and
'* BITMAPINFOHEADER structures used in the Windows operating system.
'***************************************************************************
Friend Structure BITMAPFILEHEADER
    Public bfType As UInt16 ' signature - "BM"
    Public bfSize As UInt32 ' Size of the file (in bytes)
    Public bfReserved1 As UInt16 ' currently unused
    Public bfReserved2 As UInt16 ' currently unused
    Public bfOffBits As UInt32 ' offset where the bit-data-array starts
End Structure

Friend Structure BITMAPINFOHEADER
    Public biSize As UInt32 'Size of the BITMAPINFOHEADER structure, in bytes.
    Public biWidth As Int32 'Width of the image, in pixels. 
    Public biHeight As Int32
    Public biPlanes As UInt16
    Public biBitCount As UInt16
    Public biCompression As UInt32
    Public biSizeImage As UInt32
    Public biXPelsPerMeter As Int32
    Public biYPelsPerMeter As Int32
    Public biClrUsed As UInt32
    Public biClrImportant As UInt32
End Structure

Friend Structure RGBQUAD
    Public rgbBlue As Byte
    Public rgbGreen As Byte
    Public rgbRed As Byte
    Public rgbReserved As Byte
End Structure
#End Region

'SampleCaptureSession demonstrates a typical capture workflow using
'Windows Forms and the Albetec C# class library. It includes the following
'features:
'         -- Populate the form's controls with capabilities from the scanner device.
'         -- Support calibration of the scanning transport.
'         -- Put up a progress dialog during calibration
'         -- Monitor paper state and request paper-in from the user
'         -- Configure scanning based on selected scan mode and resolution
'         -- Perform image acquisition.
'         -- Output scanned binary to Bitmap file.
'         -- Open resulting image in default Bitmap viewer
Public Class VBSamplePI

Private m_ScannerDllFilename As String = "DPORT487.dll"

'name of the model
Private m_ScannerName As String = "DocketPORT487"

'file which the scanned image will be written to
Private m_outFilename As String = "VBSamplePI.bmp"

'indicates if calibration has been performed
Dim m_scannerReady As Boolean

'progress dialog that will be shown during calibration
Dim m_progressDialog As ProgressDialog

'constants
Const m_blackAndWhiteText As String = "B&W"
Const m_grayText As String = "Gray"
Const m_colorText As String = "Color"

'this encapsulate the print workflow
Public Sub New()
    MyBase.New()
    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Set initial state
    m_scannerReady = False

    'open the simple interface
    Dim sr As SIResult = SIScanner.SI_OpenInterface(m_ScannerName)
    ' On failure m_scannerReady stays False, so PopulateControls and CleanUp do nothing and
    ' the form still opens with empty lists.
    If sr <> SIResult.SIR_SUCCESS Then
        Dim errorText As String = ""
        'open interface failed. Print error and exit
        SIScanner.SI_GetLastErrorText(errorText)
        MessageBox.Show(errorText)
        Return
    End If

    'If interface was successfully opened, we can now call
    'other interface members
    m_scannerReady = True

    'populate the controls on the form with the scanner properties
    PopulateControls()
End Sub

'populate the form's controls by loading its related scanner property
Private Sub PopulateControls()

    'only populate the controls if the scanner is ready to be used
    If Not m_scannerReady Then
        Return
    End If

    Dim prop As New SIProperty()

    'populate the scan mode combo box with the scan modes
    'supported by the scanner
    prop.propertyID = SIProperty.SIP_SCAN_MODE

    Dim sr As SIResult = SIScanner.SI_GetProperty(prop)

    'retrieve the list of valid scan modes from the scanner
    Dim scanModes As Integer() = New Integer(prop.list.numItems) {}
    ' New Integer(n) {} gives an upper bound of n, so the array has numItems + 1 slots and
    ' only the first numItems are filled. items.piVal points to numItems Int32 values in
    ' native memory. With numItems 0 nothing is copied and the loop is skipped.
    Marshal.Copy(prop.list.items.piVal, scanModes, 0, prop.list.numItems)

    scanModeComboBox.Items.Clear()

    'reset the currently selected scan mode
    For i = 0 To prop.list.numItems - 1
        ' The three mode codes map to the three labels. ControlsToProperties maps the labels
        ' back with the same codes, so both places must change together.
        If scanModes(i) = SIProperty.SI_SCANMODE_BW Then
            scanModeComboBox.Items.Add(m_blackAndWhiteText)
        ElseIf scanModes(i) = SIProperty.SI_SCANMODE_GRAY Then
            scanModeComboBox.Items.Add(m_grayText)
        ElseIf scanModes(i) = SIProperty.SI_SCANMODE_RGB Then
            scanModeComboBox.Items.Add(m_colorText)
        End If

        ' Any other code adds no item, so the current mode is selected as the last item added,
        ' not by its index i in the scanner's list.
        If scanModes(i) = prop.list.current.iVal Then
            scanModeComboBox.SelectedIndex = scanModeComboBox.Items.Count - 1
        End If
    Next i

    'populate the resolution combo box with the resolutions
    'supported by the scanner
    prop.propertyID = SIProperty.SIP_XRESOLUTION

    sr = SIScanner.SI_GetProperty(prop)

    'retrieve the list of valid resolutions from the scanne
    Dim resolutions As Integer() = New Integer(prop.list.numItems) {}
    Marshal.Copy(prop.list.items.piVal, resolutions, 0, prop.list.numItems)

    resolutionComboBox.Items.Clear()

    For j = 0 To prop.list.numItems - 1
        resolutionComboBox.Items.Add(resolutions(j))
    Next j

    ' Items were added as boxed Integers and SelectedItem matches by Equals, so the Integer
    ' current value finds its item. CInt in ControlsToProperties relies on the same item type.
    resolutionComboBox.SelectedItem = prop.list.current.iVal

End Sub

''' <summary>
''' Called from Dispose inside a Finally block, so it runs even if disposing the components
''' throws.
''' </summary>
Private Sub CleanUp(ByVal disposing As Boolean)
    'The form is no longer available, so close the interface.
    'It is necessary to close the interface before the form is closed, since
    'the SI_CloseInterface tries to send a message to the main window when 
    'closing the interface.

    If Not m_scannerReady Then
        Return
    End If

    If disposing Then
        'close the Albetec Interface
        SIScanner.SI_CloseInterface()
        ' Clearing the flag makes a second Dispose skip SI_CloseInterface.
        m_scannerReady = False
    End If

End Sub

'progress monitor for the calibration process
Function CalibrationProgressHandler(ByVal percentComplete As UInt32) As SICallbackResult

    'update the progress bar
    m_progressDialog.Percent = percentComplete

    'periodically process Windows messages
    Application.DoEvents()

    'user clicks Cancel, abort the calibration
    If m_progressDialog.Canceled = True Then
        ' DoEvents above pumps this thread's message queue, so the dialog repaints and a
        ' Cancel click can set Canceled before this check.
        Return (SICallbackResult.CR_CANCEL)
    Else
        Return (SICallbackResult.CR_CONTINUE)
    End If

End Function

'determines whether calibration is still needed. If so,
'pops up a prompt for the user. If the user chooses to
'calibrate, then a progress dialog is set up and calibration
'begins. During calibration, the CalibrationProgressHandler
'routine provides the UI feedback, and handles the Cancel
'operation.
Private Function CheckForCalibration() As Boolean

    ' Returns True without calibrating when the user answers No or cancels the paper prompt,
    ' so the scan still goes ahead. Returns False only when the state cannot be read or
    ' calibration reports an error.
    Dim calstate As SICalibrationState = SICalibrationState.CALIBRATED
    Dim sr As SIResult = SIScanner.SI_IsCalibrated(calstate)

    If sr <> SIResult.SIR_SUCCESS Then
        'failed to read calibration state so we cannot proceed with scan
        Return (False)
    End If

    If (calstate = SICalibrationState.NOT_CALIBRATED) Then

        'needs to be calibrated
        Dim dr As DialogResult = MessageBox.Show("The scanner is not calibrated." & Chr(13) & Chr(10) & "Do you want to calibrate now?", _
                  "ScanToFile", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

        If (dr = DialogResult.Yes) Then

            'user wants to calibrate now, so ask for calibration paper
            'and proceed with calibration if user confirms
            If (ConfirmPaper("Please insert the calibration paper and press OK." & Chr(13) & Chr(10) & "Press Cancel to skip calibration.") = False) Then
                Return (True)
            End If

            'need to calibrate now, so set up progress dialog and
            'show it
            m_progressDialog = New ProgressDialog()
            m_progressDialog.Text = "Calibrating..."
            ' Show is modeless, so SI_Calibrate below still runs and updates the dialog
            ' through the callback.
            m_progressDialog.Show()
            'periodically process Windows messages
            Application.DoEvents()

            'now we can calibrate
            sr = SIScanner.SI_Calibrate(SICalibrationTarget.SI_CT_DEFAULT, AddressOf CalibrationProgressHandler)

            ' The dialog is closed and cleared whatever SI_Calibrate returned. The callback
            ' must not run after this point, since it uses m_progressDialog.
            m_progressDialog.Close()
            m_progressDialog = Nothing

            If (sr = SIResult.SIR_SUCCESS) Then
                MessageBox.Show("Calibration was successful.", "ScanToFile")
            Else
                'something bad happened during the calibration, so print the
                'error message and do not continue
                'with the scan attempt.
                Dim errorText As String = ""

                SIScanner.SI_GetLastErrorText(errorText)
                MessageBox.Show(errorText, _
                "ScanToFile", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return (False)
            End If
        End If
    End If

    Return (True)

End Function

'confirms that paper has been properly loaded and is ready
'for the required operation to proceed (such as calibration or
'scan page acquisition).
Private Function ConfirmPaper(ByVal message As String) As Boolean

    Dim sr As SIResult
    ' If the status call leaves paperStatus untouched, this start value makes the user get a prompt.
    Dim paperStatus As SIPaperStatus = SIPaperStatus.SI_PS_PAPER_OUT

    sr = SIScanner.SI_GetPaperStatus(paperStatus)
    ' When paper is already in, the function returns True with no prompt. Otherwise it prompts
    ' until the sensor reports paper or the user cancels.
    While paperStatus = SIPaperStatus.SI_PS_PAPER_OUT
        'paper out, so ask the user to insert paper
        Dim dr As DialogResult = MessageBox.Show(message, _
        "ScanToFile", MessageBoxButtons.OKCancel)
        If dr = DialogResult.Cancel Then
            'user cancels the action to insert paper
            Return (False)
        End If

        'check to see if paper has been inserted
        sr = SIScanner.SI_GetPaperStatus(paperStatus)
    End While

    Return (True)

End Function

'this sets the selected scan mode and resolution
Private Sub ControlsToProperties()

    'update the scan mode

    'The following two lines fix the bug in the original VB sample code
    'when scanning in Bitonal mode
    Dim prop As New SIProperty()
    prop.propertyID = SIProperty.SIP_SCAN_MODE
    ' Reading before setting fills prop with the driver's current data for this ID, so
    ' SetProperty sends back valid values for every field except the one changed.
    SIScanner.SI_GetProperty(prop)

    Dim sr As SIResult
    Dim selectedScanMode As String = CStr(scanModeComboBox.SelectedItem)

    ' If the selected text matches no label, current keeps the mode read from the scanner.
    If selectedScanMode.Equals(m_blackAndWhiteText) Then
        prop.list.current.iVal = SIProperty.SI_SCANMODE_BW
    ElseIf selectedScanMode.Equals(m_grayText) Then
        prop.list.current.iVal = SIProperty.SI_SCANMODE_GRAY
    ElseIf selectedScanMode.Equals(m_colorText) Then
        prop.list.current.iVal = SIProperty.SI_SCANMODE_RGB
    End If

    sr = SIScanner.SI_SetProperty(prop)

    'update the scan resolution
    prop.propertyID = SIProperty.SIP_XRESOLUTION
    ' The same read-modify-write is needed for each ID, because prop is reused and still holds
    ' the previous property's data.
    SIScanner.SI_GetProperty(prop)
    prop.list.current.iVal = CInt(resolutionComboBox.SelectedItem)
    sr = SIScanner.SI_SetProperty(prop)

    'initialize the scanning window to the hardware default. The
    'hardware default for a given hardware capability is that which
    'allows the scanner to scan as large an image as possible at
    'a given resolution. This causes the hardware to scan the entirety
    'of the page.
    prop.propertyID = SIProperty.SIP_SCAN_WIDTH_IN_PIXELS
    SIScanner.SI_GetProperty(prop)
    ' The default depends on the resolution, so these two settings must come after the
    ' resolution is set.
    prop.range.current.iVal = prop.range.def.iVal
    sr = SIScanner.SI_SetProperty(prop)

    prop.propertyID = SIProperty.SIP_SCAN_LENGTH_IN_LINES
    SIScanner.SI_GetProperty(prop)
    prop.range.current.iVal = prop.range.def.iVal
    sr = SIScanner.SI_SetProperty(prop)

    'BGR channel order, the byte order of bitmap pixels
    prop.propertyID = SIProperty.SIP_CHANNEL_ORDER
    SIScanner.SI_GetProperty(prop)
    prop.list.current.iVal = SIProperty.SI_CO_BGR
    sr = SIScanner.SI_SetProperty(prop)

End Sub

''' <summary>
''' Must run after ControlsToProperties, because it reads the window size and bits per pixel
''' that the scanner reports for the newly set mode and resolution.
''' </summary>
Private Function InitializeBitmapFile() As BitmapFile
    Dim bmpFile As New BitmapFile()
    Dim prop As New SIProperty()

    prop.propertyID = SIProperty.SIP_SCAN_WIDTH_IN_PIXELS
    Dim sr As SIResult = SIScanner.SI_GetProperty(prop)

    'image width is measured in pixels
    bmpFile.SetWidth(prop.range.current.iVal)

    'set bitmap height. This needs to be negated here because the
    'hardware scans from bottom to top, but the Bitmap file is organized
    'from top to bottom.
    prop.propertyID = SIProperty.SIP_SCAN_LENGTH_IN_LINES
    sr = SIScanner.SI_GetProperty(prop)
    bmpFile.SetHeight(-prop.range.current.iVal)

    prop.propertyID = SIProperty.SIP_BITS_PER_PIXEL
    sr = SIScanner.SI_GetProperty(prop)
    ' CUShort is checked and throws OverflowException for a value outside 0 to 65535.
    bmpFile.SetBitsPerPixel(CUShort(prop.sngle.current.iVal))

    Return bmpFile
End Function

''' <summary>
''' Spreads lines packed at bytesPerLine into rows padded to a multiple of 4 bytes inside the
''' same buffer, as bitmap rows require. The buffer must already be large enough for
''' numberOfLines padded rows. Returns the padded byte count.
''' </summary>
Private Function AlignInPlace(ByRef buffer() As Byte, _
                               ByVal numberOfLines As Integer, _
                               ByVal bytesPerLine As Integer) As Integer

    If ((bytesPerLine Mod 4) <> 0) Then
        'buffer needs to be aligned on a 4-byte boundary, must be byte aligned
        'on a 32-bit boundary
        Dim nAlignedBytesPerLine As Integer

        ' Example: 1275 bytes gives (4 - 3) Mod 4 = 1 pad byte, so 1276. A multiple of 4 gets
        ' (4 - 0) Mod 4 = 0 and stays unchanged.
        nAlignedBytesPerLine = bytesPerLine + (4 - (bytesPerLine Mod 4)) Mod 4

        'shift bytes up in the buffer, starting with the last scan line, so
        'that each scan line begins on an aligned boundary
        Dim nSrc As Integer = bytesPerLine * (numberOfLines - 1)
        Dim nDest As Integer = nAlignedBytesPerLine * (numberOfLines - 1)

        ' Copying from the last line backward is required: each destination is at or beyond
        ' its source, so copying forward would overwrite lines not yet moved. With zero lines
        ' nSrc starts negative and nothing is copied.
        While (nSrc >= 0)
            Array.Copy(buffer, nSrc, buffer, nDest, bytesPerLine)
            nDest -= nAlignedBytesPerLine
            nSrc -= bytesPerLine
        End While

        Return (nAlignedBytesPerLine * numberOfLines)
    Else
        'no padding required
        Return (bytesPerLine * numberOfLines)
    End If

End Function

'handles the acquisition of the scanned image
Private Sub OnScanButtonClicked( _
    ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles scanButton.Click

    ' Disabled to block a second click while the scan runs. Each early Return below enables it
    ' again.
    scanButton.Enabled = False

    'ensure that the scanner is calibrated prior to image acquisition
    If Not CheckForCalibration() Then
        scanButton.Enabled = True
        Return
    End If

    'scanning platform needs to contain original to be scanned
    If Not ConfirmPaper("Please insert the item to be scanned and press OK." & Chr(13) & Chr(10) & "Press Cancel to skip the scan.") Then
        scanButton.Enabled = True
        Return
    End If

    'update the scanner properties with the data from the current
    'settings in the user interface (scan mode and resolution)
    ControlsToProperties()

    'create a new bitmap file, which involves setting up most, if
    'not all, of the bitmap header structures and initializing it
    'with the correct micro and macro information
    Dim outFile As BitmapFile = InitializeBitmapFile()

    Try
        'open the output file for writing. Note, the Open call will make the entire 
        'output file and buffer it until the Close() call commits it to disk.
        outFile.Open(m_outFilename)
    Catch e1 As System.Exception
        MessageBox.Show( _
            "Error opening the output file:  " & m_outFilename & Chr(13) & Chr(10) & _
            Chr(13) & Chr(10) & e1.ToString(), "ScanToFile")
        scanButton.Enabled = True
        Return

    End Try

    'the number of bytes across for each scan line returned by the 
    'scanner
    Dim sip As New SIProperty()
    ' Read after ControlsToProperties so the line length matches the chosen mode and
    ' resolution.
    sip.propertyID = SIProperty.SIP_LINE_WIDTH_IN_BYTES
    Dim sr As SIResult = SIScanner.SI_GetProperty(sip)

    'store the bytes-per-line read
    Dim nBytesPerLine As Integer = sip.sngle.current.iVal

    'determine the required byte alignment for this scan line
    Dim nAlignedBytesPerLine As Integer = nBytesPerLine + (4 - (nBytesPerLine Mod 4)) Mod 4

    'allocate a buffer big enough to support the data transfers
    'that will be occuring
    Dim buffer(nAlignedBytesPerLine * 10 - 1) As Byte

    Dim numberOfLinesReturned As UInt32

    'start the scanning operation
    sr = SIScanner.SI_StartScan()

    'each call to SI_ReadImageData() will read in ten lines of
    'data from the hardware, which will continue until all data
    'is returned to the library. The numberOfLinesReturned
    'indicates the actual number of lines acquired from the
    'hardware return in this operation, which could be less than 
    'ten in the last call to this function. The loop exits after
    'the scanner indicates that an end of data condition has
    'been encountered.
    Do

        ' Cleared each pass so that a call which does not set the count leaves zero, and then
        ' nothing is aligned or written.
        numberOfLinesReturned = 0
        ' The driver packs lines at nBytesPerLine, at most 10 per call. The buffer is sized
        ' for 10 padded lines (for 1275-byte lines, 1276 * 10 = 12760 bytes) so AlignInPlace
        ' can widen them in place. The 10 here must not exceed the line count the buffer was
        ' sized for.
        sr = SIScanner.SI_ReadImageData(buffer, 10, 0, numberOfLinesReturned)

        'align the bytesread in the buffer on the proper byte boundaries
        AlignInPlace(buffer, CInt(numberOfLinesReturned), nBytesPerLine)

        ' Only SIR_SUCCESS writes data and continues the loop. SIR_ENDOFDATA ends it as the
        ' normal finish, and any other code ends it as an error.
        If sr = SIResult.SIR_SUCCESS Then
            'SI_ReadImageData() returned successfully and returned
            'at least one scan line of data. Otherwise, just exit this
            'loop and proceed on to terminating the scan.
            If (numberOfLinesReturned > 0) Then
                outFile.Write(buffer, CUInt(numberOfLinesReturned * nAlignedBytesPerLine))
            End If
        End If

    Loop While sr = SIResult.SIR_SUCCESS

    'the loop above exited for one of a variety of reasons. If the
    'code indicates success or end of data, then the loop exited
    'without error. Otherwise the loop exited due to an error
    'condition.
    If sr <> SIResult.SIR_ENDOFDATA AndAlso sr <> SIResult.SIR_SUCCESS Then

        'SI_ReadImageData() failed during scanning with an unexpected
        'return code, so print the error message and exit
        Dim errorText As String = ""
        SIScanner.SI_GetLastErrorText(errorText)
        MessageBox.Show(errorText, "ScanToFile")

    End If

    'terminate the scan
    sr = SIScanner.SI_EndScan()

    'feed the paper from the tractor, as there might be additional
    'paper on the tractor to be scanned (if the original is attached
    'to the waste sheet going into the feeder)
    SIScanner.SI_FeedPaperOut()

    ' Close runs only after the scan is ended and the paper fed out, on both normal and error
    ' exits from the read loop.
    Try
        'close the output file
        outFile.Close()
    Catch e0 As System.Exception
        MessageBox.Show(e0.ToString(), "File Exception")
        scanButton.Enabled = True
        Return
    End Try

    'set up the start information to open the bitmap
    Dim startInfo As New System.Diagnostics.ProcessStartInfo(m_outFilename)
    ' UseShellExecute lets the shell open the file with the application registered for .bmp.
    ' The relative name resolves against the process's current directory.
    startInfo.UseShellExecute = True
    startInfo.Verb = "open"

    'start the process up to launch the output bitmap image
    System.Diagnostics.Process.Start(startInfo)

    scanButton.Enabled = True

End Sub

End Class
