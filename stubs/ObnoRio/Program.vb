' Stand-in for the installed ObnoRio program: it does nothing when started.
Module Program
    Sub Main()
    End Sub
End Module
