/*
 * Stores a value together with a display format and status. It is writable only when the value
 * parses as an integer.
 */
namespace 냣;

internal sealed class FormattedValueItem : 난.ValueItem
{
        public string Format { get; set; }
        public 난.난낺 Status { get; set; }

        public FormattedValueItem(string format, string value)
        {
            // The string "15" makes the item writable, while "1.5" or "abc" do not.
            IsWrittible = int.TryParse(value, out var _);
            IsScrollable = true;
            Format = format;
            Value = value;
            Status = 난.난낺.낒낤낡;
        }

        public override string ToString() => Format + g.qf.난냖() + Value;
}
