/*
 * Drives the export screen, which writes chosen kinds of DevOps cache data to a folder, encrypted
 * with a password unless the caller skips it. The constructor wraps three plain lists (export
 * kinds, XAML schemas, tags) in sorted collection views. Property-change handlers keep them in
 * step: unticking the XAML kind resets the schema choice, and tag or text filter changes re-filter
 * the schema list. Export asks for a password, exports any hand-picked schemas, then runs the
 * remaining kinds on a worker thread. UpdateXamls must run before schemas or tags can be picked,
 * because it fills those lists from the cache.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Enums;
using SiMon_Common.Models;
using SiMon_Common.Utility;
using RenreNo.WPF.Business;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;

namespace RenreNo.WPF.ViewModels
{
	public partial class ExportViewModel : DevOpsViewModelCacheBase
	{
		#region private properties

		/// <summary>
		/// Every export kind known to ExportHelper. Selection is read from each item's IsSelected
		/// flag at export time.
		/// </summary>
		private readonly List<ExportTypeHelperItem> _ExportHelperItems;
		private readonly InstanceSettings _Settings;
		#endregion

		#region public properties

		[ObservableProperty] private ICollectionView _ExportSelection;

		/// <summary>
		/// Target folder. OpenDirectorySelector only sets it to a folder that existed when picked,
		/// and Export checks it again before writing.
		/// </summary>
		[ObservableProperty] private string _SelectedExportDirectory;
		/// <summary>
		/// Case-insensitive substring matched against each schema's sName. Blank or whitespace
		/// means no text filter.
		/// </summary>
		[ObservableProperty] private string _XamlStringFilter;
		[ObservableProperty] private ICollectionView _Xamls;
		[ObservableProperty] private ICollectionView _Tags;
		[ObservableProperty] private bool _ShowXamlExportOption;
		/// <summary>
		/// When true, schemas are exported with the other kinds and the hand-picked schema list is
		/// ignored.
		/// </summary>
		[ObservableProperty] private bool _ExportAllXamls;
		[ObservableProperty] private bool _HasTags;
		[ObservableProperty] private bool _HasSelectedTags;
		[ObservableProperty] private bool _IsTagFlyoutVisible;
		[ObservableProperty] private string _SelectedTagDisplayString = "";
		[ObservableProperty] private DateTime _LastExportStarted;
		[ObservableProperty] private DateTime _LastExportFinished;
		[ObservableProperty] private bool _HasAnyExportFinished;

		private readonly List<SelectionHelper> _XamlHelperItems = new();
		/// <summary>
		/// Tags found in each schema's bez text, keyed by schema. XamlsFilter reads it; UpdateXamls
		/// rebuilds it.
		/// </summary>
		private readonly Dictionary<clsSchemaXAML, List<string>> _SchemaTags = new();
		private readonly List<TagHelper> _TagHelperItems = new();

		#endregion

		/// <summary>
		/// The three views wrap plain List instances, which raise no change events. That is why
		/// every later add, clear or selection change is followed by an explicit Refresh.
		/// </summary>
		public ExportViewModel(DevOpsCache cache, InstanceSettings settings, IMessageService messageService, ILogger logger)
			: base(cache, messageService, logger)
		{
			_Settings = settings;
			DevOpsType devopsType = settings.DevOpsType;
			_ExportHelperItems = ExportHelper.GetExportHelperItems();
			foreach (ExportTypeHelperItem item in _ExportHelperItems)
			{
				// On a Local DevOps type every kind starts ticked, and schema export defaults to
				// exporting all.
				if (devopsType == DevOpsType.Local)
				{
					item.IsSelected = true;
					if (item.ItemType == DevOpsExportType.XAMLSchemas)
					{
						ShowXamlExportOption = true;
						ExportAllXamls = true;
					}
				}

				// Subscribed after the defaults above are set, so the initial ticks do not run
				// ResetXamlSelection.
				item.PropertyChanged += ExportHelperItem_PropertyChanged;
			}

			ExportSelection = CollectionViewSource.GetDefaultView(_ExportHelperItems);
			ExportSelection.SortDescriptions.Add(new SortDescription(nameof(ExportTypeHelperItem.Title), ListSortDirection.Ascending));

			Xamls = CollectionViewSource.GetDefaultView(_XamlHelperItems);
			Xamls.SortDescriptions.Add(new SortDescription(nameof(SelectionHelper.DisplayIdentifier), ListSortDirection.Ascending));
			Xamls.Filter = XamlsFilter;

			Tags = CollectionViewSource.GetDefaultView(_TagHelperItems);
			Tags.SortDescriptions.Add(new SortDescription(nameof(TagHelper.Tag), ListSortDirection.Ascending));

			PropertyChanged += ExportImportViewModel_PropertyChanged;
		}

		private void ExportImportViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
		{
			switch (e.PropertyName)
			{
				case nameof(XamlStringFilter):
					// The text filter is applied only when the view re-evaluates XamlsFilter, so
					// each edit forces a refresh.
					this.Xamls?.Refresh();
					break;
                default:
                    break;
            }
		}

		/// <summary>
		/// Reacts to any property change on a kind item but only looks at the XAML kind's
		/// IsSelected. Unticking it hides the schema options and clears schema, text and tag
		/// choices.
		/// </summary>
		private void ExportHelperItem_PropertyChanged(object? sender, PropertyChangedEventArgs e)
		{
			if (sender is not ExportTypeHelperItem item) return;

			if (item.ItemType == DevOpsExportType.XAMLSchemas)
			{
				bool xamlSelected = item.IsSelected;
				if (xamlSelected)
				{
					ShowXamlExportOption = true;
				}
				else
				{
					ShowXamlExportOption = false;
					ResetXamlSelection();
				}
			}
		}

		/// <summary>
		/// A schema stays visible only if it passes both checks. Text: no filter is set, or sName
		/// contains the filter. Tags: no tag is selected, or the schema has every selected tag.
		/// Example: tags "pump" and "valve" are selected; a schema tagged only "Pump" is hidden. A
		/// schema with no tags is hidden whenever any tag is selected.
		/// </summary>
		private bool XamlsFilter(object item)
		{
			if (item is not SelectionHelper selection) return false;
			if (selection.Item is not clsSchemaXAML schema) return false;

			List<string> allTags = _TagHelperItems.Where(x => x.IsSelected).Select(x => x.Tag).ToList();
			bool anyTagSelected = allTags.Any();
			bool allTagsValid = false;
			if (anyTagSelected)
			{
				if (_SchemaTags.TryGetValue(schema, out List<string>? tags) && tags != null && tags.Count > 0)
				{
					allTagsValid = true;
					foreach (string tag in allTags)
					{
						if (!tags.Contains(tag, StringComparer.OrdinalIgnoreCase))
						{
							allTagsValid = false;
							break;
						}
					}
				}
			}

			string filter = XamlStringFilter;
			bool filterSet = !string.IsNullOrWhiteSpace(filter);

			bool stringMatching = false;
			if (filterSet)
			{
				string name = schema.sName;
				if (name.Contains(filter, StringComparison.OrdinalIgnoreCase))
					stringMatching = true;
			}

			if (filterSet && !stringMatching)
				return false;

			if (anyTagSelected && !allTagsValid)
				return false;

			return true;
		}

		#region commands

		/// <summary>
		/// Each getter returns a new command object, and every command's can-execute is always
		/// true.
		/// </summary>
		public ICommand SelectAllExportsCommand => new RelayCommand(SelectAllExports, () => true);

		public ICommand DeselectAllExportsCommand => new RelayCommand(DeselectAllExports, () => true);

		public ICommand SelectFilteredXamlsCommand => new RelayCommand(SelectFilteredXamls, () => true);

		public ICommand DeselectAllXamlsCommand => new RelayCommand(DeselectAllXamls, () => true);

		public ICommand OpenTagSelectionFlyoutCommand => new RelayCommand(OpenTagSelectionFlyout, () => true);

		public ICommand DeselectAllTagsCommand => new RelayCommand(DeselectAllTags, () => true);

		public IAsyncRelayCommand ResetSelectionCommand => new AsyncRelayCommand(ResetSelection, () => true);

		public IAsyncRelayCommand OpenDirectorySelectorCommand => new AsyncRelayCommand(OpenDirectorySelector, () => true);

		public IAsyncRelayCommand ExportSelectedItemsCommand => new AsyncRelayCommand(ExportSelectedItems, () => true);

		public IAsyncRelayCommand ExportSelectedItemsWithoutEncryptionCommand => new AsyncRelayCommand(ExportSelectedItemsWithoutEncryption, () => true);

		public IAsyncRelayCommand UpdateXamlsCommand => new AsyncRelayCommand(UpdateXamls, () => true);

		#endregion

		#region command-methods

		private async Task OpenDirectorySelector()
		{
			string? resultPath = await OpenDirectorySelector(true);
			if(resultPath == null || !Directory.Exists(resultPath)) return;
			SelectedExportDirectory = resultPath;
		}

		private async Task ExportSelectedItems()
		{
			await Export(false);
		}

		private async Task ExportSelectedItemsWithoutEncryption()
		{
			await Export(true);
		}

		/// <summary>
		/// Order matters here. ExportSelectedSchemasIfSet runs first because it removes the XAML
		/// kind from itemsToExport. ExportSelectedItems then does not export every schema on top of
		/// the hand-picked ones. With skipEncrytion true, crypter stays null and is passed on as
		/// null.
		/// </summary>
		private async Task Export(bool skipEncrytion = false)
		{
			string? exportPath = SelectedExportDirectory;
			if (string.IsNullOrWhiteSpace(exportPath))
			{
				await _MessageService.SendToastMessage("Please select valid export path first");
				return;
			}

			bool directoryExists = await ExportHelper.CheckIfDirectoryExists(exportPath);
			if (!directoryExists)
			{
				await _MessageService.SendToastMessage("Directory does not exist and could not be created");
				return;
			}

			CryptWithSalt? crypter = null;
			if (!skipEncrytion)
			{
				// A null result means the password prompt was cancelled, so the export stops
				// before anything is written.
				crypter = await CreateCrypt();
				if (crypter == null)
				{
					AddToActivityLog("Could not create crypter", MessagePriority.Error);
					return;
				}
			}

			// Distinct keeps a kind from being exported twice if several items share an ItemType.
			List<DevOpsExportType> itemsToExport = _ExportHelperItems.Where(x => x.IsSelected).Select(x => x.ItemType).Distinct().ToList();

			LastExportStarted = DateTime.Now;
			AddToActivityLog($"Starting export to location: '{exportPath}'");

			await ExportSelectedSchemasIfSet(exportPath, itemsToExport, crypter);

			await ExportSelectedItems(exportPath, itemsToExport, crypter);
			HasAnyExportFinished = true;
			LastExportFinished = DateTime.Now;

			AddToActivityLog($"Finished export to location: '{exportPath}'", MessagePriority.Success);
            await ShowToast($"Export has finished: {exportPath}");
		}

		private async Task<CryptWithSalt?> CreateCrypt()
		{
			// A null return is treated as a cancel. An empty string is still accepted and used as
			// the password.
			string? pw = await GetUserInput("Enter a password to encrypt the export", "Enter password");
			if (pw == null) return null;
			System.Security.SecureString securePW = SecureStrings.ConvertToSecureString(pw);
			// The salt comes from clsCacheBase, so only the password varies between exports.
			return new CryptWithSalt(securePW, clsCacheBase.AES_Salt);
		}

		/// <summary>
		/// Returns without doing anything when all schemas are to be exported or the XAML kind is
		/// not selected. Otherwise it takes the XAML kind out of the caller's list in place, then
		/// exports only the ticked schemas.
		/// </summary>
		private async Task ExportSelectedSchemasIfSet(string exportPath, List<DevOpsExportType>? itemsToExport, CryptWithSalt? crypter, bool sendBusyMessage = true)
		{
			if (itemsToExport == null) return;
			if (ExportAllXamls) return;

			bool anyXamls = itemsToExport.Any(x => x == DevOpsExportType.XAMLSchemas);
			if (!anyXamls) return;

			DevOpsExportType xamlExportItem = itemsToExport.FirstOrDefault(x => x == DevOpsExportType.XAMLSchemas);
			itemsToExport.Remove(xamlExportItem);

			List<clsSchemaXAML>? schemasToExport = _XamlHelperItems.Where(x => x.IsSelected).Select(x => x.Item).OfType<clsSchemaXAML>().ToList();
			if (schemasToExport != null)
			{
				await ExportSelectedSchemas(exportPath, schemasToExport, crypter, sendBusyMessage);
			}
		}

		/// <summary>
		/// Returns quietly for an empty schema list but warns when the folder is missing. The
		/// finally block clears the busy overlay even if the export throws.
		/// </summary>
		private async Task ExportSelectedSchemas(string exportPath, List<clsSchemaXAML>? schemas, CryptWithSalt? crypter, bool sendBusyMessage = true)
		{
			if (schemas == null || schemas.Count == 0) return;
			if (string.IsNullOrWhiteSpace(exportPath) || !Directory.Exists(exportPath))
 			{
				await _MessageService.SendToastMessage("Please select valid export path first");
				return;
			}

			try
			{
				// The busy message is tagged with the cache's identifier. sendBusyMessage lets a
				// caller that shows its own busy state suppress it.
				if(sendBusyMessage) _MessageService.SendBusyMessage(true, "Exporting items", false, _Cache.Identifier);
				await Task.Run(() =>
				{
					ExportHelper.ExportSelectedSchemas(_Cache, exportPath, crypter, schemas);
				});
			}
			finally
			{
				if(sendBusyMessage) _MessageService.SendBusyMessage(false);
			}
		}

		/// <summary>
		/// Protected, so it can also be called from outside this class with its own list of kinds.
		/// </summary>
		protected async Task ExportSelectedItems(string exportPath, List<DevOpsExportType>? exportTypes, CryptWithSalt? crypter, bool sendBusyMessage = true)
		{
			if (exportTypes == null) return;
			if (string.IsNullOrWhiteSpace(exportPath) || !Directory.Exists(exportPath))
			{
				await _MessageService.SendToastMessage("Please select valid export path first");
				return;
			}

			List<DevOpsExportType> itemsToExport = exportTypes;
			if (itemsToExport.Count == 0)
			{
				await _MessageService.SendToastMessage("Nothing to export");
				return;
			}

			try
			{
				if(sendBusyMessage) _MessageService.SendBusyMessage(true, "Exporting items", false, _Cache.Identifier);
				// Progress<T> is created here on the calling thread, so the activity log entries
				// reported from the worker are posted back to that thread's context.
				IProgress<clsDateString> progress = new Progress<clsDateString>(x => AddToActivityLog(x));
				await Task.Run(() =>
				{
					foreach (DevOpsExportType exportType in itemsToExport)
					{
						ExportHelper.Export(_Cache, exportPath, exportType, crypter, progress);
					}

					// Base information is written once, after all selected kinds, inside the same
					// background task.
					ExportHelper.ExportBaseInformation(_Cache, exportPath);
				});
			}
			finally
			{
				if(sendBusyMessage) _MessageService.SendBusyMessage(false);
			}
		}

		/// <summary>
		/// Clears earlier schema and tag choices before rebuilding from the cache's current
		/// schemas. Any selection made before an update is lost.
		/// </summary>
		private async Task UpdateXamls()
		{
			ResetXamlSelection();
			ObservableCollection<clsSchemaXAML> schemas = _Cache.CachedSchemaXAML;

			IEnumerable<SelectionHelper> helperItems = schemas.Select(x => new SelectionHelper(x)
			{
				AdditionalDisplayValue = x.bez ?? ""
			});
			// Distinct comes before ToDictionary because a repeated schema would otherwise throw
			// on a duplicate key.
			Dictionary<clsSchemaXAML, List<string>> schemaTagItems = schemas.Distinct().ToDictionary(x => x, x => TagFinder.FindTags(x.bez));
			Dictionary<string, int> allTags = new();

			_XamlHelperItems.Clear();
			_XamlHelperItems.AddRange(helperItems);

			_SchemaTags.Clear();
			foreach (KeyValuePair<clsSchemaXAML, List<string>> schemaTagItem in schemaTagItems)
			{
				clsSchemaXAML schema = schemaTagItem.Key;
				List<string> tags = schemaTagItem.Value;
				_SchemaTags.Add(schema, tags);
				foreach (string tag in tags)
				{
					// Tags are counted case-insensitively, lowercased here. Example: "Pump" and
					// "pump" on two layouts give one entry "pump" with count 2. The per-schema
					// lists in _SchemaTags keep their original case, so the filter's Contains
					// check compares against them case-insensitively.
					string normalisedTag = tag.ToLower();
					if (allTags.ContainsKey(normalisedTag))
					{
						allTags[normalisedTag]++;
					}
					else
					{
						allTags.Add(normalisedTag, 1);
					}
				}
			}

			// Each distinct lowercased tag becomes one TagHelper carrying its count.
			UpdateTagHelper(allTags);

			Xamls?.Refresh();
			await Task.CompletedTask;
		}

		/// <summary>
		/// Old helpers are unsubscribed before the list is cleared, so discarded items no longer
		/// trigger filter refreshes.
		/// </summary>
		private void UpdateTagHelper(Dictionary<string, int> tags)
		{
			foreach (TagHelper tagHelper in _TagHelperItems)
			{
				tagHelper.PropertyChanged -= TagHelper_PropertyChanged;
			}
			_TagHelperItems.Clear();
			_TagHelperItems.AddRange(tags.Select(x => new TagHelper(x.Key, x.Value)));
			foreach (TagHelper tagHelper in _TagHelperItems)
			{
				tagHelper.PropertyChanged += TagHelper_PropertyChanged;
			}

			HasTags = _TagHelperItems.Any();
			Tags?.Refresh();
		}

		/// <summary>
		/// Any property change on a tag updates the summary text and re-applies the schema filter.
		/// </summary>
		private void TagHelper_PropertyChanged(object? sender, PropertyChangedEventArgs e)
		{
			UpdateTagDisplayString();
			Xamls?.Refresh();
		}

		private void UpdateTagDisplayString()
		{
			IEnumerable<TagHelper> items = _TagHelperItems.Where(x => x.IsSelected);
			string itemsDispayString = "";
			if (items.Any())
			{
				// string.Join uses each TagHelper's ToString, so the summary shows whatever that
				// returns.
				itemsDispayString = string.Join(", ", items);
			}
			SelectedTagDisplayString = itemsDispayString;
		}

		private void SelectAllExports()
		{
			foreach (ExportTypeHelperItem item in _ExportHelperItems)
			{
				item.IsSelected = true;
			}
		}

		private void DeselectAllExports()
		{
			foreach (ExportTypeHelperItem item in _ExportHelperItems)
			{
				item.IsSelected = false;
			}
		}

		private void SelectFilteredXamls()
		{
			// Enumerating the view yields only items that pass the current filter, so hidden
			// schemas keep their selection.
			IEnumerable<SelectionHelper>? xamls = this.Xamls?.Cast<SelectionHelper>();
			if (xamls == null) return;
			foreach (SelectionHelper item in xamls)
			{
				item.IsSelected = true;
			}
			Xamls?.Refresh();
		}

		/// <summary>
		/// Unlike the select command, this one does not refresh the view afterwards.
		/// </summary>
		private void DeselectAllXamls()
		{
			foreach (SelectionHelper item in _XamlHelperItems)
			{
				item.IsSelected = false;
			}
		}

		private void DeselectAllTags()
		{
			foreach (TagHelper item in _TagHelperItems)
			{
				item.IsSelected = false;
			}
			Tags?.Refresh();
		}

		private void OpenTagSelectionFlyout()
		{
			IsTagFlyoutVisible = !IsTagFlyoutVisible;
		}

		private async Task ResetSelection()
		{
			await Task.CompletedTask;
		}

		/// <summary>
		/// Sets ExportAllXamls back to true and clears schema ticks, text filter and tag ticks. The
		/// final Refresh makes the view show the unfiltered list.
		/// </summary>
		private void ResetXamlSelection()
		{
			ExportAllXamls = true;
			foreach (SelectionHelper item in _XamlHelperItems)
			{
				item.IsSelected = false;
			}
			XamlStringFilter = "";

			foreach (TagHelper item in _TagHelperItems)
			{
				item.IsSelected = false;
			}

			Xamls?.Refresh();
		}

		#endregion
	}
}
