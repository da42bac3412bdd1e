/*
 * Holds a file path and the name parts taken from it. Setting Path splits it into extension, file
 * name and bare name. The other setters only overwrite their own field.
 */
using System;

namespace EUSMOInterface
{
    public class CDBFileName
    {
        private string m_FileName = string.Empty;        //文件名，包括格式
        private string m_Path = string.Empty;        //绝对地址
        private string m_ExtName = string.Empty;     //扩展名
        private string m_PreName = string.Empty;      //无格式文件名

        public CDBFileName()
        {           
        }

        public string PreName
        {
            get { return m_PreName; }
            set { m_PreName = value; }
        }
        
        //文件扩展名
        public string ExtName
        {
            get { return m_ExtName; }
            set { m_ExtName = value; }
        }

        //绝对地址
        public string Path
        {
            get { return m_Path; }
            // Parse runs only here, so setting FileName, ExtName or PreName directly can leave
            // them out of step with Path.
            set { m_Path = value;Parse(); }
        }
        //文件名，注意有后缀
        public string FileName
        {
            get { return m_FileName; }
            set { m_FileName = value; }
        }
        //解析文件名
        private void Parse()
        {
            //get ext name
            string[] dotParts = m_Path.Split(".".ToCharArray());
            // For C:\data\db.mdf this gives mdf, the text after the last dot; a path with no dot
            // yields the whole path.
            m_ExtName = dotParts[dotParts.Length - 1];
            //get file name
            string[] pathParts = m_Path.Split("\\".ToCharArray());
            // Splits on backslashes only, so C:\data\db.mdf gives db.mdf.
            m_FileName = pathParts[pathParts.Length - 1];
            //get pre name
            string[] nameParts = m_FileName.Split(".".ToCharArray());
            // Takes the text before the first dot, so a.b.mdf gives a.
            m_PreName = nameParts[0];

        }
    }
}
