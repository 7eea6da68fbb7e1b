Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' The items of one header type. CheckState is True, False, or Nothing when only some items are
''' checked; setting it raises PropertyChanged, which the window uses to recount the selection.
''' </summary>
Public Class ItemGroup
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Type As String
    Public Property DisplayName As String
    Public Property IsHiddenByDefault As Boolean
    Public ReadOnly Property Items As New ObservableCollection(Of ItemInstance)

    Private _checkState As Boolean? = False
    Public Property CheckState As Boolean?
        Get
            Return _checkState
        End Get
        Set(value As Boolean?)
            _checkState = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CheckState)))
        End Set
    End Property

End Class
