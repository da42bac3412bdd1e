using System.Collections.Generic;

namespace EUSMOInterface
{
    /// <summary>
    /// 自定义的实例
    /// </summary>
    public interface IEUSMOInstance
    {
        /// <summary>
        /// 以WINDOWS用户的名义打开指定的SQL Server实例，注意受SQL SERVER的安全约束
        /// </summary>
        /// <param name="instance">实例名,".\SQLEXPRESS"表示本地SQLEXPERSS实例</param>
        /// <returns>成功标志</returns>
        /// 
        bool LoginWithWindowsUser(string instance);
        /// <summary>
        /// 以DB USER的名义打开指定的实例
        /// </summary>
        /// <param name="instance">实例名,".\SQLEXPRESS"表示本地SQLEXPERSS实例</param>
        /// <param name="strUser">账号</param>
        /// <param name="Password">密码</param>
        /// <returns>成功标志</returns>
        bool LoginWithDBUser(string instance, string strUser, string Password);

        /// <summary>
        /// Returns a wrapper for one database of this instance; behaviour for an unknown name is up
        /// to the implementation.
        /// </summary>
        IEUSMODataBase getDataBase(string dbName);

        /// <summary>
        /// 列出实例下的全部数据库
        /// </summary>
        /// <returns></returns>
        List<string> EnumDataBases();

        /// <summary>
        /// 获取以SMO实现的实例对象
        /// </summary>
        /// <returns>实例对象</returns>
        object GetInstance();

       
        /// <summary>
        /// 用文件直接绑定一个数据库
        /// </summary>
        /// <param name="databaseName">数据库名</param>
        /// <param name="files">数据库下的全部文档</param>
        /// <param name="options">方式</param>
        /// <returns>成功标志  True = 成功  False = 失败</returns>
        bool AttachDataBase(string databaseName, List<string> files, AttachDBOptions options);

        /// <summary>
        /// 删除数据库
        /// </summary>
        /// <param name="databaseName">数据库名</param>
        /// <param name="updateStatistics">强制重建统计</param>
        /// <returns>成功标志  True = 成功  False = 失败</returns>
        bool DeAttachDataBase(string databaseName, bool updateStatistics);

        /// <summary>
        /// 杀死指定数据库上的全部进程未完成的用户进程
        /// </summary>
        /// <param name="databaseName">数据库名</param>
        void KellProcess(string databaseName);


        /// <summary>
        /// 创建空数据库
        /// </summary>
        /// <param name="databaseName">数据库名</param>
        /// <returns>成功标志  True = 成功  False = 失败</returns>
        /// 
        bool CreateDataBase(string databaseName);
        /// <summary>
        /// 删除数据库
        /// </summary>
        /// <param name="databaseName">数据库名</param>
        /// <returns>成功标志  True = 成功  False = 失败</returns>
        bool KillDataBase(string databaseName);
    }
}
