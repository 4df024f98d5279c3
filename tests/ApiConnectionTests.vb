''' <summary>
''' Checks the messages of PennylaneApiClient.TestConnectionAsync against an ApiServer that each
''' test instance starts on a free port and Dispose stops, deleting the settings file too; each test
''' first hands StartModule settings naming the server's address.
''' </summary>
Public Class ApiConnectionTests
    Implements IDisposable

    ''' <summary>
    ''' Declared before _api so the port is already set when the server's initializer reads it.
    ''' </summary>
    Private ReadOnly _port As Integer = FreePort()
    Private ReadOnly _api As New PennylaneApi.ApiServer(_port, "<API_TOKEN>")

    Public Sub New()
        _api.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _api.Stop()
        File.Delete(ConfigFile)
    End Sub

    Private Shared Async Function TestConnection() As Task(Of String)
        Dim client As New PennylaneApiClient()
        Dim result = Await client.TestConnectionAsync()
        client.Dispose()
        Return result
    End Function

    <Fact>
    Public Async Function SucceedsWithTheTokenThatTheApiAccepts() As Task
        StartModule($"{{""ApiBaseUrl"": ""{ApiBaseUrl(_port)}""}}")
        Assert.Equal("✓ Connexion réussie à l'API Pennylane", Await TestConnection())
    End Function

    <Fact>
    Public Async Function SandboxTokenRefusedByAProductionApiGivesTheStatusAndBody() As Task
        StartModule($"{{""ApiBaseUrl"": ""{ApiBaseUrl(_port)}"", ""UseSandBox"": true}}")
        Dim result = Await TestConnection()
        ' The sandbox switch makes the client send a token this server refuses, so the server's
        ' 401 JSON body follows the status in the message.
        Assert.StartsWith("✗ Erreur de connexion (HTTP 401): {", result)
        Assert.Contains("error", result)
    End Function

    <Fact>
    Public Async Function NothingListeningGivesTheError() As Task
        StartModule($"{{""ApiBaseUrl"": ""{ApiBaseUrl(FreePort())}""}}")
        Assert.StartsWith("✗ Erreur lors de la connexion : ", Await TestConnection())
    End Function
End Class
