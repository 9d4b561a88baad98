' Orders ListViewItem rows by one sub-item column. The column's text is read as text, integer,
' date or dotted address, following a per-column mode array given at construction. SortColumn
' picks the column and the direction, and Compare applies them. Compare negates the result for
' Descending and returns 0 for every pair while the order is None.
Namespace GUI.ListViewLibrary
    Public Class CListViewComparer
        Implements IComparer

        Private myColumn As Integer
        Private myOrder As SortOrder
        Private myColumnModes As EComparerMode()

        Public Enum EComparerMode
            [String]
            [Integer]
            [DateTime]
            [IPAddress]
        End Enum

        ''' <summary>
        ''' Choosing the current column again flips between Ascending and Descending and turns None
        ''' into Ascending. Choosing another column starts at Ascending.
        ''' </summary>
        Public Sub SortColumn(ByVal column As Integer)
            If myColumn = column Then
                If myOrder = SortOrder.Ascending Then
                    myOrder = SortOrder.Descending
                ElseIf myOrder = SortOrder.None Then
                    myOrder = SortOrder.Ascending
                ElseIf myOrder = SortOrder.Descending Then
                    myOrder = SortOrder.Ascending
                End If
            Else
                myOrder = SortOrder.Ascending
            End If
            myColumn = column
        End Sub

        ''' <summary>
        ''' Private, so the comparer cannot be built without a mode array.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Sub New(ByVal _ColumnMode As EComparerMode())
            myColumnModes = _ColumnMode
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim returnVal As Integer = 0
            Dim mode As EComparerMode
            Dim l1 As ListViewItem = x
            Dim l2 As ListViewItem = y

            ' A column index past the end of the mode array leaves mode at its default value,
            ' String.
            If Not myColumnModes Is Nothing And myColumnModes.Length > myColumn Then
                mode = myColumnModes(myColumn)
            End If
            Select Case mode
                Case EComparerMode.String
                    returnVal = String.Compare(l1.SubItems(myColumn).Text, l2.SubItems(myColumn).Text)
                Case EComparerMode.Integer
                    ' The sign of the difference gives the order. Text that is not an integer
                    ' makes Integer.Parse throw.
                    returnVal = Integer.Parse(l1.SubItems(myColumn).Text) - Integer.Parse(l2.SubItems(myColumn).Text)
                Case EComparerMode.DateTime
                    returnVal = DateTime.Compare(DateTime.Parse(l1.SubItems(myColumn).Text), DateTime.Parse(l2.SubItems(myColumn).Text))
                Case EComparerMode.IPAddress
                    returnVal = String.Compare(FormatIp(l1.SubItems(myColumn).Text), FormatIp(l2.SubItems(myColumn).Text))
            End Select

            If myOrder = SortOrder.Descending Then
                returnVal *= -1
            ElseIf myOrder = SortOrder.None Then
                returnVal = 0
            End If

            Return returnVal
        End Function

        Public ReadOnly Property Order() As SortOrder
            Get
                Return myOrder
            End Get
        End Property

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
