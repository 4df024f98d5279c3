' Stand-in for the host's Syvoza.slTools library: its message box.
Namespace slTools

    Public Enum SyvozaMessageBoxButtons
        OK = MessageBoxButtons.OK
    End Enum

    Public Class SyvozaMessage
        Public Shared Function Show(text As String, caption As String, Optional buttons As SyvozaMessageBoxButtons = SyvozaMessageBoxButtons.OK, Optional icon As MessageBoxIcon = MessageBoxIcon.Information) As DialogResult
            Return MessageBox.Show(text, caption, CType(buttons, MessageBoxButtons), icon)
        End Function
    End Class
End Namespace
