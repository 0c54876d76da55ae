/*
 * Verifies that an XML file beside the executing assembly carries exactly one XML signature made
 * with the certificate of a signed file in the same folder. It then checks that the XML records
 * the executing assembly's checksum and version and reads from it a set of relative paths. Files
 * in a folder under the executing folder, and loaded assemblies, are checked only when their
 * relative path is in that set. Each failure ends the process through Environment.Exit(0), so
 * Check either returns after its final log or does not return at all.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer
{
    internal static class AssemplySignatureHelper
    {
        public static void Check()
        {
            Core.Instance.Loggers.Log(a.bt.낒남());
            Assembly app = Assembly.GetExecutingAssembly();
            // The XML file is resolved from the directory of the executing assembly's Location,
            // not from the current working directory.
            string configXmlPath = Path.Combine(Path.GetDirectoryName(app.Location), a.bt.낒낺());
            CheckXmlSignature(configXmlPath);

            // ReadData runs only after CheckXmlSignature has returned, and each ends the process
            // on failure, so the path set is only built from a file whose signature matched.
            HashSet<string> hashes = ReadData(configXmlPath);

            string iconsPath = Path.GetFullPath(Path.Combine(Const.EXECUTING_FOLDER, a.bt.낒낚()));
            string[] iconsFiles = Directory.GetFiles(iconsPath, a.bt.낒냸());
            foreach (string file in iconsFiles)
            {
                // Files whose relative path is not listed are skipped; only listed ones go to
                // IconChecker.CheckIcon.
                if (IsContains(hashes, file, iconsPath))
                    IconChecker.CheckIcon(file);
            }


            Assembly[] appAssemblies = AppDomain.CurrentDomain.GetAssemblies();
            string appAssemblyHash = app.GetAssemblyChecksum();
            string appAssemblyVersionHash = app.GetAssemblyVersionChecksum();

            foreach (Assembly assembly in appAssemblies)
            {
                // Assembly locations are also made relative to iconsPath, so XML entries for
                // assemblies have to be written relative to that folder too.
                if(IsContains(hashes, assembly.Location, iconsPath))
                {
                    string hash1 = assembly.GetAssemblyChecksum();
                    // Every failure exits with code 0, so a rejected check looks like a normal
                    // exit to whatever started the process.
                    if (hash1 != appAssemblyHash)
                        Environment.Exit(0);

                    string hash2 = assembly.GetAssemblyVersionChecksum();
                    if (hash2 != appAssemblyVersionHash)
                        Environment.Exit(0);

                    IconChecker.CheckIcon(assembly.Location);
                }
            }
            Core.Instance.Loggers.Log(a.bt.낒낸());
        }

        static HashSet<string> ReadData(string configXmlPath)
        {
            XElement xml;
            try
            {
                xml = XElement.Load(configXmlPath);
                Assembly app = Assembly.GetExecutingAssembly();

                string appAssemblyHash = app.GetAssemblyChecksum();
                string appAssemblyVersionHash = app.GetName().Version.ToString(3);
                // With ?. a missing element yields null, which never equals the computed value and
                // so also leads to exit.
                if (xml.Element(a.bt.낒낦())?.Value != appAssemblyHash)
                    Environment.Exit(0);
                if (xml.Element(a.bt.낒낽())?.Value != appAssemblyVersionHash)
                    Environment.Exit(0);

                HashSet<string> hashes = new HashSet<string>();
                // If this element is missing, Element returns null and the loop throws, which the
                // catch turns into an exit; empty values are not added.
                foreach (XElement element in xml.Element(a.bt.낒냵()).Elements())
                {
                    if (!string.IsNullOrEmpty(element.Value))
                        hashes.Add(element.Value);
                }
                return hashes;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                Environment.Exit(0);
            }

            // The method must return on every path, but Environment.Exit ends the process, so null
            // is not returned in practice.
            return null;
        }

        static bool IsContains(HashSet<string> hashes, string filePath, string directory)
        {
            // This keeps Substring in GetFile from throwing; only lengths are compared, so any
            // longer path is cut at the directory's length whatever its prefix.
            if (filePath.Length < directory.Length)
                return false;

            string file = GetFile(directory, filePath);

            return hashes.Contains(file);
        }

        static void CheckXmlSignature(string file)
        {
            try
            {
                // Whitespace is part of the signed content, so it must be preserved on load or the
                // recomputed digest will not match.
                XmlDocument doc = new XmlDocument { PreserveWhitespace = true };
                doc.Load(file);

                // The certificate comes from the Authenticode signature of a file beside the
                // executing assembly; if that file is unsigned this throws and the catch exits.
                X509Certificate2 cert = new X509Certificate2(X509Certificate.CreateFromSignedFile(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), a.bt.낒냚())));
                SignedXml signedXml = new SignedXml(doc);
                XmlNodeList nodeList = doc.GetElementsByTagName(a.bt.낒냇());
                // Exactly one Signature element is accepted: zero or two or more both throw and
                // end the process.
                if (nodeList.Count <= 0)
                    throw new System.Security.Cryptography.CryptographicException(a.bt.낒넁());
                if (nodeList.Count >= 2)
                    throw new System.Security.Cryptography.CryptographicException(a.bt.낒넏());

                signedXml.LoadXml((XmlElement)nodeList[0]);
                // With verifySignatureOnly set to true only the signature value is checked against
                // the certificate's key; the certificate chain and validity dates are not
                // validated.
                if (!signedXml.CheckSignature(cert, true))
                    throw new System.Security.Cryptography.CryptographicException(a.bt.낒냧());
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                Environment.Exit(0);
            }
        }

        static string GetFile(string dir, string path)
        {
            string s1 = Path.GetFullPath(path);
            int index = Path.GetFullPath(dir).Length;
            // Keeps everything after the full directory path, e.g. dir C:\App\Icons and path
            // C:\App\Icons\a.png give \a.png with the separator, so listed entries must match that
            // form.
            return s1.Substring(index, s1.Length - index);
        }
    }
}
