''' <summary>
''' The module's globals: its configuration, filled by ConfigurationManager.ReadConfig, and the
''' sandbox switch that chooses the API token and the options title.
''' </summary>
Public Module def
    Public gConfig As New PennylaneConfig
    Public gUseSandBox As Boolean
End Module
