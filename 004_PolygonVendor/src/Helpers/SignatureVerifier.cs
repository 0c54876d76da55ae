/*
 * Checks a file's Authenticode signature with online revocation checking and matches the signing
 * certificate thumbprints, and EnsureSigned exits the process with code 0 on failure. One exact
 * file name needs full success plus one thumbprint. Other names also accept an untrusted root and
 * must match a different thumbprint, falling back to the first only when the name contains one of
 * four fragments.
 */
using System.Linq;
using System;
using AuthenticodeExaminer;
using System.IO;
using System.Runtime.CompilerServices;

namespace PolygonVendor.Helpers;

internal static class SignatureVerifier
{
	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal static void EnsureSigned(string m)
	{
		if (!SignatureVerifier.IsSignatureValid(m))
		{
			Environment.Exit(0);
		}
	}

	internal static bool IsSignatureValid(string m)
	{
		try
		{
			FileInspector fileInspector = new FileInspector(m);
			SignatureCheckResult signatureCheckResult = fileInspector.Validate(RevocationChecking.Online);
			System.Collections.Generic.IEnumerable<AuthenticodeSignature> signatures = fileInspector.GetSignatures();
			string fileName = Path.GetFileName(m);
			if (fileName == a.g.낿())
			{
				if (signatureCheckResult != SignatureCheckResult.Success)
				{
					return false;
				}
				// Thumbprints are upper-cased before comparison, so the expected value must be
				// upper-case to match.
				if (!signatures.Any((AuthenticodeSignature signature) => signature.SigningCertificate.Thumbprint.ToUpper() == a.g.낒날()))
				{
					return false;
				}
			}
			else
			{
				if (signatureCheckResult != SignatureCheckResult.Success && signatureCheckResult != SignatureCheckResult.UntrustedRoot)
				{
					return false;
				}
				if (!signatures.Any((AuthenticodeSignature signature) => signature.SigningCertificate.Thumbprint.ToUpper() == a.g.낒남()))
				{
					if (fileName.Contains(a.g.낒()) || fileName.Contains(a.g.낭()) ||
						fileName.Contains(a.g.넌()) || fileName.Contains(a.g.냶()))
					{
						if (!signatures.Any((AuthenticodeSignature signature) => signature.SigningCertificate.Thumbprint.ToUpper() == a.g.낒날()))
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
			// Any exception thrown while inspecting the file counts as an invalid signature.
			return false;
		}
	}
}
