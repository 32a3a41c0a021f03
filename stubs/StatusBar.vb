' Stand-in for the vendor's status bar control (Infragistics.Win.UltraWinStatusBar), not the
' vendor's code: a StatusStrip whose panels, given by key, show a status text or a progress bar.
Namespace Infragistics.Win.UltraWinStatusBar

    Public Enum PanelStyle
        Text
        ProgressBar
    End Enum

    Public Class UltraStatusBar
        Inherits StatusStrip
        Implements System.ComponentModel.ISupportInitialize

        Public ReadOnly Property Panels As New UltraStatusPanels(Me)

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class UltraStatusPanels
        Inherits System.Collections.ObjectModel.KeyedCollection(Of System.String, UltraStatusPanel)

        Private ReadOnly _bar As UltraStatusBar

        Friend Sub New(ByVal bar As UltraStatusBar)
            _bar = bar
        End Sub

        Protected Overrides Function GetKeyForItem(ByVal item As UltraStatusPanel) As System.String
            Return item.Key
        End Function

        Public Sub AddRange(ByVal panels As UltraStatusPanel())
            For Each panel In panels
                Add(panel)
                _bar.Items.Add(panel.CreateItem)
            Next
        End Sub
    End Class

    Public Class UltraStatusPanel
        Private _item As ToolStripItem
        Private _text As System.String = System.String.Empty
        Private _visible As Boolean = True

        Public Property Key As System.String
        Public Property Width As Integer
        Public Property MinWidth As Integer
        Public Property Style As PanelStyle
        Public ReadOnly Property ProgressBarInfo As New ProgressBarInfo

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
                If _item IsNot Nothing Then _item.Visible = value
            End Set
        End Property

        Public Property Text As System.String
            Get
                Return _text
            End Get
            Set(ByVal value As System.String)
                _text = value
                If _item IsNot Nothing Then _item.Text = value
            End Set
        End Property

        Friend Function CreateItem() As ToolStripItem
            If Style = PanelStyle.ProgressBar Then
                Dim bar As New ToolStripProgressBar
                ProgressBarInfo.Bar = bar
                _item = bar
            Else
                _item = New ToolStripStatusLabel(_text) With {.AutoSize = Width = 0, .TextAlign = Drawing.ContentAlignment.MiddleLeft}
            End If
            _item.Width = Math.Max(Width, MinWidth)
            _item.Visible = _visible
            Return _item
        End Function
    End Class

    Public Class ProgressBarInfo
        Friend Bar As ToolStripProgressBar
        Private _value As Integer

        ''' <summary>
        ''' This stub's ProgressBarInfo has no Minimum or Maximum, unlike the vendor's, which has
        ''' both. The bar therefore keeps ToolStripProgressBar's default range of 0 to 100, and a
        ''' Value outside that range makes the bar throw ArgumentOutOfRangeException.
        ''' </summary>
        Public Property Value As Integer
            Get
                Return _value
            End Get
            Set(ByVal value As Integer)
                _value = value
                If Bar IsNot Nothing Then Bar.Value = value
            End Set
        End Property
    End Class

End Namespace
