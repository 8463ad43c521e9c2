/*
 * Opens the given location through explorer.exe and reports true when the process starts, or false
 * after writing the exception to debug output.
 */
using System.Diagnostics;

namespace RenreNo.WPF.Business
{
    public static class ProcessStarter
    {
        public static bool TryOpenFileExplorer(string location)
        {
            var psi = new ProcessStartInfo("explorer.exe", location);
            
            try
            {
                Process.Start(psi);
                return true;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex);
            }

            return false;
        }
    }
}
