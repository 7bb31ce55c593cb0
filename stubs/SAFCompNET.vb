' Stand-in for the host's component library (SAFCompNET): the form that shows import messages.
Namespace Mellaria.SAF.SAFCompNET

    Public Class frmImpMessagesBase
        Inherits System.Windows.Forms.Form

        Private ReadOnly txtMessages As New System.Windows.Forms.TextBox With {
            .Multiline = True, .ReadOnly = True, .ScrollBars = System.Windows.Forms.ScrollBars.Both,
            .Dock = System.Windows.Forms.DockStyle.Fill, .WordWrap = False}

        Public Sub New()
            Width = 800
            Height = 400
            Controls.Add(txtMessages)
        End Sub

        Public Property Messages As String
            Get
                Return txtMessages.Text
            End Get
            Set(ByVal value As String)
                txtMessages.Text = Replace(Replace(value, vbCrLf, vbLf), vbLf, vbCrLf)
            End Set
        End Property

    End Class

End Namespace
