Namespace LorraNor
Partial Class LorraNorForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents FinSoutienTechTextBox As MyControls.ViewOnlyTextBox
    Friend WithEvents ObnoRioVersionTextBox As MyControls.ViewOnlyTextBox
    Friend WithEvents LastVersionTextBox As MyControls.ViewOnlyTextBox
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
End Class
End Namespace
