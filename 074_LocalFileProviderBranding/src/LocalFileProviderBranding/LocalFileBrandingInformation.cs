/*
 * Loads branding settings from an XML file in Const.EXECUTING_FOLDER and exposes them as read-only
 * properties, a list of resource file names and a set of hidden items. The constructor reads the
 * file and hands the named element to FromXElement. FromXElement copies each tag it finds into a
 * property, builds the help-link array and fills the hidden-item set. The constructor then calls
 * ScanResources, which lists files under Resources/plug-ins beside the executing assembly.
 * GetResource opens those files by their relative names, and IsItemHidden checks keys built by
 * GetItemKey the same way they were stored.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Xml.Linq;
using Localization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace LocalFileProviderBranding
{
    public partial class LocalFileBrandingInformation : IBrandingInformation, IXElementSerialization
    {
        #region Params
        /// <summary>
        /// Folder names joined under the assembly folder to find plug-in resources; ScanResources
        /// also uses their lengths to strip that prefix from each found path.
        /// </summary>
        const string FOLDER_NAME_RESOURCES = "Resources";
        const string FOLDER_NAME_PLUGINS = "plug-ins";

        /// <summary>
        /// Keys of the form itemType + separator + itemName, added by FromXElement and looked up by
        /// IsItemHidden; as a set, it keeps a duplicate entry only once.
        /// </summary>
        private readonly HashSet<string> _hiddenItems;
        /// <summary>
        /// Paths relative to Resources/plug-ins, in the order Directory.GetFiles returned them;
        /// empty if the folder is missing or the scan failed early.
        /// </summary>
        private readonly List<string> _resourceNameList;

        /// <summary>
        /// Set by ScanResources from the executing assembly's location rather than from
        /// Const.EXECUTING_FOLDER; GetResource builds its paths from it.
        /// </summary>
        private string executingFolder;

        private string _applicationName;
        private string _applicationID;
        private string _copyrightDetails;
        private string _privacePolicyUrl;
        private string _termsOfUseUrl;
        private string _officialWebSite;
        private string _liveChatUrl;
        private string _updateUrl;
        private string _pricingPageUrl;
        private string _accountDashboardUrl;
        private string _welcomeScreenText;
        private string _helpCustomUrl;
        private string _gitCustomUrl;
        private string _releaseNotesUrl;
        private bool _isGrayLabel;
        private BrandingInformationHelpLink[] _helpLinks;

        /// <summary>
        /// Every property here has a private setter and is written only by FromXElement; apart from
        /// HelpLinks, a property whose tag is absent keeps its default of null or false.
        /// </summary>
        public string ApplicationName
        {
            get { return _applicationName; }
            private set { _applicationName = value; }
        }
        public string ApplicationID
        {
            get { return _applicationID; }
            private set { _applicationID = value; }
        }
        public string CopyrightDetails
        {
            get { return _copyrightDetails; }
            private set { _copyrightDetails = value; }
        }
        public string PrivacePolicyUrl
        {
            get { return _privacePolicyUrl; }
            private set { _privacePolicyUrl = value; }
        }
        public string TermsOfUseUrl
        {
            get { return _termsOfUseUrl; }
            private set { _termsOfUseUrl = value; }
        }
        public string OfficialWebSite
        {
            get { return _officialWebSite; }
            private set { _officialWebSite = value; }
        }
        public string LiveChatUrl
        {
            get { return _liveChatUrl; }
            private set { _liveChatUrl = value; }
        }
        public string UpdateUrl
        {
            get { return _updateUrl; }
            private set { _updateUrl = value; }
        }
        public string PricingPageUrl
        {
            get { return _pricingPageUrl; }
            private set { _pricingPageUrl = value; }
        }
        public string AccountDashboardUrl
        {
            get { return _accountDashboardUrl; }
            private set { _accountDashboardUrl = value; }
        }
        public string WelcomeScreenText
        {
            get { return _welcomeScreenText; }
            private set { _welcomeScreenText = value; }
        }
        public string HelpCustomURL
        {
            get { return _helpCustomUrl; }
            private set { _helpCustomUrl = value; }
        }
        public string GitCustomURL
        {
            get { return _gitCustomUrl; }
            private set { _gitCustomUrl = value; }
        }
        public string ReleaseNotesURL
        {
            get { return _releaseNotesUrl; }
            private set { _releaseNotesUrl = value; }
        }
        public bool IsGrayLabel
        {
            get { return _isGrayLabel; }
            private set { _isGrayLabel = value; }
        }
        public BrandingInformationHelpLink[] HelpLinks
        {
            get { return _helpLinks; }
            private set { _helpLinks = value; }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Throws FileNotFoundException when the branding file is missing. The collections are
        /// created first because FromXElement adds to _hiddenItems, and ScanResources adds to
        /// _resourceNameList.
        /// </summary>
        public LocalFileBrandingInformation()
        {
            this._hiddenItems = new HashSet<string>();
            this._resourceNameList = new List<string>();

            string filePath = Path.Combine(Const.EXECUTING_FOLDER, StringTable.BrandingConfigFileName());

            if (!File.Exists(filePath))
            {
                throw new FileNotFoundException(filePath);
            }

            // XDocument.Element looks only at the document's top level, so this finds the root
            // element only when the root carries that name.
            XElement element = XDocument.Load(filePath).Element(StringTable.BrandingInformation());
            this.FromXElement(element, null);

            // Runs only if parsing succeeded, since an exception from FromXElement leaves the
            // constructor; ScanResources logs its own errors instead of throwing.
            this.ScanResources();
        }
        #endregion

        #region Implementation of IBrandingInformation
        /// <summary>
        /// Returns a new array, so callers cannot change the stored list through it.
        /// </summary>
        public string[] GetResourceNames()
        {
            return _resourceNameList.ToArray();
        }

        /// <summary>
        /// resourceName is a path relative to Resources/plug-ins, as returned by GetResourceNames.
        /// Returns null for a null or empty name, a missing file, or any exception, which is
        /// logged. The caller owns the returned stream and must dispose it; FileShare.ReadWrite
        /// allows others to keep the file open for writing meanwhile.
        /// </summary>
        public Stream GetResource(string resourceName)
        {
            if (string.IsNullOrEmpty(resourceName)) { return null; }

            try
            {
                string path = Path.Combine(this.executingFolder, FOLDER_NAME_RESOURCES, FOLDER_NAME_PLUGINS, resourceName);

                if (File.Exists(path))
                {
                    return new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            return null;
        }
        #endregion

        #region Implementation of IXElementSerialization
        /// <summary>
        /// Reads optional child elements of element; deserializationInfo is not used. Most tags are
        /// copied as raw text, so an empty tag sets an empty string. A second call overwrites the
        /// tags it finds, keeps properties whose tags are absent, always replaces HelpLinks, and
        /// adds to the existing hidden set.
        /// </summary>
        public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
            XElement applicationNameElement = element.Element(StringTable.ApplicationName());
            if (applicationNameElement != null)
            {
                this.ApplicationName = applicationNameElement.Value;

                // Only a 32-bit process gets StringTable.X86Suffix() appended to the name.
                if (!Environment.Is64BitProcess)
                {
                    this.ApplicationName += StringTable.X86Suffix();
                }
            }

            XElement applicationIDElement = element.Element(StringTable.ApplicationID());
            if (applicationIDElement != null)
            {
                this.ApplicationID = applicationIDElement.Value;
            }

            XElement copyrightDetailsElement = element.Element(StringTable.CopyrightDetails());
            if (copyrightDetailsElement != null)
            {
                this.CopyrightDetails = copyrightDetailsElement.Value;
            }

            XElement privacyPolicyUrlElement = element.Element(StringTable.PrivacyPolicyUrl());
            if (privacyPolicyUrlElement != null)
            {
                this.PrivacePolicyUrl = privacyPolicyUrlElement.Value;
            }

            XElement termsOfUseUrlElement = element.Element(StringTable.TermsOfUseUrl());
            if (termsOfUseUrlElement != null)
            {
                this.TermsOfUseUrl = termsOfUseUrlElement.Value;
            }

            XElement officialWebSiteElement = element.Element(StringTable.OfficialWebSite());
            if (officialWebSiteElement != null)
            {
                this.OfficialWebSite = officialWebSiteElement.Value;
            }

            XElement liveChatUrlElement = element.Element(StringTable.LiveChatUrl());
            // An empty live chat value is skipped, unlike the other tags, so an empty tag keeps
            // the earlier value. The text is HTML-decoded, so entities such as &amp; become
            // literal characters.
            if (liveChatUrlElement != null && !string.IsNullOrEmpty(liveChatUrlElement.Value))
            {
                this.LiveChatUrl = WebUtility.HtmlDecode(liveChatUrlElement.Value);
            }

            XElement updateUrlElement = element.Element(StringTable.UpdateUrl());
            if (updateUrlElement != null)
            {
                this.UpdateUrl = updateUrlElement.Value;
            }

            XElement pricingPageUrlElement = element.Element(StringTable.PricingPageUrl());
            if (pricingPageUrlElement != null)
            {
                this.PricingPageUrl = pricingPageUrlElement.Value;
            }

            XElement accountDashboardUrlElement = element.Element(StringTable.AccountDashboardUrl());
            if (accountDashboardUrlElement != null)
            {
                this.AccountDashboardUrl = accountDashboardUrlElement.Value;
            }

            XElement welcomScreenTextElement = element.Element(StringTable.WelcomeScreenText());
            if (welcomScreenTextElement != null)
            {
                this.WelcomeScreenText = welcomScreenTextElement.Value;
            }

            XElement customHelpUrlElement = element.Element(StringTable.HelpCustomUrl());
            if (customHelpUrlElement != null)
            {
                this.HelpCustomURL = customHelpUrlElement.Value;
            }

            XElement customGitUrlElement = element.Element(StringTable.GitCustomUrl());
            if (customGitUrlElement != null)
            {
                this.GitCustomURL = customGitUrlElement.Value;
            }

            XElement releaseNotesUrlElement = element.Element(StringTable.ReleaseNotesUrl());
            if (releaseNotesUrlElement != null)
            {
                this.ReleaseNotesURL = releaseNotesUrlElement.Value;
            }

            XElement grayLabelUrlElement = element.Element(StringTable.GrayLabel());
            if (grayLabelUrlElement != null)
            {
                this.IsGrayLabel = grayLabelUrlElement.ToBool();
            }

            XElement helplinksElement = element.Element(StringTable.HelpLinks());
            // Each child of the help-links element becomes one link, whatever its name. A missing
            // Text or URL attribute gives null. Separator is true only when the SeparatorBefore
            // attribute, lower-cased, equals StringTable.True(). Without the element, the result
            // is an empty array, never null.
            this.HelpLinks =
                helplinksElement?.Elements().
                    Select(el => new BrandingInformationHelpLink()
                    {
                        Text = el.Attribute(StringTable.Text())?.Value,
                        URL = el.Attribute(StringTable.URL())?.Value,
                        Separator = el.Attribute(StringTable.SeparatorBefore())?.Value.ToLower() == StringTable.True()
                    }).ToArray() ?? Array.Empty<BrandingInformationHelpLink>();

            XElement hideElement = element.Element(StringTable.HideItems());
            // Returning here skips only the hidden items; every earlier property has already been
            // set.
            if (hideElement == null)
            {
                return;
            }

            // Each child names an item type, and only children whose Hide attribute equals
            // StringTable.HiddenValue() count. Each of their child elements' text becomes one
            // hidden name. Example: a child named Type with that attribute and sub-elements
            // holding A and B adds the keys for (Type, A) and (Type, B).
            foreach (XElement itemElement in hideElement.Elements())
            {
                if (itemElement.Attribute(StringTable.Hide())?.Value == StringTable.HiddenValue())
                {
                    foreach (XElement subItemElement in itemElement.Elements())
                    {
                        // XName.ToString() gives {namespace}local for a namespaced element, so
                        // IsItemHidden callers must pass the type in that same form.
                        _hiddenItems.Add(GetItemKey(itemElement.Name.ToString(), subItemElement.Value));
                    }
                }
            }
        }
        #endregion

        #region Private methods
        /// <summary>
        /// Lists every file under Resources/plug-ins, including subfolders, and records its name relative to
        /// Resources/plug-ins.
        /// </summary>
        private void ScanResources()
        {
            try
            {
                // Setting executingFolder here, inside the try, means GetResource depends on this
                // scan having got this far.
                this.executingFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                string resourcesFolder = Path.Combine(this.executingFolder, FOLDER_NAME_RESOURCES, FOLDER_NAME_PLUGINS);

                if (Directory.Exists(resourcesFolder))
                {
                    // SearchOption.AllDirectories includes files in nested subfolders, so names
                    // may contain directory separators.
                    foreach (string file in Directory.GetFiles(resourcesFolder, StringTable.AllFilesPattern(), SearchOption.AllDirectories))
                    {
                        // Strips the three prefixes by length, each plus one separator character.
                        // Example: with executingFolder C:\App, the file
                        // C:\App\Resources\plug-ins\sub\x.png loses 7, then 10, then 9 characters
                        // and becomes sub\x.png.
                        _resourceNameList.Add(file.Remove(0, this.executingFolder.Length + 1).
                            Remove(0, FOLDER_NAME_RESOURCES.Length + 1).
                            Remove(0, FOLDER_NAME_PLUGINS.Length + 1));
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged and the constructor still completes, keeping any names added
                // before it.
                Core.Instance.Loggers.Log(ex);
            }
        }
        #endregion

        #region public methods
        /// <summary>
        /// True only when FromXElement stored this exact pair; matching is case-sensitive, because
        /// the set uses the default string comparer.
        /// </summary>
        public bool IsItemHidden(string itemType, string itemName) => _hiddenItems.Contains(GetItemKey(itemType, itemName));
        #endregion

        #region Static methods
        /// <summary>
        /// Both storing and lookup build keys here, so the two always use the same format.
        /// </summary>
        private static string GetItemKey(string itemType, string itemName) => itemType + StringTable.ItemKeySeparator() + itemName;
        #endregion
    }
}
