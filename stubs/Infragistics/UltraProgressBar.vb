' Stands in for the Infragistics progress bar, a sold package that cannot be had here: a Windows
' Forms ProgressBar with the few members the progress window sets.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Infragistics.Win

    Public Enum UIElementBorderStyle
        [Default]
        InsetSoft
    End Enum

    ''' <summary>Colours of the filled part of the bar.</summary>
    Public Class Appearance
        Public Property BackColor As Color
        Public Property ForeColor As Color
    End Class

End Namespace

Namespace Infragistics.Win.UltraWinProgressBar

    Public Class UltraProgressBar
        Inherits ProgressBar

        Public Property BorderStyle As UIElementBorderStyle

        ''' <summary>The fill colour becomes the bar's colour.</summary>
        Public Property FillAppearance As Appearance
            Get
                Return lo_fill
            End Get
            Set(value As Appearance)
                lo_fill = value
                ForeColor = value.BackColor
            End Set
        End Property
        Private lo_fill As New Appearance
    End Class

End Namespace
