namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>Compares texts as people read them: runs of digits by their number ("Chart 2" before "Chart 10"), the rest
/// by the given string comparison.</summary>
public class DotNetNaturalSortComparer : IComparer<string>
{
    private readonly StringComparison comparison;

    public DotNetNaturalSortComparer(StringComparison comparison = StringComparison.CurrentCulture)
    {
        this.comparison = comparison;
    }

    public int Compare(string x, string y)
    {
        if (ReferenceEquals(x, y))
            return 0;
        if (x == null)
            return -1;
        if (y == null)
            return 1;

        int i = 0, j = 0;
        while (i < x.Length && j < y.Length)
        {
            if (char.IsDigit(x[i]) && char.IsDigit(y[j]))
            {
                int si = i, sj = j;
                while (i < x.Length && char.IsDigit(x[i])) i++;
                while (j < y.Length && char.IsDigit(y[j])) j++;

                string a = x.Substring(si, i - si).TrimStart('0');
                string b = y.Substring(sj, j - sj).TrimStart('0');
                if (a.Length != b.Length)
                    return a.Length.CompareTo(b.Length);
                int digits = string.CompareOrdinal(a, b);
                if (digits != 0)
                    return digits;
            }
            else
            {
                int si = i, sj = j;
                while (i < x.Length && !char.IsDigit(x[i])) i++;
                while (j < y.Length && !char.IsDigit(y[j])) j++;

                int text = string.Compare(x.Substring(si, i - si), y.Substring(sj, j - sj), this.comparison);
                if (text != 0)
                    return text;
            }
        }

        return (x.Length - i).CompareTo(y.Length - j);
    }
}
