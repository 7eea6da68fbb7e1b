Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' The window's data context. Most values are set by the window, which then calls Notify for
''' them; Status and ShowHiddenGroups raise PropertyChanged by themselves.
''' </summary>
Public Class MainViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property AppVersion As String
    Public Property FriendlyNameMap As Dictionary(Of String, String)
    Public Property FileName As String
    Public Property SelectedPath As String
    Public Property SourceLines As String()
    Public ReadOnly Property Groups As New ObservableCollection(Of ItemGroup)
    ''' <summary>
    ''' A two-level string lookup ending in an ItemInstance; replacing it raises nothing, so
    ''' bindings see the new one only after Notify.
    ''' </summary>
    Public Property IndexByTypeName As Dictionary(Of String, Dictionary(Of String, ItemInstance))
    ''' <summary>
    ''' Neither count raises PropertyChanged, and SelectionSummary is computed from both, so after
    ''' changing them the window must notify SelectionSummary as well as the counts.
    ''' </summary>
    Public Property TotalCount As Integer
    Public Property SelectedCount As Integer

    Private _status As String
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            _status = value
            ' Raises the event even when the new value equals the old one, unlike
            ' ItemInstance.IsChecked.
            Notify(NameOf(Status))
        End Set
    End Property

    Private _showHiddenGroups As Boolean
    Public Property ShowHiddenGroups As Boolean
        Get
            Return _showHiddenGroups
        End Get
        Set(value As Boolean)
            _showHiddenGroups = value
            Notify(NameOf(ShowHiddenGroups))
        End Set
    End Property

    Public ReadOnly Property SelectionSummary As String
        Get
            ' With SelectedCount 3 and TotalCount 10 this reads "Selected: 3 of 10".
            Return $"Selected: {SelectedCount} of {TotalCount}"
        End Get
    End Property

    ''' <summary>
    ''' Empty until a file is loaded.
    ''' </summary>
    Public ReadOnly Property Summary As String
        Get
            If SourceLines Is Nothing Then Return ""
            ' With 1200 lines and 4 groups this gives "Lines: 1200  Groups: 4"; changes to Groups
            ' do not refresh it, only Notify of Summary does.
            Return $"Lines: {SourceLines.Length}  Groups: {Groups.Count}"
        End Get
    End Property

    Public Sub Notify(ParamArray propertyNames As String())
        For Each name In propertyNames
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Next
    End Sub

End Class
