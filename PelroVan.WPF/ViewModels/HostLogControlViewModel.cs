#region Using Directives

using PelroVan.WPF.Helper;
using PelroVan.WPF.Views;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;

#endregion Using Directives

namespace PelroVan.WPF.ViewModels
{
	/// <summary>
	/// ViewModel for the HostLogControl component that manages config log messages and configuration.
	/// </summary>
	public partial class HostLogControlViewModel : ObservableObject
	{
		private readonly IDataKonfigPushService _DataKonfigPushService;
		private readonly clsDataKonfig _HostLogToggleDK;
		private readonly clsDataKonfig _HostStartUpLogDK;
		private readonly clsCacheBase _Cache;

		/// <summary>
		/// Occurs when the collection of host log messages changes.
		/// </summary>
		public event EventHandler? CollectionChanged;

		/// <summary>
		/// Initializes a new instance of the <see cref="HostLogControlViewModel"/> class.
		/// </summary>
		/// <param name="cache">The cache containing config log data.</param>
		/// <param name="dataKonfigPushService">The service responsible for pushing config changes.</param>
		public HostLogControlViewModel(clsCacheBase cache, IDataKonfigPushService dataKonfigPushService)
		{
			this._Cache = cache;
			// Seeded straight into the backing field, so no PropertyChanged fires and the cache's
			// own limit is not written back to itself during construction.
			this._EntryLimit = cache.HostLogLimit;
			this._DataKonfigPushService = dataKonfigPushService;

			var logs = cache.HostLogs;
			// The default view is shared by every binding to this collection, so its sort and
			// filter also apply to any other view of the same cache logs.
			this.ConfigLogView = CollectionViewSource.GetDefaultView(logs);
			// Newest first: entries are ordered by Timestamp descending, whatever their insertion
			// order.
			this.ConfigLogView.SortDescriptions.Add(new SortDescription(nameof(clsHostLogMessage.Timestamp), ListSortDirection.Descending));
			this.ConfigLogView.Filter = this.HostLogFilter;

			// Either key may be absent; each missing one leaves its feature flag false and its
			// field null, and the commands and helpers below then do nothing.
			var toggleExists = cache.NewDKCacheDictionary.TryGetValue("xNetPushHostLogs", out clsDataKonfig? toggleDK);
			var startUpExists = cache.NewDKCacheDictionary.TryGetValue("xNetStartUpLog", out clsDataKonfig? startUpDK);

			if (toggleExists && toggleDK is not null)
			{
				this.DoesHostHaveConfigLogFeature = true;
				this._HostLogToggleDK = toggleDK;
				// DoesHostHaveConfigLogFeature and the field must be set first, otherwise
				// GetCurrentConfigLogValue returns false without reading the value.
				this.IsConfigLogEnabled = this.GetCurrentConfigLogValue();
				// CollectionChanged is only forwarded when the host has the toggle key; without
				// it, subscribers to this view model's event never hear of log changes.
				logs.CollectionChanged += this.ConfigLog_CollectionChanged;
			}

			if (startUpExists && startUpDK is not null)
			{
				this.DoesHostHaveStartUpLogFeature = true;
				this._HostStartUpLogDK = startUpDK;
				// Reads the startup log once now, since the PropertyChanged subscription only
				// covers later changes.
				this.UpdateHostStartUpLog();
				startUpDK.PropertyChanged += this.HostStartUpLogDK_PropertyChanged;
			}

			// Subscribed last, so property sets made above during construction do not write the
			// limit to the cache or refresh the view.
			this.PropertyChanged += this.HostLogControlViewModel_PropertyChanged;
		}

		private void HostLogControlViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
		{
			if (string.IsNullOrWhiteSpace(e.PropertyName)) return;

			switch (e.PropertyName)
			{
				case nameof(EntryLimit):
					// Writing back to the cache is what makes a new limit take effect there; the
					// view model itself never trims entries.
					this._Cache.HostLogLimit = this.EntryLimit;
					System.Diagnostics.Trace.WriteLine($"Updated host log limit to {this.EntryLimit} messages");
					break;
				case nameof(FilterString):
					// The filter predicate is only re-run on Refresh, so each change to the text
					// must trigger one.
					this.ConfigLogView?.Refresh();
					break;
			}
		}

		private void HostStartUpLogDK_PropertyChanged(object? sender, PropertyChangedEventArgs e)
		{
			// Any property change of the startup key rereads both text and date, whichever
			// property changed.
			this.UpdateHostStartUpLog();
		}

		private void ConfigLog_CollectionChanged(object? sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			this.OnCollectionChanged(sender, e);
		}

		private void OnCollectionChanged(object? sender, EventArgs e)
		{
			this.CollectionChanged?.Invoke(sender, e);
		}

		#region Command Properties

		/// <summary>
		/// Gets the command to toggle the host config log push feature.
		/// </summary>
		public IAsyncRelayCommand ToggleConfigLogCommand => new AsyncRelayCommand(this.ToggleConfigLog, () => true);

		/// <summary>
		/// Gets the command to update the host startup log.
		/// </summary>
		public IRelayCommand UpdateHostStartUpLogCommand => new RelayCommand(this.UpdateHostStartUpLog, () => true);

		/// <summary>
		/// Gets the command to update the collection view.
		/// </summary>
		public IAsyncRelayCommand UpdateCollectionViewCommand => new AsyncRelayCommand(this.UpdateCollectionView, () => true);

		/// <summary>
		/// Gets the command to clear host log messages.
		/// </summary>
		public IAsyncRelayCommand ClearConfigLogMessagesCommand => new AsyncRelayCommand(this.ClearConfigLogMessages, () => true);

		#endregion Command Properties

		#region Command Runners

		/// <summary>
		/// Flips the host's current value: a last value of 1 pushes 0, anything else pushes 1. The
		/// shown state is set right after the push call, from the pushed value rather than one read
		/// back.
		/// </summary>
		private async Task ToggleConfigLog()
		{
			var dk = this._HostLogToggleDK;
			if (!this.DoesHostHaveConfigLogFeature || dk is null) return;

			var currentValue = dk.get_lastvaluebool(false, 1);
			var newValue = currentValue == 1 ? 0 : 1;

			this._DataKonfigPushService.PushDataKonfigValue(dk, newValue);
			this.IsConfigLogEnabled = newValue == 1;
			await Task.CompletedTask;
		}

		#endregion Command Runners

		#region Command Helpers

		private bool GetCurrentConfigLogValue()
		{
			var dk = this._HostLogToggleDK;
			if (!this.DoesHostHaveConfigLogFeature || dk is null) return false;

			var value = dk.get_lastvaluebool(false, 1);
			return value == 1;
		}

		private void UpdateHostStartUpLog()
		{
			var dk = this._HostStartUpLogDK;
			if (!this.DoesHostHaveStartUpLogFeature || dk is null) return;

			this.HostStartUpLog = dk.get_lastvaluetext(false, 1);
			this.HostStartUpLogDate = dk.get_lastvalueupdate(false, 1);
		}

		private async Task UpdateCollectionView()
		{
			this.ConfigLogView?.Refresh();
			await Task.CompletedTask;
		}

		private async Task ClearConfigLogMessages()
		{
			this._Cache.ClearHostLogMessages();
			await Task.CompletedTask;
		}

		private bool HostLogFilter(object item)
		{
			// An empty or whitespace-only filter shows everything, including non-message items.
			if (string.IsNullOrWhiteSpace(this.FilterString))
				return true;

			if (item is not clsHostLogMessage message) return false;
			var msg = message.Message;

			// Once a filter is set, entries with blank message text are always hidden.
			if (string.IsNullOrWhiteSpace(msg)) return false;
			// Case-insensitive substring match; for example, the filter "err" matches "Config
			// ERROR".
			if (msg.Contains(this.FilterString, StringComparison.InvariantCultureIgnoreCase))
				return true;

			return false;
		}

		#endregion Command Helpers

		#region Observable Properties

		/// <summary>
		/// Gets or sets the collection view for displaying filtered host log messages.
		/// </summary>
		[ObservableProperty]
		private ICollectionView _ConfigLogView;

		/// <summary>
		/// Gets or sets the startup log content from the device.
		/// </summary>
		[ObservableProperty]
		private string _HostStartUpLog = "";

		/// <summary>
		/// Gets or sets the timestamp when the host startup log was last updated.
		/// </summary>
		[ObservableProperty]
		private DateTime _HostStartUpLogDate;

		/// <summary>
		/// Gets or sets a value indicating whether the device supports the config log push feature.
		/// </summary>
		[ObservableProperty]
		private bool _DoesHostHaveConfigLogFeature;

		/// <summary>
		/// Gets or sets a value indicating whether the device supports the host startup logging feature.
		/// </summary>
		[ObservableProperty]
		private bool _DoesHostHaveStartUpLogFeature;

		/// <summary>
		/// Gets or sets a value indicating whether the host config log toggle is currently enabled.
		/// </summary>
		[ObservableProperty]
		private bool _IsConfigLogEnabled;

		/// <summary>
		/// Gets or sets the maximum number of log entries to keep in the collection.
		/// </summary>
		[ObservableProperty]
		private int _EntryLimit;

		/// <summary>
		/// Gets or sets the filter string used to filter the host log messages.
		/// </summary>
		[ObservableProperty]
		private string _FilterString = "";

		/// <summary>
		/// Gets or sets whether the log should automatically scroll to the newest entry.
		/// </summary>
		[ObservableProperty]
		private bool _AlwaysScrollToLatestMessage;

		#endregion Observable Properties
	}
}
