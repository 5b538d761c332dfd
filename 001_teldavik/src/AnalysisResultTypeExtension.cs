/*
 * Maps an integer to the matching AnalysisResultType member, returning Unknown when the value is
 * not a defined member.
 */
namespace teldavik
{
    public static class AnalysisResultTypeExtension
    {
        public static AnalysisResultType FromInt(this AnalysisResultType type, int value)
        {
            if(System.Enum.IsDefined(typeof(AnalysisResultType), value))
            {
                return (AnalysisResultType)value;
            }

            return AnalysisResultType.Unknown;
        }
    }
}
