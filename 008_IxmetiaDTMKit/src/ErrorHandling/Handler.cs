using System;
using Ixmetia.DTMKit.Trace;

namespace Ixmetia.DTMKit.ErrorHandling
{
    /// <summary>
    /// Central error reporting of the kit: errors go to the error log with their number.
    /// </summary>
    public static class Handler
    {
        public static void Error(ErrorNumber number, string message, Exception ex)
        {
            KitLogger.GetErrorLogger().Error(string.Format("{0} (0x{1:X8}): {2}", number, (int)number, message), ex);
        }

        /// <summary>A broken assumption is logged and thrown.</summary>
        public static void Assert(bool condition, string message)
        {
            if (!condition)
            {
                KitLogger.GetErrorLogger().Error(string.Format("{0}: {1}", ErrorNumber.Assertment, message));
                throw new InvalidOperationException(message);
            }
        }
    }
}
