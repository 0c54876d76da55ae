namespace WooXVendor.Common
{
    /// <summary>
    /// The stream adapter's protocol constants (keys, events and topics S14..S43). Their texts are not in the
    /// repository: each is a marker of its own name.
    /// </summary>
    internal partial class Constants
    {
        internal const string S14 = "{S14}";
        internal const string S15 = "{S15}";
        internal const string S16 = "{S16}";
        internal const string S27 = "{S27}";
        internal const string S28 = "{S28}";
        internal const string S29 = "{S29}";
        internal const string S30 = "{S30}";
        internal const string S31 = "{S31}";
        internal const string S32 = "{S32}";
        internal const string S33 = "{S33}";
        internal const string S34 = "{S34}";
        internal const string S35 = "{S35}";
        internal const string S36 = "{S36}";
        internal const string S37 = "{S37}";
        internal const string S38 = "{S38}";
        internal const string S39 = "{S39}";
        internal const string S40 = "{S40}";
        internal const string S41 = "{S41}";
        internal const string S42 = "{S42}";
        internal const string S43 = "{S43}";
    }
}
