/*
 * Holds Atom Publishing Protocol names as string constants: the service, workspace, collection and
 * categories element names, their attributes, and the protocol namespace URI with its usual
 * prefix.
 */
using System.Diagnostics.CodeAnalysis;

namespace System.ServiceModel.Syndication
{
    internal static class App10Constants
    {
        public const string Accept = "accept";
        public const string Categories = "categories";
        public const string Collection = "collection";
        public const string Fixed = "fixed";
        public const string Href = "href";

        [SuppressMessage("Microsoft.Design", "CA1707:IdentifiersShouldNotContainUnderscores", Justification = "This is not part of public API surface")]
        public const string Namespace = "http://www.w3.org/2007/app";

        /// <summary>
        /// In XML the prefix can differ; elements match by the Namespace URI, not by this prefix.
        /// </summary>
        public const string Prefix = "app";
        public const string Service = "service";
        public const string Workspace = "workspace";
    }
}
