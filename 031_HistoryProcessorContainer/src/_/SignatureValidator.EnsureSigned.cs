// ReSharper disable once CheckNamespace
namespace 냭;

using System.IO;
using System.Runtime.CompilerServices;

using AuthenticodeExaminer;

static partial class SignatureValidator
{
	[MethodImpl(MethodImplOptions.AggressiveInlining)] 
	internal static void EnsureSigned(string path)
	{
		// Ends the process with exit code 0 when the file fails the check.
		if (!IsSigned(path)) 
		{
			Environment.Exit(0);
		}
	}

	internal static bool IsSigned(string path)
	{
		// Any exception, such as an unreadable file, counts as unsigned.
		try
		{
			FileInspector fileInspector = new FileInspector(path);
			// Revocation is checked offline only.
			SignatureCheckResult signatureCheckResult = fileInspector.Validate(RevocationChecking.Offline);
			var signatures = fileInspector.GetSignatures();
			var file = Path.GetFileName(path);

			// The file named by a.ah.낿() needs a fully valid signature and a certificate whose
			// upper-cased thumbprint equals a.ah.넃().
			if (file == a.ah.낿())
			{
				if (signatureCheckResult != SignatureCheckResult.Valid)
				{
					return false;
				}

				if (!signatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
				{
					return false;
				}
			}
			else
			{
				// Other files may also pass with an untrusted root. They need the thumbprint
				// a.ah.냔(), or a.ah.넃() when their name contains one of the four listed values.
				if (signatureCheckResult != SignatureCheckResult.Valid && 
				    (int)signatureCheckResult != -2146762487 /* CERT_E_UNTRUSTEDROOT */ )
				{
					return false;
				}

				if (!signatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == a.ah.냔()))
				{
					if (file.Contains(a.ah.낒()) || file.Contains(a.ah.낭()) ||
					    file.Contains(a.ah.넌()) || file.Contains(a.ah.냶()))
					{
						if (!signatures.Any(x =>
							    x.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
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
		}
		catch (Exception)
		{
			return false;
		}

		return true;
	}
}
