namespace RenreNo.WPF.Interfaces;

/// <summary>
/// A view model that loads its items from the cache.
/// </summary>
public interface ICanLoadItem
{
}
