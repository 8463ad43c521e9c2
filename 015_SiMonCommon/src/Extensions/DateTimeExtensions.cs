/*
 * Tells whether a local DateTime lies at most the given span before DateTime.Now; a future time
 * gives a negative difference and so counts as within.
 */
namespace SiMon_Common.Extensions
{
    public static class DateTimeExtensions
    {
        public static bool IsWithin(this DateTime dateTime, TimeSpan timeSpan)
        {
            var now = DateTime.Now;
            return now - dateTime <= timeSpan;
        }
    }
}
