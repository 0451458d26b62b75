/*
 * Drives a single scan from a Windows Forms window. The constructor opens the scanner driver and
 * fills the scan-mode and resolution lists from its properties. The Scan button then checks
 * calibration, waits for paper, pushes the chosen settings to the driver, reads image lines into a
 * BitmapFile and opens the result. Settings must be written before InitializeBitmapFile reads
 * width, length, depth and resolution back for the header, and the bitmap is opened before
 * scanning and closed only after all lines are written. m_scannerReady records whether the driver
 * interface is open and gates filling the controls and closing the interface.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Scanner;
using System.Diagnostics;


namespace CSSamplePI
{
    /// <summary>
    /// Main window; it holds the driver connection from construction until disposal.
    /// </summary>
    public class CSSamplePI : Form
    {
        /// <summary>
        /// These labels are both the combo box items and the keys ControlsToProperties compares
        /// against, so changing one text changes both sides.
        /// </summary>
        const string m_blackAndWhiteText    = "B&W";
        const string m_grayText             = "Gray";
        const string m_colorText            = "Color";
        /// <summary>
        /// Set only after SI_OpenInterface succeeds and cleared once SI_CloseInterface runs, so the
        /// interface is closed at most once.
        /// </summary>
        bool m_scannerReady;
        /// <summary>
        /// Non-null only while SI_Calibrate runs; CalibrationProgressHandler reads it from inside
        /// that call.
        /// </summary>
        ProgressDialog m_progressDialog;

        /// <summary>
        /// Designer-created container and controls, built in InitializeComponent.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label ResolutionLabel;
        private System.Windows.Forms.Label scanModeLabel;
        private System.Windows.Forms.Button ScanButton;
        private System.Windows.Forms.ComboBox resolutionComboBox;
        private System.Windows.Forms.ComboBox scanModeComboBox;

        /*********************************************************
         * Step 1. Change this variable to your scanner's name.  *
         *	  This must match the name that appears in the Device *
         *    Manager under Imaging Devices.                      *
         *********************************************************/
        string m_ScannerName = "DocketPORT487";

        /*********************************************************
         * Step 2. Change this variable to your desired output   *
         *    filename.                                          *
         *********************************************************/
        string m_outFilename = "CSSamplePI.bmp";

        
        /// <summary>
        /// Builds the controls first so PopulateControls has combo boxes to fill; if the driver
        /// cannot be opened, the error text is shown and the window stays up with empty lists.
        /// </summary>
        public CSSamplePI()
        {
            InitializeComponent();

            m_scannerReady = false;

            /*********************************************************
             * Step 3. Connect to the scanner driver.                *
             *********************************************************/
            Scanner.SIResult res = Scanner.SIScanner.SI_OpenInterface(m_ScannerName);
            // Any result other than SIR_NOERROR counts as failure, and the driver's own error text
            // is shown instead of the code.
            if (res != SIResult.SIR_NOERROR)
            {
                string lastError = "";

                SIScanner.SI_GetLastErrorText(ref lastError);
                MessageBox.Show(lastError);
                return;
            }

            //  scanner is ready for use
            m_scannerReady = true;

            PopulateControls();
        }

        /// <summary>
        /// Reads the driver's supported and current values for scan mode and X resolution and
        /// mirrors them into the two combo boxes.
        /// </summary>
        private void PopulateControls()
        {
            //  make sure the scanner is there
            if (m_scannerReady == false)
            {
                return;
            }

            /*********************************************************
             * Step 4. Fetch the supported/current scan mode XFerInfo*
             *	       data and populate the controls.               *
             *********************************************************/
            SIProperty propInfo = new SIProperty();

            //  Get the Scan Mode
            propInfo.propertyID = SIProperty.SIP_SCAN_MODE;

            // For these list properties the driver fills list.items with a pointer to numItems
            // ints and list.current with the active value.
            SIScanner.SI_GetProperty(propInfo);
            int[] scanModes = new int[propInfo.list.numItems];
            // Copies the native int array into managed memory; numItems sets both the array size
            // and the copy count, so an empty list yields no items.
            Marshal.Copy(propInfo.list.items.piVal, scanModes, 0, propInfo.list.numItems);
            scanModeComboBox.Items.Clear();
            // A mode other than BW, gray or RGB adds no item, so the current mode is selected as
            // the last item added, not by its index in the driver's list.
            for (int i = 0; i < scanModes.Length; ++i)
            {
                ///  check for each scan mode
                if (scanModes[i] == SIProperty.SI_SCANMODE_BW)
                {
                    /// found a B&W scan mode, so add text to combo control
                    scanModeComboBox.Items.Add(m_blackAndWhiteText);
                }
                else if (scanModes[i] == SIProperty.SI_SCANMODE_GRAY)
                {
                    ///  found a Gray scan mode, so add text to combo control
                    scanModeComboBox.Items.Add(m_grayText);
                }
                else if (scanModes[i] == SIProperty.SI_SCANMODE_RGB)
                {
                    ///  found a RGB scan mode, so add text to combo control
                    scanModeComboBox.Items.Add(m_colorText);
                }
                /// set the default ScanMode selection based on Scanner default setting
                if (scanModes[i] == propInfo.list.current.iVal)
                {
                        scanModeComboBox.SelectedIndex = scanModeComboBox.Items.Count - 1;
                }
            }

            //  Get the Scan Resolution
            propInfo.propertyID = SIProperty.SIP_XRESOLUTION;

            SIScanner.SI_GetProperty(propInfo);
            int[] resolutions = new int[propInfo.list.numItems];
            Marshal.Copy(propInfo.list.items.piVal, resolutions, 0, propInfo.list.numItems);
            resolutionComboBox.Items.Clear();
            // Resolutions are added as boxed ints, so the later SelectedItem assignment matches by
            // value and ControlsToProperties can unbox with a plain cast.
            for (int i = 0; i < propInfo.list.numItems; ++i)
            {
                resolutionComboBox.Items.Add(resolutions[i]);
            }
            /// set the default ScanResolution selection based on Scanner default setting
            resolutionComboBox.SelectedItem = propInfo.list.current.iVal;
        }
        /// <summary>
        /// Called from Dispose; the interface is closed only on an explicit dispose and only if it
        /// was opened, and clearing the flag keeps a second Dispose from closing it again.
        /// </summary>
        private void CleanUp(bool disposing)
        {
            if (m_scannerReady)
            {
                if (disposing == true)
                {
                    /*********************************************************
                     * Step 5. Disconnect the scanner driver               *
                     *********************************************************/
                    SIScanner.SI_CloseInterface();
                    m_scannerReady = false;
                }
            }
        }
        /// <summary>
        /// Progress callback handed to SI_Calibrate: it updates the dialog's percentage, pumps the
        /// message queue so the dialog repaints and its Cancel click can register, and tells the
        /// driver to stop once the dialog reports Canceled.
        /// </summary>
        public SICallbackResult CalibrationProgressHandler(UInt32 percentComplete)
        {
            m_progressDialog.Percent = percentComplete;

            Application.DoEvents();

            if (m_progressDialog.Canceled)
            {
                return SICallbackResult.CANCEL;
            }
            return SICallbackResult.CONTINUE;
        }
        /// <summary>
        /// Returns false only when the calibration state cannot be read or calibration itself
        /// fails; a calibrated scanner, a user who declines, or a skipped paper prompt all return
        /// true so the scan goes ahead.
        /// </summary>
        private bool CheckForCalibration()
        {
            // Default before the driver writes the state; any state other than NOT_CALIBRATED
            // skips the prompt.
            SICalibrationState state = SICalibrationState.CALIBRATED;
            SIResult res = SIScanner.SI_IsCalibrated(ref state);

            if (res == SIResult.SIR_NOERROR)
            {
                if (state == SICalibrationState.NOT_CALIBRATED)
                {
                    DialogResult result;

                    result = MessageBox.Show(
                        "The scanner is not calibrated.\nDo you want to calibrate now?", 
                        "ScanToFile", 
                        MessageBoxButtons.YesNo, 
                        MessageBoxIcon.Warning);

                    if (result == DialogResult.Yes)
                    {
                        if (ConfirmPaper("Please insert the calibration paper and press OK.\nPress Cancel to skip calibration."))
                        {
                            /*********************************************************
                             * Step 6. Calibrate (if required) the scanner         *
                             *********************************************************/
                            m_progressDialog = new ProgressDialog();
                            // The dialog is shown and the queue pumped once before the blocking
                            // SI_Calibrate call, so the window is drawn before the first progress
                            // callback.
                            m_progressDialog.Text = "Calibrating...";
                            m_progressDialog.Show();
                            Application.DoEvents();
                            // Blocks until calibration finishes or the handler returns CANCEL,
                            // with progress arriving through CalibrationProgressHandler.
                            res = SIScanner.SI_Calibrate(SICalibrationTarget.SI_CT_DEFAULT, 
                                new ProgressCallbackDelegate(CalibrationProgressHandler));
                            m_progressDialog.Close();
                            // Cleared right after closing, since the dialog belongs only to this
                            // calibration run.
                            m_progressDialog = null;
                            if (res == SIResult.SIR_NOERROR)
                            {
                                MessageBox.Show("Calibration was successful.", "ScanToFile");
                            }
                            else
                            {
                                string lastError = "";

                                SIScanner.SI_GetLastErrorText(ref lastError);
                                // A failed calibration aborts the scan, unlike a skipped one.
                                MessageBox.Show(lastError, "ScanToFile", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                return false;
                            }
                        }
                    }
                }
            }
            else
            {
                // SI_IsCalibrated failed
                return false;
            }


            return true;
        }
        
        /// <summary>
        /// Returns true at once if the driver reports paper present; otherwise it repeats the
        /// prompt and re-reads the status until paper appears (true) or the user presses Cancel
        /// (false).
        /// </summary>
        private bool ConfirmPaper(string message)
        {
            // Preset to PAPER_OUT, the one status that triggers the prompt; the call's result code
            // is not examined.
            SIPaperStatus paperStatus = SIPaperStatus.SI_PS_PAPER_OUT;
            SIScanner.SI_GetPaperStatus(ref paperStatus);
            while (paperStatus == SIPaperStatus.SI_PS_PAPER_OUT)
            {
                DialogResult result;

                result = MessageBox.Show(
                    message,
                    "ScanToFile",
                    MessageBoxButtons.OKCancel);
                if (result == DialogResult.Cancel)
                {
                    return false;
                }

                SIScanner.SI_GetPaperStatus(ref paperStatus);
            }

            return true;
        }
        
        /// <summary>
        /// Pushes the user's choices to the driver in a fixed order: scan mode first, then
        /// resolution, then width and length reset to their defaults, then channel order.
        /// </summary>
        private void ControlsToProperties()
        {
            /*********************************************************
             * Step 7. Fetch the current scan mode XFerInfo          *
             *	       data, change to the user-specified            *
             *	       settings, and send it back to Scanner.        *
             *********************************************************/
            SIProperty propInfo = new SIProperty();
            // Reading before writing fills in the container fields, so only current.iVal needs
            // changing before SI_SetProperty sends the record back.
            propInfo.propertyID = SIProperty.SIP_SCAN_MODE;
            Scanner.SIScanner.SI_GetProperty(propInfo);
            
            //  index into the list supplied by the SIProperty
            string selectedScanMode = (string)scanModeComboBox.SelectedItem;
            // Maps the selected label back to the driver's mode value; a label matching none of
            // the three leaves the driver's current mode unchanged.
            if (selectedScanMode.Equals(m_blackAndWhiteText))
            {
                propInfo.list.current.iVal = SIProperty.SI_SCANMODE_BW;
            }
            else if (selectedScanMode.Equals(m_grayText))
            {
                propInfo.list.current.iVal = SIProperty.SI_SCANMODE_GRAY;
            }
            else if (selectedScanMode.Equals(m_colorText))
            {
                propInfo.list.current.iVal = SIProperty.SI_SCANMODE_RGB;
            }
            Scanner.SIScanner.SI_SetProperty(propInfo);

            //  after setting the scanmode, get new properties, since
            //  parameters may be changed as a side-effect of scanmode changes
            propInfo.propertyID = SIProperty.SIP_XRESOLUTION;
            Scanner.SIScanner.SI_GetProperty(propInfo);
            //  index into the list supplied by the SIProperty
            propInfo.list.current.iVal = (int)resolutionComboBox.SelectedItem;
            Scanner.SIScanner.SI_SetProperty(propInfo);

            //  grab the scan width (total senseArea width)
            propInfo.propertyID = SIProperty.SIP_SCAN_WIDTH_IN_PIXELS;
            Scanner.SIScanner.SI_GetProperty(propInfo);
            // Width and length are ranges, so their current value is set to the range default
            // rather than to a user choice.
            propInfo.range.current.iVal = propInfo.range.def.iVal;
            Scanner.SIScanner.SI_SetProperty(propInfo);
            //  grab the scan length (total senseArea length)
            propInfo.propertyID = SIProperty.SIP_SCAN_LENGTH_IN_LINES;
            Scanner.SIScanner.SI_GetProperty(propInfo);
            propInfo.range.current.iVal = propInfo.range.def.iVal;
            Scanner.SIScanner.SI_SetProperty(propInfo);
            //  grab the channel order setting
            propInfo.propertyID = SIProperty.SIP_CHANNEL_ORDER;
            Scanner.SIScanner.SI_GetProperty(propInfo);
            //  index into the list supplied by the SIProperty
            propInfo.list.current.iVal = SIProperty.SI_CO_BGR;
            Scanner.SIScanner.SI_SetProperty(propInfo);
        }
        
        /// <summary>
        /// Builds the BitmapFile header values from the properties just set, so it must run after
        /// ControlsToProperties.
        /// </summary>
        private BitmapFile InitializeBitmapFile()
        {
            BitmapFile bmFile = new BitmapFile();
            SIProperty propInfo  = new SIProperty();

            //  grab the width
            propInfo.propertyID = SIProperty.SIP_SCAN_WIDTH_IN_PIXELS;
            Scanner.SIScanner.SI_GetProperty(propInfo);
            bmFile.SetWidth(propInfo.range.current.iVal);
            //  grab the negative height (scan length)
            propInfo.propertyID = SIProperty.SIP_SCAN_LENGTH_IN_LINES;
            Scanner.SIScanner.SI_GetProperty(propInfo);
            // A negative BMP height marks a top-down image, so the first scanned line becomes the
            // top row; for example, 3300 lines give a height of -3300.
            bmFile.SetHeight(-propInfo.range.current.iVal);
            //  grab bits per pixel
            propInfo.propertyID = SIProperty.SIP_BITS_PER_PIXEL;
            Scanner.SIScanner.SI_GetProperty(propInfo);
            // BitmapFile accepts only 1, 8 or 24 bits per pixel and writes a colour table for 1
            // and 8.
            bmFile.SetBitsPerPixel((ushort)propInfo.single.current.iVal);
            //  grab scan resolution
            propInfo.propertyID = SIProperty.SIP_XRESOLUTION;
            Scanner.SIScanner.SI_GetProperty(propInfo);
            // The resolution is passed in dpi, and BitmapFile converts it to pixels per metre for
            // the header.
            bmFile.SetResolution((UInt16)propInfo.list.current.iVal);
            return bmFile;
        }
        /// <summary>
        /// Spreads numberOfLines packed lines of bytesPerLine bytes out to 4-byte-aligned rows in
        /// the same buffer and returns the padded byte count.
        /// </summary>
        private int AlignInPlace(ref byte[] buffer, int numberOfLines, int bytesPerLine)
        {   
            //  if bytesPerLine % 4 != 0, then we must pad each line with (bytesPerLine % 4) 0's 
            if ((bytesPerLine % 4) != 0)
            {
                // Rounds up to a multiple of 4: 10 bytes gives 10 + (4 - 2) % 4 = 12, and 2550
                // gives 2552.
                int newBytesPerLine = bytesPerLine + ((4 - bytesPerLine % 4) % 4);
                // With zero lines the start index is negative, so nothing moves and 0 is returned.
                int originalIndex = bytesPerLine * (numberOfLines - 1);
                int paddedIndex = newBytesPerLine * (numberOfLines - 1);
                // Works from the last line back because each padded row starts at or after its
                // packed one, so copying forward would overwrite lines not yet moved; with 10-byte
                // lines padded to 12, three lines move 20→24, 10→12, 0→0.
                while (originalIndex >= 0)
                {
                    Array.Copy(buffer, originalIndex, buffer, paddedIndex, bytesPerLine);
                    originalIndex -= bytesPerLine;   //  allow for packing
                    paddedIndex -= newBytesPerLine;  //  allow for padding
                }
                return (newBytesPerLine * numberOfLines);
            }
            else
            {   
                //  no copying required
                return (bytesPerLine * numberOfLines);
            }
        }
        /// <summary>
        /// Runs one complete scan; the button stays disabled throughout, so a click processed
        /// during the calibration handler's DoEvents cannot start a second scan, and every exit
        /// path re-enables it.
        /// </summary>
        private void OnScanButtonClicked(object sender, EventArgs e)
        {
            ScanButton.Enabled = false;

            /*********************************************************
             * Step 6. Calibrate (if required) the scanner         *
             *********************************************************/
            if (CheckForCalibration() == false)
            {
                ScanButton.Enabled = true;
                return;
            }
            if (ConfirmPaper("Please insert the item to be scanned and press OK.\nPress Cancel to skip the scan.") == false)
            {
                ScanButton.Enabled = true;
                return;
            }

            /*********************************************************
             * Step 7. Set scanning properties                  *
             *********************************************************/
            ControlsToProperties();

            /*********************************************************
             * Step 8. Prepare an output file                        *
             *********************************************************/
            BitmapFile bmFile = InitializeBitmapFile();
            try
            {
                // Open creates or overwrites the file, and a relative name resolves against the
                // current working directory; a failure here is reported and the scan is abandoned
                // before the driver starts.
                bmFile.Open(m_outFilename);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error opening the output file:  " + m_outFilename 
                    + "\n\n" + ex.ToString(), "ScanToFile");

                ScanButton.Enabled = true;
                return;
            }

            SIResult res;
            SIProperty xferInfo = new SIProperty();
            xferInfo.propertyID = SIProperty.SIP_LINE_WIDTH_IN_BYTES;
            // This packed line width is the size AlignInPlace starts from.
            res = SIScanner.SI_GetProperty(xferInfo);

            /*********************************************************
             * Step 9. Get ready to scan...                          *
             *********************************************************/

            int sourceLineWidthInBytes = xferInfo.single.current.iVal;
            //  per Windows .Net BitmapInfo requirements, each byte count must be a multiple of 4
            //  calculate until we get an even 4 byte boundary
            int paddedLineWidthInBytes = sourceLineWidthInBytes + ((4 - sourceLineWidthInBytes % 4) % 4);
            // round sourceLineWidthInBytes up to the next multiple of 4, and allocate a buffer 
            // which is (roundedSourceLineWidthInBytes * 10) bytes long.
            Byte[] buffer = new Byte[paddedLineWidthInBytes * 10];

            /*********************************************************
             * Step 10. Begin scanning                               *
             *********************************************************/


            bool scanComplete = false;
            // The start result is not checked here; the read loop ends on the first result other
            // than SIR_NOERROR.
            res = SIScanner.SI_StartScan();
            

            /*********************************************************
             * Step 11. Read out all of the scanned data             *
             *********************************************************/

            while (scanComplete == false)
            {
                uint linesScanned = 0;
                // Asks for up to 10 lines, which the buffer holds even after padding, and gets the
                // count actually delivered through linesScanned.
                res = SIScanner.SI_ReadImageData(buffer, 10, 0, ref linesScanned);
                // Padding happens in place before writing, so the byte count passed to Write is
                // lines times the padded width, for example 10 × 2552 = 25520.
                AlignInPlace(ref buffer, (int)linesScanned, sourceLineWidthInBytes);
                // Lines are written only when the read succeeded and delivered data.
                if (res == SIResult.SIR_NOERROR && linesScanned > 0)
                {
                    bmFile.Write(buffer, linesScanned * (uint)paddedLineWidthInBytes);
                }

                // Continue loop until scan is complete or any error occurs
                scanComplete = (res != SIResult.SIR_NOERROR);
            }

            // SIR_ENDOFDATA is the normal way the loop ends, so only other codes are reported.
            if ((res != SIResult.SIR_ENDOFDATA) && (res != SIResult.SIR_NOERROR))
            {
                string lastError = "";

                SIScanner.SI_GetLastErrorText(ref lastError);
                MessageBox.Show(lastError, "ScanToFile");
            }

            /*********************************************************
             * Step 12. Wrap up the scan and release resources       *
             *********************************************************/

            res = SIScanner.SI_EndScan();

            /*********************************************************
             * Step 13. Eject the item                               *
             *********************************************************/

            SIScanner.SI_FeedPaperOut();

            /*********************************************************
             * Step 14. Finish writing the output           	      *
             *********************************************************/

            try
            {
                // Close rewrites the headers with the final file and image sizes, so the file is
                // complete only after this call; if it throws, the viewer is not started.
                bmFile.Close();
            }
            catch (System.Exception e1)
            {
                MessageBox.Show(e1.ToString(), "File Exception");
                ScanButton.Enabled = true;
                return;
            }

            /*********************************************************
             * Step 15. Open the output file in the default viewer   *
             *********************************************************/
            ProcessStartInfo procStartInfo = new ProcessStartInfo(m_outFilename);
            // Shell execution with the open verb hands the .bmp to whatever program is associated
            // with it.
            procStartInfo.UseShellExecute = true;
            procStartInfo.Verb = "open";
            Process.Start(procStartInfo);
            
            ScanButton.Enabled = true;
        }

        /// <summary>
        /// Releases the designer components, then the driver interface through CleanUp, then the
        /// base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            CleanUp(disposing);
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout; the tab order runs scan mode, resolution, then the Scan button.
        /// </summary>
        private void InitializeComponent()
        {
            this.ResolutionLabel = new System.Windows.Forms.Label();
            this.scanModeLabel = new System.Windows.Forms.Label();
            this.ScanButton = new System.Windows.Forms.Button();
            this.resolutionComboBox = new System.Windows.Forms.ComboBox();
            this.scanModeComboBox = new System.Windows.Forms.ComboBox();
            this.SuspendLayout();
            // 
            // ResolutionLabel
            // 
            this.ResolutionLabel.AutoSize = true;
            this.ResolutionLabel.Location = new System.Drawing.Point(12, 84);
            this.ResolutionLabel.Name = "ResolutionLabel";
            this.ResolutionLabel.Size = new System.Drawing.Size(60, 13);
            this.ResolutionLabel.TabIndex = 9;
            this.ResolutionLabel.Text = "Resolution:";
            // 
            // scanModeLabel
            // 
            this.scanModeLabel.AutoSize = true;
            this.scanModeLabel.Location = new System.Drawing.Point(12, 43);
            this.scanModeLabel.Name = "scanModeLabel";
            this.scanModeLabel.Size = new System.Drawing.Size(65, 13);
            this.scanModeLabel.TabIndex = 8;
            this.scanModeLabel.Text = "Scan Mode:";
            // 
            // ScanButton
            // 
            this.ScanButton.Location = new System.Drawing.Point(76, 142);
            this.ScanButton.Name = "ScanButton";
            this.ScanButton.Size = new System.Drawing.Size(75, 23);
            this.ScanButton.TabIndex = 2;
            this.ScanButton.Text = "Scan";
            this.ScanButton.UseVisualStyleBackColor = true;
            this.ScanButton.Click += new System.EventHandler(this.OnScanButtonClicked);
            // 
            // resolutionComboBox
            // 
            this.resolutionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.resolutionComboBox.FormattingEnabled = true;
            this.resolutionComboBox.Location = new System.Drawing.Point(103, 81);
            this.resolutionComboBox.Name = "resolutionComboBox";
            this.resolutionComboBox.Size = new System.Drawing.Size(79, 21);
            this.resolutionComboBox.TabIndex = 1;
            // 
            // scanModeComboBox
            // 
            this.scanModeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.scanModeComboBox.FormattingEnabled = true;
            this.scanModeComboBox.Location = new System.Drawing.Point(103, 40);
            this.scanModeComboBox.MaxDropDownItems = 10;
            this.scanModeComboBox.Name = "scanModeComboBox";
            this.scanModeComboBox.Size = new System.Drawing.Size(79, 21);
            this.scanModeComboBox.TabIndex = 0;
            // 
            // CSSamplePI
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(226, 220);
            this.Controls.Add(this.ResolutionLabel);
            this.Controls.Add(this.scanModeLabel);
            this.Controls.Add(this.ScanButton);
            this.Controls.Add(this.resolutionComboBox);
            this.Controls.Add(this.scanModeComboBox);
            this.Name = "CSSamplePI";
            this.Text = "CSSamplePI";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

    }
}
