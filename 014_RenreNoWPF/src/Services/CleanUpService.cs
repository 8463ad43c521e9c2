/*
 * Collects items, calls CleanUp on each once, then forgets them; the set ignores repeat
 * registrations, and items must register again after a clean-up.
 */
using System.Collections.Generic;
using SiMon_Classes;

namespace RenreNo.WPF.Services;

using Interfaces.Services;

public class CleanUpService : ICleanUpService
{
    private readonly HashSet<ICleanUp> _ItemsForCleanUp = [];

    public void RegisterForCleanUp(ICleanUp cleanUpItem)
    {
        _ItemsForCleanUp.Add(cleanUpItem);
    }

    public void CleanUp()
    {
        foreach (var item in _ItemsForCleanUp)
        {
            item.CleanUp();
        }
            
        _ItemsForCleanUp.Clear();
        _ItemsForCleanUp.TrimExcess();
    }
}
