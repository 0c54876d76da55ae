/*
 * Draws a window's caption bar as a toolbar: an action button, a title and status badges, followed
 * by right-aligned delay, fullscreen, minimize, maximize and close items. Initialize builds every
 * item once and must run before most property setters, which dereference the item fields without
 * null checks. The badge getters use null-conditional access and report false or null before then.
 * Most setters change item state and then call BGisDirty. Focus, linking color and theme all feed
 * OnLinkingColorUpdated, which picks the caption text color, and mouse-down clicks are turned into
 * the two public callbacks.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    /// <summary>
    /// Represent window caption renderer for default main window and for all custom windows with default caption bar.
    /// </summary>
    public class WindowCaptionRenderer : ToolBarRenderer
    {
        /// <summary>
        /// All item fields below stay null until Initialize creates them.
        /// </summary>
        private ToolBarRendererImageButtonItem actionButton;
        private ToolBarRendererImageButtonItem maximizeButton;
        private ToolBarRendererImageButtonItem minimizeButton;
        private ToolBarRendererImageButtonItem closeButton;
        private ToolBarRendererLabelItem captionLabel;
        /// <summary>
        /// Both fields share one badge type. simulatedItem backs IsSimulated and SimulatedText,
        /// while chartSimulatedItem backs IsMappedSymbol and shows a localized label set in
        /// Initialize.
        /// </summary>
        private ToolbarCaptionRendererSimulatedTradingItem simulatedItem;
        private ToolbarCaptionRendererSimulatedTradingItem chartSimulatedItem;
        private ToolbarCaptionRendererKeyboardTradingItem keyboardTradingItem;
        private ToolbarCaptionRendererDelayItem delayItem;
        private ToolbarCaptionRendererWeltenoItem weltenoItem;
        private ToolbarCaptionRendererDxFeedItem dxFeedItem;
        private ToolBarRendererImageButtonItem fullscreenButton;
        /// <summary>
        /// Affects the caption color only when no linking color is set.
        /// </summary>
        private bool focused;
        private LinkingColor linkingColor;
        /// <summary>
        /// Kept separately so the getter returns the number while the badge shows it as text.
        /// </summary>
        private int delayValueMs;

        /// <summary>
        /// Occures when action button is clicked.
        /// </summary>
        public Action OnActionButtonClick;
        /// <summary>
        /// Occures when fullscreen button is clicked.
        /// </summary>
        public Action OnFullscreenButtonClick;

        /// <summary>
        /// Indicates whether is window is maximized.
        /// </summary>
        public bool WindowIsMaximized
        {
            set
            {
                // Before Initialize the null check skips the update, and nothing reapplies it
                // later. The 2x glyph is shown while maximized and the 1x glyph otherwise.
                if (maximizeButton != null)
                {
                    maximizeButton.Glyph = value ? Resources.maximize_2x : Resources.maximize_1x;
                    BGisDirty();
                }
            }
        }

        /// <summary>
        /// Close button visibility.
        /// </summary>
        public bool CloseButtonVisible
        {
            set
            {
                // This and the other visibility setters below throw NullReferenceException before
                // Initialize, since their button fields are still null.
                closeButton.Visible = value;
                BGisDirty();
            }
        }

        /// <summary>
        /// Maximize button visibility.
        /// </summary>
        public bool MaximizeButtonVisible
        {
            set
            {
                maximizeButton.Visible = value;
                BGisDirty();
            }
        }

        /// <summary>
        /// Fullsceen button visibility.
        /// </summary>
        public bool FullscreenButtonVisible
        {
            set
            {
                fullscreenButton.Visible = value;
                BGisDirty();
            }
        }

        /// <summary>
        /// Minimize button visibility.
        /// </summary>
        public bool MinimizeButtonVisible
        {
            set
            {
                minimizeButton.Visible = value;
                BGisDirty();
            }
        }

        /// <summary>
        /// Label text.
        /// </summary>
        public string Text
        {
            set
            {
                captionLabel.Text = value;
                BGisDirty();
            }
        }

        /// <summary>
        /// Indicates whether is window is focused.
        /// </summary>
        public bool Focused
        {
            set
            {
                // Focus changes only the caption color, and only when no linking color is set.
                focused = value;
                OnLinkingColorUpdated();
            }
        }

        /// <summary>
        /// Window linking color.
        /// </summary>
        public LinkingColor LinkingColor
        {
            get
            {
                return linkingColor;
            }
            set
            {
                linkingColor = value;
                OnLinkingColorUpdated();
            }
        }

        /// <summary>
        /// Type of native window caption button type.
        /// </summary>
        public NativeWindowCaptionButtonType NativeWindowCaptionButtonType
        {
            set
            {
                // The button tied to the given native caption button type is set Hot and the rest
                // Normal. A value that matches none of them leaves all four Normal.
                closeButton.State = (value == NativeWindowCaptionButtonType.Close) ? ToolBarRendererBaseItemState.Hot : ToolBarRendererBaseItemState.Normal;
                maximizeButton.State = (value == NativeWindowCaptionButtonType.Maximize) ? ToolBarRendererBaseItemState.Hot : ToolBarRendererBaseItemState.Normal;
                actionButton.State = (value == NativeWindowCaptionButtonType.Minimize) ? ToolBarRendererBaseItemState.Hot : ToolBarRendererBaseItemState.Normal;
                fullscreenButton.State = (value == NativeWindowCaptionButtonType.Fullscreen) ? ToolBarRendererBaseItemState.Hot : ToolBarRendererBaseItemState.Normal;
                BGisDirty();
            }
        }

        /// <summary>
        /// Indicates whether action button should be shown.
        /// </summary>
        public bool ShowActionButton
        {
            get
            {
                return actionButton.Visible;
            }
            set
            {
                actionButton.Visible = value;
            }
        }

        /// <summary>
        /// Indicates whether is window is for simulated trading.
        /// </summary>
        public bool IsSimulated
        {
            get
            {
                // Returns false before Initialize instead of throwing. The setter has no such
                // guard.
                return simulatedItem?.Visible ?? false;
            }
            set
            {
                simulatedItem.Visible = value;
            }
        }

        /// <summary>
        /// Indicates whether is window is for keyboard trading.
        /// </summary>
        public bool IsKeyboardTrading
        {
            get
            {
                return keyboardTradingItem?.Visible ?? false;
            }
            set
            {
                keyboardTradingItem.Visible = value;
            }
        }

        /// <summary>
        /// Delay value in milliseconds.
        /// </summary>
        public int DelayValueMs
        {
            get
            {
                return delayValueMs;
            }
            set
            {
                delayValueMs = value;
                // A value of 250 shows as "250" followed by a fixed suffix. A value of 0 hides the
                // badge, while the stored value stays 0.
                delayItem.Text = value.ToString() + g.qf.난넑();
                delayItem.Visible = (value != 0);
            }
        }

        /// <summary>
        /// Get simulated text.
        /// </summary>
        public string SimulatedText
        {
            get
            {
                return simulatedItem?.Text;
            }
            set
            {
                simulatedItem.Text = value;
            }
        }

        /// <summary>
        /// Indicates whether is window is for mapped symbol.
        /// </summary>
        public bool IsMappedSymbol
        {
            get
            {
                return chartSimulatedItem?.Visible ?? false;
            }
            set
            {
                chartSimulatedItem.Visible = value;
            }
        }

        /// <summary>
        /// Indicates whether is window is Welteno symbol.
        /// </summary>
        public bool IsWeltenoData
        {
            get
            {
                return weltenoItem?.Visible ?? false;
            }
            set
            {
                weltenoItem.Visible = value;
            }
        }

        /// <summary>
        /// Indicates whether is window is DxFeed symbol.
        /// </summary>
        public bool IsDxFeedData
        {
            get
            {
                return dxFeedItem?.Visible ?? false;
            }
            set
            {
                dxFeedItem.Visible = value;
            }
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public WindowCaptionRenderer(INativeWindow window) : base(window)
        {
            // Sets the bar's inner padding before any items exist.
            Padding = new NativeThickness(3, 2, 2, 0);
        }

        /// <summary>
        /// Occurs on mouse down events.
        /// </summary>
        protected override void ProcessMouseDown(NativeMouseEventArgs e)
        {
            base.ProcessMouseDown(e);

            // hit is null when the point is over no item. That lets a right click on empty caption
            // space raise the same callback as a left click on the action button. Clicks on other
            // items raise nothing here.
            var hit = HitTest(e.X, e.Y);
            
            if (e.Button == NativeMouseButtons.Left && hit == actionButton)
            {
                //если нажата кнопка действия
                OnActionButtonClick?.Invoke();
            }
            else if (e.Button == NativeMouseButtons.Right && hit == null)
            {
                //если нажата правая кнопка по области окна
                OnActionButtonClick?.Invoke();
            }
            else if (e.Button == NativeMouseButtons.Left && hit == fullscreenButton)
            {
                //если нажата кнопка полноэкранного режима
                OnFullscreenButtonClick?.Invoke();
            }
        }

        /// <summary>
        /// Performs initialization.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            // Items are added in display order: the first seven set no alignment and the last five
            // are right-aligned.
            items.Add(actionButton = new ToolBarRendererImageButtonItem
            {
                Glyph = Resources.settings_3x,
                Mode = ToolBarRendererImageButtonItemMode.Glyph,
                Padding = 0
            });
            items.Add(captionLabel = new ToolBarRendererLabelItem
            {
                Font = Resources.Fonts.UbuntuRegular12,
                Padding = 5,
                Height = 12
            });
            // simulatedItem keeps its default visibility, while every other badge starts hidden
            // and is shown through its property.
            items.Add(simulatedItem = new ToolbarCaptionRendererSimulatedTradingItem
            {
                Padding = 5
            });
            items.Add(chartSimulatedItem = new ToolbarCaptionRendererSimulatedTradingItem
            {
                Padding = 5,
                Visible = false,
                Text = loc._(g.qf.냀넁()).ToUpper()
            });
            items.Add(keyboardTradingItem = new ToolbarCaptionRendererKeyboardTradingItem
            {
                Visible = false,
                Text = loc._(g.qf.낟냔()).ToUpper()
            });
            items.Add(weltenoItem = new ToolbarCaptionRendererWeltenoItem
            {
                Visible = false
            });
            items.Add(dxFeedItem = new ToolbarCaptionRendererDxFeedItem
            {
                Visible = false
            });
            // Stays hidden until DelayValueMs is set to a nonzero value.
            items.Add(delayItem = new ToolbarCaptionRendererDelayItem()
            {
                Visible = false,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
            });
            items.Add(fullscreenButton = new ToolBarRendererImageButtonItem
            {
                Glyph = Resources.fullscreen,
                Mode = ToolBarRendererImageButtonItemMode.Glyph,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                Padding = 4
            });
            items.Add(minimizeButton = new ToolBarRendererImageButtonItem
            {
                Glyph = Resources.hide,
                Mode = ToolBarRendererImageButtonItemMode.Glyph,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                Padding = 4
            });
            items.Add(maximizeButton = new ToolBarRendererImageButtonItem
            {
                Glyph = Resources.maximize_1x,
                Mode = ToolBarRendererImageButtonItemMode.Glyph,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                Padding = 4
            });
            items.Add(closeButton = new ToolBarRendererImageButtonItem
            {
                Glyph = Resources.close,
                Mode = ToolBarRendererImageButtonItemMode.Glyph,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                Padding = 4
            });

            // Runs only after all items are added, so it sees the full list.
            UpdateLeftRightItemsCache();

            // Applies theme colors now that the buttons exist. Earlier calls skipped them through
            // the null checks in OnThemeChanged.
            OnThemeChanged();
        }

        private void OnLinkingColorUpdated()
        {
            // A linking color takes priority over focus. Without one, a focused window gets the
            // theme's accent text color and an unfocused one gets the primary text color.
            var newColor = (LinkingColor == null) ? (focused ? Application.Instance.Themes.SelectedTheme.AccentTextColor : Application.Instance.Themes.SelectedTheme.PrimaryTextColor) : LinkingColor.Color;
            // captionLabel is null before Initialize, but BGisDirty is still called.
            if (captionLabel != null)
            {
                captionLabel.ForeColor = newColor;
            }
            BGisDirty();
        }

        /// <summary>
        /// Called when theme is changed.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // The background is set unconditionally, while the glyph colors below are set only for
            // buttons that already exist.
            BackgroundColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;

            if (closeButton != null)
            {
                closeButton.GlyphColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
                closeButton.GlyphHoverColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
            }

            if (actionButton != null)
            {
                actionButton.GlyphColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
                actionButton.GlyphHoverColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
            }

            if (maximizeButton != null)
            {
                maximizeButton.GlyphColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
                maximizeButton.GlyphHoverColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
            }

            if (fullscreenButton != null)
            {
                fullscreenButton.GlyphColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
                fullscreenButton.GlyphHoverColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
            }

            // Ends by recomputing the caption color, because it comes from theme colors when no
            // linking color is set.
            OnLinkingColorUpdated();
        }
    }
}
