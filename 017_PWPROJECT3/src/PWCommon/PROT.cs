/*
 * Three named values, INFO, ERROR and TRACE, implicitly numbered 0, 1 and 2.
 */
namespace PWCommon
{
    public enum PROT
    {
        INFO,
        ERROR,
        TRACE
    }
}
