/*
 * Returns increasing decimal id strings; the first call returns "2".
 */
namespace IdSequence
{
    internal static class IdGenerator
    {
        internal static string NextId()
        {
            counter++;
            return counter.ToString();
        }

        private static int counter = 1;
    }
}
