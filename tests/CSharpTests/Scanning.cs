/*
 * Provides the test helpers. Answerer closes the program's modal boxes from a timer while the
 * program waits in them, and Reflect reads private fields. Page writes or deletes the image the
 * driver scans, and Bmp rebuilds the expected BMP from the same pixel function. Tests in the
 * assembly run one at a time because they all share one driver, one page file and the output
 * files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CSharpTests
{
    /// <summary>
    /// Answers the program's message boxes, and clicks Cancel in its progress dialog when asked,
    /// from a WinForms timer that runs inside the program's own modal loops.
    /// </summary>
    sealed class Answerer : IDisposable
    {
        /// <summary>
        /// A WinForms timer ticks through the thread's message queue, so it fires every 20 ms even
        /// while the program is blocked in a modal box on that thread.
        /// </summary>
        readonly Timer m_timer = new Timer { Interval = 20 };
        readonly Func<string, DialogResult> m_answer;
        /// <summary>
        /// A box can stay open over several ticks after its DialogResult is set; this set keeps it
        /// from being answered or counted twice.
        /// </summary>
        readonly HashSet<Form> m_answered = new HashSet<Form>();
        public readonly List<string> Messages = new List<string>();
        public bool CancelProgress;
        public int ProgressDialogsSeen;

        public Answerer(Func<string, DialogResult> answer)
        {
            m_answer = answer;
            m_timer.Tick += OnTick;
            m_timer.Start();
        }

        void OnTick(object sender, EventArgs e)
        {
            // Setting DialogResult closes a box, so the open forms are copied before the loop
            // changes them.
            foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
            {
                if (form.GetType().Name == "MessageBoxForm" && m_answered.Add(form))
                {
                    string text = (string)form.GetType().GetField("msgbox_text", Reflect.Private).GetValue(form);
                    Messages.Add(text);
                    form.DialogResult = m_answer(text);
                }
                else if (form.GetType().Name == "ProgressDialog" && m_answered.Add(form))
                {
                    ProgressDialogsSeen++;
                    // The flag is cleared at once, so only the first progress dialog gets Cancel.
                    if (CancelProgress)
                    {
                        CancelProgress = false;
                        form.Controls.OfType<Button>().Single(b => b.Text == "Cancel").PerformClick();
                    }
                }
            }
        }

        public void Dispose()
        {
            m_timer.Dispose();
        }
    }

    static class Reflect
    {
        public const System.Reflection.BindingFlags Private = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;

        public static object Get(object target, string field)
        {
            // GetField gives null for an unknown name, which ends in a NullReferenceException
            // here.
            return target.GetType().GetField(field, Private).GetValue(target);
        }
    }

    /// <summary>
    /// The page in the scanner's feeder: the RGB image that DPORT487_PAGE names, taken as
    /// scanned at 600 dpi.
    /// </summary>
    static class Page
    {
        public const int Width = 10, Height = 6;
        public static readonly string Path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "dport487-test-page.ppm");

        /// <summary>
        /// Runs once, at Page's first use in a test constructor, before any form loads the driver,
        /// so the driver sees the page path.
        /// </summary>
        static Page()
        {
            Environment.SetEnvironmentVariable("DPORT487_PAGE", Path);
        }

        /// <summary>
        /// For x up to 9 and y up to 5, each channel stays within 0 to 255: (9, 5) gives 225, 250,
        /// 40.
        /// </summary>
        public static byte[] Pixel(int x, int y)
        {
            return new byte[] { (byte)(x * 25), (byte)(y * 50), (byte)(255 - x * 20 - y * 7) };
        }

        public static void Insert()
        {
            var pixels = new List<byte>();
            for (int y = 0; y < Height; y++)
                for (int x = 0; x < Width; x++)
                    pixels.AddRange(Pixel(x, y));
            File.WriteAllBytes(Path, System.Text.Encoding.ASCII.GetBytes("P6\n" + Width + " " + Height + "\n255\n").Concat(pixels).ToArray());
        }

        public static void Remove()
        {
            File.Delete(Path);
        }
    }

    /// <summary>
    /// Checks a written BMP against the page scanned at 300 dpi (every 2nd pixel) in a mode.
    /// </summary>
    static class Bmp
    {
        public static void AssertScanOfPage(string file, string mode, int pelsPerMeter)
        {
            int width = Page.Width / 2, height = Page.Height / 2;
            int bits = mode == "B&W" ? 1 : mode == "Gray" ? 8 : 24;
            // Rows round up to whole bytes, then to a multiple of four. For 5 pixels, B&W gives 1
            // byte padded to 4, Gray 5 to 8, and Color 15 to 16.
            int rowBytes = (width * bits + 7) / 8, paddedRowBytes = (rowBytes + 3) / 4 * 4;
            var table = new List<byte>();
            if (bits == 1)
                table.AddRange(new byte[] { 0, 0, 0, 0, 255, 255, 255, 0 });
            if (bits == 8)
                for (int i = 0; i < 256; i++)
                    table.AddRange(new byte[] { (byte)i, (byte)i, (byte)i, 0 });
            // The colour table and pixels follow the 14-byte file header and 40-byte info header:
            // offset 62 for B&W, 1078 for Gray and 54 for Color.
            int offset = 54 + table.Count, imageSize = paddedRowBytes * height;

            var header = new MemoryStream();
            var writer = new BinaryWriter(header);
            writer.Write((ushort)0x4D42); writer.Write(offset + imageSize); writer.Write(0); writer.Write(offset);
            // A negative height marks rows stored top down.
            writer.Write(40); writer.Write(width); writer.Write(-height); writer.Write((ushort)1); writer.Write((ushort)bits);
            writer.Write(0); writer.Write(imageSize); writer.Write(pelsPerMeter); writer.Write(pelsPerMeter); writer.Write(0); writer.Write(0);

            byte[] actual = File.ReadAllBytes(file);
            Assert.Equal(offset + imageSize, actual.Length);
            Assert.Equal(header.ToArray().Concat(table), actual.Take(offset));
            for (int y = 0; y < height; y++)
            {
                var row = new byte[rowBytes];
                for (int x = 0; x < width; x++)
                {
                    byte[] rgb = Page.Pixel(x * 2, y * 2);
                    // Grey uses weights 0.299, 0.587 and 0.114 and rounds by adding 500. Page
                    // pixel (0, 0) is 0, 0, 255, giving 29570 / 1000 = 29, which is below 128, so
                    // its B&W bit is 0.
                    int gray = (299 * rgb[0] + 587 * rgb[1] + 114 * rgb[2] + 500) / 1000;
                    if (bits == 1 && gray >= 128)
                        row[x / 8] |= (byte)(0x80 >> (x % 8));
                    if (bits == 8)
                        row[x] = (byte)gray;
                    if (bits == 24)
                        Array.Copy(new[] { rgb[2], rgb[1], rgb[0] }, 0, row, x * 3, 3);
                }
                Assert.Equal(row, actual.Skip(offset + y * paddedRowBytes).Take(rowBytes));
            }
        }
    }
}
