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
        ' Opening a connection creates the tables when the file is new.
        Using connection = slConnect.defs.gDBConfigMgr.cxString
            connection.Open()
        End Using
        Application.Run(New Host(args(0)))
    End Sub

    Public Sub New(modulePath As String)
        Text = "Syvoza"
        ClientSize = New Size(560, 260)
        ' A module's own libraries are found in the module's folder.
        Dim moduleDir = Path.GetDirectoryName(Path.GetFullPath(modulePath))
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim library = Path.Combine(moduleDir, New AssemblyName(e.Name).Name & ".dll")
                Return If(File.Exists(library), Assembly.LoadFrom(library), Nothing)
            End Function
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
                page.Controls.Add(New GroupBox With {.Name = item.Group, .Text = item.Group, .AutoSize = True})
            End If
            Dim group = page.Controls(item.Group)
            Dim button As New Button With {.Text = item.Caption, .Image = item.Image, .TextImageRelation = TextImageRelation.ImageAboveText,
                                           .Size = New Size(100, 70), .Location = New Point(6 + 104 * group.Controls.Count, 18)}
            tips.SetToolTip(button, item.ToolTip)
            Dim methodName = item.MethodName
            AddHandler button.Click, Sub() RunCommand(methodName)
            group.Controls.Add(button)
        Next
        Controls.Add(tabs)

        ' The host's "day validated" step for a till.
        Dim tbCaisse As New TextBox With {.Location = New Point(110, 170)}
        Dim tbMag As New TextBox With {.Location = New Point(110, 200)}
        Dim btValidate As New Button With {.Text = "Valider la journée", .Location = New Point(240, 184), .AutoSize = True}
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
