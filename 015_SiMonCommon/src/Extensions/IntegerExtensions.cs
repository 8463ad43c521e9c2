/*
 * Appends an English ordinal suffix to an integer.
 */
namespace SiMon_Common.Extensions;

public static class IntegerExtensions
{
    public static string ToOrdinal(this int value)
    {
        string suffix = "th";
        int lastTwoDigits = value % 100;

        // Endings 11 to 13 keep "th"; otherwise the last digit decides, so 112 gives 112th and 122
        // gives 122nd.
        if (lastTwoDigits is < 11 or > 13)
        {
            suffix = (lastTwoDigits % 10) switch
            {
                1 => "st",
                2 => "nd",
                3 => "rd",
                _ => "th"
            };
        }

        return value + suffix;
    }
}
