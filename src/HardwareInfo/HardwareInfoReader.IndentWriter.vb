Imports System.IO
Imports System.Text

Namespace HardwareInfo
    Partial Friend NotInheritable Class HardwareInfoReader
        Partial Friend Class IndentWriter
            Implements IDisposable

            ''' <summary>
            ''' Used by Quote to decide whether the value is wrapped in double quotes before the
            ''' separator characters are stripped.
            ''' </summary>
            Private _newLine As Boolean
            ''' <summary>
            ''' The writer's state: it moves from None to Text or Section as lines are written, and
            ''' to Closed on Close. ValidateState and EnsureNotClosed check it.
            ''' </summary>
            Private _format As WriterFormat
            Private _fieldSeparator As Char
            Private _closeChar As Char
            ''' <summary>
            ''' The wrapped TextWriter. It is stored as Object and cast back at each use, so it must
            ''' always hold a TextWriter.
            ''' </summary>
            Private _prefix As Object
            Private _newLine2 As Object
            Private _buffer As Object
            ''' <summary>
            ''' This is Nothing unless the constructor received a StreamWriter, so BaseStream and
            ''' Dispose must allow for a missing stream.
            ''' </summary>
            Private _baseStream As Object
            Private _disposed As Boolean

            Public ReadOnly Property State As WriterFormat
                Get
                    Return Me._format
                End Get
            End Property

            Public Property FieldSeparator As Char
                Get
                    Return Me._fieldSeparator
                End Get
                Set(ByVal value As Char)
                    Me._fieldSeparator = value
                End Set
            End Property

            Public Property PairSeparator As Char
                Get
                    Return Me._closeChar
                End Get
                Set(ByVal value As Char)
                    Me._closeChar = value
                End Set
            End Property

            Public ReadOnly Property BaseStream As Stream
                Get
                    Return CType(Me._baseStream, Stream)
                End Get
            End Property

            ''' <summary>
            ''' The defaults are ';' between fields, '=' between a name and its value, and the
            ''' platform line terminator, all applied through WriteLine.
            ''' </summary>
            Public Sub New(ByVal writer As TextWriter)
                Dim fileWriter As StreamWriter
                Me._fieldSeparator = ";"c
                Me._closeChar = "="c
                Me._newLine2 = Environment.NewLine
                Me._buffer = New StringBuilder()
                Me._prefix = writer
                ' Only a StreamWriter exposes an underlying stream. Any other TextWriter, such as
                ' a StringWriter, leaves _baseStream as Nothing.
                fileWriter = If(TypeOf writer Is StreamWriter, CType(writer, StreamWriter), Nothing)
                If (fileWriter IsNot Nothing) Then
                    Me._baseStream = fileWriter.BaseStream
                End If
            End Sub

            ''' <summary>
            ''' This closes the wrapped writer and marks the state Closed, so every later write
            ''' throws InvalidOperationException through EnsureNotClosed. It does not set _disposed,
            ''' so a later Dispose closes the writer again.
            ''' </summary>
            Public Sub Close()
                CType(Me._prefix, TextWriter).Close()
                Me._format = WriterFormat.Closed
            End Sub

            Public Sub Flush2()
                CType(Me._prefix, TextWriter).Flush()
            End Sub

            ''' <summary>
            ''' This returns whatever the wrapped writer's ToString gives; for a StringWriter that
            ''' is the text written so far.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return Me._prefix.ToString()
            End Function

            ''' <summary>
            ''' Writing a tag puts the writer into the Section state, which WriteProperty and
            ''' WriteNamedValue require.
            ''' </summary>
            Public Sub WriteTag(ByVal name As String)
                Me.EnsureNotClosed()
                Me._format = WriterFormat.Section
                Me.WriteLine((("<" & name) & "/>"))
            End Sub

            Public Sub WriteAttribute(ByVal name As String, ByVal value As String)
                Me.EnsureNotClosed()
                Me._format = WriterFormat.Section
                ' For example, WriteAttribute("Disk", "C") with the defaults writes "<Disk/> ;C".
                ' A Nothing value writes just "<Disk/> ".
                Me.WriteLine((((("<" & name) & "/>") & " ") & Me.JoinValues(value)))
            End Sub

            ''' <summary>
            ''' ValidateState makes this throw unless a tag or attribute has been written since
            ''' construction. For example, "Cpu" with "x=y" writes "Cpu = xy", because Quote removes
            ''' the pair separator.
            ''' </summary>
            Public Sub WriteProperty(ByVal name As String, ByVal value As String)
                Me.ValidateState()
                Me.WriteLine(((((name & " ") & Me._closeChar) & " ") & Me.Quote(value)))
            End Sub

            Public Sub WriteNamedValue(ByVal name As String, ByVal value As String, ByVal extra As String)
                Me.ValidateState()
                ' For example, ("Cpu", "4", "GHz") writes "Cpu = 4;GHz", and a Nothing extra drops
                ' the ";GHz" part.
                Me.WriteLine((((((name & " ") & Me._closeChar) & " ") & Me.Quote(value)) & Me.JoinValues(extra)))
            End Sub

            Public Sub WriteEmptyLine()
                Me.EnsureNotClosed()
                ' Plain lines move a fresh writer to Text. They leave Section unchanged, so
                ' properties can still follow a tag.
                If (Me._format = WriterFormat.None) Then
                    Me._format = WriterFormat.Text
                End If
                Me.WriteLine("")
            End Sub

            Public Sub WriteField(ByVal text As String)
                Me.EnsureNotClosed()
                If (Me._format = WriterFormat.None) Then
                    Me._format = WriterFormat.Text
                End If
                ' A Nothing text writes an empty line with no separator; an empty string still
                ' writes the lone separator ";".
                If (text IsNot Nothing) Then
                    Me.WriteLine(Me._fieldSeparator & text)
                Else
                    Me.WriteLine("")
                End If
            End Sub

            ''' <summary>
            ''' Releases all resources
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                Me.Dispose(True)
            End Sub

            ''' <summary>
            ''' Releases unmanaged and managed resources.
            ''' </summary>
            ''' <param name="disposing">
            ''' True to release all resources, false for unmanaged resources only
            ''' </param>
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                ' The guard makes repeated Dispose calls do nothing after the first one.
                If Me._disposed Then
                    Return
                End If
                ' The writer is closed before its base stream, so its buffered text is flushed
                ' before the stream itself is closed.
                CType(Me._prefix, TextWriter).Close()
                If (Me._baseStream IsNot Nothing) Then
                    CType(Me._baseStream, Stream).Close()
                End If
                Me._disposed = True
                If Not disposing Then Return
                GC.SuppressFinalize(Me)
            End Sub

            ''' <summary>
            ''' In either branch, EscapeQuotes removes every PairSeparator character, so the written
            ''' value cannot contain a second '=' with the defaults.
            ''' </summary>
            Private Function Quote(ByVal value As String) As String
                Dim result As String
                If (Me._newLine) Then
                    result = Me.EscapeQuotes(("""" & value & """"))
                Else
                    result = Me.EscapeQuotes(value)
                End If
                Return result
            End Function

            Private Sub ValidateState()
                Me.EnsureNotClosed()
                ' Only the Section state lets a name/value line through; None, Text and Closed all
                ' throw InvalidOperationException.
                Select Case Me._format
                    Case WriterFormat.None, WriterFormat.Text
                        Throw New InvalidOperationException()
                    Case WriterFormat.Closed
                        Throw New InvalidOperationException()
                    Case WriterFormat.Section
                End Select
            End Sub

            Private Sub EnsureNotClosed()
                If (Me._format = WriterFormat.Closed) Then
                    Throw New InvalidOperationException()
                End If
            End Sub

            Private Function JoinValues(ByVal value As String) As String
                If (value Is Nothing) Then
                    Return ""
                End If
                ' The separator goes in front of the value, so "GHz" becomes ";GHz".
                Return String.Concat(New Object() {"", Me._fieldSeparator, "", value})
            End Function

            ''' <summary>
            ''' Whatever the StringBuilder holds is written before each piece of text.
            ''' </summary>
            Private Sub WriteBuffered(ByVal text As String)
                CType(Me._prefix, TextWriter).Write(Me._buffer.ToString() & text)
            End Sub

            ''' <summary>
            ''' Every write in the class goes through here, so each call produces exactly one
            ''' terminated line.
            ''' </summary>
            Private Sub WriteLine(ByVal text As String)
                Me.WriteBuffered((text & CStr(Me._newLine2)))
            End Sub

            ''' <summary>
            ''' This removes the pair separator character rather than escaping it, so "a=b" becomes
            ''' "ab".
            ''' </summary>
            Private Function EscapeQuotes(ByVal value As String) As String
                Return value.Replace(Me._closeChar, "")
            End Function
        End Class

        Partial Friend NotInheritable Class EntryTable
            Implements IDictionary, ICollection, IEnumerable

            ''' <summary>
            ''' A dictionary for lookups by key. It holds the same keys and values as _order, and
            ''' every setter updates both.
            ''' </summary>
            Private _lookup As Object
            ''' <summary>
            ''' An ArrayList of DictionaryEntry items in insertion order. It supplies Count and
            ''' positional access.
            ''' </summary>
            Private _order As Object

            Public ReadOnly Property Count As Integer Implements ICollection.Count
                Get
                    Return CType(Me._order, ArrayList).Count
                End Get
            End Property

            Public ReadOnly Property IsFixedSize As Boolean Implements IDictionary.IsFixedSize
                Get
                    Return False
                End Get
            End Property

            Public ReadOnly Property IsReadOnly As Boolean Implements IDictionary.IsReadOnly
                Get
                    Return False
                End Get
            End Property

            Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
                Get
                    Return False
                End Get
            End Property

            ''' <summary>
            ''' Gets or sets an entry's value by its position while keeping its key. For example,
            ''' setting index 0 on [(a,1),(b,2)] to 9 gives [(a,9),(b,2)] and sets the lookup of a
            ''' to 9.
            ''' </summary>
            Public Property GetValueAt(ByVal index As Integer) As Object
                Get
                    ' The getter has no bounds checks of its own, so an index out of range
                    ' surfaces as the ArrayList's own ArgumentOutOfRangeException.
                    Return CType(CType(Me._order, IList).Item(index), DictionaryEntry).Value
                End Get
                Set(ByVal value As Object)
                    If (index < 0) Then
                        Throw New ArgumentOutOfRangeException()
                    End If
                    If (index >= Count) Then
                        Throw New ArgumentOutOfRangeException()
                    End If
                    Dim entry As DictionaryEntry = CType(CType(Me._order, IList)(index), DictionaryEntry)
                    Dim key As Object = entry.Key
                    ' DictionaryEntry is a structure, so the list slot is replaced with a new
                    ' entry rather than changed in place.
                    CType(Me._order, IList)(index) = New DictionaryEntry(key, value)
                    CType(Me._lookup, IDictionary).Item(key) = value
                End Set
            End Property

            Default Public Property Item(ByVal key As Object) As Object Implements IDictionary.Item
                Get
                    Return CType(Me._lookup, IDictionary).Item(key)
                End Get
                Set(ByVal value As Object)
                    ' A new key goes through Add. An existing key keeps its position, and only its
                    ' value changes in both stores.
                    If (Not CType(Me._lookup, IDictionary).Contains(key)) Then
                        Me.Add(key, value)
                    Else
                        CType(Me._lookup, IDictionary).Item(key) = value
                        ' IndexOfKey finds the key's current position in the ordered list, so the
                        ' ordered copy matches the lookup.
                        CType(Me._order, IList).Item(Me.IndexOfKey(key)) = New DictionaryEntry(key, value)
                    End If
                End Set
            End Property
        End Class
    End Class
End Namespace
