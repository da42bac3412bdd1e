namespace EUSMOInterface
{
    /// <summary>
    /// 恢复模式
    /// </summary>
    public enum RecoverMode
    {
        /// <summary>
        /// Backup and restore code passes these values across the interface, so renaming or
        /// reordering them changes saved or compared values.
        /// </summary>
        FullRecover,
        LogRecover,
        //快速日志恢复
        Simple,
        //不可恢复
        NONERecover
    };
}
