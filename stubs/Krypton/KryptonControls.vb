' Stand-in for the Krypton Toolkit (not served by NuGet here): only the two controls that
' frmMain.Designer.vb uses, built on Windows Forms' own Label and DataGridView.
Imports System.Windows.Forms

Public Class KryptonLabel
    Inherits Label

    Private ReadOnly _values As LabelValues

    Public Sub New()
        _values = New LabelValues(Me)
        AutoSize = True
    End Sub

    ''' <summary>The label's content; Values.Text is the label's Text.</summary>
    Public ReadOnly Property Values As LabelValues
        Get
            Return _values
        End Get
    End Property

    Public Class LabelValues
        Private ReadOnly _owner As Label

        Friend Sub New(owner As Label)
            _owner = owner
        End Sub

        Public Property Text As String
            Get
                Return _owner.Text
            End Get
            Set(value As String)
                _owner.Text = value
            End Set
        End Property
    End Class
End Class

Public Class KryptonDataGridView
    Inherits DataGridView

    ' Mono's image cells paint only Image values; frmMain puts icons in its direction column.
    Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
        Dim icon = TryCast(e.Value, System.Drawing.Icon)
        If icon IsNot Nothing Then
            e.Value = icon.ToBitmap()
            e.FormattingApplied = True
        End If
        MyBase.OnCellFormatting(e)
    End Sub
End Class
