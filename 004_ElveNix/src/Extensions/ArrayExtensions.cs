/*
 * Treats a null array and a zero-length array alike as empty.
 */
namespace ElveNix.Extensions
{
    internal static class ArrayExtensions
    {
        public static bool IsNullOrEmpty<T>(this T[] array)
        {
            return (array == null || array.Length == 0);
        }
    }
}
