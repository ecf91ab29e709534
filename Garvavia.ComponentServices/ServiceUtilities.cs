using System.Diagnostics;

namespace Garvavia.ComponentServices
{
    public static class ServiceUtilities
    {
        /// <summary>
        /// Processes in session 0 are taken to be services. Other processes that run in session 0
        /// also return true.
        /// </summary>
        public static bool IsRunningAsService()
        {
            // checking for the session ID would be the most
            // accurate way to check it.
            int sessionID = Process.GetCurrentProcess().SessionId;
            if (sessionID == 0)
            {
                //this is a service
                return true;
            }

            //not a service
            return false;
        }
    }
}
