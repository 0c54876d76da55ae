/*
 * Loads the platform's linking colors into editable models and tracks edits in three pending
 * collections: added, modified and deleted. The combined size of these collections is
 * ChangesCount. Together with the error text from name validation, it decides whether saving is
 * allowed. Save writes the pending changes to the linking service in order and closes the window
 * through the supplied callback when no error remains. Populate must run before the add, delete or
 * validation paths, because they dereference Items, which stays null until then.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Security.Cryptography;
using System.Windows.Input;
using LinkTypesManagerScreen.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace LinkTypesManagerScreen;

/// <summary>
/// Represents a view model of binding context for linked panel.
/// </summary>
public class LinkTypesViewModel : BindableEntity
{
    /// <summary>
    /// Gets or sets link type models.
    /// </summary>
    [Bindable("items")]
    private ObservableCollection<LinkingColorModel>? Items
    {
        get => this.items;
        set => this.SetValue(ref this.items, value);
    }

    /// <summary>
    /// Total of pending added, modified and deleted entries. Any change re-evaluates whether saving
    /// is allowed.
    /// </summary>
    [Bindable("count")]
    private int ChangesCount
    {
        get => this.changesCount;
        set
        {
            if (!this.SetValue(ref this.changesCount, value))
                return;
            
            this.UpdateIsSavingAllowed();
        }
    }

    /// <summary>
    /// Set by validation and by failed saves. A non-empty value blocks saving and, through the
    /// view, shows the error label.
    /// </summary>
    [Bindable("error")]
    private string? ErrorText
    {
        get => this.errorText;
        set
        {
            if (!this.SetValue(ref this.errorText, value))
                return;
            
            this.UpdateIsSavingAllowed();
        }
    }
    
    [Bindable("isAllowed")]
    private bool IsSavingAllowed
    {
        get => this.isSavingAllowed;
        set => this.SetValue(ref this.isSavingAllowed, value);
    }
    
    [Bindable("addCommand")]
    private ICommand? AddItemCommand
    {
        get => this.addItemCommand;
        set => this.SetValue(ref this.addItemCommand, value);
    }
    
    [Bindable("deleteCommand")]
    private ICommand? DeleteItemCommand
    {
        get => this.deleteItemCommand;
        set => this.SetValue(ref this.deleteItemCommand, value);
    }

    [Bindable("command")]
    private ICommand? SaveCommand
    {
        get => this.saveCommand;
        set => this.SetValue(ref this.saveCommand, value);
    }

    [Bindable("cancelCommand")]
    private ICommand? CancelCommand
    {
        get => this.cancelCommand;
        set => this.SetValue(ref this.cancelCommand, value);
    }
    
    private ObservableCollection<LinkingColorModel>? items;
    private int changesCount;
    private string? errorText;
    private bool isSavingAllowed;
    private ICommand? addItemCommand;
    private ICommand? deleteItemCommand;
    private ICommand? saveCommand;
    private ICommand? cancelCommand;

    /// <summary>
    /// Pending changes not yet written to the linking service. Every change to their contents
    /// recomputes ChangesCount.
    /// </summary>
    private readonly ObservableCollection<LinkingColorModel> addedItems;
    private readonly ObservableCollection<LinkingColorModel> modifiedItems;
    private readonly ObservableCollection<LinkingColorModel> deletedItems;
    private readonly Action<object?>? closeWindowAction;

    /// <summary>
    /// Initializes a new instance of the <see cref="LinkTypesViewModel"/> class.
    /// </summary>
    public LinkTypesViewModel(Action<object?>? closeWindowAction)
    {
        this.closeWindowAction = closeWindowAction;
        this.AddItemCommand = new BindingCommand(this.OnAddItem);
        this.DeleteItemCommand = new BindingCommand(this.OnDeleteItem);
        this.SaveCommand = new BindingCommand(this.OnSave);
        // Cancel invokes the close callback directly and leaves pending changes untouched.
        this.CancelCommand = new BindingCommand(closeWindowAction);

        this.addedItems = new ObservableCollection<LinkingColorModel>();
        this.addedItems.CollectionChanged += this.OnCollectionChanged;

        this.modifiedItems = new ObservableCollection<LinkingColorModel>();
        this.modifiedItems.CollectionChanged += this.OnCollectionChanged;

        this.deletedItems = new ObservableCollection<LinkingColorModel>();
        this.deletedItems.CollectionChanged += this.OnCollectionChanged;
    }

    /// <summary>
    /// Populates view model with the initial values.
    /// </summary>
    public void Populate()
    {
        var items = Application.Instance.Linking.AllColors
            .Select(linkingColor =>
            {
                var model = new LinkingColorModel(linkingColor)
                {
                    DeleteCommand = this.DeleteItemCommand,
                };
                // The handler is attached after the initializer sets DeleteCommand, so building a
                // model does not mark it as modified.
                model.PropertyChanged += this.ModelOnPropertyChanged;

                return model;
            })
            .ToList();

        this.Items = new ObservableCollection<LinkingColorModel>(items);

        this.ErrorText = null;

        // Clearing the pending collections resets ChangesCount to zero, so a fresh population
        // starts with saving disabled.
        this.addedItems.Clear();
        this.modifiedItems.Clear();
        this.deletedItems.Clear();
        this.UpdateIsSavingAllowed();
    }

    private void Validate()
    {
        this.ErrorText = this.CheckErrorState();
    }

    private string? CheckErrorState()
    {
        // Empty names are reported before duplicates.
        if (this.Items!.Any(i => string.IsNullOrEmpty(i.Name)))
            return loc._("Name cannot be empty");

        // For example, the names Red, Blue, Red group into Red with two entries, so the error
        // names Red. A duplicated empty name has already been caught above.
        var duplicatedKey = this.Items!.GroupBy(i => i.Name).FirstOrDefault(g => g.Count() > 1)?.Key;
        if (!string.IsNullOrEmpty(duplicatedKey))
            return loc._($"Type with name '{duplicatedKey}' already exists");

        return null;
    }

    private void OnAddItem(object? obj)
    {
        // The new item takes a color not yet in use, and that color's name becomes its name.
        var color = this.GetRandomUnusedWebColor();

        var linkingColorModel = new LinkingColorModel(color.Name, color)
        {
            DeleteCommand = this.DeleteItemCommand,
        };
        linkingColorModel.PropertyChanged += this.ModelOnPropertyChanged;

        this.Items!.Add(linkingColorModel);
        this.addedItems.Add(linkingColorModel);

        this.Validate();
    }

    private void OnDeleteItem(object? obj)
    {
        var model = (obj as ViewController)?.BindingContext as LinkingColorModel;
        if (model == null)
            return;

        this.Items!.Remove(model);
        this.Validate();

        // An item added in this session was never saved, so removing it from addedItems drops it
        // entirely. Otherwise it is taken out of modifiedItems and queued for removal.
        if (!this.addedItems.Remove(model))
        {
            this.modifiedItems.Remove(model);
            this.deletedItems.Add(model);
        }
    }

    private void OnSave(object? obj)
    {
        // Each model processed without an exception is removed from its collection, and
        // RemoveAt(i--) keeps the index on the element that shifts into place. A failing model
        // stays pending with its exception message in ErrorText, so a later save tries it again.
        void ProcessModels(Collection<LinkingColorModel> collection, Action<LinkingColorModel>? modelAction)
        {
            for (int i = 0; i < collection.Count; i++)
            {
                var item = collection[i];
                try
                {
                    modelAction?.Invoke(item);
                    collection.RemoveAt(i--);
                }
                catch (Exception nex)
                {
                    this.ErrorText = nex.GetFullMessageRecursive();
                    Core.Instance.Loggers.Log(nex);
                }
            }
        }

        // Additions, updates and removals are applied in this order, and each batch continues past
        // failures.
        ProcessModels(this.addedItems, m => Application.Instance.Linking.AddLinkingColor(m.Name, m.Color));
        ProcessModels(this.modifiedItems, m => Application.Instance.Linking.UpdateLinkingColor(m.LinkingColorId, m.Name, m.Color));
        ProcessModels(this.deletedItems, m => Application.Instance.Linking.RemoveLinkingColor(m.LinkingColorId));

        // The window closes only when ErrorText is empty after all three batches.
        if (string.IsNullOrEmpty(this.ErrorText))
        {
            this.closeWindowAction?.Invoke(null);
        }
    }

    private void ModelOnPropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        if (sender is not LinkingColorModel model)
            return;

        // Any property change marks an existing item as modified, once. Items added in this
        // session stay only in addedItems, so on save they are created rather than updated.
        if (!this.addedItems.Contains(model) && !this.modifiedItems.Contains(model))
        {
            this.modifiedItems.Add(model);
        }

        // Only name changes trigger validation, since colors are not checked.
        if (e.PropertyName == nameof(model.Name))
        {
            this.Validate();
        }
    }

    private void OnCollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
    {
        this.ChangesCount = this.addedItems.Count + this.modifiedItems.Count + this.deletedItems.Count;
    }

    private void UpdateIsSavingAllowed()
    {
        // For example, one added item with no error allows saving, while three changes together
        // with an empty-name error do not.
        this.IsSavingAllowed = this.ChangesCount > 0 && string.IsNullOrEmpty(this.ErrorText);
    }

    private Color GetRandomUnusedWebColor()
    {
        // Candidate colors are the 140 KnownColor values that remain after skipping the first 27
        // of the enum.
        var knownColors = Enum.GetValues<KnownColor>().Skip(27).Take(140).ToArray();
        var usedColors = new List<KnownColor>();

        foreach (var item in this.Items!)
        {
            // A color counts as used if it is itself a known color, or, failing that, if the
            // item's name parses as a KnownColor name.
            if (item.Color.IsKnownColor)
            {
                usedColors.Add(item.Color.ToKnownColor());
            }
            else if (Enum.TryParse<KnownColor>(item.Name, out var knownColor))
            {
                usedColors.Add(knownColor);
            }
        }

        var unusedColors = knownColors.Except(usedColors).ToArray();
        // Picks uniformly among the unused candidates using a cryptographic random number
        // generator.
        var randomIndex = RandomNumberGenerator.GetInt32(0, unusedColors.Length);
        return Color.FromKnownColor(unusedColors[randomIndex]);
    }
}
