/*
 * Gives the folder that holds the running assembly.
 */
using System.IO;
using System.Reflection;

namespace MobilePath
{
    public class GetApplicationDirectory
    {
        #region Properties
        public static string GetAppDir
        {
            get
            {
                // Location is the assembly's full file path, and GetDirectoryName strips the file
                // name from it.
                return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            }
        }
        #endregion
    }
}
