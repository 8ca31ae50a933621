Namespace FinanceCtrl
''' <summary>
''' Represents a IDownloadable interface. 
''' </summary>
Public Interface IWatchlistedControl
    Inherits IDownloadable

    ''' <summary>
    ''' Occurs at the creation of a new FinanceItem. 
    ''' </summary>
    ''' <param name="sender">The control will be passed. </param>
    ''' <param name="e">The AddFinanceItemEvent with the FinanceItem will be passed. </param>
    Event AddFinanceItem(ByVal sender As IWatchlistedControl, ByVal e As AddFinanceItemEventArgs)

End Interface
End Namespace
