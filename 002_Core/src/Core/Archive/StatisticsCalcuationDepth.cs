/*
 * Statistics detail levels; General is zero and the others are separate bits.
 */
namespace Core.Archive
{
    public enum StatisticsCalcuationDepth
    {
        General = 0,
        IncludeViews = 1,
        IncludeVersions = 2,
        IncludeSize = 4
    }
}
