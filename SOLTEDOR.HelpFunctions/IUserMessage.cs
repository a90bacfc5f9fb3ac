namespace SOLTEDOR.HelpFunctions.Tools
{
    /// <summary>
    /// Where a program shows its messages to the user (UserMessageConsole: the console).
    /// </summary>
    public interface IUserMessage
    {
        void Print(string message);
        void PrintError(string message);
    }
}
