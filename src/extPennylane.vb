' Plain data types for exchanging ledger entries as JSON: request classes are written and response
' classes read with Newtonsoft.Json, and each attributed property is bound to a snake_case JSON
' name. PennylaneResponse, PennylaneApiException, CaisseData, VatLine and Payment carry no JSON
' attributes, so Json.NET would use their own property names. No type holds logic; callers fill
' and read them.
Imports System.Net
Imports Newtonsoft.Json

''' <summary>
''' Classe de représentation des lignes comptables
''' </summary>
Public Class PaginatedLedgerEntryLinesResponse
    <JsonProperty("total_pages")>
    Public Property TotalPages As Integer

    <JsonProperty("current_page")>
    Public Property CurrentPage As Integer

    <JsonProperty("total_items")>
    Public Property TotalItems As Integer

    <JsonProperty("per_page")>
    Public Property PerPage As Integer

    ''' <summary>
    ''' Items stays Nothing when the JSON has no items key, because no default list is created.
    ''' </summary>
    <JsonProperty("items")>
    Public Property Items As List(Of LedgerEntryLineItem)
End Class

Public Class LedgerEntryLineItem
    <JsonProperty("id")>
    Public Property Id As Long

    ''' <summary>
    ''' Debit and Credit are strings, so any arithmetic needs parsing first.
    ''' </summary>
    <JsonProperty("debit")>
    Public Property Debit As String

    <JsonProperty("credit")>
    Public Property Credit As String

    <JsonProperty("label")>
    Public Property Label As String

    ''' <summary>
    ''' A loose key/value map takes whatever fields the account object has; nested objects or arrays
    ''' in it arrive as Json.NET token objects rather than typed values.
    ''' </summary>
    <JsonProperty("ledger_account")>
    Public Property LedgerAccount As Dictionary(Of String, Object)
End Class

Public Class LedgerEntryRequest
    <JsonProperty("date")>
    Public Property LedgerDate As String

    <JsonProperty("label")>
    Public Property Label As String

    <JsonProperty("journal_id")>
    Public Property JournalId As String

    <JsonProperty("ledger_entry_lines")>
    Public Property LedgerEntryLines As List(Of LedgerEntryLine)
End Class

Public Class LedgerEntryRequestForUpdate
    <JsonProperty("date")>
    Public Property LedgerDate As String

    <JsonProperty("label")>
    Public Property Label As String

    ''' <summary>
    ''' Unlike LedgerEntryRequest, the lines are a dictionary, which Json.NET writes as a JSON
    ''' object keyed by the dictionary keys instead of an array, and no journal_id is sent.
    ''' </summary>
    <JsonProperty("ledger_entry_lines")>
    Public Property LedgerEntryLines As Dictionary(Of String, LedgerEntryLine)
End Class

Public Class LedgerEntryLine
    <JsonProperty("debit")>
    Public Property Debit As String

    <JsonProperty("credit")>
    Public Property Credit As String

    <JsonProperty("ledger_account_id")>
    Public Property LedgerAccountId As String
End Class

Public Class LedgerEntryResponse
    <JsonProperty("id")>
    Public Property Id As String

    <JsonProperty("ledger_entry_lines")>
    Public Property LedgerEntryLines As List(Of LedgerEntryLineItem)
End Class

''' <summary>
''' A call result for callers, not bound to API field names.
''' </summary>
Public Class PennylaneResponse
    Public Property Success As Boolean
    Public Property StatusCode As HttpStatusCode
    Public Property Message As String
    Public Property LedgerEntryId As String
    Public Property ErrorDetails As String
End Class

Public Class PennylaneApiException
    Inherits Exception

    ''' <summary>
    ''' Both constructors mirror Exception's; the second keeps the underlying failure as
    ''' InnerException.
    ''' </summary>
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

Public Class CaisseData
    Public Property CaisseId As Integer
    Public Property CaisseDate As Date
    Public Property MagName As String
    ''' <summary>
    ''' VatLines and Payments start as Nothing, so lists must be assigned before adding to them.
    ''' </summary>
    Public Property VatLines As List(Of VatLine)
    Public Property Payments As List(Of Payment)
    Public Property PennylaneEntryId As String ' Champ pour stocker l'ID de Pennylane
End Class

Public Class VatLine
    ''' <summary>
    ''' Decimal keeps money amounts exact, unlike the string amounts of the JSON types.
    ''' </summary>
    Public Property VatRate As Decimal
    Public Property NetAmount As Decimal
    Public Property VatAmount As Decimal
End Class

Public Class Payment
    Public Property PaymentMethod As String
    Public Property Amount As Decimal
End Class
