Imports System.Threading

Friend Module Helpers

    ''' <summary>The module's configuration file, beside its DLL.</summary>
    Friend ReadOnly ConfigFile As String = Path.Combine(Path.GetDirectoryName(GetType(frmDetail).Assembly.Location), "extPennylane.json")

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
