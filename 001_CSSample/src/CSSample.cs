/*
 * A Windows Forms window that drives a scanner through the ScannerMng wrapper and saves one page
 * as a bitmap file. The constructor loads the scanner library, opens the named scanner and fills
 * the mode and resolution lists from the scanner's properties; if either step fails, the window
 * stays up with empty lists and the Scan button does nothing. A scan click runs calibration if
 * needed, waits for paper, copies the chosen settings to the scanner and builds a BitmapFile from
 * the scanner's resulting properties. It then streams image data ten lines at a time, padding each
 * line to a four-byte multiple before writing. After Close, the file is opened with the shell's
 * default handler.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

namespace CSSample
{
	/// <summary>
	/// m_scannerReady gates every scanner call: it is set only after the interface opens and is
	/// cleared when disposal closes it.
	/// </summary>
	public class CSSample : System.Windows.Forms.Form
	{
		/// <summary>
		/// Display strings for the scan mode list. ControlsToProperties maps the selected string
		/// back to a mode, so both sides must use these same constants.
		/// </summary>
		const string m_blackAndWhiteText = "B&W";
		const string m_grayText = "Gray";
		const string m_colorText = "Color";

		private string m_ScannerDllFilename = "DPORT487.dll";
		private string m_ScannerName = "DocketPORT487";
		/// <summary>
		/// A relative path, so the bitmap is written to and opened from the process's current
		/// directory.
		/// </summary>
		private string m_outFilename = "CSSample.bmp";

		ScannerMng.SIScanner m_scanner;
		bool m_scannerReady;
		/// <summary>
		/// Set only while calibration runs, so CalibrationProgressHandler can update it; null
		/// otherwise.
		/// </summary>
		ProgressDialog m_progressDialog;

	private System.ComponentModel.IContainer components;
	private System.Windows.Forms.ComboBox scanModeComboBox;
	private System.Windows.Forms.ComboBox resolutionComboBox;
	private System.Windows.Forms.Button ScanButton;
	private System.Windows.Forms.Label scanModeLabel;
	private System.Windows.Forms.Label ResolutionLabel;

		public CSSample()
		{

			InitializeComponent();

			m_scannerReady = false;

			try
			{
				// A System.ApplicationException from the wrapper is shown and leaves
				// m_scannerReady false.
				m_scanner = new ScannerMng.SIScanner(m_ScannerDllFilename);
			}
			catch (System.ApplicationException e)
			{
				MessageBox.Show(e.Message);
				return;
			}

			ScannerMng.SIResult result;	

			result = m_scanner.SI_OpenInterface(m_ScannerName);
			if (result != ScannerMng.SIResult.SIR_SUCCESS)
			{
				string errorText = "";
				
				m_scanner.SI_GetLastErrorText(ref errorText);
				MessageBox.Show(errorText);
				return;
			}

			m_scannerReady = true;

			PopulateControls();
		}

		private void PopulateControls()
		{
			if (!m_scannerReady)
			{
				return;
			}

			ScannerMng.SIProperty scanModeProp = new ScannerMng.SIProperty();
			scanModeProp.propertyID = ScannerMng.SIProperty.SIP_SCAN_MODE;
			m_scanner.SI_GetProperty(scanModeProp);
			scanModeComboBox.Items.Clear();
			for (int i = 0; i < scanModeProp.list.numItems; i++)
			{
				if (scanModeProp.list.items.piVal[i] == ScannerMng.SIProperty.SI_SCANMODE_BW)
				{
					scanModeComboBox.Items.Add(m_blackAndWhiteText);
				}
				else if (scanModeProp.list.items.piVal[i] == ScannerMng.SIProperty.SI_SCANMODE_GRAY)
				{
					scanModeComboBox.Items.Add(m_grayText);
				}
				else if (scanModeProp.list.items.piVal[i] == ScannerMng.SIProperty.SI_SCANMODE_RGB)
				{
					scanModeComboBox.Items.Add(m_colorText);
				}
				// An unknown mode adds no item, so the current mode is selected as the last item
				// added, not by its index in the scanner's list.
				if (scanModeProp.list.items.piVal[i] == scanModeProp.list.current.iVal)
				{
					scanModeComboBox.SelectedIndex = scanModeComboBox.Items.Count - 1;
				}
			}

			// The same property object is reused for the resolution query once its ID is changed.
			ScannerMng.SIProperty resolutionProp = scanModeProp;
			resolutionProp.propertyID = ScannerMng.SIProperty.SIP_XRESOLUTION;
			m_scanner.SI_GetProperty(resolutionProp);
			resolutionComboBox.Items.Clear();
			for (int i = 0; i < resolutionProp.list.numItems; i++)
			{
				resolutionComboBox.Items.Add(resolutionProp.list.items.piVal[i]);
			}
			// Selects the entry equal to the scanner's current X resolution, which
			// ControlsToProperties later reads back as an int.
			resolutionComboBox.SelectedItem = resolutionProp.list.current.iVal;
		}

		private void CleanUp(bool disposing)
		{
			// Closes the scanner only on the disposing path, and only once, since m_scannerReady
			// is cleared afterwards.
			if (m_scannerReady)
			{
				if (disposing)
				{
					m_scanner.SI_CloseInterface();
					m_scannerReady = false;
				}
			}
		}

		/// <summary>
		/// Called by the scanner library during SI_Calibrate. DoEvents lets the dialog repaint and
		/// register a Cancel click, and returning CANCEL asks the library to stop.
		/// </summary>
		public ScannerMng.SICallbackResult CalibrationProgressHandler(uint percentComplete)
		{
			m_progressDialog.Percent = percentComplete;
			Application.DoEvents();
			if (m_progressDialog.Canceled)
			{
				return ScannerMng.SICallbackResult.CANCEL;
			}
			else
			{
				return ScannerMng.SICallbackResult.CONTINUE;
			}
		}

		/// <summary>
		/// Returns true when the scanner is calibrated, when calibration succeeds, or when the user
		/// declines or skips it, so the scan goes on. Returns false only if the state query or the
		/// calibration itself fails.
		/// </summary>
		private bool CheckForCalibration()
		{
			ScannerMng.SICalibrationState calibrationState = ScannerMng.SICalibrationState.CALIBRATED;
			ScannerMng.SIResult result;

			result = m_scanner.SI_IsCalibrated(ref calibrationState);
			if (result == ScannerMng.SIResult.SIR_SUCCESS)
			{
				if (calibrationState == ScannerMng.SICalibrationState.NOT_CALIBRATED)
				{
					DialogResult dialogResult = MessageBox.Show("The scanner is not calibrated.\nDo you want to calibrate now?",
						"ScanToFile", MessageBoxButtons.YesNo, MessageBoxIcon.Warning);
					if (dialogResult == DialogResult.Yes)
					{
						if (!ConfirmPaper("Please insert the calibration paper and press OK.\nPress Cancel to skip calibration."))
						{
							return true;
						}
						m_progressDialog = new ProgressDialog();
						m_progressDialog.Text = "Calibrating...";
						m_progressDialog.Show();
						Application.DoEvents();
						result = m_scanner.SI_Calibrate(ScannerMng.SICalibrationTarget.SI_CT_DEFAULT,
							new ScannerMng.ProgressCallbackDelegate(CalibrationProgressHandler));
						m_progressDialog.Close();
						m_progressDialog = null;
						if (result == ScannerMng.SIResult.SIR_SUCCESS)
						{
							MessageBox.Show("Calibration was successful.", "ScanToFile");
						}
						else
						{
							string errText = "";
							m_scanner.SI_GetLastErrorText(ref errText);
							MessageBox.Show(errText, "ScanToFile", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

							return false;
						}
					}
				}
			}
			else
			{
				return false;
			}

			return true;
		}

		private bool ConfirmPaper(string message)
		{
			// Starts as PAPER_OUT and is queried again after each OK, so the prompt repeats until
			// the scanner reports another status; Cancel returns false.
			ScannerMng.SIPaperStatus paperStatus = ScannerMng.SIPaperStatus.SI_PS_PAPER_OUT;
			m_scanner.SI_GetPaperStatus(ref paperStatus);
			while (paperStatus == ScannerMng.SIPaperStatus.SI_PS_PAPER_OUT)
			{
				DialogResult dialogResult = MessageBox.Show(message,
					"ScanToFile", MessageBoxButtons.OKCancel);
				if (dialogResult == DialogResult.Cancel)
				{
					return false;
				}
				m_scanner.SI_GetPaperStatus(ref paperStatus);
			}
			return true;
		}

		/// <summary>
		/// Pushes the UI choices into the scanner: mode and resolution from the combo boxes, width
		/// and length reset to the scanner's defaults, and BGR channel order. Each property is read
		/// first, so only its current value changes before it is written back.
		/// </summary>
		private void ControlsToProperties()
		{
			ScannerMng.SIProperty modeProp = new ScannerMng.SIProperty();
			modeProp.propertyID = ScannerMng.SIProperty.SIP_SCAN_MODE;
			m_scanner.SI_GetProperty(modeProp);

			// Expects a selected mode; a string matching none of the three constants leaves the
			// scanner's mode as read.
			string modeText = (string)scanModeComboBox.SelectedItem;
			if (modeText.Equals(m_blackAndWhiteText))
			{
				modeProp.list.current.iVal = ScannerMng.SIProperty.SI_SCANMODE_BW;
			}
			else if (modeText.Equals(m_grayText))
			{
				modeProp.list.current.iVal = ScannerMng.SIProperty.SI_SCANMODE_GRAY;
			}
			else if (modeText.Equals(m_colorText))
			{
				modeProp.list.current.iVal = ScannerMng.SIProperty.SI_SCANMODE_RGB;
			}
			m_scanner.SI_SetProperty(modeProp);

			ScannerMng.SIProperty resolProp = modeProp;
			resolProp.propertyID = ScannerMng.SIProperty.SIP_XRESOLUTION;
			m_scanner.SI_GetProperty(resolProp);
			resolProp.list.current.iVal = (int)resolutionComboBox.SelectedItem;
			m_scanner.SI_SetProperty(resolProp);

			ScannerMng.SIProperty widthInPixelsProp = modeProp;
			widthInPixelsProp.propertyID = ScannerMng.SIProperty.SIP_SCAN_WIDTH_IN_PIXELS;
			m_scanner.SI_GetProperty(widthInPixelsProp);
			widthInPixelsProp.range.current.iVal = widthInPixelsProp.range.def.iVal;
			m_scanner.SI_SetProperty(widthInPixelsProp);

			ScannerMng.SIProperty scanLengthInLinesProp = modeProp;
			scanLengthInLinesProp.propertyID = ScannerMng.SIProperty.SIP_SCAN_LENGTH_IN_LINES;
			m_scanner.SI_GetProperty(scanLengthInLinesProp);
			scanLengthInLinesProp.range.current.iVal = scanLengthInLinesProp.range.def.iVal;
			m_scanner.SI_SetProperty(scanLengthInLinesProp);

			ScannerMng.SIProperty channelOrderProp = modeProp;
			channelOrderProp.propertyID = ScannerMng.SIProperty.SIP_CHANNEL_ORDER;
			m_scanner.SI_GetProperty(channelOrderProp);
			// BGR order matches the blue, green, red byte order of 24-bit bitmap pixels, so scan
			// lines go into the file unchanged.
			channelOrderProp.list.current.iVal = ScannerMng.SIProperty.SI_CO_BGR;
			m_scanner.SI_SetProperty(channelOrderProp);
		}


		/// <summary>
		/// Reads the settings back from the scanner after ControlsToProperties, so the bitmap
		/// header describes what the scanner will actually send.
		/// </summary>
		private BitmapFile InitializeBitmapFile()
		{
			BitmapFile retVal = new BitmapFile();

			ScannerMng.SIProperty widthInPixelsProp = new ScannerMng.SIProperty();
			widthInPixelsProp.propertyID = ScannerMng.SIProperty.SIP_SCAN_WIDTH_IN_PIXELS;
			m_scanner.SI_GetProperty(widthInPixelsProp);
			retVal.SetWidth(widthInPixelsProp.range.current.iVal);

			ScannerMng.SIProperty heightInPixelsProp = widthInPixelsProp;
			heightInPixelsProp.propertyID = ScannerMng.SIProperty.SIP_SCAN_LENGTH_IN_LINES;
			m_scanner.SI_GetProperty(heightInPixelsProp);
			// A negative height makes the bitmap top-down, matching the order in which scan lines
			// arrive.
			retVal.SetHeight(-heightInPixelsProp.range.current.iVal);

			ScannerMng.SIProperty bitsPerPixelProp = widthInPixelsProp;
			bitsPerPixelProp.propertyID = ScannerMng.SIProperty.SIP_BITS_PER_PIXEL;
			m_scanner.SI_GetProperty(bitsPerPixelProp);
			retVal.SetBitsPerPixel((ushort)bitsPerPixelProp.single.current.iVal);

			ScannerMng.SIProperty resolutionProp = widthInPixelsProp;
			resolutionProp.propertyID = ScannerMng.SIProperty.SIP_XRESOLUTION;
			m_scanner.SI_GetProperty(resolutionProp);
			retVal.SetResolution((ushort)resolutionProp.list.current.iVal);

			return retVal;
		}

		/// <summary>
		/// Spreads numberOfLines tightly packed lines of bytesPerLine bytes out to
		/// four-byte-aligned strides inside the same buffer, which must be large enough for the
		/// aligned size. Work goes from the last line to the first, so no line is overwritten
		/// before it has been moved. Returns the aligned byte count; with zero lines nothing moves
		/// and 0 is returned.
		/// </summary>
		private int AlignInPlace(ref byte[] buffer, int numberOfLines, int bytesPerLine)
		{
			if (bytesPerLine % 4 != 0)
			{
				int alignedBytesPerLine = bytesPerLine + (4 - bytesPerLine % 4) % 4;
				int sourceIndex = bytesPerLine * (numberOfLines - 1);
				int targetIndex = alignedBytesPerLine * (numberOfLines - 1);
				while (sourceIndex >= 0)
				{
					System.Array.Copy(buffer, sourceIndex, buffer, targetIndex, bytesPerLine);
					sourceIndex -= bytesPerLine;
					targetIndex -= alignedBytesPerLine;
				}
				return alignedBytesPerLine * numberOfLines;
			}
			else
			{
				return bytesPerLine * numberOfLines;
			}
		}

		private void OnScanButtonClicked(object sender, System.EventArgs e)
		{
			if (!m_scannerReady)
			{
				return;
			}

			// Disabled for the whole scan, so a click processed by DoEvents during calibration
			// cannot start another scan; each return below enables it again.
			ScanButton.Enabled = false;

			// First, if the scanner is not already calibrated, calibrate it now
			if (!CheckForCalibration())
			{
				ScanButton.Enabled = true;
				return;
			}

			// Next, make sure there is paper in the scanner
			if (!ConfirmPaper("Please insert the item to be scanned and press OK.\nPress Cancel to skip the scan."))
			{
				ScanButton.Enabled = true;
				return;
			}

			ControlsToProperties();
			BitmapFile bmpFile = InitializeBitmapFile();
			try
			{
				bmpFile.Open(m_outFilename);
			}
			catch(Exception ex)
			{
				MessageBox.Show("Error opening the output file:  " +  m_outFilename +
					"\n\n" + ex.ToString(), "ScanToFile");
				ScanButton.Enabled = true;
				return;
			}

			ScannerMng.SIResult result;

			ScannerMng.SIProperty lineWidthInBytesProp = new ScannerMng.SIProperty();
			lineWidthInBytesProp.propertyID = ScannerMng.SIProperty.SIP_LINE_WIDTH_IN_BYTES;
			result = m_scanner.SI_GetProperty(lineWidthInBytesProp);
			int bytesPerLine = lineWidthInBytesProp.single.current.iVal;
			// Stride of one bitmap row: 1276 stays 1276, and 1275 rounds up to 1276. The buffer
			// holds ten aligned lines because each read asks for up to ten.
			int alignedBytesPerLine = bytesPerLine + (4 - bytesPerLine % 4) % 4;
			byte[] buf = new byte[alignedBytesPerLine * 10];

			result = m_scanner.SI_StartScan();

			uint numLinesRead;
			do
			{
				numLinesRead = 0;
				// Lines arrive tightly packed, and AlignInPlace pads them in place before they are
				// written.
				result = m_scanner.SI_ReadImageData(buf, 10, 0, ref numLinesRead);
				AlignInPlace(ref buf, (int)numLinesRead, bytesPerLine);
				// Lines that come with any result other than SIR_SUCCESS are not written.
				if (result == ScannerMng.SIResult.SIR_SUCCESS && numLinesRead > 0)
				{
					bmpFile.Write(buf, numLinesRead * (uint)alignedBytesPerLine);
				}
			}
			while (result == ScannerMng.SIResult.SIR_SUCCESS);

			// SIR_ENDOFDATA ends the loop normally; any other result is shown as an error, and the
			// partial file is still closed and opened.
			if (result != ScannerMng.SIResult.SIR_ENDOFDATA && result != ScannerMng.SIResult.SIR_SUCCESS)
			{
				string errorText = "";
				m_scanner.SI_GetLastErrorText(ref errorText);
				MessageBox.Show(errorText, "ScanToFile");
			}

			// The scan is ended and the paper fed out whatever the read result was.
			result = m_scanner.SI_EndScan();
			m_scanner.SI_FeedPaperOut();

			try
			{
				// Close rewrites the headers with the final sizes; an exception here skips opening
				// the file.
				bmpFile.Close();
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.ToString(), "File Exception");
				ScanButton.Enabled = true;
				return;
			}

			System.Diagnostics.ProcessStartInfo procInfo =
				new System.Diagnostics.ProcessStartInfo(m_outFilename);

			// UseShellExecute with the open verb hands the file to whatever program the shell
			// associates with its extension.
			procInfo.UseShellExecute = true;
			procInfo.Verb = "open";
			System.Diagnostics.Process.Start(procInfo);

			ScanButton.Enabled = true;
		}


		/// <summary>
		/// Scanner shutdown happens in CleanUp, before the base form is disposed.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			CleanUp(disposing);
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			this.scanModeComboBox = new System.Windows.Forms.ComboBox();
			this.resolutionComboBox = new System.Windows.Forms.ComboBox();
			this.ScanButton = new System.Windows.Forms.Button();
			this.scanModeLabel = new System.Windows.Forms.Label();
			this.ResolutionLabel = new System.Windows.Forms.Label();
			this.SuspendLayout();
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
			// resolutionComboBox
			// 
			this.resolutionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.resolutionComboBox.FormattingEnabled = true;
			this.resolutionComboBox.Location = new System.Drawing.Point(103, 81);
			this.resolutionComboBox.Name = "resolutionComboBox";
			this.resolutionComboBox.Size = new System.Drawing.Size(79, 21);
			this.resolutionComboBox.TabIndex = 1;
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
			// scanModeLabel
			// 
			this.scanModeLabel.AutoSize = true;
			this.scanModeLabel.Location = new System.Drawing.Point(12, 43);
			this.scanModeLabel.Name = "scanModeLabel";
			this.scanModeLabel.Size = new System.Drawing.Size(65, 13);
			this.scanModeLabel.TabIndex = 3;
			this.scanModeLabel.Text = "Scan Mode:";
			// 
			// ResolutionLabel
			// 
			this.ResolutionLabel.AutoSize = true;
			this.ResolutionLabel.Location = new System.Drawing.Point(12, 84);
			this.ResolutionLabel.Name = "ResolutionLabel";
			this.ResolutionLabel.Size = new System.Drawing.Size(60, 13);
			this.ResolutionLabel.TabIndex = 4;
			this.ResolutionLabel.Text = "Resolution:";
			// 
			// CSSample
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(226, 220);
			this.Controls.Add(this.ResolutionLabel);
			this.Controls.Add(this.scanModeLabel);
			this.Controls.Add(this.ScanButton);
			this.Controls.Add(this.resolutionComboBox);
			this.Controls.Add(this.scanModeComboBox);
			this.Name = "CSSample";
			this.Text = "CSSample";
			this.ResumeLayout(false);
			this.PerformLayout();

		}
	}
}
