' Stand-in for OpenNETCF's Smart Device Framework controls: only the members that DKLoader calls.
Namespace Windows.Forms

    ''' <summary>A button with a border colour, a fore colour while pressed and a back colour while disabled.</summary>
    Public Class Button2
        Inherits Button

        Private cActiveForeColor As Color = SystemColors.ControlText
        Private cDisabledBackColor As Color = SystemColors.Control
        Private cNormalForeColor As Color
        Private cEnabledBackColor As Color

        Public Sub New()
            FlatStyle = FlatStyle.Flat
        End Sub

        Public Property ActiveForeColor() As Color
            Get
                Return cActiveForeColor
            End Get
            Set(ByVal value As Color)
                cActiveForeColor = value
            End Set
        End Property

        Public Property BorderColor() As Color
            Get
                Return FlatAppearance.BorderColor
            End Get
            Set(ByVal value As Color)
                FlatAppearance.BorderColor = value
            End Set
        End Property

        Public Property DisabledBackColor() As Color
            Get
                Return cDisabledBackColor
            End Get
            Set(ByVal value As Color)
                cDisabledBackColor = value
            End Set
        End Property

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            cNormalForeColor = ForeColor
            ForeColor = cActiveForeColor
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            ForeColor = cNormalForeColor
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
            If Enabled Then
                BackColor = cEnabledBackColor
            Else
                cEnabledBackColor = BackColor
                BackColor = cDisabledBackColor
            End If
            MyBase.OnEnabledChanged(e)
        End Sub
    End Class

    ''' <summary>A progress bar with a bar colour, a border style and an optional value text.</summary>
    Public Class ProgressBar2
        Inherits ProgressBar

        Private eBorderStyle As BorderStyle = BorderStyle.None
        Private bShowValueText As Boolean = False

        ''' <summary>
        ''' Maps to ForeColor, which the desktop ProgressBar ignores while visual styles are on, so
        ''' the bar colour may not show here as it does in OpenNETCF.
        ''' </summary>
        Public Property BarColor() As Color
            Get
                Return ForeColor
            End Get
            Set(ByVal value As Color)
                ForeColor = value
            End Set
        End Property

        ''' <summary>
        ''' Stored only: this stub draws no border and no value text, whereas OpenNETCF's
        ''' ProgressBar2 paints both itself.
        ''' </summary>
        Public Property BorderStyle() As BorderStyle
            Get
                Return eBorderStyle
            End Get
            Set(ByVal value As BorderStyle)
                eBorderStyle = value
            End Set
        End Property

        Public Property ShowValueText() As Boolean
            Get
                Return bShowValueText
            End Get
            Set(ByVal value As Boolean)
                bShowValueText = value
            End Set
        End Property
    End Class

    Public Class GroupBox
        Inherits System.Windows.Forms.GroupBox
    End Class

End Namespace
