Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports System.Net

Imports Syvoza.slConnect
Imports Syvoza.slConnect.defs
Imports Syvoza.slConnect.Util

Imports Syvoza.slCaisse
Imports Syvoza.slCaisse.CaisseBusiness
Imports System.Data.Linq.SqlClient
Imports System.Data.Linq
Public Class PennylaneApiClient

    ''' <summary>
    ''' The trailing slash is required: relative paths such as "ledger_entries" are appended to it,
    ''' and without the slash "v2" would be replaced instead.
    ''' </summary>
    Private Const API_BASE_URL As String = "https://app.pennylane.com/api/external/v2/"
    Private API_TOKEN As String

    Private ReadOnly _httpClient As HttpClient

    ' Configuration des sections
    Public Property JournalId As String
    ''' <summary>
    ''' Keys are a VAT rate as produced by Decimal.ToString, so the 20D rate used by GetCaisseData
    ''' looks up "20".
    ''' </summary>
    Public Property RevenueAccounts As Dictionary(Of String, String)  ' VAT rate -> Account ID
    Public Property VatAccounts As Dictionary(Of String, String)      ' VAT rate -> VAT account ID
    ''' <summary>
    ''' Keys must be "especes", "carte" and "cheque". Every payment is looked up here, even a zero
    ''' amount, and a missing key aborts the whole entry.
    ''' </summary>
    Public Property PaymentAccounts As Dictionary(Of String, String)  ' Payment method -> Account ID
    Public Property MiscellaneousIncomeAccountId As String
    Public Property MiscellaneousExpenseAccountId As String
    ''' <summary>
    ''' The token is chosen once per instance from def.gUseSandBox. Changing the flag afterwards
    ''' does not affect an existing client.
    ''' </summary>
    Public Sub New()
        ' Sélection du token API selon l'environnement
        If def.gUseSandBox Then
            API_TOKEN = "<SANDBOX_API_TOKEN>"
        Else
            API_TOKEN = "<API_TOKEN>"
        End If

        _httpClient = New HttpClient()
        _httpClient.BaseAddress = New Uri(If(def.gConfig.ApiBaseUrl, API_BASE_URL))
        ' These default headers go with every request, including the connection test.
        _httpClient.DefaultRequestHeaders.Add("Authorization", $"Bearer {API_TOKEN}")
        _httpClient.DefaultRequestHeaders.Add("Accept", "application/json")
        ' la clé doit être passée dans l'en-tête 

        ' Initialize configuration sections
        RevenueAccounts = New Dictionary(Of String, String)()
        VatAccounts = New Dictionary(Of String, String)()
        PaymentAccounts = New Dictionary(Of String, String)()
    End Sub

    ''' <summary>
    ''' Retourne un message d'erreur détaillé selon le code de statut HTTP.
    ''' </summary>
    ''' <param name="statusCode">Code de statut HTTP.</param>
    ''' <param name="responseContent">Contenu de la réponse.</param>
    ''' <returns>Message d'erreur formaté.</returns>
    Private Function GetErrorMessage(statusCode As HttpStatusCode, responseContent As String) As String
        ' For 429, 500 and 503 the message omits the body, but the caller still gets it in
        ' ErrorDetails.
        Select Case CInt(statusCode)
            Case 401
                Return "401 Non autorisé : Jeton API invalide ou expiré. Veuillez vérifier vos identifiants d'authentification. Réponse : " & responseContent
            Case 403
                Return "403 Interdit : Portée requise manquante (grand livre) ou mauvais contexte d'entreprise. Vérifiez que le jeton API a la permission 'ledger_entries:write'. Réponse : " & responseContent
            Case 400
                Return $"400 Requête incorrecte : Données de requête invalides. Détails : {responseContent}"
            Case 422
                Return $"422 Entité non traitée : Les lignes d'entrée ne sont pas équilibrées ou la validation a échoué. Détails : {responseContent}"
            Case 429
                Return "429 Trop de requêtes : Limite de débit dépassée. Veuillez réessayer après un certain temps."
            Case 500
                Return "500 Erreur interne du serveur : Erreur du serveur Pennylane. Veuillez réessayer plus tard."
            Case 503
                Return "503 Service indisponible : Le service Pennylane est temporairement indisponible."
            Case Else
                Return $"Erreur HTTP {CInt(statusCode)} : {responseContent}"
        End Select
    End Function

    ''' <summary>
    ''' Preconditions: the register exists and is closed, and its shop has statistics for that date.
    ''' Each failure throws. The shop name uses First, so a missing FournMag row also throws. The
    ''' result always holds one VAT line at 20 and three payments.
    ''' </summary>
    Private Function GetCaisseData(caisseId As Integer) As CaisseData

        Using db As New dcCaisseDataContext(defs.gDBConfigMgr.cxString)

            Dim cais As Caisse = (From c In db.Caisse
                    Where c.id = caisseId
                    Select c).FirstOrDefault()
            If cais Is Nothing Then
                Throw New Exception($"Caisse avec l'ID {caisseId} non trouvée.")
            End If

            If Not cais.closed Then
                Throw New Exception("Caisse non clôturée")
            End If

            Dim stats As StatMag = (From s In db.StatMag
                                    Where s.idmag = cais.idMag And s.date = cais.date).FirstOrDefault()

            If stats Is Nothing Then
                Throw New Exception("Statistiques non validees")
            End If

            ' Assurez-vous que les lignes TVA et les paiements correspondent au statMag
            Dim vatLines As New List(Of VatLine)

            ' Préparer les données pour la ligne TVA
            vatLines.Add(New VatLine With {.VatRate = 20D, .NetAmount = stats.totVenteHT, .VatAmount = stats.montantTVA1})

            ' Préparer les données pour les paiements
            Dim payments As New List(Of Payment)

            payments.Add(New Payment With {.PaymentMethod = "especes", .Amount = stats.especes})
            payments.Add(New Payment With {.PaymentMethod = "carte", .Amount = stats.carte})
            payments.Add(New Payment With {.PaymentMethod = "cheque", .Amount = stats.cheque})

            Dim PennylaneId As String
            Dim link = (From c In db.CaissePennylane
                    Where c.IdCaisse = caisseId
                    Select c).FirstOrDefault()
            ' An empty id selects the POST (create) path. A stored id makes the send a PUT that
            ' replaces that entry.
            PennylaneId = If(link IsNot Nothing, link.PennylaneEntryId, "")

            Dim result As New CaisseData() With {.CaisseId = cais.id, .CaisseDate = cais.date,
            .MagName = (From x In db.FournMag Where x.id = cais.idMag).First.raison_sociale,
            .VatLines = vatLines,
            .Payments = payments,
            .PennylaneEntryId = PennylaneId
                }

            Return result

        End Using
    End Function
    ''' <summary>
    ''' After this call the instance can no longer send requests.
    ''' </summary>
    Public Sub Dispose()
        If _httpClient IsNot Nothing Then

            _httpClient.Dispose()

        End If
    End Sub

    ''' <summary>
    '''save une caisse validé/clôturé dans le grand lvre comptable Pennylane.
    ''' </summary>
    Public Async Function SaveCaisseAsync(CaisseId As Integer) As Task(Of PennylaneResponse)
        Try
            Dim cashData = GetCaisseData(CaisseId)

            Return Await PostOrPutLedgerEntryAsync(cashData)


        Catch ex As Exception
            ' The original exception is kept as InnerException; its message is repeated in the
            ' outer text.
            Throw New Exception($"Erreur lors du traitement de la caisse {CaisseId} : {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    '''Publie ou met à jour l'entrée de grand livre dans Pennylane.
    ''' </summary>
    Private Async Function PostOrPutLedgerEntryAsync(cashData As CaisseData) As Task(Of PennylaneResponse)
        Try
            ' Construire les lignes d'entrée de grand livre pour équilibrer l'entrée
            Dim ledgerEntryLines = New List(Of LedgerEntryLine)()

            ' 1. Ajouter la ligne TVA et compte de produits
            For Each vl In cashData.VatLines
                ' Obtenir le compte de produits pour ce taux de TVA
                Dim vatRateStr = vl.VatRate.ToString()

                ' Vérifier si les comptes existent pour ce taux de TVA
                If RevenueAccounts.ContainsKey(vatRateStr) Then
                    ' Ajouter la ligne de crédit pour le compte de produits
                    ledgerEntryLines.Add(New LedgerEntryLine With {
                        .Debit = "0,00",
                        .Credit = vl.NetAmount.ToString("F2"), ' Montant HT
                        .LedgerAccountId = RevenueAccounts(vatRateStr)
                    })
                Else
                    ' Plain exceptions thrown here reach the final Catch and come out wrapped as
                    ' PennylaneApiException.
                    Throw New Exception($"Compte de revenu non trouvé pour le taux TVA : {vatRateStr}")
                End If

                ' Ajouter la ligne du compte de TVA
                If VatAccounts.ContainsKey(vatRateStr) Then
                    ledgerEntryLines.Add(New LedgerEntryLine With {
                        .Debit = "0,00",
                        .Credit = vl.VatAmount.ToString("F2"), ' Montant de TVA
                        .LedgerAccountId = VatAccounts(vatRateStr)
                    })
                Else
                    Throw New Exception($"Compte TVA non trouvé pour le taux TVA : {vatRateStr}")
                End If
            Next

            ' 2. Ajouter les lignes de paiement
            For Each pay In cashData.Payments
                ' Obtenir le compte comptable pour ce moyen de paiement
                If PaymentAccounts.ContainsKey(pay.PaymentMethod) Then
                    ledgerEntryLines.Add(New LedgerEntryLine With {
                        .Debit = pay.Amount.ToString("F2"),
                        .Credit = "0,00",
                        .LedgerAccountId = PaymentAccounts(pay.PaymentMethod)
                    })
                Else
                    Throw New Exception($"Compte de paiement non trouvé pour la méthode de paiement : {pay.PaymentMethod}")
                End If
            Next
            ' 3. Calculer le montant total du crédit et du débit pour équilibrer l'entrée
            Dim totalCredit As Decimal = ledgerEntryLines.Sum(Function(l) CDec(l.Credit))
            ' These sums run before the comma-to-dot step, while amounts still use the separator
            ' that CDec reads under the current culture.
            Dim totalDebit As Decimal = ledgerEntryLines.Sum(Function(l) CDec(l.Debit))
            ' Positive means payments exceed sales plus VAT. Example: payments 120.00, net 100.00,
            ' VAT 19.50 gives 0.50, credited to the miscellaneous income account. Any gap, even
            ' 0.01, adds a line, as the API accepts only balanced entries.
            Dim balanceDiff As Decimal = totalDebit - totalCredit

            ' 4. Si l'entrée n'est pas équilibrée, ajouter une ligne de compte divers (si nécessaire)
            If Math.Abs(balanceDiff) > 0D Then
                ' Ajouter une ligne de compte divers pour la différence
                If balanceDiff > 0 Then
                    ' Dettes en excès sur les paiements, ajouter un compte de crédit
                    If String.IsNullOrEmpty(MiscellaneousIncomeAccountId) Then
                        ' This is checked only when a positive gap needs a line, so the account
                        ' may stay unset while entries balance.
                        Throw New Exception("Compte de revenu divers (758) non configuré")
                    End If

                    ledgerEntryLines.Add(New LedgerEntryLine With {
                        .Debit = "0,00",
                        .Credit = Math.Abs(balanceDiff).ToString("F2"),
                        .LedgerAccountId = MiscellaneousIncomeAccountId
                    })
                Else
                    ' Paiements en excès sur les dettes, ajouter un compte de débit
                    If String.IsNullOrEmpty(MiscellaneousExpenseAccountId) Then
                        ' As above, this is required only for a negative gap.
                        Throw New Exception("Compte de dépense divers (658) non configuré")
                    End If

                    ledgerEntryLines.Add(New LedgerEntryLine With {
                        .Debit = Math.Abs(balanceDiff).ToString("F2"),
                        .Credit = "0,00",
                        .LedgerAccountId = MiscellaneousExpenseAccountId
                    })
                End If
            End If

            ' 5. Valider les champs requis
            If String.IsNullOrEmpty(JournalId) Then
                Throw New ArgumentException("JournalId est requis mais non configuré")
            End If

            ' These checks throw ArgumentException, which the Catch below rethrows unchanged
            ' instead of wrapping.
            If cashData.VatLines Is Nothing OrElse cashData.VatLines.Count = 0 Then
                Throw New ArgumentException("La caisse doit avoir au moins une ligne TVA")
            End If

            If cashData.Payments Is Nothing OrElse cashData.Payments.Count = 0 Then
                Throw New ArgumentException("La caisse doit avoir au moins un paiement")
            End If

            ' validation du format : remplacer les virgules décimales par des points
            For Each line In ledgerEntryLines
                ' The API receives dot decimals; this must stay after the balance sums above.
                line.Debit = line.Debit.Replace(",", ".")
                line.Credit = line.Credit.Replace(",", ".")
            Next

            ' Créer l'entrée de grand livre à MODIFIER ou CREER
            Dim response As HttpResponseMessage

            ' Vérifier si une entrée de grand livre existe déjà en spécifiant l'ID Pennylane
            If Not String.IsNullOrEmpty(cashData.PennylaneEntryId) Then
                ' Récupérer les IDs des lignes existantes de l'entrée de grand livre vont être effacés avant de mettre à jour
                Dim existingLineIds As List(Of Long) = Await GetExistingLedgerEntryLinesAsync(cashData.PennylaneEntryId)

                ' Créer un request en json complétant la case delete avec les lignes existante (écrasement systématique des lignes)
                Dim deleteJson As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
                ' The PUT body pairs "create", holding every new line, with "delete", holding
                ' every old line id, so the entry is rewritten in full. Example: 3 old ids, 6 new
                ' lines.
                Dim createJson As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))

                ' Conditionnally add lines to DELETE
                If Not existingLineIds Is Nothing AndAlso existingLineIds.Count > 0 Then
                    For Each id As Long In existingLineIds
                        Dim delObj As New Dictionary(Of String, Object)
                        delObj.Add("id", id)
                        deleteJson.Add(delObj)
                    Next
                End If
                ' Add the data lines
                For Each line In ledgerEntryLines
                    Dim add As New Dictionary(Of String, Object)
                    add.Add("debit", line.Debit)
                    add.Add("credit", line.Credit)
                    add.Add("ledger_account_id", line.LedgerAccountId)
                    createJson.Add(add)
                Next
                ' Create lines object
                Dim lines As New Dictionary(Of String, Object)
                lines.Add("create", createJson)
                lines.Add("delete", deleteJson)
                'Create root
                Dim els As New Dictionary(Of String, Object)
                ' Date and label both use yyyy-MM-dd, so the label matches the entry date.
                els.Add("date", cashData.CaisseDate.ToString("yyyy-MM-dd"))
                els.Add("label", $"Caisse – {cashData.MagName} – {cashData.CaisseDate:yyyy-MM-dd}")
                els.Add("journal_id", JournalId)
                els.Add("ledger_entry_lines", lines)

                Dim content = New StringContent(JsonConvert.SerializeObject(els), Encoding.UTF8, "application/json")

                Dim url = $"ledger_entries/{cashData.PennylaneEntryId}"

                response = Await _httpClient.PutAsync(url, content)
            Else
                ' The POST serializes the typed request, carrying the same dot-formatted lines as
                ' the PUT body.
                Dim request = New LedgerEntryRequest With {
                    .LedgerDate = cashData.CaisseDate.ToString("yyyy-MM-dd"),
                    .Label = $"Caisse – {cashData.MagName} – {cashData.CaisseDate:yyyy-MM-dd}",
                    .JournalId = JournalId,
                    .LedgerEntryLines = ledgerEntryLines
                }

                Dim content = New StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json")

                Dim url = "ledger_entries"

                response = Await _httpClient.PostAsync(url, content)
            End If

            Dim responseContent = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                ' A missing body or id yields an empty LedgerEntryId, even on success.
                Dim ledgerEntryResponse = JsonConvert.DeserializeObject(Of LedgerEntryResponse)(responseContent)
                Return New PennylaneResponse With {
                    .Success = True,
                    .StatusCode = response.StatusCode,
                    .Message = If(Not String.IsNullOrEmpty(cashData.PennylaneEntryId),
                        "Entrée de grand livre mise à jour avec succès",
                        "Entrée de grand livre créée avec succès"),
                    .LedgerEntryId = If(ledgerEntryResponse?.Id, "")
                }
            Else
                ' A non-success status is returned with Success = False rather than thrown, so
                ' callers must test Success.
                Dim errorMessage = GetErrorMessage(response.StatusCode, responseContent)
                Return New PennylaneResponse With {
                    .Success = False,
                    .StatusCode = response.StatusCode,
                    .Message = errorMessage,
                    .LedgerEntryId = "",
                    .ErrorDetails = responseContent
                }
            End If

        Catch ex As TaskCanceledException
            ' HttpClient reports a timeout as TaskCanceledException.
            Throw New PennylaneApiException("Délai d'attente de la requête à l'API Pennylane", ex)
        Catch ex As JsonReaderException
            Throw New PennylaneApiException($"Erreur lors de l'analyse de la réponse de l'API Pennylane : {ex.Message}", ex)
        Catch ex As JsonSerializationException
            Throw New PennylaneApiException($"Erreur de sérialisation/désérialisation JSON : {ex.Message}", ex)
        Catch ex As WebException
            Throw New PennylaneApiException($"Erreur réseau lors de la connexion à l'API Pennylane : {ex.Message}", ex)
        Catch ex As ArgumentException
            ' Rethrown as is so configuration and data errors keep their type and stack.
            Throw
        Catch ex As Exception
            ' HttpRequestException is matched by type name; anything else gets the generic
            ' publishing message.
            If ex.GetType().Name = "HttpRequestException" Then
                Throw New PennylaneApiException($"Erreur réseau lors de la connexion à l'API Pennylane : {ex.Message}", ex)
            Else
                Throw New PennylaneApiException($"Erreur lors de la publication de l'entrée de grand livre à Pennylane : {ex.Message}", ex)
            End If
        End Try
    End Function

    ''' <summary>
    '''Recherche les lignes d'entrée de grand livre existantes depuis Pennylane.
    ''' </summary>
    Private Async Function GetExistingLedgerEntryLinesAsync(entryId As String) As Task(Of List(Of Long))
        ' Any failure, HTTP or parsing, throws, so an update never adds its new lines beside old
        ' lines it could not delete. Only the items of this single response are collected; no
        ' further page is requested.
        Try
            Dim url As String = $"ledger_entries/{entryId}/ledger_entry_lines"
            Dim response = Await _httpClient.GetAsync(url)

            If response.IsSuccessStatusCode Then
                Dim responseContent = Await response.Content.ReadAsStringAsync()
                Dim linesResponse = JsonConvert.DeserializeObject(Of PaginatedLedgerEntryLinesResponse)(responseContent)

                ' Extract IDs from the response
                Dim lineIds As New List(Of Long)
                If linesResponse IsNot Nothing AndAlso linesResponse.Items IsNot Nothing Then
                    For Each line As LedgerEntryLineItem In linesResponse.Items
                        lineIds.Add(line.Id)
                    Next
                End If
                Return lineIds
            Else
                Throw New Exception(GetErrorMessage(response.StatusCode, Await response.Content.ReadAsStringAsync()))
            End If
        Catch ex As Exception
            Throw New PennylaneApiException($"Impossible de lire les lignes existantes de l'entrée {entryId} : {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' This never throws. The result string starts with ✓ on success and ✗ otherwise, with the
    ''' status code and body or the exception message.
    ''' </summary>
    Public Async Function TestConnectionAsync() As Task(Of String)
        Try
            ' Test simple connection with company information
            Dim response = Await _httpClient.GetAsync("me")
            Dim responseContent = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                Return "✓ Connexion réussie à l'API Pennylane"
            Else
                Return $"✗ Erreur de connexion (HTTP {CInt(response.StatusCode)}): {responseContent}"
            End If

        Catch ex As Exception
            Return $"✗ Erreur lors de la connexion : {ex.Message}"
        End Try
    End Function



End Class
