using System.Data;

namespace EUSMOInterface
{
    /// <summary>
    /// 进行恢复的抽象接口
    /// 属性强制用大写的
    /// </summary>
    public interface IEUSMORestroe
    {
        /// <summary>
        /// 要恢复的数据库名称
        /// </summary>
        string DataBasename { get; set; }

        /// <summary>
        /// 是否强制替换现在的数据库
        /// </summary>
        bool Replace { get; set; }

        /// <summary>
        /// 确定是否恢复数据库
        /// </summary>
        /// 属性出现的时候前缀大写
        bool IsActionDB { get; set; }

        
        /// <summary>
        /// 请求中止
        /// </summary>
        /// 
        /// 方法出现的时候前缀大。
        void Abort();

        /// <summary>
        /// 数据库恢复。该方法被同局调用，直到中止。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="sourceFileName">备份文件</param>
        /// <param name="nFileNumber">从第几号文件开始恢复</param>
        void Restore(IEUSMOInstance instance, string sourceFileName, int nFileNumber);
        
        /// <summary>
        /// 恢复指定的备份到新的辅助数据文件中去。恢复后，数据库不能以普通的方式打开。
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="sourceFileName">备份文件</param>
        /// <param name="destFolder">逻辑文件，用来恢复的数据文件名+路径</param>
        /// <param name="nFileNumber">从第几号文件开始恢复</param>
        void Restore(IEUSMOInstance instance, string sourceFileName, 
            string destFolder, int nFileNumber);

        /// <summary>
        /// 获取指定的备份文件的头
        /// </summary>
        /// <param name="instance">实例</param>
        /// <param name="sourceFileName">备份文件名</param>
        /// <returns></returns>
        DataTable GetBackFileHead(IEUSMOInstance instance, string sourceFileName);

        /// <summary>
        /// 绑定一个事件分发接口
        /// </summary>
        /// <param name="eventAccepeter"></param>
        void AttachEvent(IEUSMOEvent eventAccepeter);
    }
}
