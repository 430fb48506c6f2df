' Stand-in for the two Syncfusion Windows Forms controls that Test B360 uses (Syncfusion's packages
' need a paid licence and are not served here): ToggleButton with ToggleState, and DigitalGauge with Value.
Namespace Syncfusion.Windows.Forms.Tools
    Public Enum ToggleButtonState
        Inactive
        Active
    End Enum

    ''' <summary>A button that keeps an Active/Inactive state, shown by its colour, and switches it when clicked.</summary>
    Public Class ToggleButton
        Inherits Button

        Private mEstado As ToggleButtonState = ToggleButtonState.Inactive

        Public Property ToggleState As ToggleButtonState
            Get
                Return mEstado
            End Get
            Set(value As ToggleButtonState)
                mEstado = value
                BackColor = If(value = ToggleButtonState.Active, Color.LimeGreen, SystemColors.Control)
            End Set
        End Property

        ' The state changes before the Click handlers run, so they read the new state.
        Protected Overrides Sub OnClick(e As EventArgs)
            ToggleState = If(mEstado = ToggleButtonState.Active, ToggleButtonState.Inactive, ToggleButtonState.Active)
            MyBase.OnClick(e)
        End Sub
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Gauge
    ''' <summary>A digital read-out that shows its Value.</summary>
    Public Class DigitalGauge
        Inherits Label

        Public Sub New()
            BackColor = Color.Black
            ForeColor = Color.Lime
            TextAlign = ContentAlignment.MiddleCenter
            Font = New Font(FontFamily.GenericMonospace, 16, FontStyle.Bold)
            Value = "0"
        End Sub

        Public Property Value As String
            Get
                Return Text
            End Get
            Set(value As String)
                Text = value
            End Set
        End Property
    End Class
End Namespace
