/*
 * Lists the icons the kit can show, without explicit values, so each member's number is its
 * position: None is 0, AdjustSetValue is 1, and so on. Appending a member keeps existing numbers,
 * but inserting one shifts every later value.
 */
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Remoting;

namespace Ixmetia.DTMKit.Localisation
{
    #region FDTStateIcon

    public enum FDTStateIcon
    {
        /// <summary>
        /// None is 0, which is the default value of an uninitialized FDTStateIcon field.
        /// </summary>
        None,
        AdjustSetValue,
        CommunicationProblems,
        Configuration,
        Connect,
        Connected,
        DeviceFailure,
        DeviceMaintenanceRequired,
        DeviceOffSpecification,
        DeviceOk,
        DeviceSpecificLoginFunction,
        DeviceUnderTest,
        DirectMode,
        DisplayCollectAndArchiveTrendData,
        DisplayMeasuredValues,
        DynamicValue,
        EndConnection,
        ExportDeviceDataToFileDataBase,
        HideTree,
        ImportDeviceDataFromFileDataBase,
        InsecureValue,
        InvalidValue,
        LoadConfigureDiagnosisParameters,
        LoadValuesFromDevice,
        NoConnection,
        StartDeviceCalibrationFunction,
        StartDeviceResetFunction,
        StartDeviceSimulationFunction,
        StoreValuesToDevice,
        ValueEqualToSource,
        ValueIsChangedByUser,
        ValueNotEqualToSource,
        ValuesFromDatabase,
        ValuesFromDevice,
        ValuesFromDeviceWithPassword,
        ValuesWithPassword,
        /// <summary>
        /// From Record onward the members are no longer alphabetical; their values simply follow
        /// declaration order.
        /// </summary>
        Record,
        Play,
        Stop,
        RefreshOn,
        RefreshOff,
        DRASATORLogo,
        Application,
        Wizard,
        TrendButtonRed,
        TrendButtonDarkOrange,
        TrendButtonBlack,
        TrendButtonForestGreen,
        TrendButtonViolet,
        TrendButtonBrown,
        TrendButtonGreen,
        TrendButtonPurple,
        TrendButtonDarkBlue,
        TrendButtonCyan,
        TrendButtonMagenta,
        TrendButtonDarkGoldenrod,
        TrendViewerIcon_Red,
        AlertAcknowledged,
        AlertCleared,
        AlertOccurred,
        TestIcon,
        /// <summary>
        /// TrendButtonLime and the colors after it come after TestIcon, so their values do not
        /// follow the earlier trend button colors.
        /// </summary>
        TrendButtonLime,
        TrendButtonYellow,
        TrendButtonBlue,
        TrendButtonLightGray,
        TrendButtonMaroon,
        TrendButtonPink,
        TrendButtonOlive,
        TrendButtonOrange

    };
    #endregion
}
