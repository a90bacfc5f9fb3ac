using System;
using System.Text;

namespace SOLTEDOR.HelpFunctions.Extensions
{
    public static class Extensions
    {
        /// <summary>
        /// Hängt eine Zeile "key: value" an, z.B. für ToString().
        /// </summary>
        public static StringBuilder AddKeyValueLine(this StringBuilder sb, string key, string value)
        {
            return sb.Append(key).Append(": ").AppendLine(value);
        }

        public static void ExceptionIfIsNull<T>(this T value, string paramName)
        {
            if (value == null) throw new ArgumentNullException(paramName);
        }
    }
}
