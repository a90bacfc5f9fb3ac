namespace SOLTEDOR.Transponders.Common
{
    /// <summary>
    /// Holds nothing: the dialogs (004) import SOLTEDOR.Transponders.Common, and an empty namespace
    /// is not emitted into the assembly.
    /// </summary>
    internal static class Placeholder
    {
    }
}
