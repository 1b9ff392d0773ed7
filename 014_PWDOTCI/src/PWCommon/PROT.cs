/*
 * An enum with three named values, INFO, ERROR and TRACE, which are implicitly 0, 1 and 2.
 */
using System.Windows.Forms;

namespace PWCommon
{
    internal enum PROT
    {
        INFO,
        ERROR,
        TRACE
    }

}
