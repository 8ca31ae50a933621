' Sorts arbitrary objects by an ordered list of property paths. PropertySortDescription resolves a
' dotted path such as "Address.City" against a type into a chain of descriptors, one per segment,
' each holding the next as its SubItem. PropertyComparer walks its SortDescriptions in order and
' uses the first one whose values differ, following each chain down to the leaf value. Any change
' to the list, or to a description's Direction, is raised as PropertyChanged for
' "SortDescriptions" so a listener can re-sort.
Option Strict On
Imports System.ComponentModel
Imports System.ComponentModel.PropertyDescriptor

Public Class PropertyComparer
    Implements IComparer
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Culture-aware comparer shared by both comparison paths, so strings compare under the current
    ''' UI culture rather than ordinally.
    ''' </summary>
    Private mComparer As Comparer = New Comparer(Globalization.CultureInfo.CurrentUICulture)

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' WithEvents so list edits reach mSortDescriptions_Changed; callers edit this list in place
    ''' because it cannot be replaced.
    ''' </summary>
    Private WithEvents mSortDescriptions As New ComponentModel.BindingList(Of PropertySortDescription)

    Public ReadOnly Property SortDescriptions As ComponentModel.BindingList(Of PropertySortDescription)
        Get
            Return mSortDescriptions
        End Get
    End Property

    ''' <summary>
    ''' A null on either side counts as equal. Earlier descriptions take priority: with [LastName,
    ''' FirstName], FirstName is compared only when LastName is equal. With no descriptions, the
    ''' objects themselves are compared, but only when both are the same type and that type
    ''' implements IComparable; otherwise the result is 0.
    ''' </summary>
    Public Overridable Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        If Not x Is Nothing And Not y Is Nothing Then
            If mSortDescriptions.Count > 0 Then
                For Each sd As PropertySortDescription In mSortDescriptions
                    Dim tmp As Integer = CompareProp(x, y, sd)
                    If tmp <> 0 Then Return tmp
                Next
                Return 0
            Else
                If x.GetType Is y.GetType AndAlso Not x.GetType.GetInterface("IComparable") Is Nothing Then
                    Return mComparer.Compare(x, y)
                Else
                    Return 0
                End If
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Reads the described property from both objects, then either recurses into the next path
    ''' segment with those values as the new objects, or compares the leaf values.
    ''' </summary>
    Protected Overridable Function CompareProp(x As Object, y As Object, desc As PropertySortDescription) As Integer
        If Not x Is Nothing And Not y Is Nothing Then

            Dim objX As Object = desc.Descriptor.GetValue(x)
            Dim objY As Object = desc.Descriptor.GetValue(y)
            ' For a nested path, the leaf description's Direction decides the sign, and the
            ' Direction setter keeps it equal to the root's. A null intermediate value hits the
            ' null check in the recursive call and yields 0.
            If Not desc.SubItem Is Nothing Then
                Return CompareProp(objX, objY, desc.SubItem)
            ElseIf Not objX Is Nothing And Not objY Is Nothing AndAlso objY.GetType Is objX.GetType Then
                ' Descending multiplies by -1, so a raw result of 1 becomes -1 and the order
                ' flips.
                Return mComparer.Compare(objX, objY) * CType(IIf(desc.Direction = System.ComponentModel.ListSortDirection.Ascending, 1, -1), Integer)
            Else
                Return 0
            End If
        Else
            Return 0
        End If

    End Function

    Private Sub mSortDescriptions_Changed(sender As Object, e As ListChangedEventArgs) Handles mSortDescriptions.ListChanged
        ' BindingList reports ItemChanged when a contained description raises PropertyChanged, so
        ' a Direction change also counts as a sort change. Clear reports Reset.
        If e.ListChangedType = ListChangedType.ItemAdded OrElse _
           e.ListChangedType = ListChangedType.Reset OrElse _
           e.ListChangedType = ListChangedType.ItemDeleted OrElse _
           e.ListChangedType = ListChangedType.ItemMoved OrElse _
           e.ListChangedType = ListChangedType.ItemChanged Then
            OnPropertyChanged("SortDescriptions")
        End If
    End Sub

    Protected Sub OnPropertyChanged(prpName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(prpName))
    End Sub

End Class

''' <summary>
''' One sort key: a property path resolved once at construction into a descriptor chain, plus a
''' direction.
''' </summary>
Public Class PropertySortDescription
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private mDescriptor As PropertyDescriptor
    Private mSubItem As PropertySortDescription = Nothing
    Private mDirection As ComponentModel.ListSortDirection = ComponentModel.ListSortDirection.Ascending

    Public ReadOnly Property FullName() As String
        Get
            Dim ret As String = mDescriptor.Name
            If Not mSubItem Is Nothing Then
                ret &= "." & mSubItem.FullName
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property SubItem As PropertySortDescription
        Get
            Return mSubItem
        End Get
    End Property

    Public ReadOnly Property Descriptor As PropertyDescriptor
        Get
            Return mDescriptor
        End Get
    End Property

    Public Property Direction As ComponentModel.ListSortDirection
        Get
            Return mDirection
        End Get
        Set(value As ComponentModel.ListSortDirection)
            ' Pushes the value down the whole chain so the leaf, whose direction CompareProp uses,
            ' matches. The event that follows is what the owning list turns into a sort change.
            mDirection = value
            If Not mSubItem Is Nothing Then
                mSubItem.Direction = mDirection
            End If
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Direction"))
        End Set
    End Property

    Public Sub New(prpName As String, t As Type, dir As ComponentModel.ListSortDirection)
        Me.New(prpName, t)
        ' Set only after the chain is built, so the setter can pass dir on to every
        ' sub-description.
        Direction = dir
    End Sub

    ''' <summary>
    ''' Looks up only the first segment on t. It then rejoins the remaining segments and builds a
    ''' sub-description against that property's type: "Address.Street.Name" gives descriptor Address
    ''' and sub path "Street.Name". A missing segment at any depth throws ArgumentException from
    ''' that level's constructor.
    ''' </summary>
    Public Sub New(prpName As String, t As Type)
        Dim tdc As PropertyDescriptorCollection = System.ComponentModel.TypeDescriptor.GetProperties(t)
        Dim chain() As String = prpName.Split(CChar("."))
        ' An empty first segment, as in "" or ".City", is rejected.
        If chain.Count > 0 AndAlso chain(0).Length > 0 Then
            For Each desc As PropertyDescriptor In tdc
                If desc.Name = chain(0) Then
                    mDescriptor = desc
                    If chain.Count > 1 Then
                        Dim subProp As String = chain(1)
                        If chain.Length > 2 Then
                            For i As Integer = 2 To chain.Length - 1
                                subProp &= "." & chain(i)
                            Next
                        End If
                        mSubItem = New PropertySortDescription(subProp, desc.PropertyType)
                    End If

                End If
            Next
        Else
            Throw New ArgumentException("Property name is empty")
        End If
        If mDescriptor Is Nothing Then
            Throw New ArgumentException("A property with the passed name couldn't be found on passed object.", "prpName")
        End If
    End Sub

End Class
