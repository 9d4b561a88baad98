' Sets up a details-view ListView from a collection of column definitions and sorts its rows,
' acting as its own IComparer. InitListView creates headers only for displayed definitions and
' stretches the last header to fill spare width. It also builds a compare-mode array indexed by
' definition position; EComparerMode is also the type of each definition's CompareMode. SortColumn
' flips the chosen definition's CurrentSortOrder, installs this object as the item sorter, sorts,
' then removes the sorter. Compare reads the mode and direction for that column.
Namespace GUI.ListViewLibrary
Public Class CListViewControl
    Implements IComparer

    Private m_ListView As ListView
    Private m_ListViewColumnDefineCollection As CListViewColumnDefineCollection
    Private m_Comparer As CListViewComparer

    Private myColumn As Integer
    Private myColumnModes As EComparerMode()

    Public Enum EComparerMode
        [String]
        [Integer]
        [DateTime]
        [IPAddress]
    End Enum

    ''' <summary>
    ''' The copy shares the same ListView reference but gets its own definition collection, column
    ''' index and mode array. Sorting through either one therefore reorders the same view, but each
    ''' keeps its own stored sort directions.
    ''' </summary>
    Public Function Copy() As CListViewControl
        Copy = New CListViewControl
        With Copy
            .m_ListView = Me.m_ListView
            .m_ListViewColumnDefineCollection = Me.m_ListViewColumnDefineCollection.Copy
            .Column = Me.Column
            If Me.ColumnMode IsNot Nothing Then
                Dim modes As New System.Collections.ArrayList
                Dim i As Integer
                For i = 0 To Me.ColumnMode.Count - 1
                    modes.Add(Me.ColumnMode(i))
                Next
                .ColumnMode = modes
            End If
        End With

    End Function

    Public Sub New()
        m_ListViewColumnDefineCollection = New CListViewColumnDefineCollection
    End Sub

    Public Sub New(ByVal _ListViewColumnDefineCollection As CListViewColumnDefineCollection)
        m_ListViewColumnDefineCollection = _ListViewColumnDefineCollection
    End Sub

    ''' <summary>
    ''' Overwrites the ListView's view, selection and header settings and clears its existing
    ''' columns. The definition collection must already be set.
    ''' </summary>
    Public Sub InitListView(ByRef _listView As ListView)
        m_ListView = _listView


        With m_ListView
            .SuspendLayout()
            .View = View.Details
            .MultiSelect = True
            .GridLines = True
            .CheckBoxes = False
            .HideSelection = False
            .FullRowSelect = True
            .HoverSelection = False
            .HeaderStyle = ColumnHeaderStyle.Clickable
            Dim columnIndex As New System.Collections.ArrayList
            .Columns.Clear()
            Dim i As Integer
            For i = 0 To m_ListViewColumnDefineCollection.Count - 1
                If m_ListViewColumnDefineCollection(i).Display Then
                    .Columns.Add(m_ListViewColumnDefineCollection(i).Title, m_ListViewColumnDefineCollection(i).Width, m_ListViewColumnDefineCollection(i).TextAlign)
                    columnIndex.Add(i)
                End If
            Next

            ' For example, a 500-pixel ListView with displayed columns of 100 and 150 leaves 250
            ' spare, so the last column grows from 150 to 395. When the columns already fill the
            ' width, nothing changes.
            Dim totalWidth As Integer = 0
            Dim j As Integer
            For j = 0 To columnIndex.Count - 1
                totalWidth += .Columns(j).Width
            Next
            Dim s_width As Integer = .Width - totalWidth
            If s_width > 0 Then .Columns(.Columns.Count - 1).Width += s_width - 5

            .ResumeLayout()
        End With

        ' Compare uses one index for this array, the definitions and the row's sub-items alike, so
        ' the array is indexed by definition position with hidden columns included.
        ReDim myColumnModes(m_ListViewColumnDefineCollection.Count - 1)
        Dim k As Integer
        For k = 0 To myColumnModes.Length - 1
            myColumnModes(k) = m_ListViewColumnDefineCollection(k).CompareMode
        Next
        ' Assigning the sorter makes the ListView sort its items through Compare right away.
        m_ListView.ListViewItemSorter = Me
    End Sub

    Public Property ListViewColumnDefineCollection() As CListViewColumnDefineCollection
        Get
            Return m_ListViewColumnDefineCollection
        End Get
        Set(ByVal value As CListViewColumnDefineCollection)
            m_ListViewColumnDefineCollection = value
        End Set
    End Property


    Public Property Column() As Integer
        Get
            Return myColumn
        End Get
        Set(ByVal value As Integer)
            myColumn = value
        End Set
    End Property


    ''' <summary>
    ''' The getter returns a fresh ArrayList of boxed modes, so changing that list does not affect
    ''' this control. The setter rebuilds the array, and an empty list gives a zero-length array.
    ''' </summary>
    Public Property ColumnMode() As System.Collections.ArrayList
        Get
            Dim array As New System.Collections.ArrayList
            If Not myColumnModes Is Nothing Then
                Dim i As Integer
                For i = 0 To myColumnModes.Length - 1
                    array.Add(myColumnModes(i))
                Next
            End If
            Return array
        End Get
        Set(ByVal value As System.Collections.ArrayList)
            ReDim myColumnModes(value.Count - 1)
            Dim i As Integer
            For i = 0 To value.Count - 1
                myColumnModes(i) = DirectCast(value(i), EComparerMode)
            Next
        End Set
    End Property

    ''' <summary>
    ''' column is an index into the definition collection, not into the displayed headers. When
    ''' another column is chosen, the previous definition keeps its stored direction, so returning
    ''' to that column starts at Ascending again.
    ''' </summary>
    Public Sub SortColumn(ByVal column As Integer)
        If myColumn = column Then
            If m_ListViewColumnDefineCollection(column).CurrentSortOrder = SortOrder.Ascending Then
                m_ListViewColumnDefineCollection(column).CurrentSortOrder = SortOrder.Descending
            ElseIf m_ListViewColumnDefineCollection(column).CurrentSortOrder = SortOrder.None Then
                m_ListViewColumnDefineCollection(column).CurrentSortOrder = SortOrder.Ascending
            ElseIf m_ListViewColumnDefineCollection(column).CurrentSortOrder = SortOrder.Descending Then
                m_ListViewColumnDefineCollection(column).CurrentSortOrder = SortOrder.Ascending
            End If
        Else
            m_ListViewColumnDefineCollection(column).CurrentSortOrder = SortOrder.Ascending
        End If
        myColumn = column
        m_ListView.ListViewItemSorter = Me
        m_ListView.Sort()
        ' Removing the sorter afterwards stops the ListView from placing later added items by
        ' Compare, so they keep insertion order until the next SortColumn.
        m_ListView.ListViewItemSorter = Nothing
    End Sub

    ''' <summary>
    ''' 表示上のカラムIDからデータ上のカラムIDへの変換を行う
    ''' </summary>
    ''' <param name="displayColumn">表示上のカラムID</param>
    ''' <returns>データ上のカラムID</returns>
    Private Function convertDisplayColumnToDataColumn(ByVal displayColumn As Integer) As Integer
        ' Counts displayed definitions until the count reaches displayColumn. With Display flags
        ' True, False, True, display column 1 maps to data column 2.
        Dim displayColumnId As Integer = -1
        For dataColumnId As Integer = 0 To ListViewColumnDefineCollection.Count - 1
            If ListViewColumnDefineCollection(dataColumnId).Display Then
                displayColumnId = displayColumnId + 1
            End If

            If displayColumnId = displayColumn Then
                Return dataColumnId
            End If
        Next
    End Function

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim returnVal As Integer = 0
        Dim mode As EComparerMode
        Dim l1 As ListViewItem = x
        Dim l2 As ListViewItem = y

        Dim columnIndex As Integer = myColumn

        ' Clamping keeps short rows readable. With myColumn 4 and a row of three sub-items, both
        ' the value and the mode come from index 2.
        If (columnIndex > l1.SubItems.Count - 1) Then columnIndex = l1.SubItems.Count - 1
        If (columnIndex > l2.SubItems.Count - 1) Then columnIndex = l2.SubItems.Count - 1

        If Not myColumnModes Is Nothing And myColumnModes.Length > columnIndex Then
            mode = myColumnModes(columnIndex)
        End If
        Select Case mode
            Case EComparerMode.String
                returnVal = String.Compare(l1.SubItems(columnIndex).Text, l2.SubItems(columnIndex).Text)
            Case EComparerMode.Integer
                ' The sign of the difference gives the order. Text that is not an integer makes
                ' Integer.Parse throw out of the sort.
                returnVal = Integer.Parse(l1.SubItems(columnIndex).Text) - Integer.Parse(l2.SubItems(columnIndex).Text)
            Case EComparerMode.DateTime
                returnVal = DateTime.Compare(DateTime.Parse(l1.SubItems(columnIndex).Text), DateTime.Parse(l2.SubItems(columnIndex).Text))
            Case EComparerMode.IPAddress
                returnVal = String.Compare(FormatIp(l1.SubItems(columnIndex).Text), FormatIp(l2.SubItems(columnIndex).Text))
        End Select

        ' The direction is read from the definition that SortColumn set, not the clamped index.
        If m_ListViewColumnDefineCollection(myColumn).CurrentSortOrder = SortOrder.Descending Then
            returnVal *= -1
        ElseIf m_ListViewColumnDefineCollection(myColumn).CurrentSortOrder = SortOrder.None Then
            returnVal = 0
        End If

        Return returnVal
    End Function

    Private Function FormatIp(ByVal _ip As String) As String
        Dim key() As String = _ip.Split(New Char() {"."c})
        Dim i As Integer
        For i = 0 To key.Length - 1
            If IsNumeric(key(i)) Then
                key(i) = CInt(key(i)).ToString("000")
            End If
        Next
        Return String.Join(".", key)
    End Function

End Class
End Namespace
