/*
 * Empty marker value that a call can return to report an update.
 */
namespace SiMon_Common.ReturnValues;

public record struct Updated;
