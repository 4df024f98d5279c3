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
    ''' Runs work while another thread hands each window that it shows to answer, on that window's own
    ''' thread (closing it when no answer is given); gives the titles of those windows.
    ''' </summary>
    Friend Async Function Answering(work As Func(Of Task), Optional answer As Action(Of Form) = Nothing) As Task(Of List(Of String))
        ' The windows run their own loops, so no awaiting here may be sent back to one of them. The answer is
        ' posted to the window's loop (Mono's Invoke may run it on the calling thread), so it runs after Load.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Dim titles As New List(Of String)
        Dim done = False
        Dim watcher = Task.Run(Sub()
                                   Dim handled As New HashSet(Of Form)
                                   Do Until done
                                       Dim shown As Form() = {}
                                       Try
                                           shown = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.IsHandleCreated AndAlso Not handled.Contains(f)).ToArray()
                                       Catch ex As InvalidOperationException
                                       End Try
                                       For Each window In shown
                                           handled.Add(window)
                                           window.EndInvoke(window.BeginInvoke(
                                               Sub()
                                                   titles.Add(window.Text)
                                                   If answer Is Nothing Then window.Close() Else answer(window)
                                               End Sub))
                                       Next
                                       Thread.Sleep(50)
                                   Loop
                               End Sub)
        Await work()
        done = True
        Await watcher
        Return titles
    End Function

    ''' <summary>Waits for what an Async Sub of the module started, up to 30 seconds.</summary>
    Friend Async Function WaitFor(condition As Func(Of Boolean)) As Task
        Dim deadline = Now.AddSeconds(30)
        Do Until condition()
            If Now > deadline Then Throw New TimeoutException()
            Await Task.Delay(50)
        Loop
    End Function
End Module
