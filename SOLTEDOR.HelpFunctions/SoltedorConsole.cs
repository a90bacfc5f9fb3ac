/*
 * Console output helpers that print a line in a given foreground color and then restore the
 * previous colors.
 */
using System;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public static class SoltedorConsole
    {
        public static void PrintError(string text)
        {
            PrintInColor(text, ConsoleColor.Red);
        }

        public static void PrintSuccess(string text)
        {
            PrintInColor(text, ConsoleColor.Green);
        }

        public static void PrintInColor(string text, ConsoleColor color)
        {
            // Both colors are saved and restored so later output keeps the console's earlier look,
            // even though only the foreground changes here.
            var oldForegroundColor = Console.ForegroundColor;
            var oldBackgroundColor = Console.BackgroundColor;
            Console.ForegroundColor = color;
            Print(text);
            Console.ForegroundColor = oldForegroundColor;
            Console.BackgroundColor = oldBackgroundColor;
        }

        public static void Print(string message)
        {
            Console.WriteLine(message);
        }

        public static void WaitForEnterIfDebug()
        {
        }
    }
}
