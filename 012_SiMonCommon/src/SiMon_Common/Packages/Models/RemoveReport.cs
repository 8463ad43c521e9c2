/*
 * Groups the items a remove operation removed, the items it left in place, and the items that
 * failed with an error.
 */
namespace SiMon_Common.Packages.Models;

public class RemoveReport<T>
{
    public List<T> Removed { get; } = [];
    public List<NotRemoved<T>> NotRemoved { get; } = [];
    public List<ErrorItem<T>> Errors { get; } = [];
}
