Imports Newtonsoft.Json

''' <summary>
''' The module's settings, saved as JSON under these property names.
''' </summary>
Public Class PennylaneConfig
    Public Property JournalId As String
    Public Property RevenueAccount20 As String
    Public Property VATAccount20 As String
    Public Property PaymentCashAccount As String
    Public Property PaymentCardAccount As String
    Public Property PaymentCheckAccount As String
    Public Property MiscIncomeAccount As String
    Public Property MiscExpenseAccount As String
    Public Property UseSandBox As Boolean
    ''' <summary>The API's base address, ending with a slash; when absent, the address in PennylaneApiClient.</summary>
    Public Property ApiBaseUrl As String
End Class

''' <summary>
''' Reads and writes def.gConfig as extPennylane.json, beside the module's DLL.
''' </summary>
Public Class ConfigurationManager

    Private Shared ReadOnly Property ConfigFile As String
        Get
            Return Path.Combine(Path.GetDirectoryName(GetType(ConfigurationManager).Assembly.Location), "extPennylane.json")
        End Get
    End Property

    ' A missing file gives empty settings.
    Public Shared Sub ReadConfig()
        If File.Exists(ConfigFile) Then
            def.gConfig = JsonConvert.DeserializeObject(Of PennylaneConfig)(File.ReadAllText(ConfigFile))
        Else
            def.gConfig = New PennylaneConfig
        End If
        def.gUseSandBox = def.gConfig.UseSandBox
    End Sub

    Public Shared Sub WriteConfig()
        File.WriteAllText(ConfigFile, JsonConvert.SerializeObject(def.gConfig, Formatting.Indented))
    End Sub
End Class
