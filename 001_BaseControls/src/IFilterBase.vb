' A filter predicate over any item that also raises property-change notifications.
Imports System.ComponentModel

Public Interface IFilterBase
    Inherits INotifyPropertyChanged

    Function Filter(ByVal item As Object) As Boolean
End Interface
