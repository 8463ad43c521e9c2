/*
 * Result marker for a cancelled dialog, with Default holding one shared instance.
 */
namespace SiMon_Common.ReturnValues;

public class Cancelled
{
    public static readonly Cancelled Default = new();

    public Cancelled()
    {
    }
}
