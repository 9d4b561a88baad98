' Describes list view columns. Each definition holds a data column's key, header title, width,
' alignment, visibility, compare mode, position and current sort direction, and the typed
' collection holds the definitions in data-column order. Definitions are XML-serializable except
' for Title, so a reloaded definition has no title until one is set. Both classes make deep
' copies. The collection's Add renumbers OrderIndex to the item's position, and this also applies
' to every copy the collection produces.
Imports System.Xml.Serialization

Namespace GUI.ListViewLibrary
    <Serializable()> _
Public Class CListViewColumnDefine
    Private m_ColumnName As String
    Private m_Title As String
    Private m_Width As Integer
    Private m_TextAlign As HorizontalAlignment
    ''' <summary>
    ''' Display starts True, sort order None and OrderIndex 0. With the parameterless constructor,
    ''' CompareMode is String and TextAlign is Left, the first value of each enum.
    ''' </summary>
    Private m_Display As Boolean = True
    Private m_CompareMode As CListViewControl.EComparerMode
    Private m_OrderIndex As Integer = 0
    Private m_SortOrder As SortOrder = SortOrder.None

    ''' <summary>
    ''' The sort direction is copied through the field as well, so the copy is independent of the
    ''' original. When the copy is added to a collection, Add replaces its OrderIndex.
    ''' </summary>
    Public Function Copy() As CListViewColumnDefine
        Copy = New CListViewColumnDefine
        With Copy
            .ColumnName = Me.ColumnName
            .CompareMode = Me.CompareMode
            .Display = Me.Display
            .OrderIndex = Me.OrderIndex
            .TextAlign = Me.TextAlign
            .Title = Me.Title
            .Width = Me.Width
            .m_SortOrder = Me.m_SortOrder
        End With
    End Function

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to rebuild definitions.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal _ColumnName As String, ByVal _Title As String, ByVal _Width As Integer, Optional ByVal _TextAlign As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal _CompareMode As CListViewControl.EComparerMode = CListViewControl.EComparerMode.String)
        m_ColumnName = _ColumnName
        m_Title = _Title
        m_Width = _Width
        m_TextAlign = _TextAlign
        m_CompareMode = _CompareMode
    End Sub

    Public Property ColumnName() As String
        Get
            Return m_ColumnName
        End Get
        Set(ByVal value As String)
            m_ColumnName = value
        End Set
    End Property

    ''' <summary>
    ''' Title is left out of the XML, so titles are not saved and come back as Nothing after
    ''' deserializing.
    ''' </summary>
    <XmlIgnoreAttribute()> _
    Public Property Title() As String
        Get
            Return m_Title
        End Get
        Set(ByVal value As String)
            m_Title = value
        End Set
    End Property

    Public Property CurrentSortOrder() As SortOrder
        Get
            Return m_SortOrder
        End Get
        Set(ByVal value As SortOrder)
            m_SortOrder = value
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Return m_Width
        End Get
        Set(ByVal value As Integer)
            m_Width = value
        End Set
    End Property

    Public Property TextAlign() As HorizontalAlignment
        Get
            Return m_TextAlign
        End Get
        Set(ByVal value As HorizontalAlignment)
            m_TextAlign = value
        End Set
    End Property

    Public Property Display() As Boolean
        Get
            Return m_Display
        End Get
        Set(ByVal value As Boolean)
            m_Display = value
        End Set
    End Property

    Public Property CompareMode() As CListViewControl.EComparerMode
        Get
            Return m_CompareMode
        End Get
        Set(ByVal value As CListViewControl.EComparerMode)
            m_CompareMode = value
        End Set
    End Property

    Public Property OrderIndex() As Integer
        Get
            Return m_OrderIndex
        End Get
        Set(ByVal value As Integer)
            m_OrderIndex = value
        End Set
    End Property
End Class

<Serializable()> _
Public Class CListViewColumnDefineCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal index As Integer) As CListViewColumnDefine
        Get
            Return CType(List.Item(index), CListViewColumnDefine)
        End Get
        Set(ByVal value As CListViewColumnDefine)
            List.Item(index) = value
        End Set
    End Property

    Public ReadOnly Property ItemByColumnName(ByVal _ColumnName As String) As CListViewColumnDefine
        Get
            ' Matching is case-sensitive and ordinal. With duplicate names the first definition
            ' wins, and a null or empty name returns Nothing without searching.
            If _ColumnName Is Nothing OrElse "".Equals(_ColumnName) Then
                Return Nothing
            End If
            Dim i As Integer
            For i = 0 To Me.Count - 1
                If _ColumnName.Equals(Me.Item(i).ColumnName) Then
                    Return Me.Item(i)
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Uses the same matching rules as ItemByColumnName, and returns -1 for no match or for a null
    ''' or empty name.
    ''' </summary>
    Public Function GetColumnIndexByName(ByVal _ColumnName As String) As Integer
        If _ColumnName Is Nothing OrElse "".Equals(_ColumnName) Then
            Return -1
        End If
        Dim i As Integer
        For i = 0 To Me.Count - 1
            If _ColumnName.Equals(Me.Item(i).ColumnName) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function Add(ByVal value As CListViewColumnDefine) As Integer
        ' Any OrderIndex is overwritten with the current count, so adding to a collection of three
        ' sets it to 3. Insert does not renumber.
        value.OrderIndex = Me.Count
        Return MyBase.List.Add(value)
    End Function

    Public Function IndexOf(ByVal value As CListViewColumnDefine) As Integer
        Return List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As CListViewColumnDefine)
        List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As CListViewColumnDefine)
        List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As CListViewColumnDefine) As Boolean
        Return List.Contains(value)
    End Function

    Public Function Copy() As CListViewColumnDefineCollection
        Copy = New CListViewColumnDefineCollection
        Dim i As Integer
        For i = 0 To Me.Count - 1
            ' Each element is copied before Add, so the original definitions keep their OrderIndex
            ' while the copies are renumbered 0, 1, 2 in list order.
            Copy.Add(Me.Item(i).Copy)
        Next
    End Function

    Public Function GetDisplayColumnDefineCollection() As CListViewColumnDefineCollection
        GetDisplayColumnDefineCollection = New CListViewColumnDefineCollection
        Dim i As Integer
        For i = 0 To Me.Count - 1
            ' Hidden columns are skipped and the copies are numbered without gaps. With Display
            ' flags True, False, True, the two copies get OrderIndex 0 and 1.
            If Me.Item(i).Display Then
                GetDisplayColumnDefineCollection.Add(Me.Item(i).Copy)
            End If
        Next
    End Function


    Public Property SortColumnIndex() As Integer
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

End Class
End Namespace
