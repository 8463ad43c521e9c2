/*
 * Replaces a list's items with those of another list, keeping their order.
 */
namespace SiMon_Common.Extensions;

public static class ListExtensions
{
    public static void ReplaceContent<T>(this List<T> ofList, List<T> withList)
    {
        ofList.Clear();
        ofList.AddRange(withList);
    }
}
