' Shows a caption and a message in two labels over a gradient-filled panel, and closes the form
' from the button handler. The Snag_ and MessageBox property pairs read and write the same label
' text or the same panel colors, so setting either name changes both. The nested GradientPanel
' keeps its colors and flags in fields. Each of its setters calls Invalidate, and OnPaint builds a
' fresh LinearGradientBrush from the current field values.
Imports System.Drawing.Drawing2D

Namespace MessageBoxDemo
Partial Friend Class MessageBoxForm

    ''' <summary>
    ''' Backed by label1 just like MessageBoxCaption, so the two properties never hold different
    ''' values.
    ''' </summary>
    Public Property Snag_Caption() As String
        Get
            Return label1.Text
        End Get
        Set(ByVal value As String)
            label1.Text = value
        End Set
    End Property

    Public Property MessageBoxCaption() As String
        Get
            Return label1.Text
        End Get
        Set(ByVal value As String)
            label1.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Shares label2 with MessageBoxText; a write through either name shows up in both.
    ''' </summary>
    Public Property Snag_Text() As String
        Get
            Return label2.Text
        End Get
        Set(ByVal value As String)
            label2.Text = value
        End Set
    End Property

    Public Property MessageBoxText() As String
        Get
            Return label2.Text
        End Get
        Set(ByVal value As String)
            label2.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the panel, which stores the color and invalidates itself so the next paint
    ''' starts from it.
    ''' </summary>
    Public Property Gradient_Begin() As Color
        Get
            Return panel1.GetBeginColor()
        End Get
        Set(ByVal value As Color)
            panel1.SetBeginColor(value)
        End Set
    End Property

    Public Property MessageBoxGradientBegin() As Color
        Get
            Return panel1.GetBeginColor()
        End Get
        Set(ByVal value As Color)
            panel1.SetBeginColor(value)
        End Set
    End Property

    ''' <summary>
    ''' Gradient_End wraps the same panel field, so both names always report the last color set
    ''' through either.
    ''' </summary>
    Public Property MessageBoxGradientEnd() As Color
        Get
            Return panel1.GetEndColor()
        End Get
        Set(ByVal value As Color)
            panel1.SetEndColor(value)
        End Set
    End Property

    Public Property Gradient_End() As Color
        Get
            Return panel1.GetEndColor()
        End Get
        Set(ByVal value As Color)
            panel1.SetEndColor(value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Closing the form ends the message box whether it was shown modally or not.
    ''' </summary>
    Private Sub button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Panel that paints its whole client area itself with a two-color linear gradient; every Set
    ''' method stores its value and requests a repaint.
    ''' </summary>
    Friend Class GradientPanel
        Inherits Panel

        ''' <summary>
        ''' Together with endColorValue, the two gradient colors; which one lands at the start
        ''' depends on the centered flag.
        ''' </summary>
        Private beginColorValue As Color
        Private endColorValue As Color
        Private useHorizontalGradientValue As Boolean
        Private useCenteredGradientValue As Boolean
        Private drawBorderValue As Boolean
        Private useDiagonalGradientValue As Boolean
        Private useGlossyEffectValue As Boolean

        Public Function GetBeginColor() As Color
            Return beginColorValue
        End Function

        Public Sub SetBeginColor(ByVal value As Color)
            beginColorValue = value
            Me.Invalidate()
        End Sub

        Public Function GetUseGlossyEffect() As Boolean
            Return useGlossyEffectValue
        End Function

        Public Sub SetUseGlossyEffect(ByVal value As Boolean)
            useGlossyEffectValue = value
            Me.Invalidate()
        End Sub

        Public Function GetUseHorizontalGradient() As Boolean
            Return useHorizontalGradientValue
        End Function

        Public Sub SetUseHorizontalGradient(ByVal value As Boolean)
            useHorizontalGradientValue = value
            Me.Invalidate()
        End Sub

        Public Function GetDrawBorder() As Boolean
            Return drawBorderValue
        End Function

        Public Sub SetDrawBorder(ByVal value As Boolean)
            drawBorderValue = value
            Me.Invalidate()
        End Sub

        Public Function GetUseDiagonalGradient() As Boolean
            Return useDiagonalGradientValue
        End Function

        Public Sub SetUseDiagonalGradient(ByVal value As Boolean)
            useDiagonalGradientValue = value
            Me.Invalidate()
        End Sub

        Public Function GetUseCenteredGradient() As Boolean
            Return useCenteredGradientValue
        End Function

        Public Sub SetUseCenteredGradient(ByVal value As Boolean)
            useCenteredGradientValue = value
            Me.Invalidate()
        End Sub

        Public Function GetEndColor() As Color
            Return endColorValue
        End Function

        Public Sub SetEndColor(ByVal value As Color)
            endColorValue = value
            Me.Invalidate()
        End Sub

        ''' <summary>
        ''' Double buffering with all painting in WM_PAINT avoids flicker, and ResizeRedraw repaints
        ''' the full area after any resize. The defaults paint horizontally from the active caption
        ''' color to the control color, and the border flag starts off.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.SetStyle(ControlStyles.ResizeRedraw, True)
            Me.SetStyle(ControlStyles.DoubleBuffer, True)
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            Me.SetStyle(ControlStyles.UserPaint, True)
            Me.SetStyle(ControlStyles.ContainerControl, True)
            beginColorValue = SystemColors.ActiveCaption
            endColorValue = SystemColors.Control
            useHorizontalGradientValue = True
            useCenteredGradientValue = True
            drawBorderValue = False
            useGlossyEffectValue = False
            useDiagonalGradientValue = True
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim direction As LinearGradientMode
            Dim firstColor As Color
            Dim secondColor As Color
            Dim rectangle As Rectangle
            Dim brush As LinearGradientBrush
            ' When the centered flag is off, the colors swap; for example, begin Red and end White
            ' with a horizontal mode put White at the left edge and Red at the right.
            firstColor = beginColorValue
            secondColor = endColorValue
            If useHorizontalGradientValue Then
                direction = LinearGradientMode.Horizontal
            Else
                direction = LinearGradientMode.Vertical
            End If
            If Not useCenteredGradientValue Then
                firstColor = endColorValue
                secondColor = beginColorValue
            End If
            ' The border flag draws no border here. When it is on, it replaces the horizontal or
            ' vertical mode with a diagonal one, and the diagonal flag picks forward (top-left to
            ' bottom-right) or backward.
            If drawBorderValue Then
                If useDiagonalGradientValue Then
                    direction = LinearGradientMode.ForwardDiagonal
                Else
                    direction = LinearGradientMode.BackwardDiagonal
                End If
            End If
            ' LinearGradientBrush throws on a zero-width or zero-height rectangle, so a collapsed
            ' panel skips painting.
            If 0 < Me.Width AndAlso 0 < Me.Height Then
                rectangle = New Rectangle(0, 0, Me.Width, Me.Height)
                brush = New LinearGradientBrush(rectangle, firstColor, secondColor, direction)
                ' The bell shape puts the second color's peak at 70% of the way across and fades
                ' back toward the first color, so the first color shows at both edges.
                If useGlossyEffectValue Then
                    '0.7 look like the long glassy highlight in Vista, 1.0 is like the brighter highlight in XP
                    brush.SetSigmaBellShape(0.7F)
                End If
                e.Graphics.FillRectangle(brush, rectangle)
                ' The brush wraps a native GDI+ object and is created on every paint, so it is
                ' disposed right away rather than left to the finalizer.
                brush.Dispose()
            End If
        End Sub
    End Class
End Class
End Namespace
