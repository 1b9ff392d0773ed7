/*
 * Contract for parameter views: check, save (optionally all) and restore, each returning a bool.
 */
namespace Ixmetia.DTMKit.Controls
{
    public interface IParameterView
    {
        bool Check();
        bool Save(bool saveAll);
        bool Restore();
    }
}
