Imports System.Windows.Controls

''' <summary>
''' Elaborazione e gestione automatica delle colonne
''' della GridView
''' </summary>
''' <remarks></remarks>
Public Class BindedGridView
    Inherits GridView

    ''' <summary>
    ''' Elenco delle colonne che possono essere
    ''' associate alla Gridview
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents mAvailableBindedColumns As BindedGridViewColumnList

    ''' <summary>
    ''' Variabile di stato utile per gestire situazioni 
    ''' in cui si vuole gestire la cosa automaticamente
    ''' o meno
    ''' </summary>
    ''' <remarks></remarks>
    Private mAutoColumnListBinding As Boolean

    ''' <summary>
    ''' Espone l'elenco delle colonne che possono essere
    ''' associate alla gridview
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AvailableBindedColumns As BindedGridViewColumnList
        Get
            Return mAvailableBindedColumns
        End Get
    End Property

    ''' <summary>
    ''' Creazione di una griview associata
    ''' CREATE A RELATED GRIDVIEW
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        MyBase.New()

        ' WithEvents connects this list's ListChanged to mColumns_ListChanged. The list order is
        ' the master order that the shown columns follow.
        mAvailableBindedColumns = New BindedGridViewColumnList()
        ' While True, items added to or removed from the list are also shown in or dropped from
        ' Columns. gvColumns_CollectionChanged turns it off while it reorders the list.
        mAutoColumnListBinding = True

        ' Settings iniziali
        ' INITIAL SETTINGS
        Me.AllowsColumnReorder = True
        Me.ColumnHeaderContextMenu = New ContextMenu()
        ' The menu is rebuilt on every opening and emptied on closing, so it always lists the
        ' current columns in list order.
        AddHandler Me.ColumnHeaderContextMenu.Opened, AddressOf mColumnsCtx_Opening
        AddHandler Me.ColumnHeaderContextMenu.Closed, AddressOf mColumnsCtx_Closing
        ' Only Move is handled. A header the user drags is mirrored in the list, so later inserts
        ' land in the right place.
        AddHandler Me.Columns.CollectionChanged, AddressOf gvColumns_CollectionChanged
    End Sub
    ''' <summary>
    ''' Creazione di una griview associata
    ''' CREATE A RELATED GRIDVIEW
    ''' </summary>
    ''' <remarks></remarks>
    Sub New(ByVal withContextMenu As Boolean)
        Me.New()

        ' The handlers are detached before the menu is dropped, so no header menu is shown at all.
        If withContextMenu = False Then
            RemoveHandler Me.ColumnHeaderContextMenu.Opened, AddressOf mColumnsCtx_Opening
            RemoveHandler Me.ColumnHeaderContextMenu.Closed, AddressOf mColumnsCtx_Closing
            Me.ColumnHeaderContextMenu = Nothing
        End If

    End Sub

#Region "Gestione Menu Contestuale"

    ''' <summary>
    ''' Costruisce quanto necessario per un menu che consenta
    ''' l'inserimento o la cancellazione di colonne
    ''' BUILD WHAT'S NEEDED FOR A MENU THAT MODIFY COLUMNS
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mColumnsCtx_Opening(sender As Object, e As Windows.RoutedEventArgs)
        Dim mColsCtx As ContextMenu = DirectCast(sender, ContextMenu)
        ' Pulisco il ContextMenu dell'items settati precedentemente (se presenti)
        ' CLEAN THE EVENTUAL PREVIOUS SETTED ITEMS
        mColsCtx.Items.Clear()

        Dim voidItem As MenuItem = New MenuItem()
        mColsCtx.Items.Add(voidItem)

        Dim removeAllItem As MenuItem = New MenuItem()
        mColsCtx.Items.Add(removeAllItem)
        mColsCtx.Items.Add(New Separator())

        ' Tag carries the column back to mColumnsCtxItem_Click. The check mark shows whether the
        ' column is currently shown.
        For Each item As BindedGridViewColumn In mAvailableBindedColumns
            Dim mi As MenuItem = New MenuItem()
            mi.Header = item.Header
            mi.DataContext = item
            mi.Tag = item
            mi.IsCheckable = True
            mi.IsChecked = item.IsActive
            AddHandler mi.Click, AddressOf mColumnsCtxItem_Click
            mColsCtx.Items.Add(mi)
        Next

    End Sub
    ''' <summary>
    ''' Quando il menu viene chiuso rimuove tutti i gestori di evento della struttura
    ''' WHEN CLOSED ALL ELEMENTS ARE REMOVED FROM BEHIND MENU
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mColumnsCtx_Closing(sender As Object, e As Windows.RoutedEventArgs)
        Dim mColsCtx As ContextMenu = DirectCast(sender, ContextMenu)
        ' The items are recreated on each opening, so these menu items are discarded and keep no
        ' Click delegate to this view.
        For Each item In mColsCtx.Items.Cast(Of Object).Where(Function(i) TypeOf i Is Windows.Controls.MenuItem)
            Dim mi As MenuItem = DirectCast(item, MenuItem)
            ' Cattura i gestori di eventi aggiunti nel precedente metodo (mColumnsCtx_Opening)
            ' CATCH THE EVENT HANDLERS ADDED IN PREVIOUS METHOD (mColumnsCtx_Opening)
            RemoveHandler mi.Click, AddressOf mColumnsCtxItem_Click
        Next
        ' Pulisco il ContextMenu dell'items aggiunti
        mColsCtx.Items.Clear()
    End Sub

    ''' <summary>
    ''' Gestisce l'inserimento o la cancellazione della colonna
    ''' caricata dal tag dell'oggetto (il ColumnName) o dal
    ''' Convention 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mColumnsCtxItem_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        Dim mi As MenuItem = DirectCast(sender, MenuItem)
        Dim gvc As BindedGridViewColumn = DirectCast(mi.Tag, BindedGridViewColumn)
        ' Toggling raises PropertyChanged("IsActive"). BindingList turns it into ItemChanged, and
        ' mColumns_ListChanged then shows or hides the column.
        gvc.IsActive = Not (gvc.IsActive)
    End Sub

#End Region

    ''' <summary>
    ''' Evento di spostamento di una colonna della gridview
    ''' gestisce lo spostamento identico anche dell'oggetto
    ''' in maniera da menetenre allineati gli elenchi
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub gvColumns_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Specialized.NotifyCollectionChangedAction.Move Then
            Dim gvColumnsViewer As GridViewColumnCollection = DirectCast(sender, GridViewColumnCollection)
            ' Every shown column must be a BindedGridViewColumn here and below, or the casts
            ' throw.
            Dim col As BindedGridViewColumn = DirectCast(e.NewItems(0), BindedGridViewColumn)

            ' Without this, Remove would hide the column through ItemDeleted and Insert would show
            ' it again through ItemAdded.
            mAutoColumnListBinding = False

            ' col is removed first, so the anchor's index is looked up in the list without it.
            ' Forward: the shown column just before the new slot is the anchor, and col goes right
            ' after it. For example, shown A,B,C,D with A dragged to 2 gives B,C,A,D, with anchor
            ' C. NewStartingIndex is at least 1 here, so the anchor index is in range.
            If e.OldStartingIndex < e.NewStartingIndex Then
                ' Spostamento avanti
                mAvailableBindedColumns.Remove(col)
                mAvailableBindedColumns.Insert(mAvailableBindedColumns.IndexOf(DirectCast(gvColumnsViewer(e.NewStartingIndex - 1), BindedGridViewColumn)) + 1, col)
            Else
                ' Spostamento indietro
                mAvailableBindedColumns.Remove(col)
                ' The anchor is the shown column after the new slot, and col goes right before it.
                ' NewStartingIndex is below the old index, so +1 stays in range.
                mAvailableBindedColumns.Insert(mAvailableBindedColumns.IndexOf(DirectCast(gvColumnsViewer(e.NewStartingIndex + 1), BindedGridViewColumn)), col)
            End If

            mAutoColumnListBinding = True
        End If
    End Sub

    ''' <summary>
    ''' Aggiunge o rimuove le colonne a seconda del tipo 
    ''' di modifica subita dalla collection, se in modifica
    ''' aggiunge o cancella la colonna altrimenti resetta
    ''' tutto il contenuto.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mColumns_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles mAvailableBindedColumns.ListChanged
        Select Case e.ListChangedType

            Case System.ComponentModel.ListChangedType.ItemAdded

                ' Inactive columns stay in the list but are not shown.
                If mAutoColumnListBinding Then
                    Dim col As BindedGridViewColumn = mAvailableBindedColumns.Item(e.NewIndex)
                    If col.IsActive = True Then AddOrInsertColumn(col)
                End If

            Case System.ComponentModel.ListChangedType.ItemDeleted

                If mAutoColumnListBinding Then
                    If (Columns.Count > 0) Then

                        ' The removed item is already gone from the list, so any shown
                        ' BindedGridViewColumn the list no longer holds is dropped. Walking
                        ' backward keeps RemoveAt from shifting unvisited indexes. Columns of
                        ' other GridViewColumn types are kept.
                        For i As Integer = Columns.Count - 1 To 0 Step -1
                            If TypeOf Columns.Item(i) Is BindedGridViewColumn Then
                                Dim gC As BindedGridViewColumn = DirectCast(Columns.Item(i), BindedGridViewColumn)
                                If mAvailableBindedColumns.Contains(gC) Then
                                Else
                                    Columns.RemoveAt(i)
                                End If
                            End If
                        Next
                    Else
                        Columns.Clear()
                    End If
                End If

            ' BindingList raises Reset on Clear. Every shown column is cleared, whatever
            ' mAutoColumnListBinding is, including columns not taken from the list.
            Case System.ComponentModel.ListChangedType.Reset
                Me.Columns.Clear()
            Case System.ComponentModel.ListChangedType.ItemChanged
                ' PropertyDescriptor is Nothing when an item is replaced as a whole. Only IsActive
                ' changes alter what is shown, and this case does not check
                ' mAutoColumnListBinding.
                If e.PropertyDescriptor IsNot Nothing Then
                    Dim nCol As BindedGridViewColumn = mAvailableBindedColumns.Item(e.NewIndex)
                    Dim pName As String = e.PropertyDescriptor.Name
                    If pName = "IsActive" Then
                        If nCol.IsActive = True Then
                            AddOrInsertColumn(nCol)
                        Else
                            RemoveColumn(nCol)
                        End If
                    End If
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Aggiunge o inserisce una nuova colonna secondo
    ''' un ordine naturale che possa rispecchiare l'ordine
    ''' presente nell'elenco, quindi nella visualizzazione
    ''' pone la colonna nella posizione più vicina sfruttando
    ''' 3 cicli perchè invece di cercare solo tra quelle attive
    ''' ricerca all' indietro (per la ricerca di quella entrante
    ''' e quella precedentemente attiva) e in avanti (nel 
    ''' caso di diverso ordine passaggio veloce) in modo
    ''' tale da sfruttare il for con condizioni di ricerca
    ''' più semplici)
    ''' </summary>
    ''' <param name="gvc"></param>
    ''' <remarks></remarks>
    Private Sub AddOrInsertColumn(ByVal gvc As BindedGridViewColumn)
        ' Does nothing if the column is already shown or is inactive.
        If Columns.Contains(gvc) = False And gvc.IsActive = True Then
            If Columns.Count > 0 Then
                ' Controllo se esiste già nella gridview un colonna
                ' CHECK IF IT EXISTS IN THE GRIDVIEW A COLUMN
                Dim lst() As GridViewColumn = mAvailableBindedColumns.Where(Function(c) c.IsActive = True).ToArray
                Dim added As Boolean = False
                For i As Integer = 0 To Columns.Count - 1
                    If Columns(i) IsNot lst(i) Then
                        Columns.Insert(i, gvc)
                        added = True
                        Exit For
                    End If
                Next i
                ' Altrimenti va aggiunta in coda
                ' SELSE IT HAS TO BE ADDED AT THE END OF COLLECTION
                If added = False Then Columns.Add(gvc)
            Else
                Columns.Add(gvc)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rimuove un colonna solamente se disattivata
    ''' REMOVE A COLUMN ONLY IF INACTIVE
    ''' </summary>
    ''' <param name="gvc"></param>
    ''' <remarks></remarks>
    Private Sub RemoveColumn(ByVal gvc As BindedGridViewColumn)
        If gvc.IsActive = False Then
            ' Clearing ColHeader first removes the sort marker from the header's adorner layer.
            gvc.ColHeader = Nothing
            Me.Columns.Remove(gvc)
        End If
    End Sub

End Class
