/*
 * Adapts a WPF FrameworkElement to the platform's INativeLayout, mapping alignment, margin, size,
 * visibility and grid placement onto the element's own properties. Every setter writes the element
 * and then raises ValueChanged, and size and margin setters force a layout pass first so readers
 * see the new values. A relative margin is kept as a MultiBinding on the parent window's size and
 * state, recomputed by a converter as percentages of the window's client size; setting a fixed
 * Margin removes that binding.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Controls;

using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;

namespace WPFCreator;
public class WPFLayout : BindableEntity, INativeLayout
{
    /// <summary>
    /// The wrapped element; every property reads and writes it directly, so the layout holds no
    /// values of its own apart from the two relative-margin records.
    /// </summary>
    internal FrameworkElement FrameworkElement;

    public WPFLayout(FrameworkElement frameworkElement)
    {
        FrameworkElement = frameworkElement;
    }

    /// <summary>
    /// Raised after each property change, and only from setters; changes made to the element by
    /// other code do not raise it.
    /// </summary>
    public event Action ValueChanged;

    public NativeHorizontalAlignment HorizontalAlignment
    {
        // The casts between enums go by numeric value, so they rely on the native alignment enums
        // numbering their members as WPF does.
        get => (NativeHorizontalAlignment)FrameworkElement.HorizontalAlignment;
        set
        {
            FrameworkElement.HorizontalAlignment = (HorizontalAlignment)value;
            ValueChanged?.Invoke();
        }
    }

    public NativeVerticalAlignment VerticalAlignment
    {
        get => (NativeVerticalAlignment)FrameworkElement.VerticalAlignment;
        set
        {
            FrameworkElement.VerticalAlignment = (VerticalAlignment)value;
            ValueChanged?.Invoke();
        }
    }

    public NativeThickness Margin
    {
        get => new NativeThickness
        {
            Left = FrameworkElement.Margin.Left,
            Right = FrameworkElement.Margin.Right,
            Top = FrameworkElement.Margin.Top,
            Bottom = FrameworkElement.Margin.Bottom,
        };
        set
        {
            // Removes any relative-margin binding from SetRelativeMarginType; without this the
            // binding would override the fixed margin on the next window resize.
            BindingOperations.ClearBinding
            (
                FrameworkElement,
                FrameworkElement.MarginProperty
            );

            FrameworkElement.Margin =
                new Thickness
                (
                    value.Left,
                    value.Top,
                    value.Right,
                    value.Bottom
                );
            // Forces an immediate layout pass so ActualWidth and ActualHeight read back the effect
            // of the new margin at once.
            FrameworkElement.UpdateLayout();
            ValueChanged?.Invoke();
        }
    }

    /// <summary>
    /// Both thickness records are stored before the binding is created, so callers can read back
    /// the values in effect; a null marginNonClient is replaced by a zero thickness inside the
    /// converter.
    /// </summary>
    public void SetRelativeMarginType(NativeThickness marginRelative, INativeWindow parent, NativeThickness marginNonClient = null)
    {
        this.MarginRelative = marginRelative;
        this.MarginNonClient = marginNonClient;
        RelativeLayout.SetRelativeLayout(this.FrameworkElement, parent as Window, marginRelative, marginNonClient);
    }

    public NativeThickness MarginRelative { get; private set; }
    public NativeThickness MarginNonClient { get; private set; }

    public double Width
    {
        // The getter returns the rendered ActualWidth, not the requested Width, which is why the
        // setter calls UpdateLayout before raising ValueChanged.
        get => FrameworkElement.ActualWidth;

        set
        {
            FrameworkElement.Width = value;
            FrameworkElement.UpdateLayout();
            ValueChanged?.Invoke();
        }
    }

    public double Height
    {
        get => FrameworkElement.ActualHeight;
        set
        {
            FrameworkElement.Height = value;
            FrameworkElement.UpdateLayout();
            ValueChanged?.Invoke();
        }
    }

    [Bindable("visible")]
    public bool Visible
    {
        get => FrameworkElement.Visibility == Visibility.Visible;
        // The change is queued on the element's dispatcher and not applied at once, so reading
        // Visible straight after setting it can still return the old value, and ValueChanged fires
        // only once the queued change runs; false collapses the element, so it takes no layout
        // space.
        set => FrameworkElement.Dispatcher.InvokeAsync(() =>
        {
            FrameworkElement.Visibility = value ? Visibility.Visible : Visibility.Collapsed;

            this.ValueChanged?.Invoke();
        });
    }

    public int Row
    {
        // Row, Column and their spans are Grid attached properties; they are stored on any element
        // but only take effect when its parent is a Grid.
        get => (int)FrameworkElement.GetValue(Grid.RowProperty);
        set
        {
            FrameworkElement.SetValue(Grid.RowProperty, value);
            ValueChanged?.Invoke();
        }
    }

    public int Column
    {
        get => (int)FrameworkElement.GetValue(Grid.ColumnProperty);
        set
        {
            FrameworkElement.SetValue(Grid.ColumnProperty, value);
            ValueChanged?.Invoke();
        }
    }

    public int RowSpan
    {
        get => (int)FrameworkElement.GetValue(Grid.RowSpanProperty);
        set
        {
            FrameworkElement.SetValue(Grid.RowSpanProperty, value);
            ValueChanged?.Invoke();
        }
    }

    public int ColumnSpan
    {
        get => (int)FrameworkElement.GetValue(Grid.ColumnSpanProperty);
        set
        {
            FrameworkElement.SetValue(Grid.ColumnSpanProperty, value);
            ValueChanged?.Invoke();
        }
    }

    internal class RelativeLayout
    {
        public static void SetRelativeLayout(FrameworkElement control, Window parent, NativeThickness values, NativeThickness fixedValues)
        {
            // The three bindings mainly serve to re-run the converter whenever the parent window's
            // width, height or state changes.
            var binding = new MultiBinding();
            binding.Bindings.Add(new System.Windows.Data.Binding("ActualWidth") { Source = parent });
            binding.Bindings.Add(new System.Windows.Data.Binding("ActualHeight") { Source = parent });
            binding.Bindings.Add(new System.Windows.Data.Binding("WindowState") { Source = parent });
            binding.Converter = new WidthHeightToMarginConverter(parent) 
                                { MarginRelative = values, MarginNonClient = fixedValues ?? new NativeThickness(0) };
            control.SetBinding(FrameworkElement.MarginProperty, binding);
        }

        private class WidthHeightToMarginConverter : IMultiValueConverter
        {
            public NativeThickness MarginRelative { get; set; }
            public NativeThickness MarginNonClient { get; set; }
            private readonly Window parent;
            public WidthHeightToMarginConverter(Window parent) 
            {
                this.parent = parent;
                // Defaults to zero, but the initializer in SetRelativeMarginType replaces it with
                // the value passed in, or zero when none is given.
                this.MarginNonClient = new NativeThickness(0);
            }

            /// <summary>
            /// The bound width and height are read and then replaced by the parent's ActualWidth
            /// and ActualHeight, so the converter always uses the window's current size and takes
            /// only the window state from values.
            /// </summary>
            public object Convert(object[] values, Type targetType, object parameter,
                System.Globalization.CultureInfo culture)
            {
                var width = (double)values[0];
                var height = (double)values[1];

                width = parent.ActualWidth;
                height = parent.ActualHeight;

                #region FW-18063

                // When maximized, the restore bounds are used in place of the maximized size, so
                // the margin stays the one computed for the normal window size.
                if ((WindowState)values[2] == WindowState.Maximized)
                {
                    width = parent.RestoreBounds.Width;
                    height = parent.RestoreBounds.Height;
                }
                // The non-client margin is taken off first, so percentages apply to the remaining
                // area; for example an 800-wide window with 8 on each side leaves 784.
                width -= MarginNonClient.Left + MarginNonClient.Right;
                height -= MarginNonClient.Top + MarginNonClient.Bottom;
                #endregion

                // Each side is the fixed margin plus a percentage of the remaining size, rounded;
                // continuing the example, a relative Left of 10 gives 8 + 784 / 100 * 10 = 86.4,
                // rounded to 86.
                return new Thickness
                {
                    Left = Math.Round(MarginNonClient.Left + width / 100.0 * MarginRelative.Left),
                    Top = Math.Round(MarginNonClient.Top + height / 100.0 * MarginRelative.Top),
                    Right = Math.Round(MarginNonClient.Right + width / 100.0 * MarginRelative.Right),
                    Bottom = Math.Round(MarginNonClient.Bottom + height / 100.0 * MarginRelative.Bottom),
                };
            }

            /// <summary>
            /// Returning null makes the binding one-way in effect: a margin set on the element is
            /// never written back to the window.
            /// </summary>
            public object[] ConvertBack(object value, Type[] targetTypes, object parameter,
                System.Globalization.CultureInfo culture)
            {
                return null;
            }
        }
    }
}
