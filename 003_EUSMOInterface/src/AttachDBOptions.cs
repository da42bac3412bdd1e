/*
 * Lists the options a caller can pass when attaching a database from its files.
 */
namespace EUSMOInterface
{
    public enum AttachDBOptions
    {
        EnableBroker, NewBroker, ErrorBrokerConversations, None, RebuildLog
    };
}
