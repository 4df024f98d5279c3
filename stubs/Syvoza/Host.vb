' Stand-in for the host program's start: it loads a module, shows the module's buttons, runs the
' host's own "UpdateExtModule" command, and raises the module's send handler as the host does when a
' till's day is validated.
' Usage: Syvoza.exe <path of the module's DLL> <path of the SQLite database file>
Imports System.Reflection

Public Class Host
    Inherits Form

    Private ReadOnly _module As Assembly
    Private ReadOnly _entry As Type

    <STAThread>
    Public Shared Sub Main(args As String())
        slConnect.defs.gDBConfigMgr.DatabaseFile = args(1)
        Application.Run(New Host(args(0)))
    End Sub

    Public Sub New(modulePath As String)
        Text = "Syvoza"
        ClientSize = New Size(560, 260)
        _module = Assembly.LoadFrom(modulePath)
        _entry = _module.GetType(_module.GetName().Name & ".frmDetail")
        _entry.GetMethod("InitModule").Invoke(Nothing, Nothing)
        Dim items As New List(Of slBase.cMenuDest)
        _entry.GetMethod("AddMenuItems").Invoke(Nothing, {items})

        Dim tabs As New TabControl With {.Dock = DockStyle.Top, .Height = 150}
        Dim tips As New ToolTip()
        For Each item In items
            If Not tabs.TabPages.ContainsKey(item.Tab) Then
                tabs.TabPages.Add(item.Tab, item.Tab)
                tabs.TabPages(item.Tab).Controls.Add(New FlowLayoutPanel With {.Dock = DockStyle.Fill})
            End If
            Dim page = tabs.TabPages(item.Tab).Controls(0)
            If Not page.Controls.ContainsKey(item.Group) Then
                Dim box As New GroupBox With {.Name = item.Group, .Text = item.Group, .AutoSize = True}
                box.Controls.Add(New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True})
                page.Controls.Add(box)
            End If
            Dim button As New Button With {.Text = item.Caption, .Image = item.Image, .TextImageRelation = TextImageRelation.ImageAboveText, .Size = New Size(100, 70)}
            tips.SetToolTip(button, item.ToolTip)
            Dim methodName = item.MethodName
            AddHandler button.Click, Sub() RunCommand(methodName)
            page.Controls(item.Group).Controls(0).Controls.Add(button)
        Next
        Controls.Add(tabs)

        ' The host's "day validated" step for a till.
        Dim tbCaisse As New TextBox With {.Location = New Point(90, 170)}
        Dim tbMag As New TextBox With {.Location = New Point(90, 200)}
        Dim btValidate As New Button With {.Text = "Valider la journée", .Location = New Point(220, 184), .AutoSize = True}
        AddHandler btValidate.Click, Sub() slCaisse.Defs.SendCaisseStatsHandler(CInt(tbCaisse.Text), CInt(tbMag.Text))
        Controls.AddRange({New Label With {.Text = "Caisse", .Location = New Point(12, 173)}, tbCaisse,
                           New Label With {.Text = "Magasin", .Location = New Point(12, 203)}, tbMag, btValidate})
    End Sub

    ' UpdateExtModule is the host's own command for its modules; the publisher's update service is not
    ' rebuilt, so it shows the loaded module's file and version.
    Private Sub RunCommand(methodName As String)
        If methodName = "UpdateExtModule" Then
            MessageBox.Show($"{_module.Location}{vbCrLf}Version {_module.GetName().Version}", "Mise à jour du module")
        Else
            _entry.GetMethod(methodName).Invoke(Nothing, Nothing)
        End If
    End Sub
End Class
