/*
 * Finds configuration problems in two groups and reports them. AnalyseConfigIssues first scans
 * each cached configuration collection for identifiers that occur more than once. It then asks the
 * resource key finder for duplicate keys in XAML and Xamarin resources. Each step scans on a pool
 * thread, then replaces the contents of its public list and sets its flag. Only after both steps
 * does it, by default, publish one ConfigIssuesMessage built from those flags and list counts.
 */
using System.Diagnostics;
using CommunityToolkit.Mvvm.Messaging;
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Messages;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.ReturnValues;

namespace RenreNo.WPF.Services;

public class ConfigIssuesService : IConfigIssuesService
{
  private readonly DevOpsCache _Cache;
  private readonly IDuplicateResourceKeyFinderService _DuplicateResourceKeyFinderService;
  private readonly IMessageService _MessageService;

  /// <summary>
  /// True when either scan in the last analysis found something; both flags stay false until
  /// AnalyseConfigIssues has run at least once.
  /// </summary>
  public bool ConfigHasIssues => HasIdentifierIssues || HasResourceIssues;
  public bool HasIdentifierIssues { get; private set; }
  public bool HasResourceIssues { get; private set; }
  /// <summary>
  /// Each entry stands for one collection with duplicates, not for one duplicated identifier. The
  /// list instance never changes and each analysis only swaps its contents, so anyone holding the
  /// reference sees the new results.
  /// </summary>
  public List<IdentifierDuplicates> IdentifierDuplicates { get; } = [];
  public List<ResourceDuplicates> ResourceDuplicates { get; } = [];

  public ConfigIssuesService(DevOpsCache cache, IDuplicateResourceKeyFinderService duplicateResourceKeyFinderService, IMessageService messageService)
  {
    _Cache = cache;
    _DuplicateResourceKeyFinderService = duplicateResourceKeyFinderService;
    _MessageService = messageService;
  }

  /// <summary>
  /// The two checks run one after the other, not in parallel. Their return values are not read here
  /// because the results are taken from the properties. Passing false refreshes the properties
  /// without notifying listeners.
  /// </summary>
  public async Task AnalyseConfigIssues(bool sendMessage = true)
  {
    await CheckConfigForDuplicateKeys();
    await CheckConfigForResourceDuplicateKeys();
    
    if (sendMessage)
      SendConfigIssuesUpdateMessage();
  }

  private void SendConfigIssuesUpdateMessage()
  {
    var hasIssues = ConfigHasIssues;

    // Counts list entries, not duplicated keys: if XAML has duplicates "a" and "b", Rule has "x"
    // and there are no resource issues, IdentifierDuplicates holds 2 entries and the message
    // carries 2.
    var totalAmountOfIssues = IdentifierDuplicates.Count + ResourceDuplicates.Count;

    var messenger = _MessageService.GetMessenger();
    messenger.Send(new ConfigIssuesMessage(hasIssues, totalAmountOfIssues));
  }

  #region AnalyseDuplicates

  private async Task<OneOf<List<IdentifierDuplicates>, NoDuplicates>> CheckConfigForDuplicateKeys()
    {
      var cache = _Cache;

      var duplicates = new List<IdentifierDuplicates>();

      // The scan runs on a pool thread and writes only into the local list; the public list is
      // touched after the await, so it is not filled piecemeal during the scan.
      await Task.Run(() =>
      {
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.XAML, cache.CachedSchemaXAML);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.Images, cache.CachedImages);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.Rule, cache.CachedRegeln);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.Notification, cache.CachedMeldungen);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.Formulas, cache.CachedFormeln);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.Users, cache.CachedUser);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.Exports, cache.CachedExports);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.Macros, cache.CachedMacros);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.MacroTemplates, cache.CachedMacroVorlagen);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.Mail, cache.CachedMailClients);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.FilterIN, cache.CachedFilterIN);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.XNSystem, cache.CachedXNSystem);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.BasicUDP, cache.CachedBasicUDP);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.CMICGIData, cache.ConfigCGIRead_Collect_Data);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.CMICGINet, cache.ConfigCGIRead_Collect_Net);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.CMIUDPRead, cache.ConfigUDPCMIRead_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.CMIUDPWrite, cache.ConfigUDPCMIWrite_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.KNXNet, cache.ConfigKNXNet_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.KNXData, cache.ConfigKNXDataR_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.KNXData, cache.ConfigKNXDataW_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.BACNetProperty, cache.ConfigBACnetProperty_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.BACNetTransport, cache.ConfigBACnetTransport_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.BACNetServerProperty, cache.ConfigBACnetServerProperty_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.ModbusMaster, cache.ConfigNModBusMaster_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.ModbusSlave, cache.ConfigNModBusSlave_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.REST_API_Classes, cache.ConfigApiClass_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.REST_API_Methods, cache.ConfigApiMethod_Collect);
        EvaluateIdentifierDuplicates(duplicates, DevOpsSaveType.BeckhoffNet, cache.ConfigBeckhoff_Collect);
      });
      
      // Clearing first drops collections that have been fixed since the previous run; without it,
      // stale entries would pile up across analyses.
      IdentifierDuplicates.Clear();
      IdentifierDuplicates.AddRange(duplicates);
      
      HasIdentifierIssues =  duplicates.Count > 0;
      
      return HasIdentifierIssues
        ? duplicates
        : NoDuplicates.Default;
    }

    private async Task<OneOf<List<ResourceDuplicates>, NoDuplicates>> CheckConfigForResourceDuplicateKeys()
    {
      var duplicates = new List<ResourceDuplicates>();

      await Task.Run(() =>
      {
        // A null result from the finder is treated the same as a result without duplicate keys.
        var duplicateXamlKeyResult = _DuplicateResourceKeyFinderService.FindDuplicateXamlKeys();
        if (duplicateXamlKeyResult?.HasDuplicateKeys ?? false)
          duplicates.Add(new ResourceDuplicates(ResourceType.Xaml, duplicateXamlKeyResult.DuplicateKeys));

        var duplicateXamarinKeyResult = _DuplicateResourceKeyFinderService.FindDuplicateXamarinKeys();
        if (duplicateXamarinKeyResult?.HasDuplicateKeys ?? false)
          duplicates.Add(new ResourceDuplicates(ResourceType.Xamarin, duplicateXamarinKeyResult.DuplicateKeys));
      });
      
      ResourceDuplicates.Clear();
      ResourceDuplicates.AddRange(duplicates);

      HasResourceIssues =  duplicates.Count > 0;

      return HasResourceIssues
        ? duplicates
        : NoDuplicates.Default;
    }

    #endregion

    #region Helper methods

    /// <summary>
    /// Adds an entry only when the collection has duplicates; the NoDuplicates branch does nothing.
    /// </summary>
    private static void EvaluateIdentifierDuplicates(List<IdentifierDuplicates> duplicates, DevOpsSaveType saveType, IEnumerable<IDevOpsChangeable> collection)
    {
      var result = CheckForDuplicateKeys(saveType, collection);

      result.Switch(
        x => duplicates.Add(x),
        _ => { });
    }
    
    /// <summary>
    /// Example: identifiers ["A","B","A"] give 2 distinct values against 3 in total, so
    /// FindDuplicateIdentifiers yields ["A"]. Default string equality is case-sensitive, so "a" and
    /// "A" do not count as duplicates. A collection that cannot be snapshotted is reported as
    /// having no duplicates.
    /// </summary>
    private static OneOf<IdentifierDuplicates, NoDuplicates> CheckForDuplicateKeys(DevOpsSaveType saveType, IEnumerable<IDevOpsChangeable> collection)
    {
      var safeElements = TryGetStableSnapshot(collection);
      if (safeElements == null)
        return NoDuplicates.Default;

      var identifiers = GetIdentifiers(safeElements);
      var distinct = GetDistinctIdentifiers(identifiers);

      // Equal counts mean every identifier is unique, so grouping runs only when at least one
      // identifier repeats.
      if (identifiers.Count == distinct.Count)
        return NoDuplicates.Default;

      var duplicateIdentifiers = FindDuplicateIdentifiers(identifiers);

      return new IdentifierDuplicates(saveType, duplicateIdentifiers);
    }

    /// <summary>
    /// ToList enumerates the live collection once. If that throws, the error is traced, the thread
    /// sleeps 10 ms and it tries again. After maxRetries failures (three by default, about 30 ms of
    /// waiting), it returns null instead of throwing. The sleep blocks the calling thread, which
    /// here is the pool thread from Task.Run.
    /// </summary>
    private static List<IDevOpsChangeable>? TryGetStableSnapshot(IEnumerable<IDevOpsChangeable> collection,
      int maxRetries = 3)
    {
      var attempt = 0;

      while (attempt < maxRetries)
        try
        {
          var snapshot = collection.ToList();
          return snapshot;
        }
        catch (Exception ex)
        {
          Trace.TraceError("When trying to create a stable snapshot of a IDevOpsChangeable Enumerable (CheckForDuplicateKeys): " + ex.Message);
          Thread.Sleep(10);
          attempt++;
        }

      return null;
    }

    private static List<string> GetIdentifiers(List<IDevOpsChangeable> elements)
    {
      return elements
        .Select(x => x.GetIdentifier())
        .ToList();
    }

    private static List<string> GetDistinctIdentifiers(List<string> identifiers)
    {
      return identifiers
        .Distinct()
        .ToList();
    }

    /// <summary>
    /// Each repeated identifier is listed once however often it occurs, in order of first
    /// appearance: ["A","A","A","B","B"] yields ["A","B"].
    /// </summary>
    private static List<string> FindDuplicateIdentifiers(List<string> identifiers)
    {
      return identifiers
        .GroupBy(x => x)
        .Where(x => x.Count() > 1)
        .Select(x => x.Key)
        .ToList();
    }

    #endregion
}
