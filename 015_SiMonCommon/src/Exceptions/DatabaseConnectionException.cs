/*
 * Exception type that carries only a message, so callers can catch it on its own.
 */
namespace SiMon_Common.Exceptions;

public class DatabaseConnectionException : Exception
{
    public DatabaseConnectionException(string message) : base(message)
    {
            
    }
}
