/*
 * Compares doubles with a tolerance: IsZero treats any value whose magnitude is below the constant
 * as zero, and IsInRange checks whether a value lies within range of compareValue on either side.
 */
namespace SiMon_Common.Extensions
{
    public static class DoubleExtensions
    {
        // What is considered zero
        private const double s_DOUBLE_EPSILON = 0.00000000000000222044604925031308084726333618164062;

        public static bool IsZero(this double value)
        {
            return Math.Abs(value) < s_DOUBLE_EPSILON;
        }

        public static bool IsInRange(this double value, double compareValue, double range)
        {
            // Both bounds are inclusive: compareValue 5 with range 0.5 accepts 4.5 through 5.5,
            // while a negative range accepts nothing, not even 5.
            var above = value >= compareValue     && value <= compareValue + range;
            var below = value <= compareValue && value >= compareValue - range;

            return above || below; // Return true if either condition is true
        }
    }
}
