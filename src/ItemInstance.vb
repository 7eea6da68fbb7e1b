Imports System.ComponentModel

''' <summary>
''' One object header of the loaded file. IsChecked raises PropertyChanged, which the window
''' uses to update the group check box and the selection counts.
''' </summary>
Public Class ItemInstance
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Name As String
    Public Property HeaderLine As String
    Public Property DbId As String
    Public Property StartIndex As Integer

    Private _isChecked As Boolean
    Public Property IsChecked As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            If _isChecked = value Then Return
            _isChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsChecked)))
        End Set
    End Property

End Class
