
/*
 * Enumerations for message dialogs: button sets, message type, default button, result and status.
 * ResultMessageEnum and MessageDefaultEnum declare the same first seven names in the same order,
 * so those members have equal numeric values.
 */
namespace Ixmetia.DTMKit.XML
{
    #region ResultMessageEnum
    public enum ResultMessageEnum
    {
        buttonAbort,
        buttonRetry,
        buttonIgnore,
        buttonOk,
        buttonCancel,
        buttonYes,
        buttonNo,
        /// <summary>
        /// nobutton (7) has no MessageDefaultEnum counterpart, since that enum ends at buttonNo
        /// (6).
        /// </summary>
        nobutton
    };
    #endregion ResultMessageEnum

    #region MessageDefaultEnum
    public enum MessageDefaultEnum
    {
        buttonAbort,
        buttonRetry,
        buttonIgnore,
        buttonOk,
        buttonCancel,
        buttonYes,
        buttonNo
    };
    #endregion MessageDefaultEnum
    
    #region MessageTypesEnum
    public enum MessageTypesEnum
    {
        messageExclamation,
        messageInformation,
        messageQuestion,
        messageStop
    };
    #endregion MessageTypesEnum

    #region MessageButtonsEnum
    public enum MessageButtonsEnum
    {
        buttonsOk,
        buttonsOkCancel,
        buttonsAbortRetryIgnore,
        buttonsYesNoCancel,
        buttonsYesNo,
        buttonsRetryCancel
    };
    #endregion MessageButtonsEnum

    #region ResultStatusEnum
    public enum ResultStatusEnum
    {
        notSupported,
        denied,
        systemResponse,
        ok
    }
    #endregion ResultStatusEnum

}
