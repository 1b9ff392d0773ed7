// Stands in for DRASATOR.IDTMLib.ProgressBar.IProgressBar, the progress bar interface a communication
// channel may expose; 008_IxmetiaDTMKit only casts the channel to it and calls no member.
namespace DRASATOR.IDTMLib.ProgressBar
{
    public interface IProgressBar
    {
    }
}
