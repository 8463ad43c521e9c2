/*
 * Record wrapping the UserLoginAttemptMessage that goes with the profile selection.
 */
namespace SiMon_Common.Messages;

public record HostOnlineProfileHasBeenSelectedMessage(UserLoginAttemptMessage LoginAttempt);
