using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>A plain name handed to a rename dialog with the rules a new name must keep.</summary>
    public class Renamable : IRenamable
    {
        public string Name { get; set; }

        /// <summary>Names already taken (a new name equal to one of them is refused).</summary>
        public List<string> ExcludeNames { get; set; } = new List<string>();

        public bool AllowEmptyName { get; set; }

        public bool AllowFileSystemForbiddenSymbols { get; set; } = true;

        public bool IsNameAllowed(string s, ref string error)
        {
            if (!this.AllowEmptyName && string.IsNullOrWhiteSpace(s))
            {
                error = "The name cannot be empty";
                return false;
            }

            if (!this.AllowFileSystemForbiddenSymbols && s != null && s.IndexOfAny(Path.GetInvalidFileNameChars()) != -1)
            {
                error = "The name contains characters not allowed in a file name";
                return false;
            }

            if (s != this.Name && this.ExcludeNames != null && this.ExcludeNames.Contains(s))
            {
                error = "The name is already used";
                return false;
            }

            return true;
        }
    }
}
