/*
 * Lists and hangs up Windows CE RAS connections through coredll.dll. GetAllConnections calls
 * RasEnumConnections with a one-entry buffer and retries once with a larger buffer if the first is
 * too small. It throws on any other error and trims the array to the reported count.
 * CloseAllConnections and IsConnectionsOpen both build on that list.
 */
using System;
using System.Runtime.InteropServices;

namespace RasHelper
{
    class RasHelper
    {
        #region Structures
	      [StructLayout(LayoutKind.Sequential, CharSet=CharSet.Auto)]
	      public struct RASCONN
	      {
	          public int dwSize;
	          public IntPtr hrasconn;
	          /// <summary>
	          /// SizeConst counts characters including the terminating null, so the field holds at
	          /// most RAS_MaxEntryName characters.
	          /// </summary>
	          [MarshalAs(UnmanagedType.ByValTStr, SizeConst = RAS_MaxEntryName + 1)]
	          public string szEntryName;
	      }
        #endregion
        [DllImport("coredll.dll")]
        extern static uint RasHangUp( IntPtr pRasConn );
        #region Constants

        private const int SUCCESS = 0;
        private const int ERROR_NOT_ENOUGH_MEMORY = 8;
        private const int RASBASE = 600;
        private const int ERROR_BUFFER_TOO_SMALL = 603;
        private const int ERROR_INVALID_SIZE = 632;

        private const int RAS_MaxEntryName = 20;
        #endregion

        #region Win CE - Dll Imports

        [DllImport("coredll.dll", CharSet = CharSet.Auto, SetLastError = true)]
        extern static private uint RasEnumConnections(
            [In, Out] RASCONN[] rasconn,
            [In, Out] ref int cb,
            out int connections
        );
        #endregion

        public static RASCONN[] GetAllConnections()
        {
            RASCONN[] conns = new RASCONN[1];

            // RasEnumConnections reads dwSize from the first element to check the structure
            // layout, and a mismatch yields ERROR_INVALID_SIZE.
            conns[0].dwSize = Marshal.SizeOf(typeof(RASCONN));

            // cb is a byte count: on input it is the buffer size, and on return it is the size the
            // call needed or used.
            int cb = conns[0].dwSize;
            int nconn = 0;

            uint result = RasEnumConnections(
                conns,
                ref cb,
                out nconn
            );

            if (result == ERROR_INVALID_SIZE)
            {
                throw new Exception("RAS: RASCONN data structure has invalid format");
            }

            if (result == ERROR_BUFFER_TOO_SMALL)
            {
                if (cb != 0)
                {
                    RASCONN[] first = conns;
                    // Example: with three connections, cb comes back as three structure sizes, so
                    // the new array holds three entries.
                    conns = new RASCONN[cb / Marshal.SizeOf(typeof(RASCONN))];

                    // Copying the first entry carries its dwSize into the new buffer for the
                    // second call.
                    conns[0] = first[0];

                    result = RasEnumConnections(
                        conns,
                        ref cb,
                        out nconn
                    );
                }
            }

            if (result != SUCCESS)
            {
                throw new Exception("RAS returns error: " + result);
            };

            if (nconn > conns.Length)
            {
                throw new Exception("RAS: error retrieving correct connection count");
            }

            // Trimming unused slots lets callers treat Length as the connection count, and zero
            // connections give an empty array.
            if (nconn == 0)
            {
                conns = new RASCONN[0];
            }
            else if (nconn < conns.Length)
            {
                Array.Resize(ref conns, nconn);
            }

            return conns;
        }

        public static void CloseAllConnections()
        {
            RASCONN[] conns = GetAllConnections();

            for (int i = 0; i < conns.Length; i++)
            {
                RasHangUp(conns[i].hrasconn);
            }
        }
        public static bool IsConnectionsOpen()
        {
            RasHelper.RASCONN[] conns = GetAllConnections();
            if (conns.Length > 0)return true;
            else return false;
        }
    }
}
