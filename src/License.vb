Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' A licence file: one Key=value line for each of LicenseUser, Organisation and ExpiresUtc
''' (yyyy-MM-dd, UTC), and a Signature line with the base64 RSA SHA-256 (PKCS#1) signature of
''' "LicenseUser=…", "Organisation=…" and "ExpiresUtc=…" joined by line feeds. Only the public key
''' is held here.
''' </summary>
Public Class License

    Private Const PublicKeyXml As String =
        "<RSAKeyValue><Modulus>t3BCBYZ8PkMPotLnHeEHc61DMXKKawOFEZraIyBfdQncB2Pe+/gh/HCMSo6CHffWCjQZVSZP2uueeIWG3XNNNLgDBIywotrBZjf4GQC00++eh7gEyJBiEr9bhBDI1hXxvkQgUCEpsRJ172aSbWbVdjs5EblTFgdY6bnukc8pPOUG1gFd42lyReosIwUvFkooNVQ/B6SNzs9jPbcRTZOd97D9tceQ4oD5OAHRenUhHGyZIuvq8phixbcZW2ZUK/jKtkuKZ0GyMroG8KAGf9tvdJOlIKrOe269ooY4TOChisDfbZIYJHxB7Rn79XvUtLi856mXOoq/iSEZsmjM54acvw==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    Public Property LicenseUser As String
    Public Property Organisation As String
    Public Property ExpiresUtc As Date

    ''' <summary>
    ''' Reads and verifies a licence file. A file that is not a licence, a signature that does not
    ''' match, or an expired licence throws InvalidDataException with the message the user sees.
    ''' </summary>
    Public Shared Function Load(filePath As String) As License
        Dim fields As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each line In File.ReadAllLines(filePath)
            Dim eq = line.IndexOf("="c)
            If eq > 0 Then fields(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
        Next

        For Each key In {"LicenseUser", "Organisation", "ExpiresUtc", "Signature"}
            If Not fields.ContainsKey(key) Then
                Throw New InvalidDataException($"License refused: the file is not a license ({key} is missing).")
            End If
        Next

        Dim expires As Date
        If Not Date.TryParseExact(fields("ExpiresUtc"), "yyyy-MM-dd", CultureInfo.InvariantCulture,
                                  DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, expires) Then
            Throw New InvalidDataException("License refused: the file is not a license (ExpiresUtc is not a yyyy-MM-dd date).")
        End If

        Dim signed = Encoding.UTF8.GetBytes(
            $"LicenseUser={fields("LicenseUser")}{vbLf}Organisation={fields("Organisation")}{vbLf}ExpiresUtc={fields("ExpiresUtc")}")
        Dim valid As Boolean
        Using verifier = RSA.Create()
            verifier.FromXmlString(PublicKeyXml)
            Try
                valid = verifier.VerifyData(signed, Convert.FromBase64String(fields("Signature")),
                                       HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Catch ex As FormatException
                valid = False
            End Try
        End Using
        If Not valid Then Throw New InvalidDataException("License refused: its signature does not match its fields.")

        If expires <= Date.UtcNow Then
            Throw New InvalidDataException($"License refused: it expired on {expires:dd-MMM-yyyy}.")
        End If

        Return New License With {
            .LicenseUser = fields("LicenseUser"),
            .Organisation = fields("Organisation"),
            .ExpiresUtc = expires
        }
    End Function

End Class
