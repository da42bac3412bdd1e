namespace EUSMOInterface
{
    /// <summary>
    /// 定义一个虚拟的备份类。
    /// 作用：1 统一规范
    /// 2 定义缺省代码，如进度事件
    /// 实现：
    /// 所有备份参数的变量第一个字母小d
    /// 对方法的调用和属性的读取，均为第一个字母大写
    /// </summary>
    /// 用法：子类继承该类，把 OnBackupDataBase 、OnBackupLog、OnAbort 实现即可，
    /// default 为缺省的备份方法
    public class CVirtualEUSMOBackup : IEUSMOBackup
    {
        /// <summary>
        /// These flags are only stored here; each subclass decides whether its backup honours them.
        /// </summary>
        private bool m_AfterErrorNext;  //after continue
        private bool m_IsCompression; // backup with compress
        private bool m_IsAppendMode; //append mode
        private bool m_IsFullBackup; //is full backup
        private bool m_IsLogTruncation; //is truncate or not
        private bool m_IsErrorNext; //skip error or not
        private string m_databaseName; //备份数据库的名字
        /// <summary>
        /// Stays null until AttachEvent is called, so subclasses must check it before reporting
        /// progress.
        /// </summary>
        protected IEUSMOEvent m_event; //报告进度的渠道

        /// <summary>
        /// 要备份的数据库名称
        /// </summary>
        public string DataBaseName
        {
            get { return m_databaseName; }
            set { m_databaseName = value; }
        }

        /// <summary>
        /// after continue
        /// </summary>
        public bool AfterErrorNext
        {
            get { return m_AfterErrorNext; }
            set { m_AfterErrorNext = value; }
        }

        /// <summary>
        /// backup with compress
        /// </summary>
        public bool IsCompression
        {
            get { return m_IsCompression; }
            set { m_IsCompression = value; }
        }

        /// <summary>
        /// append mode
        /// </summary>
        public bool IsAppendMode
        {
            get { return m_IsAppendMode; }
            set { m_IsAppendMode = value; }
        }

        /// <summary>
        /// is full backup
        /// </summary>
        public bool IsFullBackup
        {
            get { return m_IsFullBackup; }
            set { m_IsFullBackup = value; }
        }

        /// <summary>
        /// is truncate or not
        /// </summary>
        public bool IsLogTruncation
        {
            get { return m_IsLogTruncation; }
            set { m_IsLogTruncation = value; }
        }

        /// <summary>
        /// skip error or not
        /// </summary>
        public bool IsErrorNext
        {
            get { return m_IsErrorNext; }
            set { m_IsErrorNext = value; }
        }

        /// <summary>
        /// 中止，该方法被同步调用（同步执行）
        /// </summary>
        public void Abort()
        {
            // Runs OnAbort on the caller's thread; the base version does nothing, so abort only
            // works in subclasses that override it.
            OnAbort();
        }

        /// <summary>
        /// 中止。由子类重写该方法。
        /// 
        /// </summary>
        protected virtual void OnAbort()
        {
        }

        /// <summary>
        /// 备份指定的数据库。该方法执行后，会创建一个指定名称的备份文件。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="destFileName">备份文件的名字,包含绝对路径</param>
        /// <param name="modeRecover">是否以可恢复的方式备份，即备份后,不能恢复，必须再备份LOG。只对全备有效。ReadWrite Recover，ReadOnly Recover</param>
        public void BackupDataBase(IEUSMOInstance instance, string destFileName,
            RecoverMode modeRecover)
        {
            // The public methods only forward to the virtual hooks, so without an override a
            // backup returns at once, creates no file and raises no progress or error event.
            OnBackupDataBase(instance, destFileName, modeRecover);
        }

       
        /// <summary>
        /// 备份指定的数据库日志。该方法执行后，会创建一个指定名称的备份文件。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="destFileName">备份文件的名字,包含绝对路径</param>
        /// <param name="modeRecover">恢复方式</param>
        public void BackupLog(IEUSMOInstance instance,string destFileName, RecoverMode modeRecover)
        {
           OnBackupLog(instance,destFileName,modeRecover );
        }
        /// <summary>
        /// 备份指定的数据库。该方法执行后，会创建一个指定名称的备份文件。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="destFileName">备份文件的名字,包含绝对路径</param>
        /// <param name="modeRecover">是否以可恢复的方式备份，即备份后,不能恢复，必须再备份LOG。只对全备有效。ReadWrite Recover，ReadOnly Recover</param>
        protected virtual void OnBackupDataBase(IEUSMOInstance instance, string destFileName,
            RecoverMode modeRecover)
        {
        }
        /// <summary>
        /// 备份指定的数据库日志。该方法执行后，会创建一个指定名称的备份文件。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="destFileName">备份文件的名字,包含绝对路径</param>
        /// <param name="modeRecover">恢复方式</param>
        protected virtual void OnBackupLog(IEUSMOInstance instance, string destFileName,
            RecoverMode modeRecover)
        {
        }

        /// <summary>
        /// 绑定一个进度的输出渠道
        /// </summary>
        /// <param name="eventAccepeter">渠道</param>
        public void AttachEvent(IEUSMOEvent eventAccepeter)
        {
            // A later call replaces the earlier channel; passing null stops all reporting.
            m_event = eventAccepeter;
        }
    }
}
