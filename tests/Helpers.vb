Imports System.Threading

Friend Module Helpers

    ''' <summary>The module's configuration file, beside its DLL.</summary>
    Friend ReadOnly ConfigFile As String = Path.Combine(Path.GetDirectoryName(GetType(frmDetail).Assembly.Location), "extPennylane.json")

    ''' <summary>Saves this configuration and starts the module as the host does, which reads it.</summary>
    Friend Sub StartModule(json As String)
        File.WriteAllText(ConfigFile, json)
        frmDetail.InitModule()
    End Sub

    ''' <summary>A port on this machine that nothing listens on now.</summary>
    Friend Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Friend Function ApiBaseUrl(port As Integer) As String
        Return $"http://127.0.0.1:{port}/api/external/v2/"
    End Function

    ''' <summary>
    ''' Waits, on another thread, for a shown window whose title starts with title, then runs action on it on
    ''' its own thread. The modal windows that the module opens are closed this way.
    ''' </summary>
    Friend Function WhenShown(title As String, action As Action(Of Form)) As Task
        Return Task.Run(Sub()
                            Dim deadline = Now.AddSeconds(30)
                            Do While Now < deadline
                                Dim shown As Form = Nothing
                                Try
                                    shown = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text.StartsWith(title))
                                Catch ex As InvalidOperationException
                                End Try
                                If shown IsNot Nothing Then
                                    shown.Invoke(Sub() action(shown))
                                    Return
                                End If
                                Thread.Sleep(50)
                            Loop
                            Throw New TimeoutException($"No window titled {title}")
                        End Sub)
    End Function
End Module
