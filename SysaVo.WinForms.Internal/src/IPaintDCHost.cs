namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// Builds the hot spot (tool tip, link) registered for an object being painted.
    /// </summary>
    public interface IPaintDCHost
    {
        IHotSpot BuildHotSpot(object obj);
    }

    /// <summary>
    /// An area of a painted object with its identifier, title (tool tip) and link.
    /// </summary>
    public interface IHotSpot
    {
        string ID { get; }

        string Title { get; }

        ILink Link { get; }
    }
}
