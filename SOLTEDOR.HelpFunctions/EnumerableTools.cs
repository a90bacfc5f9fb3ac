/*
 * Wraps one item, even null, as a single-element sequence.
 */
using System.Collections.Generic;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public static class EnumerableTools
    {
        public static IEnumerable<T> EnumerableFrom<T>(T item)
        {
            return new[] { item };
        }
    }
}
