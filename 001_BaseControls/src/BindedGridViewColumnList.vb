Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Elaborazione e gestione automatica delle colonne
''' della GridView
''' </summary>
''' <remarks></remarks>
Public Class BindedGridViewColumnList
    Inherits BindingList(Of BindedGridViewColumn)

    ''' <summary>
    ''' Inizializzazione del binding
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Nuovo inserimento/aggiunta di colonna a una lista
    ''' di colonne
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <param name="header"></param>
    ''' <param name="width"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shadows Function Add(ByVal propertyName As String, ByVal header As String, ByVal width As Double) As BindedGridViewColumn
        ' MyBase.Add raises ItemAdded, so the new column, active by default, appears in a
        ' BindedGridView using this list. The returned column can still be adjusted, and setting
        ' IsActive False then hides it.
        Dim gViewCol As BindedGridViewColumn = New BindedGridViewColumn(propertyName, header, width)
        MyBase.Add(gViewCol)
        Return gViewCol
    End Function

    ''' <summary>
    ''' Nuovo inserimento/aggiunta di colonna a una lista
    ''' di colonne
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <param name="header"></param>
    ''' <param name="width"></param>
    ''' <param name="cellStringFormat">Stringa di formattazione della cella </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shadows Function Add(ByVal propertyName As String, ByVal header As String, ByVal width As Double, ByVal cellStringFormat As String) As BindedGridViewColumn
        Dim gViewCol As BindedGridViewColumn = New BindedGridViewColumn(propertyName, header, width, cellStringFormat)
        MyBase.Add(gViewCol)
        Return gViewCol
    End Function

    ''' <summary>
    ''' Nuovo inserimento/aggiunta di colonna a una lista
    ''' di colonne includendo i dati per il template
    ''' </summary>
    ''' <param name="cellTemp"></param>
    ''' <param name="prpName"></param>
    ''' <param name="header"></param>
    ''' <param name="width"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shadows Function Add(ByVal cellTemp As DataTemplate, ByVal prpName As String, ByVal header As String, ByVal width As Double) As BindedGridViewColumn
        ' No header template is passed, so the default header is used.
        Dim obj As BindedGridViewColumn = New BindedGridViewColumn(cellTemp, prpName, header, width, Nothing)
        MyBase.Add(obj)
        Return obj
    End Function
    ''' <summary>
    ''' Aggiunta di un elenco totale formato da altre liste
    ''' da aggiungere
    ''' </summary>
    ''' <param name="values"></param>
    ''' <remarks></remarks>
    Public Shadows Sub AddRange(ByVal values As IEnumerable(Of BindedGridViewColumn))
        ' Each column is added on its own and raises its own ItemAdded. An empty sequence adds
        ' nothing, and Nothing throws. Duplicates stay in the list, but the Contains check in
        ' AddOrInsertColumn keeps a column from being shown twice.
        For Each item As BindedGridViewColumn In values
            MyBase.Add(item)
        Next
    End Sub

End Class
