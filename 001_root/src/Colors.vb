' Shared colour palette for drawing in focused and non-focused states. Each property builds a new
' opaque colour from RGB values on every read. Callers pick the focused or non-focused member for
' background, pen, foreground, inline or title background.
Imports System.Drawing
Public Class Colors
    ''' <summary>
    ''' Non-focused colours pair a dark background with a light foreground; the focused set reverses
    ''' this.
    ''' </summary>
    Shared ReadOnly Property Non_Focused_Background As Color
        Get
            Return Color.FromArgb(30, 34, 34)
        End Get
    End Property
    Shared ReadOnly Property Focused_Background As Color
        Get
            Return Color.FromArgb(190, 240, 240)
        End Get
    End Property
    Shared ReadOnly Property Title_Focused_Background As Color
        Get
            Return Color.FromArgb(250, 250, 170)
        End Get
    End Property
    Shared ReadOnly Property Non_Focused_Pen As Color
        Get
            Return Color.FromArgb(90, 90, 90)
        End Get
    End Property
    Shared ReadOnly Property Focused_Pen As Color
        Get
            Return Color.FromArgb(250, 230, 100)
        End Get
    End Property
    Shared ReadOnly Property Non_Focused_Foreground As Color
        Get
            Return Color.FromArgb(210, 210, 210)
        End Get
    End Property
    Shared ReadOnly Property Focused_Foreground As Color
        Get
            Return Color.FromArgb(30, 30, 30)
        End Get
    End Property
    Shared ReadOnly Property Non_Focused_Inline As Color
        Get
            Return Color.FromArgb(50, 50, 50)
        End Get
    End Property
    Shared ReadOnly Property Focused_Inline As Color
        Get
            Return Color.FromArgb(150, 200, 220)
        End Get
    End Property
End Class
