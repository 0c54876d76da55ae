/*
 * Builds the application's version list from XML. Each child of one container element is parsed by
 * AppVersionInfo. All versions, and the stable subset, are then sorted newest first, and the first
 * of each becomes CurrentBeta and CurrentStable. An optional element supplies the out-of-support
 * caption, and writing back to XML is not supported.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.PresentationLayer
{
    public sealed class AppVersionsFileWrapper : IXElementSerialization
    {
        public Version CurrentStable { get; private set; }

        public Version CurrentBeta { get; private set; }

        public IEnumerable<Version> AllAllowedVersions { get; private set; }

        public IEnumerable<Version> StableVersions { get; private set; }

        public string OutOfSupportCaption { get; private set; }

        public AppVersionsFileWrapper()
        {
            // Empty arrays keep both lists non-null before FromXElement runs or when it never
            // does.
            this.AllAllowedVersions = Array.Empty<Version>();
            this.StableVersions = Array.Empty<Version>();
        }

        public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
            // If the container element is absent, both lists stay empty and both current versions
            // come out null.
            var allAvailableAppVersions = Array.Empty<AppVersionInfo>();
            var appVersionsXMLElement = element.Element(a.bt.냑());
            if (appVersionsXMLElement != null)
            {
                allAvailableAppVersions = appVersionsXMLElement.Elements().Select(_ =>
                {
                    AppVersionInfo x = new AppVersionInfo();
                    x.FromXElement(_, deserializationInfo);
                    return x;
                }).ToArray();
            }

            this.AllAllowedVersions = allAvailableAppVersions.Select(_ => _.Version).OrderByDescending(_ => _).ToArray();
            this.StableVersions = allAvailableAppVersions.Where(_ => _.VersionType == VersionType.Stable).Select(_ => _.Version).OrderByDescending(_ => _).ToArray();
            this.CurrentStable = StableVersions.FirstOrDefault();
            // CurrentBeta is the highest version of any type, so it can be a stable one: for
            // entries 1.2 stable and 1.1 beta, both CurrentStable and CurrentBeta are 1.2.
            this.CurrentBeta = AllAllowedVersions.FirstOrDefault();

            var outOfSupportCaptionElement = element.Element(a.bt.나());
            if (outOfSupportCaptionElement != null)
            {
                this.OutOfSupportCaption = outOfSupportCaptionElement.Value;
            }
        }

        public XElement ToXElement()
        {
            throw new NotSupportedException();
        }
    }
}
