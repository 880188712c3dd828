/*
 * With no arguments, hangs up any open RAS connections; with arguments, waits 300 ms, then starts
 * Profile Switch.exe from this assembly's directory.
 */
using RasHelper;
using MobilePath;

namespace CaltaNia
{
    class Program
    {
        #region Methods
        static void Main(string[] args)
        {
            if (args.Length == 0)
            {
                if (RasHelper.RasHelper.IsConnectionsOpen())RasHelper.RasHelper.CloseAllConnections();
            }
            else
            {
                System.Threading.Thread.Sleep(300);
                System.Diagnostics.Process.Start(GetApplicationDirectory.GetAppDir + @"\Profile Switch.exe", "");
            }
        }
        #endregion
    }
}
