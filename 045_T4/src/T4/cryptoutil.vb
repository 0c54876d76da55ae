' Provides shared cryptographic helpers: symmetric decryption with a packed key-and-IV array,
' random challenge creation and ECDSA signature checking, salted SHA-512 password hashing,
' checking a password against a stored 26-byte SHA-1 record, and random password generation. The
' methods share no state and need no call order; each creates and disposes its own provider.
' Decrypt and VerifyChallenge trace failures and return a sentinel ("<error>" or False) rather
' than throwing.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Namespace T4
    Public Class CryptoUtil
        ''' <summary>
        ''' Performs symetric key decryption
        ''' </summary>
        ''' <param name="encryptedtext"></param>
        ''' <param name="key"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Decrypt(ByVal encryptedtext As String, _
                                       ByVal key As Byte()) As String

            Dim oKeys As New ArrayList(key)
            ' The key array is packed as [key length, IV length, key bytes, IV bytes], so its size
            ' must be exactly both lengths plus two; for example a 24-byte key and an 8-byte IV
            ' need a 34-byte array starting with 24 and 8.
            If oKeys.Count < 2 OrElse oKeys.Count <> Convert.ToInt32(oKeys(0)) + Convert.ToInt32(oKeys(1)) + 2 Then
                Trace.WriteLine("CryptoUtil::Decrypt - Decryption Error: Invalid key", "Error")
                Return "<error>"
            End If

            '' get the secret key out of the array
            key = New Byte(Convert.ToInt32(oKeys(0)) - 1) {}
            Dim rgIV() As Byte = New Byte(Convert.ToInt32(oKeys(1)) - 1) {}
            oKeys.CopyTo(2, key, 0, key.Length)
            ' The IV starts right after the two length bytes and the key bytes.
            oKeys.CopyTo(key.Length + 2, rgIV, 0, rgIV.Length)

            '' decrypt the encrypted text
            Try
                Dim cryptoProvider As New TripleDESCryptoServiceProvider
                Dim decryptbytes() As Byte = System.Convert.FromBase64String(encryptedtext)
                Dim ms As New MemoryStream
                Dim cs As New CryptoStream(ms, cryptoProvider.CreateDecryptor(key, rgIV), CryptoStreamMode.Write)
                cs.Write(decryptbytes, 0, decryptbytes.Length)
                ' Closing the CryptoStream flushes the final block and strips padding; reading the
                ' MemoryStream before this would lose the last block of plaintext.
                cs.Close()
                Dim buffer As Byte() = ms.ToArray()
                ' The plaintext bytes are read as UTF-16, so the encrypting side must have used
                ' the same encoding.
                Return System.Text.Encoding.Unicode.GetString(buffer)
            Catch ex As Exception
                Trace.WriteLine("CryptoUtil::Decrypt - Error: " & ex.ToString, "Error")
                Return "<error>"
            End Try
        End Function

        ''' <summary>
        ''' Returns piLength cryptographically random bytes, 32 by default; a length of zero yields
        ''' an empty array.
        ''' </summary>
        Public Shared Function GenerateChallenge(Optional ByVal piLength As Integer = 32) As Byte()
            Dim rgbChallenge As Byte() = New Byte(piLength - 1) {}
            Using crypto As New RNGCryptoServiceProvider()
                crypto.GetBytes(rgbChallenge)
            End Using
            Return rgbChallenge
        End Function

        ''' <summary>
        ''' Checks that parrSigned is a valid ECDSA signature over parrChallenge for the given
        ''' public key, returning False on a mismatch or on any exception.
        ''' </summary>
        Public Shared Function VerifyChallenge(ByVal parrChallenge() As Byte, ByVal parrSigned() As Byte, ByVal oPublicKey As CngKey) As Boolean
            Try
                Using oElCurve As New ECDsaCng(oPublicKey)
                    '
                    ' The ECDsaCng object disposes of a duplicate key when the key handle is exported. Therefore, use a copy of the key
                    '
                    oPublicKey.Export(CngKeyBlobFormat.GenericPublicBlob)
                    Return oElCurve.VerifyData(parrChallenge, parrSigned)
                End Using
            Catch oEx As Exception
                [T4].Tracing.ErrorTrace("CryptoUtil.VerifyChallenge(), Error: {0}", oEx)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns piLength random bytes as Base64, so the default 64 bytes become an 88-character
        ''' string; this string is the psSalt expected by GeneratePasswordHashSHA512.
        ''' </summary>
        Public Shared Function GeneratePasswordSaltSHA512(Optional ByVal piLength As Integer = 64) As String
            Dim rgbSaltBytes As Byte() = New Byte(piLength - 1) {}

            Using rng As RNGCryptoServiceProvider = New RNGCryptoServiceProvider()
                rng.GetBytes(rgbSaltBytes)
            End Using

            Return Convert.ToBase64String(rgbSaltBytes)
        End Function


        Public Shared Function GeneratePasswordHashSHA512(ByVal psPassword As String, ByVal psSalt As String) As Byte()
            ' A password made only of whitespace is rejected, but the untrimmed password is what
            ' gets hashed.
            If psPassword Is Nothing OrElse psPassword.Trim().Length = 0 Then
                Throw New ArgumentException("Invalid password. Password must not be empty.", "psPassword")
            End If

            Dim rgbHashed As Byte()
            Using hashProvider As SHA512Managed = New SHA512Managed()
                ' The salt string is prepended to the password before UTF-8 encoding, giving a
                ' 64-byte digest.
                rgbHashed = hashProvider.ComputeHash(Encoding.UTF8.GetBytes(psSalt + psPassword))
            End Using

            Return rgbHashed
        End Function


        Public Shared Function CompareMSSQLPassword(ByVal psPassword As String, ByVal parrMSSQLHash() As Byte) As Boolean
            ' The stored record must be 26 bytes: a two-byte header 01 00, four bytes that are
            ' hashed after the password, then the 20-byte SHA-1 digest to compare against.
            If parrMSSQLHash.Length = 26 AndAlso parrMSSQLHash(0) = &H1 AndAlso parrMSSQLHash(1) = &H0 Then
                Dim msInput As MemoryStream = New MemoryStream
                ' The password is encoded as UTF-16 before the four header-following bytes are
                ' appended.
                Dim rgbHashInput As Byte() = Encoding.Unicode.GetBytes(psPassword)
                msInput.Write(rgbHashInput, 0, rgbHashInput.Length)
                msInput.Write(parrMSSQLHash, 2, 4)

                Using hsh As SHA1Managed = New SHA1Managed
                    Dim rgbHashed As Byte() = hsh.ComputeHash(msInput.ToArray)
                    For ipCount As Integer = 0 To 19
                        ' Digest byte i is compared with record byte i + 6, since the digest
                        ' starts after the header and the four extra bytes.
                        If rgbHashed(ipCount) <> parrMSSQLHash(ipCount + 6) Then
                            Return False
                        End If
                    Next
                End Using

                Return True
            End If

            Return False
        End Function

        <Flags()> _
        Public Enum CharacterClass
            UpperCaseLetters = 1
            LowerCaseLetters = 2
            Digits = 4
            PunctuationCharacters = 8

            ''' <summary>
            ''' All combines the four classes (1+2+4+8) and LettersAndNumbers combines the first
            ''' three (1+2+4).
            ''' </summary>
            All = 15
            LettersAndNumbers = 7
        End Enum

        Public Shared Function GeneratePassword(ByVal piLength As Integer, ByVal penClasses As CharacterClass) As String

            Dim sPossibleCharacters As New StringBuilder
            Dim nIndex As Integer
            If (penClasses And CharacterClass.UpperCaseLetters) = CharacterClass.UpperCaseLetters Then
                For nIndex = 65 To 90
                    sPossibleCharacters.Append(Chr(nIndex))
                Next
            End If
            If (penClasses And CharacterClass.LowerCaseLetters) = CharacterClass.LowerCaseLetters Then
                For nIndex = 97 To 122
                    sPossibleCharacters.Append(Chr(nIndex))
                Next
            End If
            If (penClasses And CharacterClass.Digits) = CharacterClass.Digits Then
                For nIndex = 48 To 57
                    sPossibleCharacters.Append(Chr(nIndex))
                Next
            End If
            If (penClasses And CharacterClass.PunctuationCharacters) = CharacterClass.PunctuationCharacters Then
                sPossibleCharacters.Append("!@#$%^&*=+-")
            End If

            ' The pool is ordered uppercase, lowercase, digits, punctuation, and only selected
            ' classes are included; with All it holds 26+26+10+11 = 73 characters.
            Dim sAvailableCharacters As String = sPossibleCharacters.ToString
            Dim csPassword As New StringBuilder

            Dim rgbPassword As Byte() = New Byte(piLength - 1) {}
            Using rng As RNGCryptoServiceProvider = New RNGCryptoServiceProvider()
                rng.GetBytes(rgbPassword)
            End Using
            For Each ipPasswordChar As Byte In rgbPassword
                ' Each random byte picks a character by its value modulo the pool size; with All,
                ' byte 200 gives 200 Mod 73 = 54, which is the digit '2'.
                Dim csPasswordChar As String = sAvailableCharacters(ipPasswordChar Mod sAvailableCharacters.Length)
                csPassword.Append(csPasswordChar)
            Next

            Return csPassword.ToString()
        End Function
    End Class
End Namespace
