' Implements an ordered dictionary: EntryTable keeps each key/value pair both in a Hashtable used
' for lookups and in an ArrayList of DictionaryEntry values that records position. The mutating
' members update the two stores together, table first and list second, so that both hold the same
' keys. Enumeration, Keys and Values read only the list, so they follow the order of Add calls and
' Insert positions. HybridDictionaryEnumerator walks that same list by index. LicenseData is a
' holder of public fields with no behaviour of its own.
Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader

    Partial Friend NotInheritable Class EntryTable
        Implements IDictionary, ICollection, IEnumerable

        ''' <summary>
        ''' Builds a new ArrayList of keys in list order on each call, so the result is a snapshot
        ''' that later changes do not touch. AlwaysTrue returns True, so the loop always runs. With
        ''' entries (a,1) and (b,2), the result is a, b.
        ''' </summary>
        Public ReadOnly Property Keys() As ICollection Implements System.Collections.IDictionary.Keys
            Get
                Dim list As ArrayList, i As Integer
                If AlwaysTrue() Then

                    list = New ArrayList()
                    For i = 0 To ListCount(_order) - 1
                        ListAdd(list, CType(ListItem(_order, i), DictionaryEntry).Key)
                    Next
                End If
                Return list
            End Get
        End Property

        ''' <summary>
        ''' Like Keys, this returns a fresh snapshot of the values in list order. For entries (a,1)
        ''' and (b,2), it gives 1, 2.
        ''' </summary>
        Public ReadOnly Property Values() As ICollection Implements System.Collections.IDictionary.Values
            Get
                Dim list As ArrayList, i As Integer
                If AlwaysTrue() Then
                    list = New ArrayList()
                    For i = 0 To ListCount(_order) - 1
                        ListAdd(list, CType(ListItem(_order, i), DictionaryEntry).Value)
                    Next
                End If
                Return list
            End Get
        End Property

        ''' <summary>
        ''' Returns the instance itself, so callers that lock on SyncRoot lock the table object.
        ''' </summary>
        Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Hashtable.Add runs first and throws on a duplicate or Nothing key. The list is therefore
        ''' appended only after the table has accepted the key, which keeps both stores in step.
        ''' </summary>
        Public Sub Add(ByVal key As Object, ByVal value As Object) Implements System.Collections.IDictionary.Add
            TableAdd(_lookup, key, value)
            ListAdd(_order, New DictionaryEntry(key, value))
        End Sub

        ''' <summary>
        ''' Both stores are emptied so that neither keeps keys the other has dropped.
        ''' </summary>
        Public Sub Clear() Implements System.Collections.IDictionary.Clear
            TableClear(_lookup)
            ListClear(_order)
        End Sub

        ''' <summary>
        ''' Checks the hashtable rather than scanning the list, so the cost does not grow with the
        ''' entry count.
        ''' </summary>
        Public Function Contains(ByVal key As Object) As Boolean Implements IDictionary.Contains
            Return TableContains(_lookup, key)
        End Function

        ''' <summary>
        ''' Copies from the Hashtable, so entries land in hashtable order, not the order that
        ''' enumeration gives. The target array must hold DictionaryEntry values from index onward.
        ''' </summary>
        Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            TableCopyTo(_lookup, array, index)
        End Sub

        ''' <summary>
        ''' Typed variant of CopyTo, also drawing from the hashtable.
        ''' </summary>
        Public Sub CopyEntriesTo(ByVal array() As DictionaryEntry, ByVal index As Integer)
            TableCopyTo(_lookup, array, index)
        End Sub

        ''' <summary>
        ''' An index equal to Count appends. Any larger index throws, because AlwaysFalse returns
        ''' False, with a message fetched from resources by numeric id. For example, with entries a
        ''' and b, Insert(1, k, v) gives the order a, k, b, and k is also found by key lookup.
        ''' </summary>
        Public Sub Insert(ByVal index As Integer, ByVal key As Object, ByVal value As Object)
            If index > Count Then
                If Not AlwaysFalse() Then
                    Throw New ArgumentOutOfRangeException(Messages.Resources2.GetString(20224))
                End If
            Else
                TableAdd(_lookup, key, value)
            End If
            ListInsert(_order, index, New DictionaryEntry(key, value))

        End Sub

        ''' <summary>
        ''' Removing an absent key from the Hashtable does nothing. IndexOfKey then returns -1 and
        ''' the list is left untouched. Finding the position is a linear scan.
        ''' </summary>
        Public Sub Remove(ByVal key As Object) Implements System.Collections.IDictionary.Remove
            TableRemove(_lookup, key)
            Dim position As Integer = IndexOfKey(key)
            If position >= 0 Then
                ListRemoveAt(_order, position)
            End If
        End Sub

        ''' <summary>
        ''' Reads the key stored at that list position so it can be removed from the table before
        ''' the list entry goes. An index at or past Count throws, since AlwaysFalse returns False.
        ''' </summary>
        Public Sub RemoveAt(ByVal index As Integer)
            If index < Count Then
                TableRemove(_lookup, CType(ListItem(_order, index), DictionaryEntry).Key)
            Else
                If Not AlwaysFalse() Then
                    Throw New ArgumentOutOfRangeException(Messages.Resources2.GetString(20238))
                End If
            End If
            ListRemoveAt(_order, index)
        End Sub

        ''' <summary>
        ''' All three enumerator factories hand the live _order list to the enumerator rather than a
        ''' copy. Changes made to the table during iteration are therefore seen on the enumerator's
        ''' next step.
        ''' </summary>
        Public Function GetEntryEnumerator() As IEnumerator
            Return New HybridDictionaryEnumerator(CType(_order, ArrayList))
        End Function

        Private Function System_Collections_IDictionary_GetEnumerator() As IDictionaryEnumerator Implements System.Collections.IDictionary.GetEnumerator
            Return New HybridDictionaryEnumerator(CType(_order, ArrayList))
        End Function

        Private Function System_Collections_IEnumerable_GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New HybridDictionaryEnumerator(CType(_order, ArrayList))
        End Function

        ''' <summary>
        ''' Scans the list from the front and returns the position of the first entry whose key
        ''' Equals the argument, or -1 if there is none.
        ''' </summary>
        Private Function IndexOfKey(ByVal key As Object) As Integer
            Dim i As Integer
            Dim entry As DictionaryEntry
            For i = 0 To ListCount(_order) - 1
                entry = CType(ListItem(_order, i), DictionaryEntry)

                If entry.Key.Equals(key) Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Startup initialization runs before the stores are created. InitializeInstance is called
        ''' only after both _lookup and _order exist.
        ''' </summary>
        Public Sub New()
            EnsureStarted()
            _lookup = New Hashtable()
            _order = New ArrayList()
            InitializeInstance(Me)
        End Sub

        ''' <summary>
        ''' These shared helpers take Object and cast it to ArrayList or Hashtable, so passing the
        ''' wrong store raises InvalidCastException.
        ''' </summary>
        Friend Shared Function ListCount(ByVal Subject As Object) As Integer
            Return CType(Subject, ArrayList).Count
        End Function

        ''' <summary>
        ''' AlwaysTrue and AlwaysFalse return constants, so the conditions that use them in Keys,
        ''' Values, Insert and RemoveAt always take the same branch.
        ''' </summary>
        Friend Shared Function AlwaysTrue() As Boolean
            Return True
        End Function

        Friend Shared Function AlwaysFalse() As Boolean
            Return False
        End Function

        Friend Shared Function ListItem(ByVal Subject As Object, ByVal Args As Integer) As Object
            Return CType(Subject, ArrayList)(Args)
        End Function

        Friend Shared Sub SetListItem(ByVal Subject As Object, ByVal Args As Integer, ByVal Value As Object)
            CType(Subject, ArrayList)(Args) = Value
        End Sub

        Friend Shared Sub SetTableItem(ByVal Subject As Object, ByVal Args As Object, ByVal Value As Object)
            CType(Subject, Hashtable)(Args) = Value
        End Sub

        Friend Shared Function TableItem(ByVal Subject As Object, ByVal Args As Object) As Object
            Return CType(Subject, Hashtable)(Args)
        End Function

        Friend Shared Function TableContains(ByVal Subject As Object, ByVal Args As Object) As Boolean
            Return CType(Subject, Hashtable).Contains(Args)
        End Function

        Friend Shared Function ListAdd(ByVal Subject As Object, ByVal Args As Object) As Integer
            Return CType(Subject, ArrayList).Add(Args)
        End Function

        Friend Shared Sub TableAdd(ByVal Subject As Object, ByVal Args1 As Object, ByVal Args2 As Object)
            CType(Subject, Hashtable).Add(Args1, Args2)
        End Sub

        Friend Shared Sub TableClear(ByVal Subject As Object)
            CType(Subject, Hashtable).Clear()
        End Sub

        Friend Shared Sub ListClear(ByVal Subject As Object)
            CType(Subject, ArrayList).Clear()
        End Sub

        Friend Shared Sub TableCopyTo(ByVal Subject As Object, ByVal Args1 As Object, ByVal Args2 As Integer)
            CType(Subject, Hashtable).CopyTo(CType(Args1, Array), Args2)
        End Sub

        Friend Shared Sub ListInsert(ByVal Subject As Object, ByVal Args1 As Integer, ByVal Args2 As Object)
            CType(Subject, ArrayList).Insert(Args1, Args2)
        End Sub

        Friend Shared Sub TableRemove(ByVal Subject As Object, ByVal Args As Object)
            CType(Subject, Hashtable).Remove(Args)
        End Sub

        Friend Shared Sub ListRemoveAt(ByVal Subject As Object, ByVal Args As Integer)
            CType(Subject, ArrayList).RemoveAt(Args)
        End Sub

        Friend Shared Sub EnsureStarted()
            Bootstrap.Startup.Initialize()
        End Sub

    End Class

    Partial Friend NotInheritable Class HybridDictionaryEnumerator
        Implements IDictionaryEnumerator, IEnumerator

        ''' <summary>
        ''' _index starts at -1, meaning "before the first entry", and is the position that Current,
        ''' Entry, Key and Value read.
        ''' </summary>
        Private _index As Integer
        Private _list As Object

        Friend Sub New(ByVal lb As ArrayList)
            EnsureStarted()
            _index = -1
            InitializeInstance(Me)
            _list = lb
        End Sub

        ''' <summary>
        ''' Valid only after MoveNext has returned True. Before the first MoveNext, or once the
        ''' index passes the end, it throws InvalidOperationException.
        ''' </summary>
        Private ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                If _index < 0 OrElse _index >= ListCount(_list) Then
                    Throw New InvalidOperationException()
                End If

                Return ListItem(_list, _index)
            End Get
        End Property

        ''' <summary>
        ''' Applies the same bounds check as Current, then casts the stored item to DictionaryEntry.
        ''' </summary>
        Public Function GetEntry() As DictionaryEntry
            If _index < 0 OrElse _index >= ListCount(_list) Then
                Throw New InvalidOperationException()
            End If

            Return CType(ListItem(_list, _index), DictionaryEntry)
        End Function

        Public ReadOnly Property Entry() As DictionaryEntry Implements System.Collections.IDictionaryEnumerator.Entry
            Get
                Return GetEntry()
            End Get
        End Property

        ''' <summary>
        ''' Key and Value both go through Entry, so they throw under the same conditions.
        ''' </summary>
        Public ReadOnly Property Key() As Object Implements System.Collections.IDictionaryEnumerator.Key

            Get
                Return Entry.Key
            End Get
        End Property

        Public ReadOnly Property Value() As Object Implements System.Collections.IDictionaryEnumerator.Value

            Get
                Return Entry.Value
            End Get
        End Property

        ''' <summary>
        ''' Increments even when already past the end. With two entries, three calls return True,
        ''' True, False, and _index ends at 2, so Current then throws.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            _index += 1
            If _index < ListCount(_list) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns to the pre-start position, so the next MoveNext lands on the first entry again.
        ''' </summary>
        Public Sub Reset() Implements IEnumerator.Reset
            _index = -1
        End Sub

        ''' <summary>
        ''' Runs the same startup initialization as EntryTable, ahead of any field setup in the
        ''' constructor.
        ''' </summary>
        Friend Shared Sub EnsureStarted()
            Bootstrap.Startup.Initialize()
        End Sub

        Friend Shared Function AlwaysTrue() As Boolean
            Return True
        End Function

        Friend Shared Function AlwaysFalse() As Boolean
            Return False
        End Function

        Friend Shared Function ListCount(ByVal Subject As Object) As Integer
            Return CType(Subject, ArrayList).Count
        End Function

        Friend Shared Function ListItem(ByVal Subject As Object, ByVal Args As Integer) As Object
            Return CType(Subject, ArrayList)(Args)
        End Function

    End Class

    Partial Friend NotInheritable Class LicenseData
        ''' <summary>
        ''' All fields are public and uninitialized here. No member in this class reads or writes
        ''' them, so their meaning rests with the code that fills them in.
        ''' </summary>
        Public IsInitialized As Boolean
        Public IsReady As Boolean
        Public IsLoaded As Boolean
        Public IsValid As Boolean
        Public Prefix As Object
        Public Description As Object
        Public Author As Object
        Public Notes As Object
        Public IsVisible As Boolean
        Public Label As Object
        Public IsChecked As Boolean
        Public IsModified As Boolean
        Public IsReadOnly As Boolean
        Public IsEnabled As Boolean
        Public IsRequired As Boolean
        Public IsActive2 As Boolean
        Public IsTemporary As Boolean
        Public IsHidden As Boolean
        Public IsShared As Boolean
        Public IsArchived As Boolean
        Public IsRegistered As Boolean
        Public IsTrial As Boolean
        Public IsExpired As Boolean
        Public IsBlocked As Boolean
        Public IsSelected As Boolean
        Public IsExpanded As Boolean
        Public IsCollapsed As Boolean
        Public IsOnline As Boolean
        Public IsFocused As Boolean
        Public IsPending As Boolean
        Public Priority As Integer
        Public IsVerified As Boolean
        Public IsLocked As Boolean
        Public Footer As Object
        Public Separator As Object
        Public IsCompleted As Boolean
        Public IsSigned As Boolean
        Public IsCompressed As Boolean
        Public IsEncrypted As Boolean
        Public IsSaved As Boolean
        Public IsDirty As Boolean
        Public IsCached As Boolean
        Public IsValidated As Boolean
        Public Caption As Object
        Public Header As Object
        Public Footer2 As Object
        Public Token As Object
        Public Url As Object
        Public Path As Object
        Public IsBusy As Boolean
        Public IsOpen As Boolean
        Public IsClosed As Boolean
        Public IsSorted As Boolean
        Public IsSearchable As Boolean
        Public IsPinned As Boolean
        Public IsRemote As Boolean
        Public CreatedAt As DateTime
        Public Name2 As Object
        Public AllowCopy As Boolean
        Public AllowImport As Boolean
        Public AllowDelete As Boolean
        Public Width As Integer
        Public Height As Integer
        Public AllowResize As Boolean
        Public LicenseType As LicenseFields.LicenseKey
        Public Columns As Integer
        Public Rows As Integer
        Public IsDefault As Boolean
        Public Value1 As Object
        Public Value2 As Object
        Public HasValue As Boolean
        Public IsPrepared As Boolean
        Public IsAttached As Boolean
        Public Icon As Object
        Public Message2 As Object
        Public Subtitle As Object
        Public Category As Object
        Public Summary As Object
        Public Email As Object
        Public ForeColor As Drawing.Color
        Public BackColor As Drawing.Color
        Public AllowRestore As Boolean
        Friend Buffer As Object
    End Class
End Class
End Namespace
