#pragma warning disable CS1591, CS0612

namespace KrakenVendor
{
    using System;
    using AuthenticodeExaminer;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Runtime.CompilerServices;
    internal static class SignatureGuard
    {
		/// <summary>
		/// HRESULT for a chain ending in an untrusted root, which the second branch accepts
		/// alongside Valid.
		/// </summary>
		private const int UntrustedRootResult = unchecked((int)0x800B0109);

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal static void EnsureSigned(string path)
		{
			if (!IsSigned(path))
				Environment.Exit(0);
		}
		internal static bool IsSigned(string path)
		{
			try
			{
				FileInspector inspector = new FileInspector(path);
				SignatureCheckResult result = inspector.Validate(RevocationChecking.Offline);
				IEnumerable<AuthenticodeSignature> signatures = inspector.GetSignatures();
				string fileName = Path.GetFileName(path);
				// This name requires full validity plus one specific thumbprint.
				if (fileName == a.h.낿())
				{
					if (result != SignatureCheckResult.Valid)
						return false;
					// Uppercasing makes the comparison independent of the thumbprint's letter
					// case.
					if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.h.낢()))
						return false;
				}
				else
				{
					if (result != SignatureCheckResult.Valid && (int)result != UntrustedRootResult)
						return false;
					if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.h.낶()))
					{
						// Names containing one of these substrings may instead carry the first
						// branch's thumbprint. Any other name fails.
						if (fileName.Contains(a.h.낒()) || fileName.Contains(a.h.낭()) || fileName.Contains(a.h.넌()) || fileName.Contains(a.h.냶()))
						{
							if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.h.낢()))
								return false;
						}
						else
							return false;
					}
				}
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}
	}
}
#pragma warning restore CS1591, CS0612
