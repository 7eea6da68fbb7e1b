Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Class App

    ''' <summary>
    ''' An accepted licence file is copied here and loaded again at start-up.
    ''' </summary>
    Private Shared ReadOnly StoredLicensePath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DVXtract", "license.lic")

    ''' <summary>
    ''' Nothing while no valid licence is loaded; the program stays usable without one.
    ''' </summary>
    Public Property CurrentLicense As License

    Public Sub New()
        ' The file reader falls back to code page 1252, which .NET serves only through this provider.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        If File.Exists(StoredLicensePath) Then
            Try
                CurrentLicense = License.Load(StoredLicensePath)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a licence file. Returns the message to show; on cancel or refusal the
    ''' current licence stays.
    ''' </summary>
    Public Function ReplaceLicenseViaDialog() As String
        Dim ofd As New OpenFileDialog With {
            .Title = "Select the license file",
            .Filter = "License files (*.lic)|*.lic|All files (*.*)|*.*",
            .CheckFileExists = True
        }
        If ofd.ShowDialog() <> True Then Return "License entry canceled."

        Try
            Dim lic = License.Load(ofd.FileName)
            Directory.CreateDirectory(Path.GetDirectoryName(StoredLicensePath))
            File.Copy(ofd.FileName, StoredLicensePath, True)
            CurrentLicense = lic
            Return $"License accepted for {lic.LicenseUser}."
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
