/*
 * Error codes grouped by their upper 16 bits: 0x0001 device description, 0x0002 IO, 0x0003 FDT,
 * 0x0004 assertion. The lower 16 bits number errors within a group; for example, IO_Upload is
 * 0x00020005, which is group 2, item 5, or 131077 in decimal.
 */
namespace Ixmetia.DTMKit.ErrorHandling
{
    #region ErrorNumber
    public enum ErrorNumber
    { 
        /*General Error Section*/
        /*0x00010000 */
        DD_Load                     = 0x00010000,   /*65536 = decimal*/
        DD_LoadType                 = 0x00010001,   /*65537 = decimal*/
        /*0x00020000 */
        IO_Open                     = 0x00020000,   /*131072 = decimal*/
        IO_Close                    = 0x00020001,   /*131073 = decimal*/
        IO_ReadParameter            = 0x00020002,   /*131074 = decimal*/
        IO_WriteParameter           = 0x00020003,   /*131075 = decimal*/
        IO_Download                 = 0x00020004,   /*131076 = decimal*/
        IO_Upload                   = 0x00020005,   /*131077 = decimal*/
        /*0x00030000 */
        FDT_Call                    = 0x00030000,   /*196608 = decimal*/
        FDT_Persist                 = 0x00030001,    /*196609 = decimal*/
        /*0x00040000*/
        Assertment                  = 0x00040000    /*262144 = decimal*/
    }
    #endregion
}
