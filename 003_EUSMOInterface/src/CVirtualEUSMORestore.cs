namespace EUSMOInterface
{
    /// <summary>
    /// Base restore class: the public methods forward to virtual OnXxx hooks that do nothing until
    /// a subclass overrides them.
    /// </summary>
    public class CVirtualEUSMORestore : IEUSMORestroe
    {
        /// <summary>
        /// 是否恢复数据库
        /// </summary>
        public bool IsActionDB
        {
            get { return m_isActionDB; }
            set { m_isActionDB = value; }
        }


        /// <summary>
        /// 要恢复的数据库名称
        /// </summary>
        public string DataBasename
        {
            get { return m_dbname; }
            set { m_dbname = value; }
        }

        private string m_dbname = string.Empty;
        /// <summary>
        /// Defaults to true, so a restore acts on the database unless the caller turns it off.
        /// </summary>
        private bool m_isActionDB = true;
        private bool m_replace; //是否强制替换数据库

        /// <summary>
        /// 报告进度的事件分发器
        /// </summary>
        protected IEUSMOEvent m_event; //报告进度的渠道

        /// <summary>
        /// 是否强行替换现在的数据库
        /// </summary>
        public bool Replace
        {
            get { return m_replace; }
            set { m_replace = value; }
        }        

        /// <summary>
        /// 放弃该数据库恢复动作。该方法在异步线程被调用。
        /// </summary>
        public void Abort()
        {
            // This may be called from another thread while a restore runs, so overrides must not
            // assume they are on the restore thread.
            OnAbort();
        }

        /// <summary>
        /// 放弃该数据库恢复动作。
        /// </summary>
        protected virtual void OnAbort()
        {
        }

        /// <summary>
        /// 数据库恢复。该方法被同局调用，直到中止。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="sourceFileName">备份文件</param>
        /// <param name="nFileNumber">从第几号文件开始恢复</param>
        public void Restore(IEUSMOInstance instance, string sourceFileName, int nFileNumber)
        {
            // The number is passed through unchanged; its range and base are up to the subclass.
            OnRestore(instance, sourceFileName, nFileNumber);
        }
        
        /// <summary>
        /// 恢复指定的备份到新的辅助数据文件中去。恢复后，数据库不能以普通的方式打开。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="sourceFileName">备份文件</param>
        /// <param name="destFolder">逻辑文件，用来恢复的数据文件名+路径</param>
        /// <param name="nFileNumber">从第几号文件开始恢复</param>
        public void Restore(IEUSMOInstance instance, string sourceFileName, 
            string destFolder, int nFileNumber)
        {
            OnRestore(instance, sourceFileName, destFolder,nFileNumber);
        }

        /// <summary>
        /// 数据库恢复。该方法被同局调用，直到中止。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="sourceFileName">备份文件</param>
        /// <param name="nFileNumber">从第几号文件开始恢复</param>
        protected virtual void OnRestore(IEUSMOInstance instance, string sourceFileName, int nFileNumber)
        {
        }
        /// <summary>
        /// 恢复指定的备份到新的辅助数据文件中去。恢复后，数据库不能以普通的方式打开。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="sourceFileName">备份文件</param>
        /// <param name="destFolder">逻辑文件，用来恢复的数据文件名+路径</param>
        /// <param name="nFileNumber">从第几号文件开始恢复</param>
        protected virtual void OnRestore(IEUSMOInstance instance, string sourceFileName,
            string destFolder, int nFileNumber)
        {
        }

        /// <summary>
        /// 获取指定的备份文件的头
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="sourceFileName">备份文件名</param>
        /// <returns></returns>
        public System.Data.DataTable GetBackFileHead(IEUSMOInstance instance, string sourceFileName)
        {
            return OnGetBackFileHead(instance,sourceFileName);
        }

        /// <summary>
        /// 获取指定的备份文件的头
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="sourceFileName">备份文件名</param>
        /// <returns></returns>
        protected virtual System.Data.DataTable OnGetBackFileHead(IEUSMOInstance instance, string sourceFileName)
        {
            // The base class returns null rather than an empty table, so callers must check for
            // null.
            return null;
        }

        /// <summary>
        /// 绑定一个进度的输出渠道
        /// </summary>
        /// <param name="eventAccepeter">渠道</param>
        public void AttachEvent(IEUSMOEvent eventAccepeter)
        {
            m_event = eventAccepeter;
        }
    }
}
