/*
 * Immutable password entry plus a remember flag, which defaults to true when it is not given.
 */
namespace SiMon_Common.ReturnValues;

public class PasswordInput
{
    public string Password { get; }
    public bool ShouldRemember { get; }

    public PasswordInput(string password,
                         bool shouldRemember = true)
    {
        Password = password;
        ShouldRemember = shouldRemember;
    }
}
