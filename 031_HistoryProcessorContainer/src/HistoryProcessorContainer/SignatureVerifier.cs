/*
 * Checks a file's Authenticode signatures offline and ends the process when the required one is
 * missing. The file named a.ah.낿() must validate fully and carry the a.ah.넃() thumbprint. Other
 * files may also end at an untrusted root, but must carry the a.ah.냔() thumbprint, or a.ah.넃()
 * when their name contains one of four listed fragments.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;

namespace HistoryProcessorContainer
{
	internal static class SignatureVerifier
	{
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal static void EnsureSigned(string path)
		{
			if (IsSigned(path))
			{
				return;
			}
			// Exit code 0 ends the process instead of throwing, so callers such as a static
			// constructor get no exception to handle.
			Environment.Exit(0);
		}

		internal static bool IsSigned(string path)
		{
			try
			{
				FileInspector inspector = new FileInspector(path);
				SignatureCheckResult result = inspector.Validate(RevocationChecking.Offline);
				var signatures = inspector.GetSignatures();
				string fileName = Path.GetFileName(path);
				if (fileName == a.ah.낿())
				{
					if (result != SignatureCheckResult.Valid)
					{
						return false;
					}
					// Thumbprints are upper-cased before comparing, so a lowercase hex thumbprint
					// still matches.
					if (!signatures.Any((AuthenticodeSignature signature) => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
					{
						return false;
					}
				}
				else
				{
					if (result != SignatureCheckResult.Valid && result != SignatureCheckResult.UntrustedRoot)
					{
						return false;
					}

					if (!signatures.Any((AuthenticodeSignature signature) => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.냔()))
					{
						if (fileName.Contains(a.ah.낒()) || fileName.Contains(a.ah.낭()) || fileName.Contains(a.ah.넌()) || fileName.Contains(a.ah.냶()))
						{
							if (!signatures.Any((AuthenticodeSignature signature) => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
							{
								return false;
							}
						}
						else
						{
							return false;
						}
					}
				}
				return true;
			}
			catch (Exception)
			{
				// Any exception while reading or validating the file counts as unsigned.
				return false;
			}
		}
	}
}
