/*
 * Builds a version label from the running assembly's version number, once per process.
 */
namespace ObroTec
{
    using System.Runtime.InteropServices;
    using System.Reflection;
    /// <summary>
    /// 常量定义
    /// </summary>
    [ComVisible(false)]
    public class CConst
    {
        public static readonly string VERSION = string.Format("V.{0} R", Assembly.GetExecutingAssembly().GetName().Version);
    }
}
