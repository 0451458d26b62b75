Imports System.Security
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Imports ScannerMng


'#############################################################################
' Demonstrates how to use the Scanner Manager library to scan an item,
' save it as a bmp file, and display it.
'#############################################################################

''' <summary>
''' The form holds one scanner session from construction until disposal. m_scannerReady is True only
''' while that session is open, and every scanner call in the UI assumes it.
''' </summary>
Public Class VBSample

    '#########################################################################
    ' Construction
    '#########################################################################

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Bypass UI if scanner isn't ready.
        m_scannerReady = False

        ' Instantiate a scanner manager instance (SIScanner).
        Dim result As SIResult
        Try
            ' If the library cannot be loaded, m_scannerReady stays False. The combo boxes are
            ' then never filled, and CleanUp makes no scanner call.
            m_scanner = New SIScanner(m_ScannerDllFilename)
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message)
            Exit Sub
        End Try

        ' Open a session with the created SIScanner instance.
        result = m_scanner.SI_OpenInterface(m_ScannerName)
        ' A failed open also leaves m_scannerReady False, so CleanUp never calls SI_CloseInterface
        ' on a session that was not opened.
        If (result <> SIResult.SIR_SUCCESS) Then
            Dim errorDescription As String = ""
            m_scanner.SI_GetLastErrorText(errorDescription)
            MessageBox.Show(errorDescription)
            Exit Sub
        End If

        ' Enable the form if all is ready.
        m_scannerReady = True

        PopulateControls()
    End Sub

    '#########################################################################
    ' Methods
    '#########################################################################

    ' PopulateControls
    '-------------------------------------------------------------------------
    Private Sub PopulateControls()
        If m_scannerReady.Equals(False) Then
            Exit Sub
        End If

        ' One SIProperty is reused for several queries. Changing propertyID and calling
        ' SI_GetProperty refills it for the next property.
        Dim scanProp As New SIProperty
        scanProp.propertyID = SIProperty.SIP_SCAN_MODE
        Dim scanResult As SIResult = m_scanner.SI_GetProperty(scanProp)

        scanModeComboBox.Items.Clear()
        For i As Integer = 0 To scanProp.list.numItems - 1
            If scanProp.list.items.piVal(i) = SIProperty.SI_SCANMODE_BW Then
                scanModeComboBox.Items.Add(m_blackAndWhiteText)
            ElseIf scanProp.list.items.piVal(i) = SIProperty.SI_SCANMODE_GRAY Then
                scanModeComboBox.Items.Add(m_grayText)
            ElseIf scanProp.list.items.piVal(i) = SIProperty.SI_SCANMODE_RGB Then
                scanModeComboBox.Items.Add(m_colorText)
            End If

            If scanProp.list.items.piVal(i) = scanProp.list.current.iVal Then
                scanModeComboBox.SelectedIndex = scanModeComboBox.Items.Count - 1
            End If
        Next

        scanProp.propertyID = SIProperty.SIP_XRESOLUTION
        scanResult = m_scanner.SI_GetProperty(scanProp)

        resolutionComboBox.Items.Clear()
        For i As Integer = 0 To scanProp.list.numItems - 1
            resolutionComboBox.Items.Add(scanProp.list.items.piVal(i))
        Next

        resolutionComboBox.SelectedItem = scanProp.list.current.iVal
    End Sub

    ' CleanUp
    '-------------------------------------------------------------------------
    Private Sub CleanUp(ByVal disposing As Boolean)
        ' This runs only from Dispose when disposing is True. Clearing the flag means a second
        ' Dispose does not close the interface again.
        If Not m_scannerReady.Equals(False) Then
            If disposing Then
                m_scanner.SI_CloseInterface()
                m_scannerReady = False
            End If
        End If
    End Sub

    ' CalibrationProgressHandler
    '-------------------------------------------------------------------------
    ' Implements the scanner manager library ProgressCallback delegate.
    ' This delegate is called by the library during scanner calibration.
    '-------------------------------------------------------------------------
    Public Function CalibrationProgressHandler(ByVal percentComplete As UInt32) _
        As SICallbackResult

        m_progressDialog.Percent = percentComplete

        ' SI_Calibrate blocks the UI thread. DoEvents lets the progress dialog repaint and its
        ' Cancel button respond between callbacks.
        Application.DoEvents()

        If m_progressDialog.Canceled Then
            ' Returning CANCEL asks the library to stop calibrating.
            Return SICallbackResult.CANCEL
        End If

        Return SICallbackResult.CONTINUE
    End Function

    ' CheckForCalibration
    '-------------------------------------------------------------------------
    ' Calibrate the scanner if necessary.
    ' Queries the scanner to determine if it is calibrated. If the scanner is
    ' not calibrated, a MessageBox is displayed asking permission to calibrate.
    ' If the user chooses OK then the scanner is calibrated.
    '
    ' Returns:
    '  True if scanner call executed successfully, false if there was an error.
    '-------------------------------------------------------------------------
    Private Function CheckForCalibration() As Boolean
        Dim calibrationState As SICalibrationState = SICalibrationState.CALIBRATED

        Dim result As SIResult
        result = m_scanner.SI_IsCalibrated(calibrationState)

        ' A failed query returns False, which aborts the scan before any paper prompt.
        If result <> SIResult.SIR_SUCCESS Then
            Return False
        End If

        If calibrationState = SICalibrationState.NOT_CALIBRATED Then
            Dim dlgResult As DialogResult
            dlgResult = MessageBox.Show( _
                "The scanner is not calibrated." + ControlChars.NewLine + _
                "Do you want to calibrate now?", "ScanToFile", _
                MessageBoxButtons.YesNo, _
                MessageBoxIcon.Exclamation)

            If dlgResult = DialogResult.Yes Then

                ' Confirm paper is present before calibration.
                If ConfirmPaper("Please insert the calibration paper and press OK." + _
                    ControlChars.NewLine + "Press Cancel to skip calibration.") = False Then
                    ' Skipping calibration returns True, so the scan still goes ahead on an
                    ' uncalibrated scanner.
                    Return True
                End If

                ' Create and display a progress dialog.
                m_progressDialog = New ProgressDialog
                m_progressDialog.Text = "Calibrating..."
                m_progressDialog.Show()

                ' This lets the dialog paint before the blocking calibration call starts.
                Application.DoEvents()

                ' Calibrate the scanner.
                result = m_scanner.SI_Calibrate( _
                    SICalibrationTarget.SI_CT_DEFAULT, _
                    AddressOf Me.CalibrationProgressHandler)

                ' The dialog is closed and cleared only after SI_Calibrate returns, because the
                ' callback uses it until then.
                m_progressDialog.Close()
                m_progressDialog = Nothing

                If result = SIResult.SIR_SUCCESS Then
                    MessageBox.Show("Calibration was successful.", "ScanToFile")
                Else
                    Dim errorText As String = ""
                    m_scanner.SI_GetLastErrorText(errorText)
                    MessageBox.Show(errorText, "ScanToFile", _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Exclamation)
                    ' A failed calibration returns False, which aborts the scan.
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ' ConfirmPaper
    '-------------------------------------------------------------------------
    ' Check if the paper is inserted. If not, display MessageBox requesting
    ' the user insert the paper. 
    ' Parameters:
    '  message   The text to be displayed in the MessageBox.
    ' Return:
    '  True if the paper was correctly inserted. False if the user cancelled
    '  the operation.
    '-------------------------------------------------------------------------
    Private Function ConfirmPaper(ByVal message As String) As Boolean
        Dim paperStatus As SIPaperStatus = SIPaperStatus.SI_PS_PAPER_OUT
        Dim result As SIResult
        result = m_scanner.SI_GetPaperStatus(paperStatus)

        ' Any nonzero status counts as paper present. The prompt repeats until then or until the
        ' user presses Cancel.
        Do While paperStatus = SIPaperStatus.SI_PS_PAPER_OUT

            Dim dlgResult As DialogResult = MessageBox.Show( _
                message, "ScanToFile", MessageBoxButtons.OKCancel)
            If dlgResult = DialogResult.Cancel Then
                Return False
            End If

            result = m_scanner.SI_GetPaperStatus(paperStatus)
        Loop

        Return True
    End Function

    ' ControlsToProperties
    '-------------------------------------------------------------------------
    ' Sets the appropriate scanner properties based on the dialog controls.
    '-------------------------------------------------------------------------
    Private Sub ControlsToProperties()
        Dim scanProp As New SIProperty

        scanProp.propertyID = SIProperty.SIP_SCAN_MODE
        ' Each SI_SetProperty is preceded by SI_GetProperty for the same ID. The property sent
        ' back is the scanner's own, with only its current value changed.
        m_scanner.SI_GetProperty(scanProp)

        Dim rc As SIResult

        ' Grab the selected scan mode and set the appropiate property value.
        Dim selectedScanMode As String = scanModeComboBox.SelectedItem
        If selectedScanMode.Equals(m_blackAndWhiteText) Then
            scanProp.list.current.iVal = SIProperty.SI_SCANMODE_BW
        ElseIf selectedScanMode.Equals(m_grayText) Then
            scanProp.list.current.iVal = SIProperty.SI_SCANMODE_GRAY
        ElseIf selectedScanMode.Equals(m_colorText) Then
            scanProp.list.current.iVal = SIProperty.SI_SCANMODE_RGB
        End If

        rc = m_scanner.SI_SetProperty(scanProp)

        scanProp.propertyID = SIProperty.SIP_XRESOLUTION
        m_scanner.SI_GetProperty(scanProp)
        scanProp.list.current.iVal = resolutionComboBox.SelectedItem

        rc = m_scanner.SI_SetProperty(scanProp)

        scanProp.propertyID = SIProperty.SIP_SCAN_WIDTH_IN_PIXELS
        m_scanner.SI_GetProperty(scanProp)
        ' Width and length go back to the scanner defaults. InitializeBitmapFile and the
        ' line-width query later read these values back.
        scanProp.range.current.iVal = scanProp.range.def.iVal
        rc = m_scanner.SI_SetProperty(scanProp)

        scanProp.propertyID = SIProperty.SIP_SCAN_LENGTH_IN_LINES
        m_scanner.SI_GetProperty(scanProp)
        scanProp.range.current.iVal = scanProp.range.def.iVal
        rc = m_scanner.SI_SetProperty(scanProp)

        scanProp.propertyID = SIProperty.SIP_CHANNEL_ORDER
        m_scanner.SI_GetProperty(scanProp)
        ' BGR matches the byte order of BMP pixels, which is blue first (see RGBQUAD).
        scanProp.list.current.iVal = SIProperty.SI_CO_BGR
        rc = m_scanner.SI_SetProperty(scanProp)
    End Sub

    ' InitializeBitmapFile
    '-------------------------------------------------------------------------
    ' Creates and configures a BitmapFile object.
    ' Returns:
    '  A BitmapFile object initialized with scanner properties.
    '-------------------------------------------------------------------------
    Private Function InitializeBitmapFile() As BitmapFile
        Dim outFile As New BitmapFile

        Dim scanProp As New SIProperty
        scanProp.propertyID = SIProperty.SIP_SCAN_WIDTH_IN_PIXELS
        Dim rc As SIResult = m_scanner.SI_GetProperty(scanProp)
        outFile.SetWidth(scanProp.range.current.iVal)

        scanProp.propertyID = SIProperty.SIP_SCAN_LENGTH_IN_LINES
        rc = m_scanner.SI_GetProperty(scanProp)
        ' The line count is passed negated. In the BMP format a negative height means rows are
        ' stored top-down, which is the order lines arrive from the scanner.
        outFile.SetHeight(-scanProp.range.current.iVal)

        scanProp.propertyID = SIProperty.SIP_BITS_PER_PIXEL
        rc = m_scanner.SI_GetProperty(scanProp)
        outFile.SetBitsPerPixel(scanProp.single.current.iVal)

        Return outFile
    End Function

    ' AlignInPlace
    '-------------------------------------------------------------------------
    ' Realign scanned data in the buffer so that each scan line is DWORD
    ' (4 byte) aligned (as required by bmp).
    ' Parameters:
    '  buffer         Array of scanned data from which the first
    '                 numberOfLines * bytesPerLine bytes are aligned
    '                 in place.
    '  numberOfLines  Number of scan lines to align
    '  bytesPerLine   Number of bytes in a scanned image line
    ' Returns:
    '  Number of bytes in the valid portion of the buffer.
    '-------------------------------------------------------------------------
    Private Function AlignInPlace(ByRef buffer As Byte(), _
                                  ByVal numberOfLines As Integer, _
                                  ByVal bytesPerLine As Integer) As Integer

        If (bytesPerLine Mod 4) <> 0 Then

            ' Compute the DWORD aligned line length.
            Dim alignedBytesPerLine As Integer
            ' Example: 1275 bytes gives 1275 Mod 4 = 3, so 1 pad byte and 1276. For 1276 bytes, (4
            ' - 0) Mod 4 adds 0.
            alignedBytesPerLine = bytesPerLine + (4 - bytesPerLine Mod 4) Mod 4

            ' Align currently stored data.
            Dim srcIndex As Integer
            Dim dstIndex As Integer
            ' Copying starts from the last line and moves backward. Each aligned line lands at or
            ' beyond its source, so going backward never overwrites a line not yet moved. With
            ' zero lines, the loop does not run and 0 is returned.
            srcIndex = bytesPerLine * (numberOfLines - 1)
            dstIndex = alignedBytesPerLine * (numberOfLines - 1)

            Do While srcIndex >= 0
                ' Pad bytes between lines are left as they were in the buffer.
                Array.Copy(buffer, srcIndex, buffer, dstIndex, bytesPerLine)
                dstIndex -= alignedBytesPerLine
                srcIndex -= bytesPerLine
            Loop

            Return alignedBytesPerLine * numberOfLines
        Else
            Return bytesPerLine * numberOfLines
        End If
    End Function


    ' OnScanButtonClicked
    '-------------------------------------------------------------------------
    ' Scans the selected item and displays the image.
    '-------------------------------------------------------------------------
    Private Sub OnScanButtonClicked(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles scanButton.Click

        If m_scannerReady.Equals(False) Then
            Exit Sub
        End If

        ' The button stays disabled for the whole scan, so DoEvents in the calibration callback
        ' cannot start a second scan. Every exit path re-enables it.
        scanButton.Enabled = False

        If Not CheckForCalibration() Then
            scanButton.Enabled = True
            Exit Sub
        End If

        ' Confirm paper is present before scanning.
        If ConfirmPaper("Please insert the item to be scanned and press OK." + _
            ControlChars.NewLine + "Press Cancel to skip the scan.") = False Then
            scanButton.Enabled = True
            Exit Sub
        End If

        ' This must run before InitializeBitmapFile and the line-width query, since both read
        ' values it sets.
        ControlsToProperties()

        ' Set up the output file.
        Dim outFile As BitmapFile = InitializeBitmapFile()
        Try
            outFile.Open(m_outFilename)
        Catch ex As Exception
            MessageBox.Show("Error opening the output file:  " + _
                m_outFilename + ControlChars.NewLine + ControlChars.NewLine + _
                ex.ToString(), "ScanToFile")
            scanButton.Enabled = True
            Exit Sub
        End Try

        ' Get information needed to configure the scanning buffer.
        Dim imageWidthProp As New SIProperty
        imageWidthProp.propertyID = SIProperty.SIP_LINE_WIDTH_IN_BYTES
        Dim rc As SIResult = m_scanner.SI_GetProperty(imageWidthProp)
        Dim bytesPerLine As Integer = imageWidthProp.single.current.iVal

        ' Dword align bytesPerLine
        Dim dwordAlignedBytesPerLine As Integer = bytesPerLine + (4 - bytesPerLine Mod 4) Mod 4

        ' Create a byte buffer large enough to hold 10 lines of scanned data.
        Const linesPerBuffer As Integer = 10
        ' The buffer holds 10 aligned lines. Example: 1276 * 10 = 12760 bytes, while the reader
        ' fills 10 * 1275 bytes packed from the start.
        Dim scanBuffer(dwordAlignedBytesPerLine * linesPerBuffer - 1) As Byte
        Dim numLinesScanned As UInt32

        ' Begin the scan.
        rc = m_scanner.SI_StartScan()

        Do
            ' Read up to linesPerBuffer lines of data from the scanner.
            numLinesScanned = 0
            ' AlignInPlace treats these lines as packed at bytesPerLine each from index 0.
            rc = m_scanner.SI_ReadImageData(scanBuffer, linesPerBuffer, 0, numLinesScanned)

            ' Realign the scanned data if necessary so that all lines 
            ' are DWORD aligned as required by bmp.
            AlignInPlace(scanBuffer, numLinesScanned, bytesPerLine)

            ' Only a successful read is written, as whole aligned lines. The loop ends on the
            ' first other result, including end of page.
            If (rc = SIResult.SIR_SUCCESS) AndAlso (numLinesScanned > 0) Then
                outFile.Write(scanBuffer, numLinesScanned * dwordAlignedBytesPerLine)
            End If

            ' Write this lines to the .bmp file, stop if an error occured.
        Loop Until rc <> SIResult.SIR_SUCCESS

        ' Handle the error condtions that are expected at the end of a successful scan.
        If (rc <> SIResult.SIR_ENDOFDATA) AndAlso (rc <> SIResult.SIR_SUCCESS) Then
            Dim errorText As String = ""
            m_scanner.SI_GetLastErrorText(errorText)
            MessageBox.Show(errorText, "ScanToFile")
        End If

        ' The scan is ended and the paper ejected even after a read error, so the scanner is not
        ' left mid-scan.
        rc = m_scanner.SI_EndScan()

        ' Eject the paper
        m_scanner.SI_FeedPaperOut()

        ' Cleanup.
        Try
            outFile.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString(), "File Exception")
            scanButton.Enabled = True
            Exit Sub
        End Try

        ' Cleanup. Can't display file if it's open by the program.
        Dim imageDisplay As New ProcessStartInfo(m_outFilename)
        imageDisplay.UseShellExecute = True
        imageDisplay.Verb = "open"
        ' With UseShellExecute, the file opens in the application associated with .bmp.
        Process.Start(imageDisplay)

        scanButton.Enabled = True
    End Sub

    '#########################################################################
    ' Data
    '#########################################################################
    Private m_ScannerDllFilename As String = "DPORT487.dll"
    Private m_ScannerName As String = "DocketPORT487"
    ''' <summary>
    ''' This is a relative path, so the file is written to and opened from the current working
    ''' directory.
    ''' </summary>
    Private m_outFilename As String = "VBSample.bmp"
    Private m_scanner As SIScanner
    Private m_scannerReady As Boolean
    Private m_progressDialog As ProgressDialog
    Private Const m_blackAndWhiteText As String = "B&W"     ' Black and white text for the scan mode combo box.
    Private Const m_grayText As String = "Gray"             ' Gray text for the scan mode combo box.
    Private Const m_colorText As String = "Color"           ' Color text for the scan mode combo box.

End Class
