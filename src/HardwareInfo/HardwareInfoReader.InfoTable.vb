' Loads and saves a sectioned settings table. ReadEntries pulls tokens from a RecordReader and
' files comments that come before any section into _lines. It builds one CacheEntry per section,
' holding that section's values and comments. WriteSettings replays the same structure through an
' IndentWriter: the loose comment lines first, then each entry with its nodes, and SaveSettings
' points it at a file. ParseException reports where reading failed when it carries a reader state.
Imports System
Imports System.Text
Imports System.Collections
Imports Microsoft.VisualBasic
Imports System.IO

Namespace HardwareInfo
    Partial Friend NotInheritable Class HardwareInfoReader

        Partial Friend NotInheritable Class InfoTable

            ''' <summary>
            ''' Keyed by section name, with one entry per name, because ReadEntries drops an
            ''' existing entry before adding a section of the same name.
            ''' </summary>
            Private _entries As HardwareInfoReader.EntryCollection
            ''' <summary>
            ''' Comment text read before the first section header, kept so it is written back ahead
            ''' of every section.
            ''' </summary>
            Private _lines As System.Collections.ArrayList
            Sub WriteSettings(ByVal e As System.IO.TextWriter)

                Dim writer As New HardwareInfoReader.IndentWriter(e)
                Dim node As HardwareInfoReader.Section = Nothing
                Dim entry As HardwareInfoReader.CacheEntry = Nothing

                ' Loose comments are written first so that a round trip keeps them above the first
                ' section, where they were read.
                For Each line As String In _lines
                    writer.WriteField(line)
                Next

                For i As Integer = 0 To _entries.Count - 1
                    entry = _entries.GetItem(i)
                    writer.WriteAttribute(entry.Name, entry.GetValue)

                    For j As Integer = 0 To entry.GetCount - 1
                        node = entry.GetNode(j)

                        ' Only value and comment nodes are written; a node of any other kind is
                        ' silently left out of the output.
                        Select Case node.GetKind

                            Case HardwareInfoReader.EntryKind.Value
                                writer.WriteNamedValue(node.Name, node.GetValueText, node.GetComment)

                            Case HardwareInfoReader.EntryKind.Comment
                                writer.WriteField(node.GetComment)

                        End Select
                    Next
                Next

                ' Called once, after every line has gone through the writer.
                writer.Finish()

            End Sub

            Sub SaveSettings(ByVal e As String)

                ' The Using block closes the file even if WriteSettings throws partway, though the
                ' file may then be partly written.
                Using writer As IO.StreamWriter = New IO.StreamWriter(e)
                    WriteSettings(writer)
                End Using

                Return

            End Sub

#Region "読込"

            Private Sub ReadEntries(ByVal e As HardwareInfoReader.RecordReader)

                Dim inSection As Boolean = False
                Dim entry As HardwareInfoReader.CacheEntry = Nothing
                Dim kind As HardwareInfoReader.EntryKind

                e.SetStrictMode(False)
                While e.ReadToken()
                    kind = e.GetKind
                    Select Case kind

                        Case HardwareInfoReader.EntryKind.Section
                            inSection = True
                            ' For a repeated section the earlier entry and all its values are
                            ' discarded, so only the last occurrence survives, not a merge of
                            ' both.
                            If _entries.Find(e.Name) IsNot Nothing Then
                                _entries.Remove2(e.Name)
                            End If
                            entry = New HardwareInfoReader.CacheEntry(e.Name, e.GetComment)
                            _entries.Add2(entry)
                        Case HardwareInfoReader.EntryKind.Value
                            ' A value before the first section has no entry to go to and is skipped.
                            If entry IsNot Nothing Then entry.AddValue3(e.Name, e.GetValueText, e.GetComment)
                        Case HardwareInfoReader.EntryKind.Comment
                            ' inSection is set only together with a new entry, so entry is never
                            ' Nothing on this branch.
                            If inSection Then
                                entry.Acquire(e.GetComment)
                            Else
                                ' While inSection is False, comments go to the table's loose lines
                                ' instead of to an entry.
                                _lines.Add(e.GetComment)
                            End If

                    End Select
                End While
                ' Called after the token loop ends, including for input with no tokens.
                e.EndRead()

            End Sub

            Private Function CreateReader(ByVal e As System.IO.TextReader, ByVal m As HardwareInfoReader.ReadMode) As HardwareInfoReader.RecordReader

                Dim reader As New HardwareInfoReader.RecordReader(e)
                ' Normal mode splits name and value at a colon; Initialize sets the reader's end
                ' flag instead; any other mode returns the reader with its default settings.
                Select Case m
                    Case HardwareInfoReader.ReadMode.Normal
                        reader.SetSkipWhitespace(False)
                        reader.SetPairSeparators(New Char() {":"c})
                    Case HardwareInfoReader.ReadMode.Initialize
                        reader.SetSkipWhitespace(False)
                        reader.SetAtEnd(True)
                    Case Else
                End Select

                Return reader

            End Function
#End Region

        End Class


        <Serializable()> _
        Partial Friend NotInheritable Class ParseException

            Inherits SystemException

            Private _description As String = ""

            Public ReadOnly Property ColumnNumber As Integer
                Get
                    ' Without a reader state there is no position, so both line and column report
                    ' 0.
                    If _readerState IsNot Nothing Then Return ColumnOf(_readerState)
                    Return 0
                End Get
            End Property
            Public ReadOnly Property LineNumber As Integer
                Get
                    If _readerState IsNot Nothing Then Return LineOf(_readerState)
                    Return 0
                End Get
            End Property

            Public Sub New()
                ' Only this constructor fills _description from the resource table; the one taking
                ' an inner exception leaves it empty.
                _description = Messages.Resources2.GetString(&H4C2A)
            End Sub
            Public Sub New(ByVal e As String, ByVal m As System.Exception)
                MyBase.New(e, m)
            End Sub
            Public Sub New(ByVal e As String)
                MyBase.New(e)
                _description = e
            End Sub

            Public Overrides ReadOnly Property Message As String
                Get
                    If _readerState Is Nothing Then Return CStr(MessageOf(Me))
                    Return CStr(FormatMessage(GetInvariantCulture(), Messages.Resources2.GetString(&H4BE8), New Object() {MessageOf(Me), LineNumber, ColumnNumber}))
                End Get
            End Property

        End Class

    End Class
End Namespace
