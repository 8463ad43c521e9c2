/*
 * Immutable record pairing a Key with an IsOptional flag; instances are compared by value.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.FileBuilder;

public record ForgottenReplacement(string Key, bool IsOptional);
