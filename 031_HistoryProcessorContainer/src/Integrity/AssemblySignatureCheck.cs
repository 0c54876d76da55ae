/*
 * Checks an assembly file's Authenticode signature, and Verify ends the process with exit code 0
 * when it is not accepted.
 */
using System;
using System.Runtime.CompilerServices;

// ReSharper disable once CheckNamespace
namespace Integrity
{
	internal static class AssemblySignatureCheck
	{
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal static void Verify(string path)
		{
			if (!IsSignatureAccepted(path))
			{
				Environment.Exit(0);
			}
		}

		internal static bool IsSignatureAccepted(string path)
		{
			try
			{
				AuthenticodeExaminer.FileInspector inspector = new(path);

				// Revocation is checked in offline mode.
				AuthenticodeExaminer.SignatureCheckResult checkResult = inspector.Validate(AuthenticodeExaminer.RevocationChecking.Offline);
				System.Collections.Generic.IEnumerable<AuthenticodeExaminer.AuthenticodeSignature> signatures = inspector.GetSignatures();

				string fileName = System.IO.Path.GetFileName(path);
				// One named file must validate fully and be signed by the primary certificate.
				if (fileName == "<CORE_LIBRARY_FILE_NAME>")
				{
					// this core library is strict signed
					if (checkResult != AuthenticodeExaminer.SignatureCheckResult.Valid)
					{
						return false;
					}

					if (!System.Linq.Enumerable.Any(signatures, signature => signature.SigningCertificate.Thumbprint.ToUpper() == "<PRIMARY_CERTIFICATE_THUMBPRINT>"))
					{
						return false;
					}
				}
				else // other assemblies are signed with less strict pass
				{
					// Other files also pass with an untrusted root, but must be signed by the
					// secondary certificate or, for names containing one of four listed fragments,
					// by the primary one.
					if (checkResult != AuthenticodeExaminer.SignatureCheckResult.Valid && checkResult != AuthenticodeExaminer.SignatureCheckResult.UntrustedRoot)
					{
						return false;
					}

					if (!System.Linq.Enumerable.Any(signatures, signature => signature.SigningCertificate.Thumbprint.ToUpper() == "<SECONDARY_CERTIFICATE_THUMBPRINT>"))
					{
						if (fileName.Contains("<TRUSTED_LIBRARY_NAME_1>")
							|| fileName.Contains("<TRUSTED_LIBRARY_NAME_2>")
							|| fileName.Contains("<TRUSTED_LIBRARY_NAME_3>")
							|| fileName.Contains("<TRUSTED_LIBRARY_NAME_4>"))
						{
							if (!System.Linq.Enumerable.Any(signatures, signature => signature.SigningCertificate.Thumbprint.ToUpper() == "<PRIMARY_CERTIFICATE_THUMBPRINT>"))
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
			catch (System.Exception)
			{
				// Any failure while reading or validating the file counts as not accepted.
				return false;
			}
		}
	}
}
