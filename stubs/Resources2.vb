' Stand-in for the obfuscator's hidden string table, whose data is not in the repo.
' It decodes nothing and holds no text: each string reads as a placeholder that names its
' index only, so two hidden strings never collide.
Namespace Resources2

Public NotInheritable Class StringTable

    Public Shared Function GetString(ByVal Index As Integer) As String
        Return "<hidden string " & Index & ">"
    End Function
End Class

End Namespace
