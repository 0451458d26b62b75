/*
 * Runs the CSSample form's message loop on a single-threaded apartment thread.
 */
namespace CSSample
{
    static class Program
    {
        [System.STAThread]
        static void Main()
        {
            System.Windows.Forms.Application.Run(new CSSample());
        }
    }
}
