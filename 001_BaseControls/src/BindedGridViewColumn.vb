Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

''' <summary>
''' Personalizzazione della colonne della gridview con
''' l'inserimento di rilevamenti automatici per poter
''' creare personalizzazioni
''' </summary>
''' <remarks></remarks>
Public Class BindedGridViewColumn
    Inherits GridViewColumn

    ''' <summary>
    ''' Stato di attivazione della colonna
    ''' </summary>
    ''' <remarks></remarks>
    Private mIsActive As Boolean = True
    ''' <summary>
    ''' Nome della proprietà su cui si sta lavorando
    ''' </summary>
    ''' <remarks></remarks>
    Private mPropertyName As String = String.Empty
    ''' <summary>
    ''' Mantiene lo stato di gestione dell'ordinamento
    ''' </summary>
    ''' <remarks></remarks>
    Private mSorting As Nullable(Of ListSortDirection) = Nothing
    ''' <summary>
    '''  Adorner di gestione dell'evento (lo gestisce automaticamente)
    ''' </summary>
    ''' <remarks></remarks>
    Private mAdorner As SortAdorner = Nothing

    ''' <summary>
    ''' Colonna associata all'Item
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents mHeader As GridViewColumnHeader = Nothing

    ''' <summary>
    ''' Rappresenta lo stato di attivazione/visione della
    ''' colonna all'interno della gridview
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsActive As Boolean
        Get
            Return mIsActive
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change is acted on. The marker is removed and re-added so it shows only
            ' while the column is active. PropertyChanged("IsActive") is what BindingList turns
            ' into ItemChanged for the view.
            If Not (value = mIsActive) Then
                mIsActive = value
                RemoveAdorner()
                AddAdorner()
                OnPropertyChanged(New PropertyChangedEventArgs("IsActive"))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Nome/path di gestione dell'impostazione via 
    ''' binding della GridView (nome proprietà principale)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PropertyName As String
        Get
            Return mPropertyName
        End Get
        Set(ByVal value As String)
            ' Changing PropertyName later does not rebuild DisplayMemberBinding. It only changes
            ' the name GetSortDesc returns.
            If value <> mPropertyName Then
                mPropertyName = value
                OnPropertyChanged(New PropertyChangedEventArgs("PropertyName"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Proprietà che consente di rilevare, attivare e
    ''' restituire lo stato corrente della gestione 
    ''' ordinamento della proprietà.
    ''' GET OR SET THE STATUS OF SORTING
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SortDirection As Nullable(Of ListSortDirection)
        Get
            Return mSorting
        End Get
        Set(ByVal value As Nullable(Of ListSortDirection))
            ' Unlike IsActive, this always raises PropertyChanged, even for the same value.
            ' Nothing leaves the header without a marker.
            mSorting = value
            RemoveAdorner()
            AddAdorner()
            OnPropertyChanged(New PropertyChangedEventArgs("SortDirection"))
        End Set
    End Property

    ''' <summary>
    ''' Espone la GridColumnHeader associata (DA UTILIZZARSI IN
    ''' FASE DI ASSEGNAZIONE)
    ''' GET/SET HEADER (OVERRIDE OF DEFAULT METHODS)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ColHeader As GridViewColumnHeader
        Get
            Return mHeader
        End Get
        Set(ByVal value As GridViewColumnHeader)
            ' The marker is removed from the old header before swapping. None is drawn on the new
            ' header until IsActive or SortDirection next changes.
            RemoveAdorner()
            mHeader = value
        End Set
    End Property

    ''' <summary>
    ''' Crea una colonna adatta per l'elenco con template
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Crea la colonna adatta a mostrare e visualizzare dati senza
    ''' template
    ''' </summary>
    ''' <param name="prpName"></param>
    ''' <param name="header"></param>
    ''' <param name="width"></param>
    ''' <remarks></remarks>
    Sub New(ByVal prpName As String, ByVal header As String, ByVal width As Double)
        MyBase.New()
        Me.Header = header
        mPropertyName = prpName
        Me.Width = width
        ' With DisplayMemberBinding set, WPF ignores CellTemplate for this column.
        Me.DisplayMemberBinding = New Data.Binding(prpName)
    End Sub


    ''' <summary>
    ''' Crea la colonna adatta a mostrare e visualizzare dati senza
    ''' template
    ''' </summary>
    ''' <param name="prpName">Indica la proprietà dell'oggetto su cui bindare</param>
    ''' <param name="header">Indica l'intestazione</param>
    ''' <param name="width">Indica la dimensione delle colonne</param>
    ''' <param name="cellStringFormat">Indica la formattazione del testo nelle celle  (venire compatible con eventuali classi di conversione o con quelle indicate su Windows) che 
    ''' verrà assegnata al binding per la decodifica </param>
    ''' <remarks></remarks>
    Sub New(ByVal prpName As String, ByVal header As String, ByVal width As Double, ByVal cellStringFormat As String)
        Me.New(prpName, header, width)
        ' This replaces the binding made by the chained constructor so that StringFormat is
        ' applied to the cell text.
        Me.DisplayMemberBinding = New Data.Binding(prpName) With {.StringFormat = cellStringFormat}
    End Sub
    ''' <summary>
    ''' Crea una colonna che supporta i Template
    ''' </summary>
    ''' <param name="cellTemp"></param>
    ''' <param name="prpName"></param>
    ''' <param name="header"></param>
    ''' <param name="width"></param>
    ''' <param name="headerTemp"></param>
    ''' <remarks></remarks>
    Sub New(ByVal cellTemp As DataTemplate, ByVal prpName As String, ByVal header As String, ByVal width As Double, Optional ByVal headerTemp As DataTemplate = Nothing)
        MyBase.New()
        Me.Header = header
        mPropertyName = prpName
        Me.Width = width
        ' No DisplayMemberBinding is set, so CellTemplate renders the cells and PropertyName
        ' serves only GetSortDesc.
        Me.HeaderTemplate = headerTemp
        Me.CellTemplate = cellTemp
    End Sub

    ''' <summary>
    ''' Crea la descrizione di ordinamento massimizzando
    ''' l'automatismo per eviatre di crearla manualmente
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSortDesc() As SortDescription
        ' Without a direction, the default SortDescription is returned (PropertyName Nothing,
        ' Ascending). Check SortDirection.HasValue to tell it from a real ascending sort.
        If mSorting.HasValue Then
            Return New SortDescription(mPropertyName, mSorting.Value)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Aggiunge al momento dell'inserimento in maniera automatica
    ''' l'Adorner (effetto sull'ordinamento in fase di creazione
    ''' della binding) solo se l'impostazione di ordinamento ha 
    ''' il medesimo nome della proprietà
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddAdorner()
        ' This needs an active column, an assigned header and a direction. The old marker goes
        ' first, so a column never holds two.
        If mIsActive = True And mHeader IsNot Nothing And mSorting.HasValue Then
            RemoveAdorner()
            mAdorner = New SortAdorner(mHeader, mSorting.Value)
            ' Aggiunta di gestore automatizzato
            ' ADD AUTPMATIC HANDLER
            Dim lay As AdornerLayer = AdornerLayer.GetAdornerLayer(mHeader)
            ' GetAdornerLayer returns Nothing when no adorner layer is above the header, for
            ' example before it is in the visual tree. The marker is then kept but not drawn.
            If lay IsNot Nothing Then lay.Add(mAdorner)
        End If
    End Sub
    ''' <summary>
    ''' Rimuove dentro l'header l'eventuale Adorner che viene
    ''' associato per disegnare e modificare l'ordinamento secondo
    ''' le modifiche impostazioni automatiche (sfruttate poi dalla gestione
    ''' di ordinamento della griglia su WPF)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemoveAdorner()
        If mHeader IsNot Nothing And mAdorner IsNot Nothing Then
            Dim lay As AdornerLayer = AdornerLayer.GetAdornerLayer(mHeader)
            If lay IsNot Nothing Then lay.Remove(mAdorner)
        End If
        ' Cleared even without a header, so a later AddAdorner always starts afresh.
        mAdorner = Nothing
    End Sub
End Class
