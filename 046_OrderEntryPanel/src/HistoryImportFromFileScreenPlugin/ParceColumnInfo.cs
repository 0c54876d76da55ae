namespace HistoryImportFromFileScreenPlugin
{
    using System;
    using System.Reflection;

    /// <summary>
    /// Represents information about column in parce columns window
    /// </summary>
    internal sealed class ParceColumnInfo
    {
        /// <summary>
        /// Backingfield for switch column
        /// </summary>
        private bool enabled;

        /// <summary>
        /// Backing field for column index
        /// </summary>
        private int columnIndex;

        /// <summary>
        /// Event raised when colimn information changed
        /// </summary>
        internal event Action IndexChanged;

        /// <summary>
        /// Initializes new instance of <see cref="ParceColumnInfo"/>
        /// </summary>
        public ParceColumnInfo()
        {
            // Starts enabled; AddPropInfo then sets the real state. IndexChanged has no
            // subscribers yet, so nothing is raised here.
            this.Enabled = true;
        }

        /// <summary>
        /// Gets or sets is change enability is allowed, or set to true always.
        /// </summary>
        public bool AllowChangeEnability { get; set; }

        /// <summary>
        /// Gets ot sets column name
        /// </summary>
        public string Label { get; set; }

        /// <summary>
        /// Gets or sets is item enabled
        /// </summary>
        public bool Enabled
        {
            get => this.enabled;
            set
            {
                // Setting the same value raises no event, which keeps unchanged assignments from
                // triggering preview rebuilds.
                if (this.enabled == value)
                {
                    return;
                }

                this.enabled = value;

                this.IndexChanged?.Invoke();
            }
        }

        /// <summary>
        /// Gets or sets current column index
        /// </summary>
        public int ColumnIndex
        {
            get => this.columnIndex;
            set
            {
                // Same guard as Enabled; only a real index change raises IndexChanged.
                if (this.columnIndex == value)
                {
                    return;
                }

                this.columnIndex = value;

                this.IndexChanged?.Invoke();
            }
        }

        /// <summary>
        /// Gets value signalized that parsing error present
        /// </summary>
        public bool ParsingError { get; internal set; }

        /// <summary>
        /// Gets or sets property info which will be setter for parced value
        /// </summary>
        public PropertyInfo PropertyInfo { get; set; }

        /// <summary>
        /// Gets file preview
        /// </summary>
        public string Preview { get; internal set; }
    }
}
