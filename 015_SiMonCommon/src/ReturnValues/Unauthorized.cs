namespace SiMon_Common.ReturnValues;
/// <summary>
/// Represents low-level info about a request that failed due to an authorization issue.
/// </summary>
/// <param name="Message">A low-level message. Not suitable for displaying directly to the end user.</param>
public record Unauthorized(string Message = "");
