namespace Ixmetia.GUILib
{
    /// <summary>Runs the DTM's menu commands by name.</summary>
    public interface IMenuManager
    {
        bool ExecuteCommandByName(string commandName, object parameter);
    }

    /// <summary>The GUI a parameter control belongs to.</summary>
    public interface IGUI
    {
        IMenuManager MenuManager { get; }
    }

    /// <summary>A view of the GUI; Init hands it the GUI.</summary>
    public interface IGUIView
    {
        void Init(IGUI iGui);
    }
}
