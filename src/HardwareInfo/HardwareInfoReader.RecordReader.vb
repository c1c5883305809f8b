' Reads a text format of sections and key/value entries, with ';' as the default entry separator
' and '=' as the default pair separator, and tracks the current line and column. RecordReader owns
' a TextReader and moves forward one token at a time through ReadToken, which calls ReadNext.
' ReadEntry and ReadValue repeat ReadToken until the current kind is a section or a key. Section
' holds one entry's kind, name, value text and comment. ParseException can carry a RecordReader so
' that serialized error data includes the position where parsing stopped.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml

Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader

        Partial Friend NotInheritable Class ParseException
            Inherits SystemException

            ''' <summary>
            ''' Reader whose current column and line are written out by GetObjectData; when it is
            ''' Nothing, only the base exception data is serialized.
            ''' </summary>
            Private _readerState As RecordReader

            ''' <summary>
            ''' Serialization constructor: it restores the base exception state from info and resets
            ''' the description to an empty string.
            ''' </summary>
            Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
                MyBase.New(info, context)
                Me._description = ""
            End Sub

            ''' <summary>
            ''' Base data is written first, then the column and then the line of the attached
            ''' reader, each under a key taken from the resource table.
            ''' </summary>
            Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
                MyBase.GetObjectData(info, context)
                If Me._readerState IsNot Nothing Then
                    info.AddValue(Messages.Resources2.GetString(19544), Me._readerState.GetColumn())
                    info.AddValue(Messages.Resources2.GetString(19568), Me._readerState.GetLine())
                End If
            End Sub
        End Class ' ParseException

        ''' <summary>
        ''' Snapshot of one parsed entry: the name is fixed at construction, while kind, value text
        ''' and comment can be changed later through their setters.
        ''' </summary>
        Friend Class Section

            Private _kind As EntryKind
            Private _nameText As String
            Private _valueText As String
            Private _comment As String

            Public Function GetKind() As EntryKind
                Return Me._kind
            End Function

            Public Sub SetKind(ByVal value As EntryKind)
                Me._kind = value
            End Sub

            Public Function GetValueText() As String
                Return Me._valueText
            End Function

            Public Sub SetValueText(ByVal value As String)
                Me._valueText = value
            End Sub

            Public ReadOnly Property Name() As String
                Get
                    Return Me._nameText
                End Get
            End Property

            Public Function GetComment() As String
                Return Me._comment
            End Function

            Public Sub SetComment(ByVal value As String)
                Me._comment = value
            End Sub

            ''' <summary>
            ''' The fields get defaults first and are then overwritten by the arguments, so a
            ''' Nothing name or value passed in is stored as Nothing. The comment is stored exactly
            ''' as given.
            ''' </summary>
            Protected Friend Sub New(ByVal name As String, ByVal valueText As String, ByVal kind As EntryKind, ByVal comment As String)
                MyBase.New()
                _kind = EntryKind.None
                _nameText = ""
                _valueText = ""
                Me._nameText = name
                Me._valueText = valueText
                Me._kind = kind
                Me._comment = comment
            End Sub
        End Class ' Section

        Partial Friend Class RecordReader
            Implements IDisposable

            Public Sub New(ByVal path As String)
                MyBase.New()
                _column = 1
                _line = 1
                _kind = EntryKind.None
                _nameBuilder = New StringBuilder
                _valueBuilder = New StringBuilder
                _commentBuilder = New StringBuilder
                _readState = ReadState.Initial
                _skipWhitespace = True
                Me._entrySeparators = New Char() {";"c}
                Me._pairSeparators = New Char() {"="c}
                _reader = New StreamReader(path)
            End Sub

            ''' <summary>
            ''' Same starting state as the path constructor, but it wraps the given reader, which
            ''' Close and Dispose later close.
            ''' </summary>
            Public Sub New(ByVal reader As TextReader)
                MyBase.New()
                _column = 1
                _line = 1
                _kind = EntryKind.None
                _nameBuilder = New StringBuilder
                _valueBuilder = New StringBuilder
                _commentBuilder = New StringBuilder
                _readState = ReadState.Initial
                _skipWhitespace = True
                Me._entrySeparators = New Char() {";"c}
                Me._pairSeparators = New Char() {"="c}
                _reader = reader
            End Sub

            ''' <summary>
            ''' Sets the state to Interactive before each read, then returns whatever ReadNext
            ''' reports; the higher-level loops stop when it returns False.
            ''' </summary>
            Public Function ReadToken() As Boolean
                Dim result As Boolean = False
                Me._readState = ReadState.Interactive
                result = Me.ReadNext()
                Return result
            End Function

            ''' <summary>
            ''' Repeats ReadToken until the current kind is Section or a read returns False. For
            ''' example, with tokens key, value, section, it makes three reads and returns True with
            ''' GetKind equal to Section.
            ''' </summary>
            Public Function ReadEntry() As Boolean
                Dim result As Boolean = False
                Do
                    result = Me.ReadToken()
                    If (Me._kind = EntryKind.Section) Then
                        Exit Do
                    End If
                Loop While result
                Return result
            End Function

            ''' <summary>
            ''' Stops on the next Key. If a Section comes first, it returns False, so callers must
            ''' check GetKind to tell the end of a section from the end of input.
            ''' </summary>
            Public Function ReadValue() As Boolean
                Dim result As Boolean = False
                Do
                    result = Me.ReadToken()
                    If (Me._kind = EntryKind.Section) Then
                        Return False
                    ElseIf (Me._kind = EntryKind.Key) Then
                        Exit Do
                    End If
                Loop While result
                Return result
            End Function

            ''' <summary>
            ''' Clears the token buffers through ResetBuffers, marks the state Closed and closes the
            ''' underlying reader if there is one.
            ''' </summary>
            Public Sub Close()
                Me.ResetBuffers()
                Me._readState = ReadState.Closed
                If Me._reader IsNot Nothing Then
                    Me._reader.Close()
                End If
            End Sub

            ''' <summary>
            ''' Column and line both start at 1. ParseException reads them to report where parsing
            ''' stopped.
            ''' </summary>
            Private _column As Integer
            Public Function GetColumn() As Integer
                Return Me._column
            End Function

            Private _line As Integer
            Public Function GetLine() As Integer
                Return Me._line
            End Function

            Private _kind As EntryKind
            Public Function GetKind() As EntryKind
                Return Me._kind
            End Function

            Private _reader As TextReader

            Private _inQuotes As Boolean
            Public Function GetInQuotes() As Boolean
                Return Me._inQuotes
            End Function

            Public Sub SetInQuotes(ByVal value As Boolean)
                Me._inQuotes = value
            End Sub

            ''' <summary>
            ''' Name, value and comment build up in StringBuilders; each getter returns a new string
            ''' built from the current contents.
            ''' </summary>
            Private _nameBuilder As StringBuilder
            Public ReadOnly Property Name() As String
                Get
                    Return _nameBuilder.ToString()
                End Get
            End Property
            Private _valueBuilder As StringBuilder
            Public Function GetValueText() As String
                Return Me._valueBuilder.ToString()
            End Function
            Private _commentBuilder As StringBuilder
            Public Function GetComment() As String
                ' Returns Nothing when no comment was seen, so a missing comment can be told apart
                ' from an empty one.
                If Not Me._hasComment Then
                    Return Nothing
                End If
                Return Me._commentBuilder.ToString()
            End Function

            Private _readState As ReadState
            Public Function GetReadState() As ReadState
                Return Me._readState
            End Function

            Private _hasComment As Boolean
            Private _disposed As Boolean

            Private _atEnd As Boolean
            Public Function GetAtEnd() As Boolean
                Return Me._atEnd
            End Function

            Public Sub SetAtEnd(ByVal value As Boolean)
                Me._atEnd = value
            End Sub

            Private _skipWhitespace As Boolean
            Public Function GetSkipWhitespace() As Boolean
                Return Me._skipWhitespace
            End Function

            Public Sub SetSkipWhitespace(ByVal value As Boolean)
                Me._skipWhitespace = value
            End Sub

            Private _entrySeparators As Char()
            Private _pairSeparators As Char()

#Region " Methods "

#Region " Operational "
            Public Function GetEntrySeparators() As Char()
                Return New Char() {}
            End Function

            Public Sub SetEntrySeparators(ByVal value As Char())
            End Sub

            ''' <summary>
            ''' Returns a copy, so changing the returned array does not change the separators the
            ''' reader uses.
            ''' </summary>
            Public Function GetPairSeparators() As Char()
                Dim value As Char() = New Char(Me._pairSeparators.Length - 1) {}
                Array.Copy(Me._pairSeparators, 0, value, 0, Me._pairSeparators.Length)
                Return value
            End Function

            ''' <summary>
            ''' An empty array is rejected. Otherwise the caller's array is stored as it is, not
            ''' copied, so later changes to it by the caller affect the reader.
            ''' </summary>
            Public Sub SetPairSeparators(ByVal value As Char())
                If (value.Length < 1) Then
                    Throw New ArgumentException(Messages.Resources2.GetString(19596))
                End If
                Me._pairSeparators = value
            End Sub
#End Region ' Operational

#End Region ' Methods

#Region " IDisposable Implementation "

            ''' <summary>
            ''' The public Dispose path passes True, so finalization is suppressed after the reader
            ''' is closed.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                Me.Dispose(True)
            End Sub

            ''' <summary>
            ''' The _disposed flag makes this path close the reader only once; GC.SuppressFinalize
            ''' runs only when called with disposing set to True.
            ''' </summary>
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                If Not Me._disposed Then
                    Me._reader.Close()
                    Me._disposed = True
                    If disposing Then
                        GC.SuppressFinalize(Me)
                    End If
                End If
            End Sub

#End Region

        End Class ' RecordReader

End Class ' HardwareInfoReader
End Namespace
