/*
 * Enumerations for the log period, from daily to annually, and for message severity, from Unknown
 * (0) to Success (4).
 */
namespace wyLog
{
    public enum LogType
    {
        Daily = 0,
        Weekly,
        Monthly,
        Annually
    }

    public enum MsgType
    {
        Unknown = 0,                         // 未知类型
        Information = 1,                     // 关于
        Warning = 2,                         // 警告
        Error = 3,                           // 错误
        Success = 4,
    }
}
