Namespace Windows.Forms

    Public Enum StatusPanelType
        ''' <summary>Icon and text</summary>
        Normal
        ''' <summary>Icon only</summary>
        Icon
    End Enum

    ''' <summary>
    ''' A status bar along the bottom of its form that draws its <see cref="Panels"/> from left to
    ''' right.
    ''' </summary>
    Public Class StatusField
        Inherits Control

        Private colPanels As StatusPanelCollection

        Public Sub New()
            colPanels = New StatusPanelCollection(Me)
            Me.Dock = DockStyle.Bottom
            Me.Height = 20
            Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public ReadOnly Property Panels() As StatusPanelCollection
            Get
                Return colPanels
            End Get
        End Property

        ''' <summary>Repaints at once on the field's own thread, and later from any other.</summary>
        Friend Sub RefreshPanels()
            If Me.InvokeRequired Then
                Me.Invalidate()
            Else
                Me.Refresh()
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' Alligning panels share the width that the others leave.
            Dim UsedWidth As Integer = 0
            Dim AlligningCount As Integer = 0
            For Each pnl As StatusPanel In colPanels
                UsedWidth += pnl.Width
                If pnl.Alligning Then AlligningCount += 1
            Next
            Dim ExtraWidth As Integer = 0
            If AlligningCount > 0 Then ExtraWidth = Math.Max(0, Me.ClientSize.Width - UsedWidth) \ AlligningCount

            Dim x As Integer = 0
            For Each pnl As StatusPanel In colPanels
                Dim PanelWidth As Integer = pnl.Width
                If pnl.Alligning Then PanelWidth += ExtraWidth
                Dim rct As New Rectangle(x, 0, PanelWidth - 1, Me.ClientSize.Height - 1)
                e.Graphics.DrawRectangle(SystemPens.ControlDark, rct)
                Dim TextLeft As Integer = x + 2
                If pnl.Icon IsNot Nothing Then
                    e.Graphics.DrawIcon(pnl.Icon, New Rectangle(x + 2, (Me.ClientSize.Height - 16) \ 2, 16, 16))
                    TextLeft += 18
                End If
                If pnl.PanelType = StatusPanelType.Normal Then
                    Using sf As New StringFormat
                        sf.LineAlignment = StringAlignment.Center
                        sf.Trimming = StringTrimming.EllipsisCharacter
                        sf.FormatFlags = StringFormatFlags.NoWrap
                        e.Graphics.DrawString(pnl.Text, Me.Font, SystemBrushes.ControlText, New RectangleF(TextLeft, 0, x + PanelWidth - TextLeft, Me.ClientSize.Height), sf)
                    End Using
                End If
                x += PanelWidth
            Next
        End Sub

    End Class

    Public Class StatusPanelCollection
        Inherits System.Collections.ObjectModel.Collection(Of StatusPanel)

        Private fldOwner As StatusField

        Friend Sub New(ByVal Owner As StatusField)
            fldOwner = Owner
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As StatusPanel)
            item.Field = fldOwner
            MyBase.InsertItem(index, item)
            fldOwner.RefreshPanels()
        End Sub
    End Class

    ''' <summary>One panel of a <see cref="StatusField"/>: an icon, and a text for the type Normal.</summary>
    Public Class StatusPanel
        Private eType As StatusPanelType
        Private iWidth As Integer = 20
        Private bAlligning As Boolean = False
        Private sText As String = ""
        Private icoIcon As Icon
        Friend Field As StatusField

        Public Sub New(ByVal Type As StatusPanelType, ByVal Name As String)
            Me.eType = Type
        End Sub

        Public ReadOnly Property PanelType() As StatusPanelType
            Get
                Return Me.eType
            End Get
        End Property

        Public Property Width() As Integer
            Get
                Return Me.iWidth
            End Get
            Set(ByVal Value As Integer)
                Me.iWidth = Value
                Changed()
            End Set
        End Property

        ''' <summary>When True, the panel also takes the width that the field's other panels leave.</summary>
        Public Property Alligning() As Boolean
            Get
                Return Me.bAlligning
            End Get
            Set(ByVal Value As Boolean)
                Me.bAlligning = Value
                Changed()
            End Set
        End Property

        ''' <summary>The panel's current text; every Index, -1 as well as none, names that one value.</summary>
        Public Property Text(Optional ByVal Index As Integer = -1) As String
            Get
                Return Me.sText
            End Get
            Set(ByVal Value As String)
                Me.sText = Value
                Changed()
            End Set
        End Property

        ''' <summary>
        ''' The panel's current icon; every Index, -1 as well as none, names that one value. Reading
        ''' it touches no window, so any thread may.
        ''' </summary>
        Public Property Icon(Optional ByVal Index As Integer = -1) As Icon
            Get
                Return Me.icoIcon
            End Get
            Set(ByVal Value As Icon)
                Me.icoIcon = Value
                Changed()
            End Set
        End Property

        Private Sub Changed()
            If Me.Field IsNot Nothing Then Me.Field.RefreshPanels()
        End Sub
    End Class

End Namespace
