namespace SiMon_Common.ReturnValues;

public static class ReasonExtensions
{
    /// <summary>
    /// Wraps a reason as a not-added-or-updated value for result unions.
    /// </summary>
    public static NotAddedOrUpdated AsNotAddedOrUpdated(this string reason) => new(reason);

    public static NotRemoved AsNotRemoved(this string reason) => new(reason);
}
