namespace DrareRio
{
    /// <summary>
    /// Marks the view models that are shown as a whole window of the app.
    /// </summary>
    public interface IShell
    {
    }
}
