/*
 * Starts the Windows Forms program with visual styles and runs a DownloadFromHotstar form until it
 * closes.
 */
using System;
using System.Windows.Forms;

namespace VideoDownloader
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new DownloadFromHotstar());
        }
    }
}
