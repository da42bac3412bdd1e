/*
 * COM entry point that always builds the local implementation, passes the arguments to it, and
 * keeps it only when it reports 0; RunCmd returns null until such an Initialize succeeds.
 */
using System;
using System.Runtime.InteropServices;

namespace PSExchange
{
    [ComVisible(true)]
    [Guid("57D9B1D8-86A8-4EC3-9447-2AB6027BDF28")]
    public class PS
    {
        IPSExchange psExchange;


        public long Initialize(string server, string domain, string username, string password)
        {
            long lRet = -1;
            psExchange = new LPSExchange();//local exchange server.
           
            if (psExchange != null)
            {
                lRet = psExchange.Initialize(server, domain, username, password);
                // On any non-zero result the instance is dropped, so RunCmd returns null.
                if (0 == lRet)
                    lRet = 0;
                else
                    psExchange = null;

            }

            return lRet;
        }

        public long UnInitialize()
        {
            if (psExchange != null)
            {
                psExchange.UnInitialize();
            }
            // Always returns 0. The instance stays referenced, but its RunCmd then returns null
            // because its runspace was cleared.
            return 0;
        }

        public DataCollection RunCmd(string cmd, string filter)
        {
            if (psExchange != null)
            {
                return psExchange.RunCmd(cmd,filter);
            }
            return null;
        }


    }
}
