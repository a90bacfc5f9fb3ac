/*
 * Implements IUserMessage by forwarding normal and error messages unchanged to the matching
 * SoltedorConsole methods.
 */
namespace SOLTEDOR.HelpFunctions.Tools
{
    /// <summary>
    /// Passes user messages on to SoltedorConsole.
    /// </summary>
    public class UserMessageConsole : IUserMessage
    {
        #region IUserMessage Members
        public void Print(string message)
        {
            SoltedorConsole.Print(message);
        }
        public void PrintError(string message)
        {
            SoltedorConsole.PrintError(message);
        }
        #endregion
    }
}
