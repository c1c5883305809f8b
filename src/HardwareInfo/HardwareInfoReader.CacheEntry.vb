' Keeps named groups of keyed entries in memory, much like a dictionary. Each CacheEntry stores
' ordinary values as enumVarType Section entries and titles as enumVarTitle entries whose keys
' come from a running counter. Lookups and writers call HasKey before indexing the table.
' ListNames reports only value entries, while GetCount and GetNode also see titles.
' EntryCollection keys CacheEntry objects by Name and refuses a second one with the same name.
Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader
#Region "自写的一个数据结构类(实际上和字典差不多)"
    Partial Friend NotInheritable Class CacheEntry
        Private _table As New EntryTable
        ''' <summary>
        ''' _refCount only grows, even after RemoveKey, and is used solely to build title keys;
        ''' _value is set only by the constructor.
        ''' </summary>
        Private _name As String = "", _refCount As Integer, _value As String
        Public Sub New(ByVal key As String, ByVal value As String) '根据键名和值新建一个对象
            _name = key
            _value = value
        End Sub
        Public Sub New(ByVal key As String)
            Me.New(key, Nothing)
        End Sub
        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property GetValue() As String
            Get
                Return _value
            End Get
        End Property
        ''' <summary>
        ''' Titles are stored in the same table, so they are counted here as well as values.
        ''' </summary>
        Public ReadOnly Property GetCount() As Integer
            Get
                Return _table.Count
            End Get
        End Property
        ''' <summary>
        ''' Nothing comes back both for a missing key and for a key whose value is Nothing, so use
        ''' HasKey to tell the two apart.
        ''' </summary>
        Public Function FindValue(ByVal key As String) As String '返回某个值
            Dim result As String
            Dim entry As Section
            If HasKey(key) Then
                entry = _table(key)
                result = entry.GetValueText()
            Else
                result = Nothing
            End If
            Return result
        End Function
        Public Function GetNode(ByVal index As Integer) As Section
            Return _table.GetValueAt(index)
        End Function
        Public Function ListNames() As String() '返回键名的数组
            Dim entry As Section, i As Integer
            Dim names As New ArrayList
            For i = 0 To _table.Count - 1
                entry = _table.GetValueAt(i)
                ' Title entries are skipped: a table holding "标题0", "a" and "b" yields {"a", "b"}.
                If entry.GetKind = EntryKind.enumVarType Then names.Add(entry.Name)
            Next
            ' With no value entries, names.Count - 1 is -1, which gives a zero-length array rather
            ' than Nothing.
            Dim result(names.Count - 1) As String
            names.CopyTo(result, 0)
            Return result
        End Function
        Public Function HasKey(ByVal key As String) As Boolean
            ' A key counts as present whenever the table's indexer returns something other than
            ' Nothing.
            Return Not (_table(key) Is Nothing)
        End Function
        ''' <summary>
        ''' An existing entry gets both its value and its comment replaced in place, and its kind is
        ''' left as it was; otherwise a new value entry is added.
        ''' </summary>
        Public Sub AddValue3(ByVal key As String, ByVal value As String, ByVal comment As String) ' 修改一个值
            Dim entry As Section
            If HasKey(key) Then
                entry = _table(key)
                entry.SetValueText(value)
                entry.SetComment(comment)
            Else
                entry = New Section(key, value, EntryKind.enumVarType, comment)
                _table.Add(key, entry)
            End If
        End Sub
        ''' <summary>
        ''' Unlike AddValue3, this keeps an existing entry's comment, and a new entry starts with a
        ''' Nothing comment.
        ''' </summary>
        Public Sub SetValue(ByVal key As String, ByVal value As String) ' 添加一个对象
            Dim entry As Section
            If HasKey(key) Then
                entry = _table(key)
                entry.SetValueText(value)
            Else
                entry = New Section(key, value, EntryKind.enumVarType, Nothing)
                _table.Add(key, entry)
            End If
        End Sub
        Public Sub Acquire(ByVal title As String) ' 添加一个标题
            Dim key As String, entry As Section
            ' The title text goes into the comment slot and the value stays Nothing; with
            ' _refCount at 0 the key is "标题0", and the next call uses "标题1".
            key = "标题" & CStr(_refCount)
            entry = New Section(key, Nothing, EntryKind.enumVarTitle, title)
            _table.Add(key, entry)
            _refCount += 1
        End Sub
        Public Sub AcquireDefault() ' 添加一个标题2
            Acquire(Nothing)
        End Sub
        Public Sub RemoveKey(ByVal key As String) ' 删除一个特定的对象
            ' A missing key is ignored instead of being passed on to the table.
            If HasKey(key) Then _table.Remove(key)
        End Sub
    End Class
    Friend Class EntryCollection
        Implements System.Collections.ICollection
        Private _entries As New EntryTable
#Region "getset"
        Default Public ReadOnly Property Item(ByVal index As Integer) As CacheEntry
            Get
                Return _entries.GetValueAt(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal name As String) As CacheEntry
            Get
                Return _entries(name)
            End Get
        End Property
#End Region
        Public Sub Add2(ByVal entry As CacheEntry)
            ' Names must be unique, so Contains is checked first and a duplicate raises
            ' ArgumentException before anything is stored.
            If _entries.Contains(entry.Name) Then Throw New ArgumentException("已经存在一个相同名字的Key")
            _entries.Add(entry.Name, entry)
        End Sub
        Public Sub Remove2(ByVal name As String)
            _entries.Remove(name)
        End Sub
        Public ReadOnly Property Count() As Integer Implements ICollection.Count
            Get
                Return _entries.Count
            End Get
        End Property
        Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
            Get
                Return _entries.SyncRoot
            End Get
        End Property

        Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
            Get
                Return _entries.IsSynchronized
            End Get
        End Property
        Public Sub CopyTo(ByVal target As Array, ByVal index As Integer) Implements ICollection.CopyTo
            _entries.CopyTo(target, index)
        End Sub

        Public Sub CopyEntriesTo(ByVal target() As CacheEntry, ByVal index As Integer)
            ' The cast reaches the untyped ICollection.CopyTo, which accepts a CacheEntry array.
            CType(_entries, System.Collections.ICollection).CopyTo(target, index)
        End Sub
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _entries.GetEnumerator()
        End Function
    End Class
#End Region
End Class
End Namespace
