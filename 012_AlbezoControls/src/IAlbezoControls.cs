namespace Albezo.Controls
{
    /// <summary>
    /// Marker of the suite's own server controls (012's and 014's): carries no members.
    /// </summary>
    public interface IAlbezoControls
    {
    }
}
