' Wraps a SortDescription in a class that raises PropertyChanged whenever its direction or
' property name is set, so sorting settings can be bound and edited. Both properties read and
' write the one stored description, and each setter notifies even when the value is unchanged.
Imports System.ComponentModel

''' <summary>
''' Classe che consente di facilitare
''' la proprietà degli ordinamenti
''' PROPERTIES FACILITIES
''' </summary>
''' <remarks></remarks>
Public Class BindedSortDescription
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Kept as a field so its members can be assigned in place; the parameterless constructor
    ''' leaves it with no property name and Ascending direction.
    ''' </summary>
    Private mDesc As SortDescription

    Public Property Direction As ListSortDirection
        Get
            Return mDesc.Direction
        End Get
        Set(value As ListSortDirection)
            mDesc.Direction = value
            OnPropertyChanged("Direction")
        End Set
    End Property
    Public Property PropertyName As String
        Get
            Return mDesc.PropertyName
        End Get
        Set(value As String)
            mDesc.PropertyName = value
            OnPropertyChanged("PropertyName")
        End Set
    End Property

    Sub New()
    End Sub
    Sub New(ByVal name As String, ByVal direction As ListSortDirection)
        mDesc.PropertyName = name
        mDesc.Direction = direction
    End Sub
    Sub New(ByVal val As SortDescription)
        ' Copies only the name and direction out of the given description.
        Me.New(val.PropertyName, val.Direction)
    End Sub
    Private Sub OnPropertyChanged(ByVal prpName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prpName))
    End Sub
End Class
