/*
 * Lets the user record keyboard shortcuts for a list of hotkey settings, drawn as one HTML item
 * per HotkeyInformation under a separator for each group name. OnPopulate builds the separators
 * and item controllers, and custom hotkey items, when the setting supports them, join the same
 * hotkeyViewControllers list. Activating an item makes it the single target for keystrokes:
 * key-down and key-up events from the bound HTML track held keys and modifier flags and write Key
 * and Modifiers into that item. Once every key is released, ValidateHotkey rejects ignored or
 * duplicate combinations with a message box and restores the values saved at activation.
 */
namespace  넎
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
    using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using System;
    using System.Collections.Generic;
    using System.Dynamic;
    using System.Linq;

    internal sealed class HotkeyListViewController : SettingItemViewController
    {
        /// <summary>
        /// These three are the "which" codes for Shift, Ctrl and Alt; they only toggle flags in
        /// currentModifiers and are never stored as the main key.
        /// </summary>
        private const int ShiftKeyCode = 16;
        private const int ControlKeyCode = 17;
        private const int AltKeyCode = 18;

        private readonly List<HotkeyItemViewController> hotkeyViewControllers;
        private readonly List<TemplateViewController> separatorViewControllers;
        /// <summary>
        /// Translates the "which" code of a key event into a NativeKey; OnKeyDown ignores any code
        /// missing from this table, so only listed keys can become the main key of a hotkey.
        /// </summary>
        private readonly Dictionary<int, NativeKey> keyCodeMap = new Dictionary<int, NativeKey>()
        {
            [13] = NativeKey.Return, [32] = NativeKey.Space, [33] = NativeKey.Prior, [34] = NativeKey.Next, [35] = NativeKey.End, [36] = NativeKey.Home,
            [48] = NativeKey.D0, [49] = NativeKey.D1, [50] = NativeKey.D2, [51] = NativeKey.D3, [52] = NativeKey.D4, [53] = NativeKey.D5, [54] = NativeKey.D6,
            [55] = NativeKey.D7, [56] = NativeKey.D8, [57] = NativeKey.D9, [60] = NativeKey.D9, [65] = NativeKey.A, [66] = NativeKey.B, [67] = NativeKey.C,
            [68] = NativeKey.D, [69] = NativeKey.E, [70] = NativeKey.F, [71] = NativeKey.G, [72] = NativeKey.H, [73] = NativeKey.I, [74] = NativeKey.J, [75] = NativeKey.K,
            [76] = NativeKey.L, [77] = NativeKey.M, [78] = NativeKey.N, [79] = NativeKey.O, [80] = NativeKey.P, [81] = NativeKey.Q, [82] = NativeKey.R, [83] = NativeKey.S,
            [84] = NativeKey.T, [85] = NativeKey.U, [86] = NativeKey.V, [87] = NativeKey.W, [88] = NativeKey.X, [89] = NativeKey.Y, [90] = NativeKey.Z,
            [112] = NativeKey.F1, [113] = NativeKey.F2, [114] = NativeKey.F3, [115] = NativeKey.F4, [116] = NativeKey.F5, [117] = NativeKey.F6, [118] = NativeKey.F7,
            [119] = NativeKey.F8, [120] = NativeKey.F9, [121] = NativeKey.F10, [122] = NativeKey.F11, [123] = NativeKey.F12, [124] = NativeKey.F13, [125] = NativeKey.F14,
            [126] = NativeKey.F15, [127] = NativeKey.F16, [128] = NativeKey.F17, [129] = NativeKey.F18, [130] = NativeKey.F19, [131] = NativeKey.F20, [132] = NativeKey.F21,
            [133] = NativeKey.F22, [134] = NativeKey.F23, [135] = NativeKey.F24, [96] = NativeKey.NumPad0, [97] = NativeKey.NumPad1, [98] = NativeKey.NumPad2,
            [99] = NativeKey.NumPad3, [100] = NativeKey.NumPad4, [101] = NativeKey.NumPad5, [102] = NativeKey.NumPad6, [103] = NativeKey.NumPad7, [104] = NativeKey.NumPad8,
            [105] = NativeKey.NumPad9, [186] = NativeKey.Oem1, [187] = NativeKey.OemPlus, [188] = NativeKey.OemComma, [189] = NativeKey.OemMinus,
            [190] = NativeKey.OemPeriod, [219] = NativeKey.Oem4, [221] = NativeKey.Oem6, [222] = NativeKey.Oem7
        };

        /// <summary>
        /// The item currently receiving keystrokes, or null; OnKeyDown and OnKeyUp return at once
        /// while it is null.
        /// </summary>
        private HotkeyItemViewController activeHotkeyViewController;
        private readonly CustomHotkeysContainer customHotkeysContainer;
        /// <summary>
        /// Last seen state per key code, true while held; validation runs only when no entry is
        /// true, meaning every key has been released.
        /// </summary>
        private readonly Dictionary<int, bool> pressedKeys;
        private NativeModifierKeys currentModifiers;
        /// <summary>
        /// Set false on activation so the first key-down starts from no modifiers instead of flags
        /// left over from an earlier edit.
        /// </summary>
        private bool modifiersTracked;
        /// <summary>
        /// With previousModifiers, the combination the active item had when it was activated,
        /// written back when ValidateHotkey rejects the new one.
        /// </summary>
        private NativeKey previousKey;
        private NativeModifierKeys previousModifiers;
        private CustomHotkeysViewController customHotkeysViewController;

        internal bool HasCustomHotkeys => customHotkeysContainer != null;

        /// <summary>
        /// Custom hotkeys exist only when the setting item is a SettingItemHotkeyList; otherwise
        /// customHotkeysContainer stays null and every HasCustomHotkeys branch is skipped.
        /// </summary>
        public HotkeyListViewController(IHtmlBindable bindedObject, SettingItem settingItem, string placeholderId = null) : base(bindedObject, settingItem, g.qf.냖냪(), placeholderId)
        {
            hotkeyViewControllers = new List<HotkeyItemViewController>();
            separatorViewControllers = new List<TemplateViewController>();
            pressedKeys = new Dictionary<int, bool>();

            if (settingItem is SettingItemHotkeyList hotkeys)
                customHotkeysContainer = hotkeys.CustomHotkeysContainer;

            currentModifiers = NativeModifierKeys.None;
            previousKey = NativeKey.None;
            previousModifiers = NativeModifierKeys.None;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            if (HasCustomHotkeys)
            {
                // Created here so it exists before OnPopulate, SubscribeEvents and Localize use
                // it.
                customHotkeysViewController = new CustomHotkeysViewController(BindedObject, customHotkeysContainer, sj);
                customHotkeysViewController.Initialize();
            }
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Any value other than a List<HotkeyInformation> leaves the list with no items.
            if (!(SettingItem.Value is List<HotkeyInformation> hotkeys))
                return;

            // GroupBy keeps each group's hotkeys in their original order; only the group names are
            // sorted.
            var groupedHotkeys = hotkeys.GroupBy(h => h.GroupName).ToDictionary(h => h.Key, h => h.ToList());
            var orderedGroups = groupedHotkeys.Select(p => p.Key).ToList();
            orderedGroups.Sort();
            // One group name is moved to the front after sorting, but only when there are at least
            // two groups. Example: with groups A, B and that name X, sorting gives A, B, X and the
            // move gives X, A, B.
            if (orderedGroups.Count > 1 && orderedGroups.Contains(g.qf.낰냯()))
            {
                orderedGroups.Remove(g.qf.낰냯());
                orderedGroups.Insert(0, g.qf.낰냯());
            }

            for (var i = 0; i < orderedGroups.Count; i++)
            {
                if (!groupedHotkeys.TryGetValue(orderedGroups[i], out var innerHotkeys))
                    continue;

                var separator = new SeparatorTemplateViewController(BindedObject, orderedGroups[i], false)
                {
                    Text = orderedGroups[i],
                }; 
                separator.Initialize();
                separator.Populate();
                // Only the first separator hides its line, so the list does not open with a
                // divider.
                separator.LineVisible = i != 0;
                separatorViewControllers.Add(separator);

                foreach (var hotkey in innerHotkeys)
                {
                    // Each item is placed in its group's separator container, and
                    // OnHotkeyActivated and OnHotkeyCleared are handed to it before Initialize and
                    // Populate.
                    var hotkeySettingViewController = new HotkeyItemViewController(BindedObject, hotkey, g.qf.냖냟(), separator.InnerContainerID);
                    hotkeySettingViewController.낿(OnHotkeyActivated);
                    hotkeySettingViewController.낭(OnHotkeyCleared);
                    hotkeySettingViewController.Initialize();
                    hotkeySettingViewController.Populate();
                    hotkeyViewControllers.Add(hotkeySettingViewController);
                }
            }

            if (HasCustomHotkeys)
            {
                customHotkeysViewController.Populate();
                // Custom items already present at populate time go through the same wiring as
                // items added later.
                foreach (CustomHotkeyViewController item in customHotkeysViewController.Controllers)
                    OnCustomHotkeyAdded(item);
            }
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            // Key-down, key-up and focus-lost handlers are registered on one element;
            // UnsubscribeEvents removes the same three pairs, so the identifiers must stay in
            // step.
            BindedObject.AddEventHandler(g.qf.냖넑(), g.qf.너냈(), OnKeyDown, true, g.qf.낰냮());
            BindedObject.AddEventHandler(g.qf.냖넑(), g.qf.냖낵(), OnKeyUp, true, g.qf.낰냮());
            BindedObject.AddEventHandler(g.qf.냖넑(), g.qf.너났(), OnFocusLost, true, g.qf.낰냮());

            // A JavaScript call is made on the same element once its handlers are in place.
            BindedObject.UpdateHtml(g.qf.냖넑(), HtmlAction.InvokeJs, g.qf.냖났());

            if (HasCustomHotkeys)
            {
                // OnCustomHotkeyAdded and OnCustomHotkeyRemoved are passed here and passed to 낒
                // and 넌 in UnsubscribeEvents.
                customHotkeysViewController.낿(OnCustomHotkeyAdded);
                customHotkeysViewController.낭(OnCustomHotkeyRemoved);
            }
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            BindedObject.RemoveEventHandler(g.qf.냖넑(), g.qf.너냈(), OnKeyDown);
            BindedObject.RemoveEventHandler(g.qf.냖넑(), g.qf.냖낵(), OnKeyUp);
            BindedObject.RemoveEventHandler(g.qf.냖넑(), g.qf.너났(), OnFocusLost);

            if (HasCustomHotkeys)
            {
                customHotkeysViewController.낒(OnCustomHotkeyAdded);
                customHotkeysViewController.넌(OnCustomHotkeyRemoved);
            }
        }

        public override void Localize()
        {
            base.Localize();

            customHotkeysViewController?.Localize();
        }

        public override void Dispose()
        {
            base.Dispose();

            // Clearing the active item first makes any key event arriving during disposal return
            // early.
            activeHotkeyViewController = null;

            // The list also holds custom items, so each gets OnHotkeyActivated and OnHotkeyCleared
            // passed to 낒 and 넌 before Dispose.
            foreach (var hotkeySettingViewController in hotkeyViewControllers)
            {
                hotkeySettingViewController.낒(OnHotkeyActivated); 
                hotkeySettingViewController.넌(OnHotkeyCleared); 
                hotkeySettingViewController.Dispose();
            }

            hotkeyViewControllers.Clear();
            customHotkeysViewController?.Dispose();
        }

        /// <summary>
        /// Marks the released key as up and clears its modifier flag; only when nothing is held
        /// does it validate the combination. Example: Ctrl down, K down, K up keeps Ctrl held and
        /// skips validation; Ctrl up then validates Ctrl+K.
        /// </summary>
        private void OnKeyUp(string _, dynamic json)
        {
            if (activeHotkeyViewController == null)
                return;

            ExpandoObject expandoObject = json as ExpandoObject;

            if (expandoObject == null)
                return;
                
            dynamic dynamicObject = expandoObject;
            // The event payload must carry a numeric "which" field; the cast fails otherwise.
            var keycode = (int) dynamicObject.which;

            pressedKeys[keycode] = false;
            if (!pressedKeys.Any(x => x.Value))
                modifiersTracked = true;

            switch (keycode)
            {
                case ControlKeyCode :
                    currentModifiers &= ~NativeModifierKeys.Control;
                    break;
                case ShiftKeyCode :
                    currentModifiers &= ~NativeModifierKeys.Shift;
                    break;
                case AltKeyCode :
                    currentModifiers &= ~NativeModifierKeys.Alt;
                    break;
            }

            if (!pressedKeys.Any(x => x.Value))
                ValidateHotkey();

            // Redraws the item even when nothing was validated, which also shows any values
            // ValidateHotkey restored.
            activeHotkeyViewController.Populate();
        }

        /// <summary>
        /// Modifier presses only change currentModifiers; a mapped non-modifier key writes both Key
        /// and the modifiers held at that moment. Example: Shift then F5 stores F5 with Shift, and
        /// pressing Alt afterwards leaves the item unchanged until another main key goes down.
        /// </summary>
        private void OnKeyDown(string _, dynamic json)
        {
            if (activeHotkeyViewController == null)
                return;

            if (!modifiersTracked)
            {
                currentModifiers = NativeModifierKeys.None;
                modifiersTracked = true;
            }

            ExpandoObject expandoObject = json as ExpandoObject;

            if (expandoObject == null)
                return;

            dynamic dynamicObject = expandoObject;
            var keycode = (int) dynamicObject.which;

            // Recorded before the key is looked up, so an unmapped key still counts as held and
            // delays validation until released.
            pressedKeys[keycode] = true;

            switch (keycode)
            {
                case ControlKeyCode :
                    currentModifiers |= NativeModifierKeys.Control;
                    break;
                case ShiftKeyCode :
                    currentModifiers |= NativeModifierKeys.Shift;
                    break;
                case AltKeyCode :
                    currentModifiers |= NativeModifierKeys.Alt;
                    break;
                default:
                    var key = NativeKey.None;
                    if (keyCodeMap.ContainsKey(keycode))
                        key = keyCodeMap[keycode];

                    if (key == NativeKey.None)
                        return;

                    activeHotkeyViewController.HotkeyInformation.Key = key;
                    activeHotkeyViewController.HotkeyInformation.Modifiers = currentModifiers;
                    activeHotkeyViewController.Populate();
                    // Every accepted press reports a change at once, before validation on release
                    // may undo it.
                    OnValueChanged(null);
                    break;
            }
        }

        private void OnFocusLost(string _, dynamic __)
        {
            DeactivateHotkey();
        }

        /// <summary>
        /// Resets the item to no key and no modifiers and reports the change; the active item is
        /// left as it was.
        /// </summary>
        private void OnHotkeyCleared(HotkeyItemViewController hotkeySettingViewController)
        {
            hotkeySettingViewController.HotkeyInformation.Key = NativeKey.None;
            hotkeySettingViewController.HotkeyInformation.Modifiers = NativeModifierKeys.None;
            hotkeySettingViewController.Populate();
            OnValueChanged(null);
        }

        /// <summary>
        /// Sets IsActive true on the chosen controller and false on every other one in the list,
        /// and snapshots the chosen item's combination for ValidateHotkey to restore. A controller
        /// not in the list gets no snapshot, so the previous values stay as they were.
        /// </summary>
        private void OnHotkeyActivated(HotkeyItemViewController hotkeySettingViewController)
        {
            activeHotkeyViewController = hotkeySettingViewController;
            modifiersTracked = false;

            foreach (var hotkeyViewController in hotkeyViewControllers)
            {
                var isActive = hotkeyViewController == hotkeySettingViewController;
                hotkeyViewController.IsActive = isActive;

                if (isActive)
                {
                    previousKey = hotkeyViewController.HotkeyInformation.Key;
                    previousModifiers = hotkeyViewController.HotkeyInformation.Modifiers;
                }
            }
        }

        /// <summary>
        /// Rejects the recorded combination when it is listed as ignored or another item already
        /// uses it; when both apply, the duplicate message replaces the ignored one. Example: item
        /// A holds Ctrl+S and the user records Ctrl+S on B, so FindHotkey returns A, the message
        /// names A and B gets its earlier combination back.
        /// </summary>
        private void ValidateHotkey()
        {
            var key = activeHotkeyViewController.HotkeyInformation.Key;
            var modifiers = activeHotkeyViewController.HotkeyInformation.Modifiers;

            MessageBoxParameters result = null;
            // && binds tighter than ||, so IgnoredSingleHotkeys is checked only when no modifiers
            // are held, while IgnoredHotkeys is checked for the exact pair.
            if (modifiers == NativeModifierKeys.None && Hotkey.IgnoredSingleHotkeys.Contains(key) ||
                Hotkey.IgnoredHotkeys.Contains((key, modifiers)))
            {
                result = new MessageBoxParameters()
                {
                    Message = loc.key(g.qf.냖낡()),
                    Buttons = MessageBoxButton.OK,
                };
            }

            var duplicateViewController = FindHotkey(key, modifiers, activeHotkeyViewController);
            if (duplicateViewController != null)
            {
                result = new MessageBoxParameters()
                {
                    Message = string.Format(loc.key(g.qf.냖낲()), duplicateViewController.HotkeyInformation.Name),
                    Buttons = MessageBoxButton.OK,
                };
            }

            if (result == null)
                return;

            Application.Instance.Notifications.ShowMessageBox(result, g.qf.냖낕());
            activeHotkeyViewController.HotkeyInformation.Key = previousKey;
            // The restored values are not reported through OnValueChanged here.
            activeHotkeyViewController.HotkeyInformation.Modifiers = previousModifiers;
        }

        /// <summary>
        /// Does nothing when no item is active.
        /// </summary>
        private void DeactivateHotkey()
        {
            if (activeHotkeyViewController == null)
                return;

            activeHotkeyViewController.IsActive = false;
            activeHotkeyViewController = null;
        }

        /// <summary>
        /// Custom items are cast to HotkeyItemViewController and join hotkeyViewControllers, so
        /// activation, duplicate search and Dispose treat them like built-in items;
        /// DeactivateHotkey is also passed to 낿.
        /// </summary>
        private void OnCustomHotkeyAdded(CustomHotkeyViewController item)
        {
            ((HotkeyItemViewController) item).낿(OnHotkeyActivated);
            item.낭(OnHotkeyCleared);
            item.낿(DeactivateHotkey);
            hotkeyViewControllers.Add((HotkeyItemViewController) item);
        }

        /// <summary>
        /// Mirrors OnCustomHotkeyAdded; removing the item from the list stops FindHotkey reporting
        /// its combination as a duplicate.
        /// </summary>
        private void OnCustomHotkeyRemoved(CustomHotkeyViewController item)
        {
            ((HotkeyItemViewController) item).낒(OnHotkeyActivated);
            item.넌(OnHotkeyCleared);
            item.낒(DeactivateHotkey);
            
            hotkeyViewControllers.Remove((HotkeyItemViewController) item);
        }

        /// <summary>
        /// Linear search returning the first item other than except whose Key and Modifiers both
        /// match, or null; with except null every item is compared.
        /// </summary>
        private HotkeyItemViewController FindHotkey(NativeKey key, NativeModifierKeys modifiers, HotkeyItemViewController except = null)
        {
            foreach (var hotkeySettingViewController in hotkeyViewControllers)
            {
                if (except == null || hotkeySettingViewController != except)
                {
                    if (hotkeySettingViewController.HotkeyInformation.Key == key && hotkeySettingViewController.HotkeyInformation.Modifiers == modifiers)
                        return hotkeySettingViewController;
                }
            }
            return null;
        }
    }
}
