/*
 * Runs one set of xUnit tests against each sample form. Every test builds the form, whose
 * constructor opens the driver and fills its lists, then calls private handlers and fields by
 * reflection while an Answerer answers and records the message boxes. Page decides whether paper
 * is in the feeder, and Bmp checks the file that a scan writes. Subclasses give the output
 * filename and resolution, and may override two hooks that release or check the driver library.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The jobs of a sample program, driven through the form's own handlers with the DPORT487
    /// stand-in.
    /// </summary>
    public abstract class ProgramTests<TForm> : IDisposable where TForm : Form, new()
    {
        /// <summary>
        /// Answers are chosen by comparing the recorded text with these, so they must match the
        /// program's boxes exactly.
        /// </summary>
        const string NotCalibrated = "The scanner is not calibrated.\nDo you want to calibrate now?";
        const string InsertItem = "Please insert the item to be scanned and press OK.\nPress Cancel to skip the scan.";

        protected abstract string OutFilename { get; }
        /// <summary>
        /// 300 dots per inch divided by 0.0254 meters per inch is 11811.02, which both subclasses
        /// give as 11811.
        /// </summary>
        protected abstract int PelsPerMeterAt300Dpi { get; }

        /// <summary>
        /// xUnit makes a new instance per test, so every test starts with an empty feeder and no
        /// output file.
        /// </summary>
        protected ProgramTests()
        {
            Page.Remove();
            File.Delete(OutFilename);
        }

        public void Dispose()
        {
            Page.Remove();
        }

        protected static ComboBox Combo(Form form, string name)
        {
            return (ComboBox)Reflect.Get(form, name);
        }

        /// <summary>
        /// Clicks Scan. Its last step, the shell's open of the BMP, fails under Mono by Mono's own
        /// defect; the file is complete before it.
        /// </summary>
        static void Scan(Form form)
        {
            try
            {
                // Invoking the private handler with the form as sender runs the whole scan on the
                // test thread, and the Answerer's timer handles each box it opens.
                typeof(TForm).GetMethod("OnScanButtonClicked", Reflect.Private).Invoke(form, new object[] { form, EventArgs.Empty });
            }
            catch (TargetInvocationException e) when (e.InnerException is Win32Exception)
            {
            }
        }

        /// <summary>
        /// No to the calibration prompt lets scans go on uncalibrated; every other box gets OK.
        /// </summary>
        protected static DialogResult NoCalibration(string text)
        {
            return text == NotCalibrated ? DialogResult.No : DialogResult.OK;
        }

        [Fact]
        public void StartFillsTheListsAndASecondFormShowsTheDriversError()
        {
            using (var answerer = new Answerer(NoCalibration))
            using (var form = new TForm())
            {
                Assert.Equal(new object[] { "B&W", "Gray", "Color" }, Combo(form, "scanModeComboBox").Items.Cast<object>());
                Assert.Equal("Gray", Combo(form, "scanModeComboBox").SelectedItem);
                Assert.Equal(new object[] { 150, 300, 600 }, Combo(form, "resolutionComboBox").Items.Cast<object>());
                Assert.Equal(300, Combo(form, "resolutionComboBox").SelectedItem);
                Assert.Empty(answerer.Messages);

                // The first form still holds the interface, so this open fails, both lists stay
                // empty and the driver's error is shown once.
                using (var second = new TForm())
                {
                    Assert.Empty(Combo(second, "scanModeComboBox").Items);
                    Assert.Empty(Combo(second, "resolutionComboBox").Items);
                    ReleaseFailedStart(second);
                }
                Assert.Equal(new[] { "The interface has already been opened by this application." }, answerer.Messages);
            }
        }

        [Fact]
        public void CancelInTheProgressDialogStopsCalibrationAndYesCalibratesBeforeTheScan()
        {
            Page.Insert();
            using (var answerer = new Answerer(text => text == NotCalibrated ? DialogResult.Yes : DialogResult.OK))
            using (var form = new TForm())
            {
                // Only the first progress dialog is cancelled, because the Answerer then clears
                // this flag.
                answerer.CancelProgress = true;
                Scan(form);
                Assert.Equal(new[] { NotCalibrated, "The user cancelled the current operation." }, answerer.Messages);
                Assert.False(File.Exists(OutFilename));

                answerer.Messages.Clear();
                // Cancelling left the scanner uncalibrated, so the prompt returns. This
                // calibration completes and the scan writes the file, with one progress dialog per
                // attempt.
                Scan(form);
                Assert.Equal(new[] { NotCalibrated, "Calibration was successful." }, answerer.Messages);
                Assert.Equal(2, answerer.ProgressDialogsSeen);
                Assert.True(File.Exists(OutFilename));

                answerer.Messages.Clear();
                // Now calibrated, and with the page still in the feeder, a scan shows no box at
                // all.
                Scan(form);
                Assert.Empty(answerer.Messages);
            }
        }

        [Fact]
        public void ThePaperPromptRepeatsUntilPaperIsInAndCancelSkipsTheScan()
        {
            int prompts = 0;
            // The first insert prompt gets OK with the feeder empty and comes back; the second
            // inserts the page first, so prompts ends at 2.
            Func<string, DialogResult> answer = text =>
            {
                if (text != InsertItem)
                    return NoCalibration(text);
                if (++prompts == 2)
                    Page.Insert();
                return DialogResult.OK;
            };
            // The lambda reads the captured variable on each call, so reassigning answer below
            // changes this same Answerer's replies.
            using (var answerer = new Answerer(text => answer(text)))
            using (var form = new TForm())
            {
                Scan(form);
                Assert.Equal(2, prompts);
                Assert.True(File.Exists(OutFilename));

                File.Delete(OutFilename);
                Page.Remove();
                // Cancel on the insert prompt must skip the scan, write nothing and re-enable the
                // Scan button.
                answer = text => text == InsertItem ? DialogResult.Cancel : NoCalibration(text);
                answerer.Messages.Clear();
                Scan(form);
                Assert.Equal(InsertItem, answerer.Messages.Last());
                Assert.False(File.Exists(OutFilename));
                Assert.True(((Button)Reflect.Get(form, "ScanButton")).Enabled);
            }
        }

        [Fact]
        public void EachModeWritesTheScannedPageAsABmp()
        {
            // One page serves all three scans, since scanning leaves it in the feeder.
            Page.Insert();
            using (var answerer = new Answerer(NoCalibration))
            using (var form = new TForm())
            {
                // Ends on the scanner's own current mode, which the other tests find at start.
                foreach (string mode in new[] { "B&W", "Color", "Gray" })
                {
                    Combo(form, "scanModeComboBox").SelectedItem = mode;
                    Scan(form);
                    Bmp.AssertScanOfPage(OutFilename, mode, PelsPerMeterAt300Dpi);
                }
            }
        }

        [Fact]
        public void ClosingTheFormClosesTheInterface()
        {
            using (var answerer = new Answerer(NoCalibration))
            {
                // Close on a shown modeless form disposes it, and that must close the driver
                // interface.
                var form = new TForm();
                form.Show();
                form.Close();
                Assert.True(form.IsDisposed);
                AssertLibraryFreed();
                // This form fills its three modes without an error box only if the first form
                // closed the interface.
                using (var next = new TForm())
                {
                    Assert.Equal(3, Combo(next, "scanModeComboBox").Items.Count);
                }
                Assert.Empty(answerer.Messages);
            }
        }

        protected virtual void ReleaseFailedStart(Form form)
        {
        }

        protected virtual void AssertLibraryFreed()
        {
        }
    }

    public class CSSamplePITests : ProgramTests<CSSamplePI.CSSamplePI>
    {
        protected override string OutFilename => "CSSamplePI.bmp";
        protected override int PelsPerMeterAt300Dpi => 11811;

        /// <summary>
        /// The stand-in's mode list, as SI_GetProperty hands it out, gets a mode that the program
        /// does not know in place of B&amp;W, before the current Gray.
        /// </summary>
        [Fact]
        public void AModeTheProgramDoesNotKnowShiftsNoSelection()
        {
            // A separate open and close reads the mode list without any form holding the
            // interface; the list points at the driver's own array of mode values.
            var prop = new Scanner.SIProperty { propertyID = Scanner.SIProperty.SIP_SCAN_MODE };
            Scanner.SIScanner.SI_OpenInterface("DocketPORT487");
            Scanner.SIScanner.SI_GetProperty(prop);
            Scanner.SIScanner.SI_CloseInterface();
            // Writes 5 over the first item, so the next form reads it in place of B&W.
            Marshal.WriteInt32(prop.list.items.piVal, 5);
            try
            {
                using (var answerer = new Answerer(NoCalibration))
                using (var form = new CSSamplePI.CSSamplePI())
                {
                    Assert.Equal(new object[] { "Gray", "Color" }, Combo(form, "scanModeComboBox").Items.Cast<object>());
                    Assert.Equal("Gray", Combo(form, "scanModeComboBox").SelectedItem);
                }
            }
            finally
            {
                // The driver keeps handing out the changed array, so B&W is restored even when an
                // assert fails.
                Marshal.WriteInt32(prop.list.items.piVal, Scanner.SIProperty.SI_SCANMODE_BW);
            }
        }
    }

    public class CSSampleTests : ProgramTests<CSSample.CSSample>
    {
        protected override string OutFilename => "CSSample.bmp";
        protected override int PelsPerMeterAt300Dpi => 11811;

        protected override void AssertLibraryFreed()
        {
            // /proc/self/maps lists the files mapped into this process, so the library's path must
            // be gone once the interface is closed.
            Assert.DoesNotContain("/DPORT487.dll", File.ReadAllText("/proc/self/maps"));
        }

        /// <summary>
        /// A form whose open failed keeps its SIScanner, and so the driver library, loaded; the
        /// test frees it so that later tests load the driver afresh.
        /// </summary>
        protected override void ReleaseFailedStart(Form form)
        {
            ((IDisposable)Reflect.Get(form, "m_scanner")).Dispose();
        }

        [Fact]
        public void ADriverThatCannotBeLoadedShowsTheApplicationExceptionsMessage()
        {
            // First throws if no LD_LIBRARY_PATH folder holds the library.
            string driver = Environment.GetEnvironmentVariable("LD_LIBRARY_PATH").Split(':')
                .Select(folder => Path.Combine(folder, "DPORT487.dll")).First(File.Exists);
            // The renamed library cannot be loaded; the finally block moves it back for the other
            // tests.
            File.Move(driver, driver + ".away");
            try
            {
                using (var answerer = new Answerer(NoCalibration))
                using (var form = new CSSample.CSSample())
                {
                    Assert.Equal(new[] { "Unable to load the scanner library DPORT487.dll." }, answerer.Messages);
                    Assert.Empty(Combo(form, "scanModeComboBox").Items);
                }
            }
            finally
            {
                File.Move(driver + ".away", driver);
            }
        }
    }
}
