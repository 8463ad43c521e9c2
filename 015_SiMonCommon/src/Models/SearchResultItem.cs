using CommunityToolkit.Mvvm.ComponentModel;

namespace SiMon_Common.Models;

/// <summary>
/// Base of every entry of a search result list.
/// </summary>
public abstract class SearchResultItem : ObservableObject
{
}

/// <summary>
/// A property of a searched item and its value.
/// </summary>
public record PropertyAndValue(string PropertyName, object? Value);
