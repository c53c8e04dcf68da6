using System;

namespace BeldaTo
{
    internal static class Util
    {
        /// <summary>
        /// Returns the array resized to newLength elements, keeping the elements that fit.
        /// </summary>
        internal static object[] RedimPreserve(object[] values, int newLength)
        {
            Array.Resize(ref values, newLength);
            return values;
        }
    }
}
