namespace Ixmetia.ProtocolContract
{
    /// <summary>A high-level protocol command a DTM window may marshal into its GUI thread.</summary>
    public class Command
    {
    }
}
