#nullable enable


namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// 
/// Resolution that indicates that one of the multiple choices given should be selected
/// 
/// </summary>
/// <param name="ChoiceIndex">The index of the choice that was selected</param>
public sealed record PickChoiceResolution(int ChoiceIndex) : ConflictResolution;
