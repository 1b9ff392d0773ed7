/*
 * Error severities ordered by value: Warning 0, Error 1, FatalError 2.
 */
namespace Ixmetia.DTMKit
{
    public enum ErrorType
    {
        Warning = 0,
        Error = 1,
        FatalError = 2
    }
}
