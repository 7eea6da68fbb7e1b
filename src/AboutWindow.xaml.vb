Imports System.Windows

Partial Public Class AboutWindow

    Public Sub New()
        Me.InitializeComponent()
        ' VersionText exists only after InitializeComponent has loaded the XAML.
        VersionText.Text = AppInfo.GetAppVersionString()
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

End Class
