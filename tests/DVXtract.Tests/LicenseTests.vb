Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

Public Class LicenseTests

    ''' <summary>
    ''' Writes the lines to a temporary file, requires Load to throw InvalidDataException and
    ''' returns its message; Finally deletes the file even when the assertion fails.
    ''' </summary>
    Private Shared Function Refusal(ParamArray lines As String()) As String
        Dim filePath = Path.GetTempFileName()
        Try
            File.WriteAllLines(filePath, lines)
            Return Assert.Throws(Of InvalidDataException)(Function() License.Load(filePath)).Message
        Finally
            File.Delete(filePath)
        End Try
    End Function

    <Fact>
    Public Sub RefusesForeignSignatureAndFilesThatAreNotLicenses()
        Dim fields = {"LicenseUser=Jane Doe", "Organisation=Plant Ltd", "ExpiresUtc=2099-12-31"}
        Dim signature As String
        ' A fresh key signs exactly the line-feed-joined text Load verifies, so only the key
        ' differs from the embedded public one.
        Using otherKey = RSA.Create(2048)
            signature = Convert.ToBase64String(otherKey.SignData(Encoding.UTF8.GetBytes(String.Join(vbLf, fields)),
                                                                 HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
        End Using

        Assert.Equal("License refused: its signature does not match its fields.",
                     Refusal(fields.Append("Signature=" & signature).ToArray()))
        ' Without Organisation the missing-field check throws before any signature check, so the
        ' signature line does not change the message.
        Assert.Equal("License refused: the file is not a license (Organisation is missing).",
                     Refusal(fields(0), fields(2), "Signature=" & signature))
    End Sub

End Class
