Imports MyControls

Namespace LorraNor
Partial Public Class LorraNorForm
    Inherits System.Windows.Forms.Form

End Class
End Namespace
