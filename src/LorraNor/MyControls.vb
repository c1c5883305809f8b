' Provides a text box that treats every focus gain as a focus loss and replaces the default
' right-click menu with an empty one.
Imports System.Windows.Forms

Namespace LorraNor
Module MyControls


    Class ViewOnlyTextBox
        Inherits TextBox
        Const WM_SETFOCUS As Integer = 7
        Const WM_KILLFOCUS As Integer = 8

        Public Sub New()
            MyBase.New()
            Me.ContextMenu = New ContextMenu() ' An empty menu, added to disable the default context menu

        End Sub


        Protected Overrides Sub WndProc(ByRef m As Message)
            ' The message is rewritten before the base handler runs, so the control processes a
            ' focus loss instead.
            If m.Msg = WM_SETFOCUS Then m.Msg = WM_KILLFOCUS

            MyBase.WndProc(m)
        End Sub
    End Class

End Module
End Namespace
