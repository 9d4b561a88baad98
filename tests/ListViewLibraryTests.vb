''' <summary>
''' Covers the column-definition collection, CListViewControl and CListViewComparer on in-memory
''' ListViews. MakeDefines provides one column per compare mode (String, Integer, DateTime,
''' IPAddress), so the sort test can check each mode through CListViewControl.SortColumn. Other
''' tests hide single definitions to check what InitListView and GetDisplayColumnDefineCollection
''' leave out. The copy tests change a width on the copy and confirm the original keeps its own
''' value.
''' </summary>
Public Class ListViewLibraryTests

  Private Shared Function MakeDefines() As CListViewColumnDefineCollection
    Dim defines As New CListViewColumnDefineCollection
    defines.Add(New CListViewColumnDefine("Name", "Name", 100))
    defines.Add(New CListViewColumnDefine("Count", "Count", 60, HorizontalAlignment.Right, CListViewControl.EComparerMode.Integer))
    defines.Add(New CListViewColumnDefine("Date", "Date", 60, HorizontalAlignment.Left, CListViewControl.EComparerMode.DateTime))
    defines.Add(New CListViewColumnDefine("Address", "Address", 60, HorizontalAlignment.Left, CListViewControl.EComparerMode.IPAddress))
    Return defines
  End Function

  ''' <summary>
  ''' Joins one column's texts in the current item order, so an entire sort result can be compared
  ''' as a single string.
  ''' </summary>
  Private Shared Function Texts(ByVal listView As ListView, ByVal column As Integer) As String
    Dim values As New System.Collections.Generic.List(Of String)
    For Each item As ListViewItem In listView.Items
      values.Add(item.SubItems(column).Text)
    Next
    Return String.Join(",", values)
  End Function

  <Fact>
  Public Sub ColumnDefineCollection_LooksUpByExactName()
    Dim defines As CListViewColumnDefineCollection = MakeDefines()
    Assert.Same(defines(2), defines.ItemByColumnName("Date"))
    ' Name lookup is case-sensitive, and a Nothing name gives Nothing rather than an exception.
    Assert.Null(defines.ItemByColumnName("date"))
    Assert.Null(defines.ItemByColumnName(Nothing))
    Assert.Equal(3, defines.GetColumnIndexByName("Address"))
    ' Both a missing name and an empty name give -1.
    Assert.Equal(-1, defines.GetColumnIndexByName("Missing"))
    Assert.Equal(-1, defines.GetColumnIndexByName(""))
  End Sub

  <Fact>
  Public Sub ColumnDefineCollection_CopiesAndDisplayedSubset()
    Dim defines As CListViewColumnDefineCollection = MakeDefines()
    defines(1).Display = False
    ' Copy makes new definition objects, so changing the copy's width leaves the original at 100.
    Dim copy As CListViewColumnDefineCollection = defines.Copy()
    Assert.NotSame(defines(3), copy(3))
    Assert.Equal(CListViewControl.EComparerMode.IPAddress, copy(3).CompareMode)
    copy(0).Width = 1
    Assert.Equal(100, defines(0).Width)

    ' Hidden definitions are dropped and OrderIndex is renumbered. With Count hidden, Date moves
    ' from index 2 to index 1.
    Dim displayed As CListViewColumnDefineCollection = defines.GetDisplayColumnDefineCollection()
    Assert.Equal(3, displayed.Count)
    Assert.Equal("Date", displayed(1).ColumnName)
    Assert.Equal(CListViewControl.EComparerMode.DateTime, displayed(1).CompareMode)
    Assert.Equal(1, displayed(1).OrderIndex)
    Assert.Equal(2, displayed(2).OrderIndex)
  End Sub

  <Fact>
  Public Sub InitListView_AddsDisplayedColumnsAndWidensTheLast()
    Dim defines As CListViewColumnDefineCollection = MakeDefines()
    defines(2).Display = False
    Dim listView As New ListView With {.Width = 400}
    Dim control As New CListViewControl(defines)
    control.InitListView(listView)
    Assert.Equal(View.Details, listView.View)
    ' With Date hidden, only three columns are added, and Address becomes the last one.
    Assert.Equal(3, listView.Columns.Count)
    Assert.Equal("Address", listView.Columns(2).Text)
    ' 400 - (100 + 60 + 60) - 5 added to the last column.
    Assert.Equal(60 + 175, listView.Columns(2).Width)
    ' ColumnMode still holds one mode per definition, hidden ones included.
    Assert.Equal(4, control.ColumnMode.Count)
  End Sub

  <Fact>
  Public Sub SortColumn_SortsByEachModeAndToggles()
    Using form As New Form
      Dim listView As New ListView With {.Dock = DockStyle.Fill}
      form.Controls.Add(listView)
      Dim control As New CListViewControl(MakeDefines())
      control.InitListView(listView)
      listView.Items.Add(New ListViewItem(New String() {"b", "10", "2026/01/02", "10.0.0.2"}))
      listView.Items.Add(New ListViewItem(New String() {"c", "9", "2025/12/31", "9.0.0.1"}))
      listView.Items.Add(New ListViewItem(New String() {"a", "100", "2026/01/10", "192.168.0.1"}))
      form.Show()

      control.SortColumn(0)
      Assert.Equal("a,b,c", Texts(listView, 0))
      control.SortColumn(0)
      Assert.Equal("c,b,a", Texts(listView, 0))
      control.SortColumn(1)
      ' Integer mode gives 9,10,100. String order would have given 10,100,9.
      Assert.Equal("9,10,100", Texts(listView, 1))
      ' The definition's CurrentSortOrder follows the sort that was just applied.
      Assert.Equal(SortOrder.Ascending, control.ListViewColumnDefineCollection(1).CurrentSortOrder)
      control.SortColumn(2)
      ' A new column starts ascending. By date this is 2025/12/31 (c), 2026/01/02 (b), 2026/01/10
      ' (a).
      Assert.Equal("c,b,a", Texts(listView, 0))
      control.SortColumn(3)
      Assert.Equal("9.0.0.1,10.0.0.2,192.168.0.1", Texts(listView, 3))
      control.SortColumn(3)
      Assert.Equal("192.168.0.1,10.0.0.2,9.0.0.1", Texts(listView, 3))
      form.Close()
    End Using
  End Sub

  <Fact>
  Public Sub Copy_SharesListViewButNotDefinitions()
    Dim listView As New ListView With {.Width = 400}
    Dim control As New CListViewControl(MakeDefines())
    control.InitListView(listView)
    control.Column = 2
    ' The copy keeps the sort column and modes but holds its own definitions, as the width check
    ' below shows.
    Dim copy As CListViewControl = control.Copy()
    Assert.Equal(2, copy.Column)
    Assert.Equal(control.ColumnMode.ToArray(), copy.ColumnMode.ToArray())
    copy.ListViewColumnDefineCollection(0).Width = 1
    Assert.Equal(100, control.ListViewColumnDefineCollection(0).Width)
  End Sub

  <Fact>
  Public Sub Comparer_ComparesByColumnModeAndToggles()
    ' This comparer takes its own EComparerMode array, one entry per column index.
    Dim comparer As New CListViewComparer(New CListViewComparer.EComparerMode() {CListViewComparer.EComparerMode.String, CListViewComparer.EComparerMode.Integer})
    Dim small As New ListViewItem(New String() {"b", "9"})
    Dim large As New ListViewItem(New String() {"a", "10"})
    ' Before any SortColumn the order is None and every pair compares equal.
    Assert.Equal(0, comparer.Compare(small, large))
    comparer.SortColumn(1)
    Assert.Equal(SortOrder.Ascending, comparer.Order)
    ' Integer mode puts 9 before 10, even though the string "9" sorts after "10".
    Assert.True(comparer.Compare(small, large) < 0)
    comparer.SortColumn(1)
    Assert.Equal(SortOrder.Descending, comparer.Order)
    Assert.True(comparer.Compare(small, large) > 0)
    comparer.SortColumn(0)
    Assert.Equal(SortOrder.Ascending, comparer.Order)
    ' Switching to column 0 resets the order to Ascending. There "b" is greater than "a", so the
    ' item that was smaller now compares greater.
    Assert.True(comparer.Compare(small, large) > 0)
  End Sub

End Class
