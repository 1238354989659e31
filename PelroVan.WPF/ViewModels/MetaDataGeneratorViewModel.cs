/*
 * Backs a screen for editing a macro template's metadata. A template is loaded through a parser,
 * and its fields and input and output lists are copied into observable properties and into backing
 * lists, which the view shows as collection views sorted by Position. While IsActive is true,
 * changing NumberOfInputDKs or NumberOfOutputDKs grows or shrinks the matching list, and the user
 * must confirm before entries are removed. Generating builds a clsMacroTemplateMetaData from the
 * current values, checks it and serializes it to JSON; applying sends a MetaDataChangedMessage
 * through the dialog service's messenger. Reentry flags keep property changes raised by the code
 * itself from starting the count logic again.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows.Input;
using SiMon_Classes;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces.Services;
using SiMon_Common;
using SiMon_Common.Messages.Async;
using PelroVan.WPF.Extensions;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Newtonsoft.Json;
using OneOf;
using SiMon_Common.Messages;
using SiMon_Common.ReturnValues;
using CommunityToolkit.Mvvm.Messaging;

namespace PelroVan.WPF.ViewModels;

public partial class MetaDataGeneratorViewModel : ObservableObject
{
    /// <summary>
    /// Source of notifications, yes/no requests, value selection dialogs and the messenger used for
    /// toasts and result messages.
    /// </summary>
    private readonly ISimonDialogService _DialogService;
    /// <summary>
    /// Fetched once in the constructor and used only by ApplyMetaDataToTemplate; the other sends
    /// call GetMessenger again.
    /// </summary>
    private readonly IMessenger _DialogMessenger;

    /// <summary>
    /// Provides the schema list checked by GenerateNewSchema and the datakonfig dictionary offered
    /// by AskForInputDataKonfigSelection.
    /// </summary>
    private readonly clsCacheBase _Cache;

    /// <summary>
    /// Reentry flags, each set inside a try and cleared in its finally; _IsCurrentlyResetting also
    /// makes the property-changed handler ignore the count changes that ResetValues makes.
    /// </summary>
    private bool _IsCurrentlyLoading;
    private bool _IsCurrentlyResetting;
    private bool _IsCurrentlyEvaluatingInputs;
    private bool _IsCurrentlyEvaluatingOutputs;

    /// <summary>
    /// Set together with _CurrentParser by LoadTemplate and cleared together by ResetValues;
    /// ApplyMetaDataToTemplate does nothing unless both are non-null.
    /// </summary>
    private clsMacroVorlage? _LoadedTemplate;
    private IMacroTemplateMetaDataParser? _CurrentParser;

    /// <summary>
    /// Backing field for IsActive, whose setter attaches or detaches the count handler.
    /// </summary>
    private bool _IsActive;

    [ObservableProperty] private bool _IsTemplateNameReadOnly;

    [ObservableProperty] private string _TemplateSName = "";

    [ObservableProperty] private string _DisplayHeader = "";

    [ObservableProperty] private string _Description = "";

    [ObservableProperty] private string _DescriptionSchemaName = "";

    [ObservableProperty] private string _TooltipSchemaName = "";

    [ObservableProperty] private string _IOsSchemaName = "";

    [ObservableProperty] private bool _HasResult;
    [ObservableProperty] private bool _HasReplaces;

    [ObservableProperty] private string _ResultText = "";

    [ObservableProperty] private string _ResultTextIndented = "";

    [ObservableProperty] private bool _IsResultTabSelected;

    /// <summary>
    /// Starts at -1, and ResetValues puts it back to -1.
    /// </summary>
    [ObservableProperty] private int _MaxMacroInstances = -1;

    /// <summary>
    /// When the handler is attached, every change runs EvaluateInputDKCount; code that edits the
    /// list sets this to the new list length afterwards, so the evaluation sees equal counts and
    /// returns at once.
    /// </summary>
    [ObservableProperty] private int _NumberOfInputDKs;

    [ObservableProperty] private int _NumberOfOutputDKs;

    /// <summary>
    /// Views over the plain backing lists; List&lt;T&gt; raises no change notifications, so each
    /// change to a list is followed by Refresh to update the view and reapply the Position sort.
    /// </summary>
    [ObservableProperty] private ICollectionView _InputDKCollection;
    [ObservableProperty] private ICollectionView _OutputDKCollection;

    /// <summary>
    /// View over _ReplaceItems, whose keys are the distinct input placeholders and whose values
    /// start empty.
    /// </summary>
    [ObservableProperty] private ICollectionView _Replaces;

    private readonly List<clsIODKMetaData> _InputDKItems = [];
    private readonly List<clsIODKMetaData> _OutputDKItems = [];
    private readonly Dictionary<string, string> _ReplaceItems = [];

    [ObservableProperty] private bool _IsFlyoutOpen;

    [ObservableProperty] private clsMetaDataBase? _CurrentFlyoutItem;

    [ObservableProperty] private bool _UpdatePlaceholderOnGenerateResult = true;
    [ObservableProperty] private bool _SaveTemplateWhenPressingApply = true;

    [ObservableProperty] private bool _IsTemplateLoaded;

    [ObservableProperty] private bool _IsNavigationOpen = true;

    [ObservableProperty] private bool _IsToastVisible;

    [ObservableProperty] private string _ToastMessage = "";


    /// <summary>
    /// All three views are created and sorted here, so the later Refresh calls never act on null
    /// views.
    /// </summary>
    public MetaDataGeneratorViewModel(clsCacheBase cache, ISimonDialogService dialogService)
    {
        _Cache = cache;
        _DialogService = dialogService;

        _DialogMessenger = dialogService.GetMessenger();

        InputDKCollection = CollectionViewSource.GetDefaultView(_InputDKItems);
        InputDKCollection.SortDescriptions.Add(new SortDescription(nameof(clsIODKMetaData.Position), ListSortDirection.Ascending));

        OutputDKCollection = CollectionViewSource.GetDefaultView(_OutputDKItems);
        OutputDKCollection.SortDescriptions.Add(new SortDescription(nameof(clsIODKMetaData.Position), ListSortDirection.Ascending));

        Replaces = CollectionViewSource.GetDefaultView(_ReplaceItems);
    }

    /// <summary>
    /// Reacts only to the two count properties; every other property change falls through the
    /// switch.
    /// </summary>
    private async void MetaDataGeneratorViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        //do not evaluate if currently resetting values
        if (_IsCurrentlyResetting) return;


        switch (e.PropertyName)
        {
            case nameof(NumberOfInputDKs):
                await EvaluateInputDKCount();
                break;
            case nameof(NumberOfOutputDKs):
                await EvaluateOutputDKCount();
                break;
        }
    }


    #region Commands

    /// <summary>
    /// Each getter builds a new command on every access, and none of the can-execute checks ever
    /// return false.
    /// </summary>
    public ICommand LoadTemplateCommand => new RelayCommand<clsMacroVorlage>((clsMacroVorlage? item) => LoadTemplate(item), (_) => true);

    public ICommand RemoveInputDKCommand => new RelayCommand<clsIODKMetaData>((clsIODKMetaData? item) => RemoveInputDK(item), (_) => true);

    public ICommand RemoveOutputDKCommand => new RelayCommand<clsIODKMetaData>((clsIODKMetaData? item) => RemoveOutputDK(item), (_) => true);

    public IAsyncRelayCommand GenerateMetaDataStringCommand => new AsyncRelayCommand(GenerateMetaDataString, () => true);

    public ICommand CopyToClipboardCommand => new RelayCommand(CopyToClipboard, () => true);

    public ICommand ResetValuesCommand => new RelayCommand(ResetValues, () => true);

    public ICommand UpdateReplaceItemsCommand => new RelayCommand(UpdateReplaceItems, () => true);

    public ICommand ToggleNavigationOpenCommand => new RelayCommand(ToggleNavigationOpen, () => true);

    public ICommand RefreshCollectionCommand => new RelayCommand<clsIODKMetaData>((clsIODKMetaData? item) => RefreshCollection(item!), (_) => true);

    public IAsyncRelayCommand OpenFlyoutCommand => new AsyncRelayCommand<clsMetaDataBase>(OpenFlyout, (_) => true);

    public IAsyncRelayCommand CloseFlyoutCommand => new AsyncRelayCommand(CloseFlyout, () => true);

    public IAsyncRelayCommand ApplyMetaDataToTemplateCommand => new AsyncRelayCommand(ApplyMetaDataToTemplate, () => true);


    #endregion

    /// <summary>
    /// Builds a new list on each read from the values and descriptions of DataKonfigTyp.
    /// </summary>
    public List<EnumValueDescription> AvailableDataKonfigTypes => new(modEnumHelper.GetAllValuesAndDescriptions(typeof(clsDataKonfig.DataKonfigTyp)));

    public bool IsActive
    {
        get => _IsActive;
        // Calls OnActivated or OnDeactivated on every assignment, so subscribing and unsubscribing
        // follow the value just written.
        set
        {
            _IsActive = value;
            if (_IsActive)
            {
                OnActivated();
            }
            else
            {
                OnDeactivated();
            }
        }
    }
    public ISimonDialogService DialogService => _DialogService;

    private void OnActivated()
    {
        PropertyChanged += MetaDataGeneratorViewModel_PropertyChanged;
    }

    private void OnDeactivated()
    {
        PropertyChanged -= MetaDataGeneratorViewModel_PropertyChanged;
    }


    /// <summary>
    /// Resets before setting _IsCurrentlyLoading, because ResetValues returns early under its own
    /// flag, not this one. The parser fills metaData by ref, which may stay null;
    /// UpdateMetaDataFields handles that case.
    /// </summary>
    private void LoadTemplate(clsMacroVorlage? item)
    {
        if (item == null) return;

        //prevent reentry since many z names will be updated
        if (_IsCurrentlyLoading) return;


        try
        {
            ResetValues();

            _IsCurrentlyLoading = true;

            var parser = new clsMacroTemplateMetaDataParser(item, true);
            clsMacroTemplateMetaData? metaData = null;

            parser.TryGetFullMetaData(ref metaData);

            IsTemplateNameReadOnly = true;
            _LoadedTemplate = item;
            _CurrentParser = parser;

            IsTemplateLoaded = true;

            UpdateMetaDataFields(item, metaData);

            // A null property name tells WPF bindings that every property changed, so the whole
            // view rereads after the load.
            OnPropertyChanged((string?)null);
        }
        finally
        {
            _IsCurrentlyLoading = false;
        }
    }

    private void UpdateMetaDataFields(clsMacroVorlage item, clsMacroTemplateMetaData? metaData)
    {
        // Without metadata only the three text fields are filled, all from item.sName; the lists
        // stay empty from the reset in LoadTemplate.
        if (metaData == null)
        {
            Trace.WriteLine($"Meta data for loaded template {item.sName} was null");
            TemplateSName = item.sName;
            DisplayHeader = item.sName;
            Description = item.sName;

            return;
        }


        TemplateSName = metaData.SName;
        DisplayHeader = metaData.Header;
        Description = metaData.Description;
        MaxMacroInstances = metaData.MaxMacroInstances;

        DescriptionSchemaName = metaData.DescriptionSchema;
        TooltipSchemaName = metaData.ToolTipSchema;
        IOsSchemaName = metaData.IOSchema;

        _InputDKItems.Clear();
        _InputDKItems.AddRange(metaData.InputDKs);
        // Set after the list is filled: loading three inputs makes the list hold 3 and this
        // property 3, so the handler compares 3 with 3 and neither prompts nor adds items.
        NumberOfInputDKs = _InputDKItems.Count;

        _OutputDKItems.Clear();
        _OutputDKItems.AddRange(metaData.OutputDKs);
        NumberOfOutputDKs = _OutputDKItems.Count;

        // Replacements are not kept from the loaded data; they are rebuilt from input placeholders
        // by UpdateReplaceItems.
        _ReplaceItems.Clear();
        HasReplaces = _ReplaceItems.Count > 0;

        InputDKCollection.Refresh();
        OutputDKCollection.Refresh();
        Replaces.Refresh();
    }

    /// <summary>
    /// The Contains check turns an unknown item into a no-op; the count is updated after the
    /// removal so the handler sees equal counts and shows no delete prompt.
    /// </summary>
    private void RemoveInputDK(clsIODKMetaData? item)
    {
        if (_InputDKItems.Contains(item!))
        {
            _InputDKItems.Remove(item!);
            NumberOfInputDKs = _InputDKItems.Count;
            InputDKCollection.Refresh();
        }
    }

    private void RemoveOutputDK(clsIODKMetaData? item)
    {
        if (_OutputDKItems.Contains(item!))
        {
            _OutputDKItems.Remove(item!);
            NumberOfOutputDKs = _OutputDKItems.Count;
            OutputDKCollection.Refresh();
        }
    }

    /// <summary>
    /// Stops quietly after a failed build, since TryCreateMetaDataFromSetValues has already shown a
    /// toast; otherwise a valid result is serialized and an invalid one is reported with a
    /// notification.
    /// </summary>
    private async Task GenerateMetaDataString()
    {
        if (!TryCreateMetaDataFromSetValues(UpdatePlaceholderOnGenerateResult, out var metadata))
        {
            return;
        }

        var validMetaData = metadata!.IsValidMetaData();
        validMetaData.Switch(
            _ => SetResultText(metadata),
            async (InvalidMetaData invalid) => await ShowInvalidMetaDataNotification(invalid)
        );

        await Task.CompletedTask;
    }

    /// <summary>
    /// Refuses the build when any output's SName is empty or whitespace and names the first such
    /// output in list order by its Position. With outputs at positions 0 and 1 and the second
    /// unnamed, the toast reads "Output position: (1)". Inputs are not checked.
    /// </summary>
    private bool TryCreateMetaDataFromSetValues(bool updatePlaceholder, out clsMacroTemplateMetaData? result)
    {
        if (updatePlaceholder)
        {
            // Runs before the build so the Replaces view matches the current input placeholders.
            UpdateReplaceItems();
        }

        clsMacroTemplateMetaData metadata = new()
        {
            SName = TemplateSName,
            Description = Description,
            Header = DisplayHeader,
            MaxMacroInstances = MaxMacroInstances
        };

        var outputWithoutName = _OutputDKItems.FirstOrDefault(x => string.IsNullOrWhiteSpace(x.SName));
        if (outputWithoutName is not null)
        {
            ShowToast($"Found at least one output without a name. Output position: ({outputWithoutName.Position})");

            result = null;

            return false;
        }

        metadata.InputDKs.AddRange(_InputDKItems);
        metadata.OutputDKs.AddRange(_OutputDKItems);

        metadata.DescriptionSchema = DescriptionSchemaName;
        metadata.ToolTipSchema = TooltipSchemaName;
        metadata.IOSchema = IOsSchemaName;

        result = metadata;

        return true;
    }

    private async Task ShowInvalidMetaDataNotification(InvalidMetaData data)
    {
        // Adds the reason only when the invalid result carries a message; otherwise the text ends
        // at "was invalid".
        var reason = data.HasMessage ? $", reason: {data.InvalidMessage}" : "";

        await _DialogService.SendNotification("Invalid meta data",
            $"Item {data.InvalidItem} was invalid{reason}");
    }

    private void CopyToClipboard()
    {
        // Copies the compact JSON with "'Meta: " in front, not the indented form.
        var copyText = "'Meta: " + ResultText;
        copyText.ToClipboard();
    }

    /// <summary>
    /// The toolkit generates GenerateNewSchemaCommand from this method; the name is trimmed before
    /// checks and stored.
    /// </summary>
    [RelayCommand]
    private void GenerateNewSchema(string sName)
    {
        var stringName = sName.Trim();

        if (string.IsNullOrWhiteSpace(stringName))
        {
            ShowToast("Name not valid");
            return;
        }

        // Compares names with string equality, so a name differing only in letter case counts as
        // new.
        if (_Cache.CachedSchemaXAML.Where(x => x.sName == stringName).Count() > 0)
        {
            ShowToast($"Visu: {stringName} already exists");
            return;
        }

        // The new schema gets the trimmed name as both sName and bez and starts with no unsaved
        // changes.
        var newSchema = new clsSchemaXAML
        {
            sName = stringName,
            bez = stringName,
            HasUnsavedChanges = false
        };

        _Cache.CachedSchemaXAML.Add(newSchema);
        ShowToast($"Successfully added {stringName}");
    }

    /// <summary>
    /// Clears lists, schema names, counts, result and loaded template. Header, description,
    /// template name and IsTemplateNameReadOnly are left as they are.
    /// </summary>
    private void ResetValues()
    {
        if (_IsCurrentlyResetting) return;

        try
        {
            _IsCurrentlyResetting = true;

            _InputDKItems.Clear();
            _OutputDKItems.Clear();
            _ReplaceItems.Clear();

            DescriptionSchemaName = "";
            TooltipSchemaName = "";
            IOsSchemaName = "";

            InputDKCollection.Refresh();
            OutputDKCollection.Refresh();
            Replaces.Refresh();

            // Safe from prompts here: the reset flag makes the handler ignore these zeros even
            // though the lists are already empty.
            NumberOfInputDKs = 0;
            NumberOfOutputDKs = 0;
            MaxMacroInstances = -1;

            HasReplaces = false;
            HasResult = false;

            ResultText = "";
            // Placeholder shown in the indented result view while ResultText stays empty.
            ResultTextIndented = "No result yet";

            _LoadedTemplate = null;
            _CurrentParser = null;

            IsTemplateLoaded = false;
        }
        finally
        {
            _IsCurrentlyResetting = false;
        }
    }

    /// <summary>
    /// Fills the compact text used for copying and the indented text used for display. The result
    /// message is sent only after both serializations succeed. On an exception the indented view
    /// shows the exception text and HasResult is false. Either way the result tab is selected.
    /// </summary>
    private void SetResultText(clsMacroTemplateMetaData metaData)
    {
        try
        {
            ResultText = JsonConvert.SerializeObject(metaData);
            ResultTextIndented = JsonConvert.SerializeObject(metaData, Formatting.Indented);

            HasResult = true;

            SendResultReadyMessage(metaData);
        }
        catch (Exception e)
        {
            ResultTextIndented = e.ToString();
            HasResult = false;
        }

        IsResultTabSelected = true;
    }

    private void SendResultReadyMessage(object result)
    {
        _DialogService.GetMessenger().Send(new ResultReadyMessage(result));
    }

    /// <summary>
    /// With 4 inputs and a new count of 2 the user is asked; Yes removes the last two, No writes 4
    /// back. That write raises PropertyChanged again, but the still-set flag makes the nested call
    /// return at once. Growing from 2 to 5 adds three items without asking.
    /// </summary>
    private async Task EvaluateInputDKCount()
    {
        if (_IsCurrentlyEvaluatingInputs) return;

        try
        {
            _IsCurrentlyEvaluatingInputs = true;


            var currentCount = _InputDKItems.Count;
            var newCountValue = NumberOfInputDKs;

            if (currentCount == newCountValue) return;

            var continueUpdatingCollection = await EvaluateIfCollectionShouldBeUpdated(currentCount, newCountValue);
            if (continueUpdatingCollection)
            {
                UpdateCollectionElementCount(_InputDKItems, IOElementType.Input, newCountValue);
                // The new items are added before UpdateCollectionElementCount first awaits, so
                // this Refresh already sees them.
                InputDKCollection.Refresh();
            }
            else
            {
                NumberOfInputDKs = currentCount;
                await CloseFlyout();
            }
        }
        finally
        {
            _IsCurrentlyEvaluatingInputs = false;
        }
    }


    /// <summary>
    /// Same flow as EvaluateInputDKCount, applied to the output list and its own reentry flag.
    /// </summary>
    private async Task EvaluateOutputDKCount()
    {
        if (_IsCurrentlyEvaluatingOutputs) return;

        try
        {
            _IsCurrentlyEvaluatingOutputs = true;

            var currentCount = _OutputDKItems.Count;

            var newCountValue = NumberOfOutputDKs;

            if (currentCount == newCountValue) return;

            var continueUpdatingCollection = await EvaluateIfCollectionShouldBeUpdated(currentCount, newCountValue);
            if (continueUpdatingCollection)
            {
                UpdateCollectionElementCount(_OutputDKItems, IOElementType.Output, newCountValue);
                OutputDKCollection.Refresh();
            }
            else
            {
                NumberOfOutputDKs = currentCount;
                await CloseFlyout();
            }
        }
        finally
        {
            _IsCurrentlyEvaluatingOutputs = false;
        }
    }

    /// <summary>
    /// Collects the PName of each input, drops nulls and duplicates, and makes each one a key with
    /// an empty value; outputs are not read. Distinct keeps Dictionary.Add from meeting a key
    /// twice: PNames "a", null, "a", "b" give keys "a" and "b". Earlier values are discarded on
    /// every run.
    /// </summary>
    private void UpdateReplaceItems()
    {
        List<string> allPlaceholders = [];

        foreach (var inputItem in _InputDKItems)
        {
            allPlaceholders.Add(inputItem.PName);
        }

        var distinctPlaceholders = allPlaceholders.Where(x => x != null).Distinct().ToList();

        _ReplaceItems.Clear();

        foreach (var placeholder in distinctPlaceholders)
        {
            _ReplaceItems.Add(placeholder, "");
        }

        HasReplaces = distinctPlaceholders.Count > 0;
        Replaces.Refresh();
    }

    private void ToggleNavigationOpen()
    {
        IsNavigationOpen = !IsNavigationOpen;
    }

    private async Task OpenFlyout(clsMetaDataBase? item)
    {
        // Closing first means an open flyout shuts and reopens on the new item.
        await CloseFlyout();
        CurrentFlyoutItem = item;
        IsFlyoutOpen = true;
    }

    private async Task CloseFlyout()
    {
        // Waits 50 ms only when the flyout was open; otherwise it returns without delay.
        if (IsFlyoutOpen)
        {
            IsFlyoutOpen = false;
            await Task.Delay(50);
        }
    }

    /// <summary>
    /// Requires a loaded template and parser. Placeholders are always refreshed here, whatever
    /// UpdatePlaceholderOnGenerateResult says, and the message carries the template, the built
    /// metadata and the save flag.
    /// </summary>
    private async Task ApplyMetaDataToTemplate()
    {
        if (_CurrentParser == null || _LoadedTemplate == null)
        {
            Trace.WriteLine($"Could not apply meta data, because template or parser were null");
            return;
        }

        if (!TryCreateMetaDataFromSetValues(true, out var metadata))
        {
            return;
        }

        _DialogMessenger.Send(new MetaDataChangedMessage(_LoadedTemplate, metadata!, SaveTemplateWhenPressingApply));

        await Task.CompletedTask;
    }

    /// <summary>
    /// Growing or an equal count passes without asking. A negative count is refused without a
    /// dialog, so the caller writes the old count back. Shrinking to zero or more needs
    /// confirmation; confirming zero clears the whole list.
    /// </summary>
    private async Task<bool> EvaluateIfCollectionShouldBeUpdated(int collectionCount, int newCountValue)
    {
        if (newCountValue < collectionCount)
        {
            //user wants to remove something

            if (newCountValue < 0) return false;

            //ask user if really delete
            return await AskForUserItemDeleteConfirmation();
        }

        return true;
    }

    private async Task<bool> AskForUserItemDeleteConfirmation()
    {
        var result = await _DialogService.SendYesNoCancelRequest("Are you sure?", "This will remove some entries. Are you sure?", CommonDefaults.MetaGenEntryDeletionDialogID,
            YesNoCancelDialogButtonFocus.No, true, YesNoCancelDialogResult.Yes, DialogIconKind.Question);

        // A missing dialog result counts as not confirmed, and only Yes confirms.
        if (result == null) return false;

        return result.Result == YesNoCancelDialogResult.Yes;
    }

    /// <summary>
    /// Offers every key of NewDKCacheDictionary and preselects the item's current SName only for
    /// named input items. A cancel returns null; an invalid result or an empty selection also
    /// returns null. Otherwise the dictionary entry for the first selected key is returned.
    /// </summary>
    public async Task<clsDataKonfig?> AskForInputDataKonfigSelection(clsIODKMetaData item)
    {
        if (item == null) return null;

        var selectableDataKonfigs = _Cache.NewDKCacheDictionary.Keys.ToList();

        List<string> preselectedDataKonfigs = [];

        var oldValue = item.SName;

        if (item.IOElementType == IOElementType.Input && !string.IsNullOrWhiteSpace(oldValue))
        {
            preselectedDataKonfigs.Add(oldValue);
        }

        bool wasInvalid = false;
        bool wasCancelled = false;

        List<string>? selectedItems = null;

        var result = await _DialogService.SendValueSelectionRequest(selectableDataKonfigs, preselectedDataKonfigs, false, "Please select one of the datakonfigs", "Select datakonfig");

        result.Switch(
            x =>
            {
                selectedItems = x;
            },
            _ => wasCancelled = true,
            _ => wasInvalid = true);

        if (wasCancelled) return null;

        if (!wasInvalid && selectedItems != null && selectedItems.Count > 0)
        {
            var selectedDKSName = selectedItems[0];

            return _Cache.NewDKCacheDictionary[selectedDKSName];
        }

        return null;
    }

    /// <summary>
    /// A count of zero or below clears the list. Growth places each new item at the current maximum
    /// Position plus one: positions 0, 1 and 5 plus two new items give 6 and 7, and an empty list
    /// starts at 0. Shrinking removes from the end of the list in insertion order, not by Position.
    /// </summary>
    private async void UpdateCollectionElementCount(List<clsIODKMetaData> collection, IOElementType ioType, int newElementCount)
    {
        if (newElementCount <= 0)
        {
            collection.Clear();
            return;
        }

        var currentCount = collection.Count;

        if (currentCount < newElementCount)
        {
            var numberOfNewElements = newElementCount - currentCount;

            for (var i = 0; i < numberOfNewElements; i++)
            {
                var currentMaxPosition = GetMaxPositionValue(collection);

                var resultPosition = currentMaxPosition + 1;

                var newItem = new clsIODKMetaData(ioType)
                {
                    Position = resultPosition
                };

                switch (ioType)
                {
                    case IOElementType.Input:
                        // New inputs start numeric and with the required, trigger and placeholder
                        // flags set and visible, but with no PName, so UpdateReplaceItems skips
                        // them until one is set.
                        newItem.DKType = clsDataKonfig.DataKonfigTyp._Numeric;
                        newItem.IsRequired = true;
                        newItem.IsTrigger = true;
                        newItem.IsPlaceholder = true;
                        newItem.IsHidden = false;
                        break;
                    case IOElementType.Output:
                        newItem.DKType = clsDataKonfig.DataKonfigTyp._Numeric;
                        // Output names are built from the position, for example out6 and
                        // $NAME$_DK6, so new outputs pass the unnamed-output check.
                        newItem.PName = $"out{resultPosition}";
                        newItem.SName = $"$NAME$_DK{resultPosition}";
                        break;
                }

                collection.Add(newItem);
            }

            //open item
            var lastCollectionItem = collection.LastOrDefault();
            if (lastCollectionItem != null)
            {
                await OpenFlyout(lastCollectionItem);
            }
        }
        else
        {
            var numberOfElementsToRemove = currentCount - newElementCount;

            for (var i = 0; i < numberOfElementsToRemove; i++)
            {
                collection.RemoveAt(collection.Count - 1);
            }
        }
    }

    /// <summary>
    /// Refreshes only the view that matches the item's type, reapplying the Position sort after an
    /// edit.
    /// </summary>
    private void RefreshCollection(clsIODKMetaData metaData)
    {
        switch (metaData.IOElementType)
        {
            case IOElementType.Input: InputDKCollection.Refresh(); break;
            case IOElementType.Output: OutputDKCollection.Refresh(); break;
        }
    }

    /// <summary>
    /// Returns -1 for a null or empty list so that the first new item gets position 0.
    /// </summary>
    private static int GetMaxPositionValue(List<clsIODKMetaData> collection)
    {
        if (collection == null || collection.Count == 0) return -1;

        return collection.Max(x => x.Position);
    }

    /// <summary>
    /// Same add and remove rules as the list overload, but items come from T's parameterless
    /// constructor and get no position or defaults.
    /// </summary>
    private async void UpdateCollectionElementCount<T>(List<T> collection, int newElementCount) where T : clsMetaDataBase, new()
    {
        if (newElementCount <= 0)
        {
            collection.Clear();
            return;
        }

        var currentCount = collection.Count;

        if (currentCount < newElementCount)
        {
            var numberOfNewElements = newElementCount - currentCount;

            for (var i = 0; i < numberOfNewElements; i++)
            {
                T newItem = new();
                collection.Add(newItem);
            }

            //open item
            var lastCollectionItem = collection.LastOrDefault();
            if (lastCollectionItem != null)
            {
                await OpenFlyout(lastCollectionItem);
            }
        }
        else
        {
            var numberOfElementsToRemove = currentCount - newElementCount;

            for (var i = 0; i < numberOfElementsToRemove; i++)
            {
                collection.RemoveAt(collection.Count - 1);
            }
        }
    }

    private void ShowToast(string message)
    {
        var dialogMessage = new ToastNotificationMessage(message);
        // Sends the toast through the messenger, and the null-conditional calls skip the send if
        // the service or its messenger is null.
        DialogService?.GetMessenger()?.Send(dialogMessage);
    }
}
