' Holds the indent and newline settings of IndentWriter; setting the indent rebuilds _buffer as
' exactly that many spaces.
Namespace HardwareInfo
Partial Friend NotInheritable Class HardwareInfoReader
    Partial Friend Class IndentWriter
        Implements IDisposable
        Private _indent As Integer
        Public Function GetIndent() As Integer
            Return _indent
        End Function
        Public Sub SetIndent(ByVal value As Integer)
            Dim i As Integer
            ' Negative values are rejected; zero leaves _buffer empty, and 3 refills it with three
            ' spaces after the old contents are cleared.
            If value < 0 Then Throw New ArgumentException("BytesOfEveryRead must >=0")
            _indent = value
            RemoveChars(_buffer, 0, GetBufferLength(_buffer))
            For i = 0 To value - 1
                AppendChar(_buffer, " "c)
            Next
        End Sub
        Public Function GetNewLine() As Boolean
            Return _newLine
        End Function
        Public Sub SetNewLine(ByVal value As Boolean)
            _newLine = value
        End Sub
    End Class
End Class
End Namespace
