using System.ComponentModel;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to layout of native control.
    /// </summary>
    public interface INativeLayout : IBindableEntity, INotifyPropertyChanged
    {
        /// <summary>
        /// This property is provide access to horizontal alignment of control.
        /// </summary>
        NativeHorizontalAlignment HorizontalAlignment { get; set; }

        /// <summary>
        /// This property is provide access to vertical alignment of control.
        /// </summary>
        NativeVerticalAlignment VerticalAlignment { get; set; }

        /// <summary>
        /// This property is provide access to margin of the control.
        /// </summary>
        NativeThickness Margin { get; set; }

        /// <summary>
        /// Set the type of margin to represent (fixed value, relatively to the window's width/height or relatively to the nonclient area).
        /// </summary>
        void SetRelativeMarginType(NativeThickness value, INativeWindow parent, NativeThickness fixedValue = null);

        /// <summary>
        /// Margin of the control (relative representation).
        /// Depend from window size.
        /// </summary>
        NativeThickness MarginRelative { get; }

        /// <summary>
        /// Margin of the non client area (borders) of the window.
        /// </summary>
        NativeThickness MarginNonClient { get; }

        /// <summary>
        /// The width of control.
        /// </summary>
        double Width { get; set; }

        /// <summary>
        /// The height of control.
        /// </summary>
        double Height { get; set; }

        /// <summary>
        /// Defines visibility of the control.
        /// </summary>
        bool Visible { get; set; }

        #region Grid

        /// <summary>
        /// 0-based index based on grid definitions for rows. Defines in what row cell should be placed.
        /// </summary>
        int Row { get; set; }

        /// <summary>
        /// 0-based index based on grid definitions for columns. Defines in what column cell should be placed.
        /// </summary>
        int Column { get; set; }

        /// <summary>
        /// Defines how many rows should this cell occupy on grid. By default, this value is 1.
        /// </summary>
        int RowSpan { get; set; }

        /// <summary>
        /// Defines how many columns should this cell occupy on grid. By default, this value is 1.
        /// </summary>
        int ColumnSpan { get; set; }

        #endregion
    }
}
