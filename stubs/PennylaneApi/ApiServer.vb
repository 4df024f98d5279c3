' Stand-in for the Pennylane accounting API (v2): only the calls that the module makes, served on
' HttpListener with the entries kept in memory. Every request must carry "Authorization: Bearer <token>".
' Usage: PennylaneApi.exe <port> <token>
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public Class ApiServer
    Private Const Root As String = "/api/external/v2/"

    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _token As String
    Private ReadOnly _entries As New Dictionary(Of String, JObject)
    Private _lastId As Long

    Public Shared Sub Main(args As String())
        Dim server As New ApiServer(CInt(args(0)), args(1))
        server.Start()
        Console.WriteLine($"Pennylane API stand-in on http://127.0.0.1:{args(0)}{Root}")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(port As Integer, token As String)
        _token = token
        _listener.Prefixes.Add($"http://127.0.0.1:{port}{Root}")
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    ''' <summary>The stored entry with this id, as the API answers it, or Nothing.</summary>
    Public Function Entry(id As String) As JObject
        SyncLock _entries
            Return If(_entries.ContainsKey(id), CType(_entries(id).DeepClone(), JObject), Nothing)
        End SyncLock
    End Function

    Private Sub Serve()
        Do While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception When Not _listener.IsListening
                Return
            End Try
            Dim request = context.Request
            Dim body As String
            Using reader As New IO.StreamReader(request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim path = request.Url.AbsolutePath.Substring(Root.Length).TrimEnd("/"c)
            Dim status As Integer
            Dim answer As JObject
            SyncLock _entries
                Try
                    answer = Handle(request.HttpMethod, path.Split("/"c), request.Headers("Authorization"), body, status)
                Catch ex As Newtonsoft.Json.JsonException
                    answer = Fail(status, 400, ex.Message)
                End Try
            End SyncLock
            Console.WriteLine($"{request.HttpMethod} {path} {status}")
            Dim bytes = Encoding.UTF8.GetBytes(answer.ToString(Newtonsoft.Json.Formatting.None))
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Handle(method As String, path As String(), authorization As String, body As String, ByRef status As Integer) As JObject
        If authorization <> "Bearer " & _token Then Return Fail(status, 401, "Jeton d'accès invalide")

        If method = "GET" AndAlso path.SequenceEqual({"me"}) Then
            status = 200
            ' This answer is fixed, so every accepted token gets the same company, whereas the
            ' real API answers with the company the token belongs to.
            Return New JObject From {{"company", New JObject From {{"id", 1}, {"name", "Société de démonstration"}}}}
        End If
        If path(0) <> "ledger_entries" OrElse path.Length > 3 Then Return Fail(status, 404, "Introuvable")

        If method = "POST" AndAlso path.Length = 1 Then
            Dim request = ParseJson(body)
            Dim created As New JObject From {{"id", 0}, {"date", request("date")}, {"label", request("label")},
                                             {"journal_id", request("journal_id")}, {"ledger_entry_lines", New JArray()}}
            AddLines(created, request("ledger_entry_lines"))
            Dim problem = Validate(created)
            If problem IsNot Nothing Then Return Fail(status, 422, problem)
            _lastId += 1
            created("id") = _lastId
            _entries(_lastId.ToString()) = created
            status = 201
            Return created
        End If

        If Not _entries.ContainsKey(path(1)) Then Return Fail(status, 404, $"Écriture {path(1)} introuvable")

        If method = "GET" AndAlso path.Length = 3 AndAlso path(2) = "ledger_entry_lines" Then
            Dim lines = CType(_entries(path(1))("ledger_entry_lines"), JArray)
            status = 200
            Return New JObject From {{"total_pages", 1}, {"current_page", 1}, {"total_items", lines.Count},
                                     {"per_page", 100}, {"items", lines}}
        End If

        If method = "PUT" AndAlso path.Length = 2 Then
            ' The change is made on a copy, so an entry that fails the rules is left as it was.
            Dim request = ParseJson(body)
            Dim updated = CType(_entries(path(1)).DeepClone(), JObject)
            For Each field In {"date", "label", "journal_id"}
                If request(field) IsNot Nothing Then updated(field) = request(field)
            Next
            Dim changes = request("ledger_entry_lines")
            If changes IsNot Nothing Then
                Dim deleted = If(changes("delete"), New JArray()).Select(Function(d) CLng(d("id"))).ToList()
                Dim lines = CType(updated("ledger_entry_lines"), JArray)
                For Each line In lines.Where(Function(l) deleted.Contains(CLng(l("id")))).ToList()
                    lines.Remove(line)
                Next
                AddLines(updated, changes("create"))
            End If
            Dim problem = Validate(updated)
            If problem IsNot Nothing Then Return Fail(status, 422, problem)
            _entries(path(1)) = updated
            status = 200
            Return updated
        End If

        Return Fail(status, 404, "Introuvable")
    End Function

    ' Lines come in as {debit, credit, ledger_account_id} and are kept as the API answers them.
    Private Sub AddLines(entry As JObject, lines As JToken)
        For Each line In If(lines, New JArray())
            _lastId += 1
            CType(entry("ledger_entry_lines"), JArray).Add(New JObject From {
                {"id", _lastId}, {"debit", line("debit")}, {"credit", line("credit")}, {"label", entry("label")},
                {"ledger_account", New JObject From {{"id", line("ledger_account_id")}}}})
        Next
    End Sub

    ''' <summary>Why the entry is refused, or Nothing when it may be stored.</summary>
    Private Shared Function Validate(entry As JObject) As String
        For Each field In {"date", "label", "journal_id"}
            If String.IsNullOrEmpty(CStr(entry(field))) Then Return $"{field} est requis"
        Next
        Dim lines = CType(entry("ledger_entry_lines"), JArray)
        If lines.Count = 0 Then Return "Au moins une ligne est requise"
        Dim debits, credits As Decimal
        For Each line In lines
            If String.IsNullOrEmpty(CStr(line("ledger_account")("id"))) Then Return "ledger_account_id est requis pour chaque ligne"
            Dim debit, credit As Decimal
            If Not Decimal.TryParse(CStr(line("debit")), NumberStyles.AllowDecimalPoint Or NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, debit) OrElse
               Not Decimal.TryParse(CStr(line("credit")), NumberStyles.AllowDecimalPoint Or NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, credit) Then
                Return $"Montant invalide : débit « {line("debit")} », crédit « {line("credit")} »"
            End If
            debits += debit
            credits += credit
        Next
        If debits <> credits Then Return $"L'écriture n'est pas équilibrée : débits {debits.ToString(CultureInfo.InvariantCulture)}, crédits {credits.ToString(CultureInfo.InvariantCulture)}"
        Return Nothing
    End Function

    ' Dates stay the text that was sent.
    Private Shared Function ParseJson(body As String) As JObject
        Using reader As New Newtonsoft.Json.JsonTextReader(New IO.StringReader(body)) With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None}
            Return JObject.Load(reader)
        End Using
    End Function

    Private Shared Function Fail(ByRef status As Integer, code As Integer, message As String) As JObject
        status = code
        Return New JObject From {{"error", message}}
    End Function
End Class
