/*
 * Checks the Authenticode signature of a file and ends the process with exit code 0 when the check
 * fails. HasValidSignature validates the file with offline revocation checking and then requires a
 * signing certificate whose uppercased thumbprint equals an expected value. One specific file name
 * gets stricter rules, and names containing certain fragments may match a second thumbprint
 * instead.
 */
using AuthenticodeExaminer;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
namespace Extensions
{
    internal static class SignatureValidator
  {
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void EnsureValidSignature(string path)
    {
      if (SignatureValidator.HasValidSignature(path))
        return;
      Environment.Exit(0);
    }

    internal static bool HasValidSignature(string path)
    {
      try
      {
        FileInspector fileInspector = new FileInspector(path);
        SignatureCheckResult signatureCheckResult = fileInspector.Validate(RevocationChecking.Offline);
        AuthenticodeSignature[] array = fileInspector.GetSignatures().ToArray<AuthenticodeSignature>();
        string fileName = System.IO.Path.GetFileName(path);
        // For this file name only a fully successful validation is accepted, while other files
        // also pass with an untrusted root.
        if (fileName == a.ah.낿())
        {
          if (signatureCheckResult != SignatureCheckResult.Success)
            return false;
          if (!((IEnumerable<AuthenticodeSignature>) array).Any<AuthenticodeSignature>((Func<AuthenticodeSignature, bool>) (signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃())))
            return false;
        }
        else
        {
          if (signatureCheckResult != SignatureCheckResult.Success && signatureCheckResult != SignatureCheckResult.UntrustedRoot)
            return false;
          // If the primary thumbprint is not found, the file name must contain one of four
          // fragments and the file must carry the other thumbprint instead.
          if (!((IEnumerable<AuthenticodeSignature>) array).Any<AuthenticodeSignature>((Func<AuthenticodeSignature, bool>) (signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.냔())))
          {
            if (!fileName.Contains(a.ah.낒()) && !fileName.Contains(a.ah.낭()) && !fileName.Contains(a.ah.넌()) && !fileName.Contains(a.ah.냶()))
              return false;
            if (!((IEnumerable<AuthenticodeSignature>) array).Any<AuthenticodeSignature>((Func<AuthenticodeSignature, bool>) (signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃())))
              return false;
          }
        }
        return true;
      }
      catch (Exception)
      {
        // Any exception raised while inspecting the file makes the check return false instead of
        // propagating, for example a null SigningCertificate inside one of the thumbprint lambdas.
        return false;
      }
    }
  }
}
