/*
 * Logging contract for info and error entries, each in a general and an FDT variant; error entries
 * can carry an exception.
 */
namespace Ixmetia.DTMKit.Engine
{
    public interface ILogging
    {
        void LogFdtInfo(string info);
        void LogInfo(string info);

        void LogError(string errorMessage);
        void LogError(string errorMessage, System.Exception exc);
        void LogFdtError(string errorMessage, System.Exception exc);
        void LogFdtError(string errorMessage);
    }
}
