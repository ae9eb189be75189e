/*
 * Entry point: it exits with code 1 and no window unless a launch switch is given, matched
 * case-insensitively. Otherwise it runs the form and returns 0 when the form closes.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace CheckForUpgrade
{
    static class Program
    {
        // Started by PostTransDonkey (/fromInstall) and by the add-in (/fromPT) only
        [STAThread]
        static int Main(string[] args)
        {
            if (!args.Any(a => a.Equals("/fromPT", StringComparison.OrdinalIgnoreCase) ||
                               a.Equals("/fromInstall", StringComparison.OrdinalIgnoreCase))) return 1;

            Application.EnableVisualStyles();
            Application.Run(new FormUpgrade(args));
            return 0;
        }
    }
}
