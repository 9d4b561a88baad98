''' <summary>
''' Example: a ListView set up by CListViewControl and sorted by header clicks, and its column
''' definitions saved and loaded with AES while the progress dialog runs.
''' </summary>
Public Class FExample
  Inherits Form

  ''' <summary>
  ''' The same string must be passed to both SaveWithAES and LoadFromFileWithAES. With any other
  ''' key, the load returns Nothing and the label reports failure.
  ''' </summary>
  Private Const AesKey As String = "0123456789abcdef"
  ''' <summary>
  ''' WithEvents is what lets the Handles clause on listView_ColumnClick attach to this field.
  ''' </summary>
  Private WithEvents listView As New ListView With {.Dock = DockStyle.Fill}
  Private lblResult As New Label With {.Dock = DockStyle.Bottom, .Height = 40}
  ''' <summary>
  ''' These definitions both build the list columns and are saved and reloaded in OnShown, where
  ''' their Count is the value the reloaded copy is checked against.
  ''' </summary>
  Private defines As New CListViewColumnDefineCollection
  Private control As CListViewControl

  Public Shared Sub Main()
    Application.Run(New FExample)
  End Sub

  Public Sub New()
    Me.Text = "DRADEVIO Library example"
    Me.ClientSize = New System.Drawing.Size(520, 220)
    Me.Controls.Add(listView)
    Me.Controls.Add(lblResult)
    defines.Add(New CListViewColumnDefine("Name", "Name (String)", 110))
    defines.Add(New CListViewColumnDefine("Count", "Count (Integer)", 100, HorizontalAlignment.Right, CListViewControl.EComparerMode.Integer))
    defines.Add(New CListViewColumnDefine("Date", "Date (DateTime)", 130, HorizontalAlignment.Left, CListViewControl.EComparerMode.DateTime))
    defines.Add(New CListViewColumnDefine("Address", "Address (IPAddress)", 100, HorizontalAlignment.Left, CListViewControl.EComparerMode.IPAddress))
    control = New CListViewControl(defines)
    ' InitListView switches the ListView to Details view and adds one column per definition whose
    ' Display is True.
    control.InitListView(listView)
    listView.Items.Add(New ListViewItem(New String() {"beta", "10", "2026/01/02 10:00", "10.0.0.2"}))
    listView.Items.Add(New ListViewItem(New String() {"gamma", "9", "2025/12/31 23:00", "9.0.0.1"}))
    listView.Items.Add(New ListViewItem(New String() {"alpha", "100", "2026/01/10 08:30", "192.168.0.1"}))
  End Sub

  Private Sub listView_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs) Handles listView.ColumnClick
    ' A repeated click on the same column flips between ascending and descending. A click on a new
    ' column starts ascending.
    control.SortColumn(e.Column)
  End Sub

  Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
    MyBase.OnShown(e)
    Dim fileName As String = Path.Combine(Path.GetTempPath(), "DRADEVIObtpsav2Library.Example.xml")
    ' loaded is set inside the start procedure, which FCommonProgress runs on another thread. It
    ' is read only after ShowDialog returns.
    Dim loaded As CListViewColumnDefineCollection = Nothing
    Using progress As New FCommonProgress
      progress.setStartProc(Sub()
                              ' A load is attempted only after a successful save. A failed save
                              ' leaves loaded as Nothing and takes the failure branch below.
                              If CXmlUtility.SaveWithAES(fileName, defines, AesKey) Then
                                loaded = CXmlUtility.LoadFromFileWithAES(fileName, GetType(CListViewColumnDefineCollection), AesKey)
                              End If
                            End Sub)
      progress.SetStatusString("Saving and loading the column definitions with AES...")
      progress.ShowDialog(Me)
    End Using
    ' Nothing here covers every failure path (save refused, wrong key, unreadable file). A
    ' matching Count is the only success check.
    If loaded IsNot Nothing AndAlso loaded.Count = defines.Count Then
      lblResult.Text = "AES save and load worked: " & loaded.Count & " column definitions read back from " & fileName
    Else
      lblResult.Text = "AES save and load failed."
    End If
  End Sub

End Class
