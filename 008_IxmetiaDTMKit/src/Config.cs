namespace Ixmetia.DTMKit
{
    /// <summary>
    /// Name prefixes of the kit's texts (localization keys) and of its embedded icons and images.
    /// </summary>
    public static class Config
    {
        public const string DefaultResource = "DTMKit.";
        public const string DefaultIconResource = "Ixmetia.DTMKit.Resources.Icons.";
        public const string DefaultImageResource = "Ixmetia.DTMKit.Resources.Images.";
    }

    /// <summary>
    /// Base of DTMs with a device description: their kernel's parameter handler is a
    /// DeviceDescription.Parameters, which the kit's parameter window works on.
    /// </summary>
    public abstract class DTMBO : DTMBObase
    {
    }
}
