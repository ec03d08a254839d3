Imports System.ComponentModel
Imports System.Reflection
Imports SExtractor.SExtractor
Imports SExtractor.SExtractor.StarExtractor
''' <summary>
''' Table of detected stars for one colour channel. Selecting a row calls selectExtractedRecord on
''' every other open form, and this form answers the same call from the others.
''' </summary>
Public Class FormDetectedStars

    Private channel As Integer
    Private formats As String()
    Private columInfo As String()
    ''' <summary>
    ''' Store information (formats and descriptions) for underlying star data structure.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' extract formats and information from starPropertyFormat and starPropertyInfo attributes from star structure
        Dim myFormats As New List(Of String)
        Dim myInfos As New List(Of String)
        For Each prop As PropertyInfo In GetType(SExtractor.SExtractor.StarExtractor.star).GetProperties
            Dim f() = prop.GetCustomAttributes(GetType(SExtractor.SExtractor.StarExtractor.starPropertyFormat), True)
            If f.Count > 0 Then
                Dim attr As SExtractor.SExtractor.StarExtractor.starPropertyFormat = f(0)
                myFormats.Add(attr.NumericFormat)
                myInfos.Add(attr.Description)
            Else
                myFormats.Add("")
                myInfos.Add("")
            End If
        Next
        formats = myFormats.ToArray
        columInfo = myInfos.ToArray
    End Sub


    Private bindings As SortableBindingList(Of SExtractor.SExtractor.StarExtractor.star)
    ''' <summary>
    ''' Set stars for channel (channel is just managed for messaging)
    ''' </summary>
    ''' <param name="stars"></param>
    ''' <param name="channel"></param>
    Public Sub setStarList(stars As List(Of SExtractor.SExtractor.StarExtractor.star)(), channel As Integer)
        ' no stars to display ? just leave now...
        If stars Is Nothing Then
            ' A null array closes the form instead of showing an empty table.
            Me.Close()
            Exit Sub
        End If
        ' assign channel
        Me.channel = channel
        ' channel must be 0, 1 or 2 (R, G, B). Any other value throws here.
        Me.Text = Me.Text & " in " & CStr("RGB".Chars(channel))
        ' BindingList keeps the given list as its store, so sorting the grid also reorders
        ' stars(channel).
        bindings = New SortableBindingList(Of SExtractor.SExtractor.StarExtractor.star)(stars(channel))
        dgv.DataSource = bindings
        ' assign column header tooltips
        For i As Integer = 0 To dgv.Columns.Count - 1
            ' ToolTips allow each cell to display different information
            dgv.Columns(i).ToolTipText = columInfo(i)
        Next
    End Sub

    Private Sub dgv_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgv.CellFormatting
        If e.ColumnIndex > -1 And e.RowIndex > -1 Then
            ' The column index is used as the property index, as set up in the constructor.
            Dim cf As String = formats(e.ColumnIndex)
            If Not String.IsNullOrEmpty(cf) Then
                ' integer numbers are formatted as integers, all others as doubles
                If e.Value.GetType Is GetType(Integer) Then
                    e.Value = CInt(e.Value).ToString(cf)
                Else
                    e.Value = CDbl(e.Value).ToString(cf)
                End If
                e.FormattingApplied = True
            End If
        End If
    End Sub

    Private cancelEvent As Boolean
    ''' <summary>
    ''' Index is the star's own Index value, not a row number. Rows are searched because sorting
    ''' moves them.
    ''' </summary>
    Public Sub selectExtractedRecord(sender As Object, channel As Integer, Index As Integer)
        ' only process those events originating from the same channel
        If channel = Me.channel Then
            For r As Integer = 0 To bindings.Count - 1
                If bindings(r).Index = Index Then
                    ' if we found a matching record from inside a select, we ignore any events from this one
                    ' to avoid a stack overflow exception
                    cancelEvent = True
                    dgv.ClearSelection()
                    dgv.Rows(r).Selected = True
                    cancelEvent = False
                    ' scroll into view
                    Dim scrollcount As Integer = dgv.Rows.GetRowCount(DataGridViewElementStates.Displayed)
                    If scrollcount > 0 Then
                        ' This centres the match: 20 displayed rows and r = 50 give 40 as the
                        ' first row. "/" divides as Double, and the result is rounded on
                        ' assignment.
                        Dim firstVisibleRow As Integer = r - scrollcount / 2
                        If firstVisibleRow < 0 Then firstVisibleRow = 0
                        dgv.FirstDisplayedScrollingRowIndex = firstVisibleRow
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        'If we found a matching record from inside a select (and the Cursor moved to it) 
        '  we should not send Event to other sources
        If cancelEvent Then Exit Sub
        ' fire event to all open forms that have a listener
        Dim openForms As New List(Of Form)
        ' Receivers may open or close forms, so the loop runs over a copy and not the live
        ' collection.
        For Each c As Form In Application.OpenForms
            openForms.Add(c)
        Next
        ' MultiSelect is off, so this is 0 when the selection is cleared and nothing is sent.
        If dgv.SelectedRows.Count = 1 Then
            ' A row position maps straight into bindings because the grid shows bindings in its
            ' current order.
            Dim starRecord As SExtractor.SExtractor.StarExtractor.star = bindings(dgv.SelectedRows(0).Index)
            For Each f As Form In openForms
                If f IsNot Me Then
                    ' Get a MethodInfo object for the method to call.
                    Dim pAdd As MethodInfo = f.GetType.GetMethod("selectExtractedRecord")
                    ' Call the method, passing arguments if any.
                    If pAdd IsNot Nothing Then
                        pAdd.Invoke(f, New Object() {Me, channel, starRecord.Index})
                    End If
                End If
            Next
        End If
    End Sub


    ''' <summary>
    '''     Sortable binding list for the star data class.
    ''' </summary>
    ''' <typeparam name="T">Star data class.</typeparam>
    ''' <remarks>
    '''     Working class for DataBindingLists. You can specify a column for the dgv.columSortMode
    '''     property, in case you want that this column sorts per default in descending order. Otherwise
    '''     the sort ist done in ascending order.
    ''' </remarks>
    Public Class SortableBindingList(Of T)
        Inherits BindingList(Of T)
        Dim _IsSorted As Boolean
        Dim _SortDirection As ListSortDirection
        Dim _SortProperty As PropertyDescriptor

        ' properties
        Private Property IsSorted As Boolean
            Get
                Return _IsSorted
            End Get
            Set(ByVal value As Boolean)
                _IsSorted = value
            End Set
        End Property

        Private Property SortDirection As ListSortDirection
            Get
                Return _SortDirection
            End Get
            Set(ByVal value As ListSortDirection)
                _SortDirection = value
            End Set
        End Property


        Private Property SortProperty As PropertyDescriptor
            Get
                Return _SortProperty
            End Get
            Set(ByVal value As PropertyDescriptor)
                _SortProperty = value
            End Set
        End Property

        Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
            Get
                Return _SortDirection
            End Get
        End Property



        Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
            Get
                Return _SortProperty
            End Get
        End Property

        Protected Overrides Sub ApplySortCore(ByVal PDsc As PropertyDescriptor, ByVal Direction As ListSortDirection)
            ' If the store is not a List(Of T), the order is left unchanged, but the grid still
            ' gets a reset.
            Dim items As List(Of T) = TryCast(Me.Items, List(Of T))

            If items Is Nothing Then
                Me.IsSorted = False
            Else
                Dim pComp As New PropertyComparer(Of T)(PDsc.Name, Direction)
                items.Sort(pComp)
                Me.IsSorted = True
                Me.SortDirection = Direction
                Me.SortProperty = PDsc
            End If

            ' Reset makes the grid reread every row after the in-place sort.
            Me.OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
        End Sub

        Protected Overrides ReadOnly Property IsSortedCore As Boolean
            Get
                Return _IsSorted
            End Get
        End Property

        Protected Overrides Sub RemoveSortCore()
            ' This only clears the flag; the items keep their sorted order.
            _IsSorted = False
        End Sub

        Public Sub New(ByVal list As ICollection(Of T))
            MyBase.New(list)
        End Sub


        Public Sub New()
            MyBase.New()
        End Sub

    End Class

    Public Class PropertyComparer(Of T)
        Implements IComparer(Of T)
        Private _property As PropertyInfo
        Private _sortDirection As ListSortDirection

        Public Sub New(ByVal sortProperty As String, ByVal sortDirection As ListSortDirection)
            _property = GetType(T).GetProperty(sortProperty)
            _sortDirection = sortDirection
        End Sub

        Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements IComparer(Of T).Compare
            Dim value1 = _property.GetValue(x, Nothing)
            Dim value2 = _property.GetValue(y, Nothing)

            If _sortDirection = ListSortDirection.Ascending Then
                ' Comparer.Default puts Nothing first and throws when values are not IComparable.
                ' Swapping the arguments gives descending order.
                Return Comparer.Default.Compare(value1, value2)
            Else
                Return Comparer.Default.Compare(value2, value1)
            End If
        End Function
    End Class

End Class
