namespace EUSMOInterface
{
    /// <summary>
    /// Order gives each member its integer value, so add new members only at the end.
    /// </summary>
    public enum AttachDBOptions
    {
        EnableBroker, NewBroker, ErrorBrokerConversations, None, RebuildLog,
        ATTACH_BROKER = EnableBroker, ATTACH_NEWBROKER = NewBroker,
        ATTACH_IGNORE_BROKER = ErrorBrokerConversations, ATTACH_NONE = None,
        ATTACH_REBUILD_LOG = RebuildLog, BuildCLR = ErrorBrokerConversations
    };
}
