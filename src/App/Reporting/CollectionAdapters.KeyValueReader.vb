' Parses key/value text, such as sections, key = value lines and comment lines, from a file or a
' TextReader, one entry per call. Each public read method goes through ReadKeyPart, which calls
' ParseEntry. ParseEntry looks at the next character and hands over to ParseKey and ParseValue, to
' ReadSection, or to ReadPairTail for comment text. The three StringBuilders hold the current
' entry's text and are emptied by ClearBuffers before each entry. _state records what kind of
' entry was read last, and _scope stops reading once EndOfFile or Closed is reached.
#Region "Namespaces"

Imports System.IO

Imports System.Text

#End Region

Namespace App.Reporting
Partial Friend NotInheritable Class CollectionAdapters

    Partial Friend Class KeyValueReader
        Implements IDisposable

#Region "Fields and Enumerations"

        Private _line As Int32

        Private _column As Int32

        ''' <summary>
        ''' Kind of entry parsed last; ClearBuffers resets it to Empty before each entry.
        ''' </summary>
        Private _state As ReadState

        ''' <summary>
        ''' The TextReader being parsed; Close2 and Dispose close it whether it was passed in or
        ''' opened here.
        ''' </summary>
        Private _pending As Object

        ''' <summary>
        ''' Key text gathered by ParseKey, trimmed once the line is done.
        ''' </summary>
        Private _nameSource As Object

        ''' <summary>
        ''' Value text gathered by ParseValue; trimmed only when the value was not quoted.
        ''' </summary>
        Private _keyBuffer As Object

        ''' <summary>
        ''' Text after a comment character up to the end of the line, gathered by ReadPairTail.
        ''' </summary>
        Private _textSource As Object

        ''' <summary>
        ''' Gates ReadKeyPart: once EndOfFile or Closed is set, no more input is read.
        ''' </summary>
        Private _scope As ParseStage

        Private _hasText As Boolean

        ''' <summary>
        ''' Set after the first Dispose call, so a second call does not close the reader again.
        ''' </summary>
        Private _hasValue As Boolean

        ''' <summary>
        ''' When True, a backslash inside a value is checked for a line continuation.
        ''' </summary>
        Private _isTerminated As Boolean

        ''' <summary>
        ''' When True, a comment character ends a value that is not quoted.
        ''' </summary>
        Private _ignoreWhitespace As Boolean

        Private _pairSeparators As Object

        ''' <summary>
        ''' Characters that end a key; the default is "=".
        ''' </summary>
        Private _assignmentChars As Object

#End Region

        ''' <summary>
        ''' Opens the file itself; the reader is closed by Close2 or Dispose.
        ''' </summary>
        Public Sub New(fileName As String)
            _line = 1
            _column = 1
            _state = ReadState.Empty
            _nameSource = New StringBuilder
            _keyBuffer = New StringBuilder
            _textSource = New StringBuilder
            _scope = ParseStage.Initial
            _ignoreWhitespace = True
            _pairSeparators = New Char() {";"c}
            _assignmentChars = New Char() {"="c}
            _pending = New StreamReader(fileName)
        End Sub

        Public Sub New(reader As TextReader)
            _line = 1
            _column = 1
            _state = ReadState.Empty
            _nameSource = New StringBuilder
            _keyBuffer = New StringBuilder
            _textSource = New StringBuilder
            _scope = ParseStage.Initial
            _ignoreWhitespace = True
            _pairSeparators = New Char() {";"c}
            _assignmentChars = New Char() {"="c}
            _pending = reader
        End Sub

#Region "Public Members"

        ''' <summary>
        ''' Parses one entry. Returns False without reading once the end of input was reached or the
        ''' reader was closed.
        ''' </summary>
        Public Function ReadKeyPart() As Boolean
            Dim returnValue As Boolean = False
            If _scope <> ParseStage.EndOfFile AndAlso _scope <> ParseStage.Closed Then
                _scope = ParseStage.Interactive
                returnValue = ParseEntry()
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Reads entries until one is a section or input ends, so True means a section has just
        ''' been read.
        ''' </summary>
        Public Function HasMoreEntries() As Boolean
            Dim returnValue As Boolean = False
            Do
                returnValue = ReadKeyPart()
                If _state = ReadState.Section OrElse Not returnValue Then
                    Exit Do
                End If
            Loop
            Return returnValue
        End Function

        ''' <summary>
        ''' Moves to the next key. Reaching a section returns False, so a caller looping over keys
        ''' stops at the section boundary; blank and comment lines are passed over.
        ''' </summary>
        Public Function ReadValue() As Boolean
            Dim returnValue As Boolean = False
            Do
                returnValue = ReadKeyPart()
                If _state = ReadState.Section Then
                    returnValue = False
                    Exit Do
                End If
                If _state = ReadState.Key OrElse Not returnValue Then
                    Exit Do
                End If
            Loop
            Return returnValue
        End Function

        ''' <summary>
        ''' Closed scope makes every later ReadKeyPart call return False.
        ''' </summary>
        Public Sub Close2()
            ClearBuffers()
            _scope = ParseStage.Closed
            If _pending IsNot Nothing Then
                DirectCast(_pending, TextReader).Close()
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

        Public Function CreateEmptyBuffer() As Char()
            ' An upper bound of -1 gives a zero-length array.
            Return New Char(-1) {}
        End Function

        Public Sub SetPairSeparators(separators As Char())
        End Sub

        ''' <summary>
        ''' Returns a copy, so callers cannot change the delimiters in use.
        ''' </summary>
        Public Function GetAssignmentChars() As Char()
            Dim returnArray As Char()
            ReDim returnArray(_assignmentChars.Length - 1)
            Array.Copy(_assignmentChars, 0, returnArray, 0, _assignmentChars.Length)
            Return returnArray
        End Function

        ''' <summary>
        ''' An empty array is rejected because ParseKey's error message uses element 0. The caller's
        ''' array is stored as is, not copied.
        ''' </summary>
        Public Sub SetAssignmentChars(delimiters As Char())
            If delimiters.Length < 1 Then
                Throw New ArgumentException( _
                        StringTable.StringLookup.GetString(13292))
            End If
            _assignmentChars = delimiters
        End Sub

#End Region

#Region "Other Methods"

        ''' <summary>
        ''' SuppressFinalize is called only on the explicit Dispose path.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not _hasValue Then
                DirectCast(_pending, TextReader).Close()
                _hasValue = True
                If disposing Then
                    GC.SuppressFinalize(Me)
                End If
            End If
        End Sub

        Private Sub ClearBuffers()
            DirectCast(_nameSource, StringBuilder).Remove(0, DirectCast(_nameSource, StringBuilder).Length)
            DirectCast(_keyBuffer, StringBuilder).Remove(0, DirectCast(_keyBuffer, StringBuilder).Length)
            DirectCast(_textSource, StringBuilder).Remove(0, DirectCast(_textSource, StringBuilder).Length)
            _state = ReadState.Empty
            _hasText = False
        End Sub

#End Region

#Region "Open methods"

        ''' <summary>
        ''' Peeks before ClearBuffers, so nothing is consumed until the kind of entry is known.
        ''' </summary>
        Private Function ParseEntry() As Boolean
            Dim returnValue As Boolean = True
            Dim c As Int32

            c = PeekChar()
            ClearBuffers()
            If IsCommentChar(c) Then
                _state = ReadState.Empty
                ' Consumes the comment character so that ReadPairTail captures only the text after
                ' it.
                ReadChar()
                ReadPairTail()
                Return returnValue
            End If
            Select Case c
                ' Tab, CR and space: skip them and parse whatever follows as this same entry.
                Case 9, 13, 32
                    SkipWhitespace()
                    returnValue = ParseEntry()
                Case 10
                    ' A bare newline is consumed and returns True with state Empty, so the
                    ' callers' loops keep going.
                    ReadChar()
                Case 91
                    ReadSection()
                Case -1
                    ' Later ReadKeyPart calls then return False without touching the reader.
                    _scope = ParseStage.EndOfFile
                    returnValue = False
                Case Else
                    ParseKey()
            End Select

            Return returnValue
        End Function

        ''' <summary>
        ''' The end-of-line character is also appended. CommitBuffer's trim removes it again, e.g.
        ''' "note\n" becomes "note".
        ''' </summary>
        Private Sub ReadPairTail()
            Dim c As Int32 = -1

            SkipWhitespace()
            _hasText = True
            Do
                c = ReadChar()
                DirectCast(_textSource, StringBuilder).Append(ChrW(c))
            Loop Until IsEndOfLine(c)

            CommitBuffer(DirectCast(_textSource, StringBuilder))
        End Sub

#End Region

#Region "Helper Methods"

        Private Sub CommitBuffer(buffer As StringBuilder)
            Dim value As String

            value = buffer.ToString
            buffer.Remove(0, buffer.Length)
            ' Trim(Nothing) strips leading and trailing whitespace, e.g. "  name \r\n" becomes
            ' "name".
            buffer.Append(value.Trim(Nothing))
        End Sub

        ''' <summary>
        ''' Collects key characters up to the first assignment character, which is consumed but not
        ''' stored. Hitting end of line first throws. For "port = 80", the key is "port " before the
        ''' final trim and "port" after it.
        ''' </summary>
        Private Sub ParseKey()
            Dim c As Int32 = -1

            _state = ReadState.Key
            Do
                c = PeekChar()
                If IsAssignmentChar(c) Then
                    ReadChar()
                    Exit Do
                End If
                If IsEndOfLine(c) Then
                    Throw New ParseException(Me, _
                            String.Format(StringTable.StringLookup.GetString(13364), DirectCast(_assignmentChars, Char())(0)))
                End If
                DirectCast(_nameSource, StringBuilder).Append(ChrW(ReadChar()))
            Loop

            ParseValue()
            SearchForComment()
            CommitBuffer(DirectCast(_nameSource, StringBuilder))
        End Sub

        ''' <summary>
        ''' lineContinuation counts the non-whitespace characters seen. An opening quote counts only
        ''' when it is the first such character, and any other quote ends the value. So "\" a b \""
        ''' keeps " a b " untrimmed, while an unclosed quote at end of line throws.
        ''' </summary>
        Private Sub ParseValue()
            Dim c As Int32 = -1
            Dim keyValueDetected As Boolean = False
            Dim sb As StringBuilder
            Dim lineContinuation As Int32 = 0

            SkipWhitespace()
            Do
                c = PeekChar()
                If Not IsWhitespace(c) Then
                    lineContinuation += 1
                End If
                If c = 34 Then
                    ReadChar()
                    If Not keyValueDetected AndAlso lineContinuation = 1 Then
                        keyValueDetected = True
                        Continue Do
                    End If
                    Exit Do
                End If
                If keyValueDetected AndAlso IsEndOfLine(c) Then
                    Throw New ParseException(Me, StringTable.StringLookup.GetString(13436))
                End If
                ' A backslash followed only by whitespace and a newline joins the next line and
                ' drops the backslash, the whitespace and the newline. Otherwise the backslash and
                ' its whitespace, minus CR, are kept as text.
                If _isTerminated AndAlso c = 92 Then
                    sb = New StringBuilder
                    sb.Append(ChrW(ReadChar()))
                    Do While PeekChar() <> 10 AndAlso IsWhitespace(PeekChar())
                        If PeekChar() <> 13 Then
                            sb.Append(ChrW(ReadChar()))
                        Else
                            ReadChar()
                        End If
                    Loop
                    If PeekChar() = 10 Then
                        ReadChar()
                        Continue Do
                    End If
                    DirectCast(_keyBuffer, StringBuilder).Append(sb.ToString())
                    Continue Do
                End If
                If _ignoreWhitespace AndAlso IsCommentChar(c) Then
                    Exit Do
                End If
                ' End of line is left unread for the next entry or for SearchForComment.
                If IsEndOfLine(c) Then
                    Exit Do
                End If
                DirectCast(_keyBuffer, StringBuilder).Append(ChrW(ReadChar()))
            Loop

            If Not keyValueDetected Then
                CommitBuffer(DirectCast(_keyBuffer, StringBuilder))
            End If
        End Sub

#End Region

    End Class


End Class
End Namespace
