/*
 * Contract shared by the local and remote implementations: initialize, run a script, release.
 */
namespace PSExchange
{
    public interface IPSExchange
    {
        long Initialize(string server, string domain, string username, string password);
        DataCollection RunCmd(string cmd, string filter);
        void UnInitialize();
    }
}
