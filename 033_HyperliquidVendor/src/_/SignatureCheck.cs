/*
 * Decides whether a file has an acceptable Authenticode signature and ends the process when it
 * does not. IsSigned validates offline, then applies rules by file name. One exact file name needs
 * a fully valid result and a signature with one certificate. Other files accept a valid or
 * untrusted-root result with a second certificate, or with the first certificate if the name
 * contains one of four fragments. Any exception counts as unsigned.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;

namespace 낣
{
	internal static class SignatureCheck
	{
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal static void EnsureSigned(string path)
		{
			if (!SignatureCheck.IsSigned(path))
			{
				Environment.Exit(0);
			}
		}

		internal static bool IsSigned(string path)
		{
			try
			{
				FileInspector inspector = new FileInspector(path);
				// Offline revocation checking means the check does not depend on network access.
				SignatureCheckResult result = inspector.Validate(RevocationChecking.Offline);
				System.Collections.Generic.IEnumerable<AuthenticodeSignature> signatures = inspector.GetSignatures();
				string fileName = Path.GetFileName(path);
				if (fileName == a.m.낒())
				{
					if (result != SignatureCheckResult.Valid)
					{
						return false;
					}
					// The thumbprint is uppercased before comparing, so its letter case in the
					// certificate does not matter.
					if (signatures.Any((AuthenticodeSignature s) => s.SigningCertificate.Thumbprint.ToUpper() == a.m.냽()))
					{
						return true;
					}
					return false;
				}
				if (result != SignatureCheckResult.Valid && result != SignatureCheckResult.UntrustedRoot)
				{
					return false;
				}
				if (!signatures.Any((AuthenticodeSignature s) => s.SigningCertificate.Thumbprint.ToUpper() == a.m.낝()))
				{
					if (fileName.Contains(a.m.낭()) || fileName.Contains(a.m.넌()) || fileName.Contains(a.m.냶()) || fileName.Contains(a.m.냎()))
					{
						if (!signatures.Any((AuthenticodeSignature s) => s.SigningCertificate.Thumbprint.ToUpper() == a.m.냽()))
						{
							return false;
						}
					}
					else
					{
						return false;
					}
				}
				return true;
			}
			catch (Exception)
			{
				// An unreadable file or a signature without a certificate throws and ends up here
				// as unsigned.
				return false;
			}
		}
	}
}
