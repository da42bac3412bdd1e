namespace EUSMOInterface
{
    /// <summary>
    /// 进行备份操作的抽象接口
    /// </summary>
    public interface IEUSMOBackup
    {
        #region 属性
        /// <summary>
        /// after continue
        /// </summary>
        bool AfterErrorNext { get;set; }
        /// <summary>
        /// backup with compress
        /// </summary>
        bool IsCompression { get; set; }
        /// <summary>
        /// append mode
        /// </summary>
        bool IsAppendMode { get; set; }
        /// <summary>
        /// is full backup
        /// </summary>
        bool IsFullBackup { get; set; }
        /// <summary>
        /// is truncate or not
        /// </summary>
        bool IsLogTruncation { get; set; }
        /// <summary>
        /// skip error or not
        /// </summary>
        bool IsErrorNext { get; set; }
        /// <summary>
        /// 说明要备份的数据库的名字
        /// </summary>
        string DataBaseName { get; set; }
        #endregion

        /// <summary>
        /// 请求中止事件分发
        /// </summary>
        void Abort();
        /// <summary>
        /// 请求开始备份指定的数据库
        /// </summary>
        /// <param name="instance">该数据库所在的实例</param>
        /// <param name="destFileName">目标文件名</param>
        void BackupDataBase(IEUSMOInstance instance, string destFileName,RecoverMode modeRecover);
        /// <summary>
        /// 请求开始备份指定数据库的日志
        /// </summary>
        /// <param name="instance">该数据库所在的实例</param>
        /// <param name="destFileName">目标文件名</param>
        void BackupLog(IEUSMOInstance instance, string destFileName, RecoverMode modeRecover);
        /// <summary>
        /// 绑定一个事件分发接口
        /// </summary>
        /// <param name="eventAccepeter"></param>
        void AttachEvent(IEUSMOEvent eventAccepeter);
    }
}
