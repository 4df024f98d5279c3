' Stand-in for the host's Syvoza.slBase library: its dialog base form and its menu item class.
Namespace slBase

    Public Class frmBaseDlg
        Inherits Form

        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
        End Sub
    End Class

    Public Module extDefs

        ''' <summary>
        ''' A button that a module asks the host to show: the host calls the module's shared method
        ''' named MethodName when it is clicked.
        ''' </summary>
        Public Class cMenuDest
            Public ReadOnly Property Tab As String
            Public ReadOnly Property Group As String
            Public ReadOnly Property Caption As String
            Public ReadOnly Property MethodName As String
            Public ReadOnly Property Image As Image
            Public ReadOnly Property ToolTip As String

            Public Sub New(tab As String, group As String, caption As String, methodName As String, image As Image, toolTip As String)
                Me.Tab = tab
                Me.Group = group
                Me.Caption = caption
                Me.MethodName = methodName
                Me.Image = image
                Me.ToolTip = toolTip
            End Sub
        End Class
    End Module
End Namespace
