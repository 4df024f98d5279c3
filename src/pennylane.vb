Imports System.Windows.Forms
Imports Syvoza.slBase
Imports Syvoza.slCaisse
Imports Syvoza.slCommun
Imports Syvoza.slConnect
Imports Syvoza.slTools

''' <summary>
''' Sends one or more cash-register sessions to Pennylane for one shop (idMag) and records each
''' session's sync status. It holds no unmanaged resources, so Dispose only sets a flag.
''' </summary>
Public Class Pennylane
    Implements IDisposable

    ' Champs privés
    Private idMag As Integer
    Private _disposed As Boolean = False

    ' Constructeur
    Public Sub New(idMag As Integer)
        Me.idMag = idMag
    End Sub

    ' Méthode pour configurer les mappages de comptes
    Private Sub ConfigureClientMappings(client As PennylaneApiClient)
        Try
            ' Configurer l'ID du journal
            client.JournalId = def.gConfig.JournalId

            ' Configurer les comptes de revenu
            client.RevenueAccounts.Add("20", def.gConfig.RevenueAccount20)

            ' Configurer les comptes TVA
            client.VatAccounts.Add("20", def.gConfig.VATAccount20)

            ' Configurer les comptes de trésorerie pour les méthodes de paiement
            client.PaymentAccounts.Add("especes", def.gConfig.PaymentCashAccount)
            client.PaymentAccounts.Add("carte", def.gConfig.PaymentCardAccount)
            client.PaymentAccounts.Add("cheque", def.gConfig.PaymentCheckAccount)

            ' Configurer les comptes pour les transactions diverses (758/658 pour simplicité de gestion)
            client.MiscellaneousIncomeAccountId = def.gConfig.MiscIncomeAccount
            client.MiscellaneousExpenseAccountId = def.gConfig.MiscExpenseAccount

        Catch ex As Exception
            ' Any failure while reading the configuration is rethrown as an ArgumentException.
            ' This puts mapping problems on the same configuration-error path as failed
            ' validation.
            Throw New ArgumentException($"Erreur lors de la configuration des mappages du client Pennylane : {ex.Message}", ex)
        End Try
    End Sub

    ' Méthodes privées pour chaque type d'erreur
    Private Sub ValidateClientConfiguration(client As PennylaneApiClient)
        ' All problems are collected before throwing, so the user sees every missing setting
        ' at once. For example: "Erreurs de configuration Pennylane : L'ID du journal n'est
        ' pas configuré; Aucun compte TVA configuré".
        Dim errors As New List(Of String)()

        If String.IsNullOrEmpty(client.JournalId) Then
            errors.Add("L'ID du journal n'est pas configuré")
        End If

        ' Only the "20" VAT rate is mapped, so each of these counts is either 0 or 1.
        If client.RevenueAccounts.Count = 0 Then
            errors.Add("Aucun compte de revenu configuré")
        End If

        If client.VatAccounts.Count = 0 Then
            errors.Add("Aucun compte TVA configuré")
        End If

        If client.PaymentAccounts.Count = 0 Then
            errors.Add("Aucun compte de paiement configuré")
        End If

        If String.IsNullOrEmpty(client.MiscellaneousIncomeAccountId) Then
            errors.Add("Le compte de revenu divers (758) n'est pas configuré")
        End If

        If String.IsNullOrEmpty(client.MiscellaneousExpenseAccountId) Then
            errors.Add("Le compte de dépense divers (658) n'est pas configuré")
        End If

        If errors.Count > 0 Then
            Throw New ArgumentException($"Erreurs de configuration Pennylane : {String.Join("; ", errors)}")
        End If
    End Sub

    Private Sub HandleSaveSuccess(response As PennylaneResponse, caisseId As Integer)
        LogInfo($"La caisse {caisseId} a été posté avec succès à Pennylane. ID de l'entrée : {response.LedgerEntryId}")
        UpdateCaisseStatus(caisseId, "Synchronisé", response.LedgerEntryId)
    End Sub

    Private Sub HandleSaveError(response As PennylaneResponse, caisseId As Integer)
        Dim message As String = $"Échec de l'envoi de la caisse {caisseId} à Pennylane. Statut : {response.StatusCode}. Message : {response.Message}"
        LogError(message, response.ErrorDetails)

        ' Traitement spécifique en fonction du code de statut
        Select Case response.StatusCode
            Case System.Net.HttpStatusCode.Unauthorized    ' 401
                LogError("Authentification échouée. Le jeton peut être expiré ou invalide.")
                UpdateCaisseStatusWithError(caisseId, "Erreur_Authentification", "Jeton API invalide ou expiré")

            Case System.Net.HttpStatusCode.Forbidden       ' 403
                LogError("Accès interdit. Vérifiez les portées API et le contexte d'entreprise.")
                UpdateCaisseStatusWithError(caisseId, "Erreur_Acces", "Accès interdit - portées manquantes")

            ' .NET Framework 4.8's HttpStatusCode has no named member for 422 or 429, so the
            ' raw numbers are cast.
            Case CType(422, System.Net.HttpStatusCode) ' 422
                LogError($"Erreur de validation : {response.ErrorDetails}")
                UpdateCaisseStatusWithError(caisseId, "Erreur_Validation", response.ErrorDetails)
            ' Rate limits (429), server errors (500/503) and timeouts all share the status
            ' "EnAttenteDeTentative". Authentication, access and validation errors each get a
            ' status of their own.
            Case CType(429, System.Net.HttpStatusCode)  ' 429
                LogError("Limite de débit dépassée. Nouvelle tentative ultérieurement.")
                UpdateCaisseStatusWithError(caisseId, "EnAttenteDeTentative", "Limite de débit dépassée")
            Case System.Net.HttpStatusCode.InternalServerError, System.Net.HttpStatusCode.ServiceUnavailable   ' 500, 503
                LogError("Erreur du serveur Pennylane. Nouvelle tentative ultérieurement.")
                UpdateCaisseStatusWithError(caisseId, "EnAttenteDeTentative", "Erreur serveur Pennylane")

            Case Else
                UpdateCaisseStatusWithError(caisseId, "Erreur", response.ErrorDetails)
        End Select

        ' The user is alerted only after the status has been recorded, whatever the status
        ' code.
        SyvozaMessage.Show(message, "Erreur Pennylane", SyvozaMessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    Private Sub HandlePennylaneApiException(ex As PennylaneApiException, caisseId As Integer)
        LogError($"Exception API Pennylane pour la caisse {caisseId} : {ex.Message}", ex.ToString())
        UpdateCaisseStatusWithError(caisseId, "Erreur_API", ex.Message)
        MessageBox.Show($"Erreur lors de l'envoi de la caisse {caisseId} à Pennylane :{vbCrLf}{ex.Message}",
                      "Erreur d'intégration Pennylane", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub HandleConfigurationError(ex As ArgumentException, caisseId As Integer)
        LogError($"Erreur de configuration pour la caisse {caisseId} : {ex.Message}", ex.ToString())
        UpdateCaisseStatusWithError(caisseId, "Erreur_Configuration", ex.Message)
        MessageBox.Show($"Erreur de configuration :{vbCrLf}{ex.Message}{vbCrLf}{vbCrLf}Veuillez vérifier vos paramètres Pennylane.",
                      "Erreur de configuration", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub HandleNetworkError(ex As Exception, caisseId As Integer)
        LogError($"Erreur réseau pour la caisse {caisseId} : {ex.Message}", ex.ToString())
        UpdateCaisseStatusWithError(caisseId, "Erreur_Reseau", ex.Message)

        ' HttpRequestException often carries the actual socket or DNS cause in InnerException,
        ' so its message is logged separately.
        If ex.InnerException IsNot Nothing Then
            LogError($"Exception interne : {ex.InnerException.Message}")
        End If

        MessageBox.Show($"Erreur réseau lors de la connexion à Pennylane :{vbCrLf}{ex.Message}{vbCrLf}{vbCrLf}Veuillez vérifier votre connexion Internet.",
                      "Erreur réseau", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub HandleTimeoutError(ex As TaskCanceledException, caisseId As Integer)
        LogError($"Erreur de délai d'attente pour la caisse {caisseId} : Délai d'attente dépassé", ex.ToString())
        UpdateCaisseStatusWithError(caisseId, "EnAttenteDeTentative", "Délai d'attente de la requête")
        MessageBox.Show($"La requête à Pennylane a expiré pour la caisse {caisseId}.{vbCrLf}" &
                      "la caisse sera traité à nouveau ultérieurement.",
                      "Délai d'attente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub HandleUnexpectedError(ex As Exception, caisseId As Integer)
        LogError($"Erreur pour la caisse {caisseId} : {ex.Message}", ex.ToString())
        UpdateCaisseStatusWithError(caisseId, "Erreur_Inattendue", ex.Message)
        MessageBox.Show($"Une erreur s'est produite lors du traitement de la caisse {caisseId} :{vbCrLf}{ex.Message}",
                      "Erreur inattendue", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ' Méthode pour déterminer si l'erreur est récupérable par une nouvelle tentative
    Private Function IsRetryableError(ex As Exception) As Boolean
        ' Déterminer si l'exception indique un problème temporaire
        If TypeOf ex Is System.Net.Http.HttpRequestException OrElse
           TypeOf ex Is System.Net.WebException Then
            ' Network, timeout and API exceptions count as retryable. ArgumentException and
            ' any other type do not.
            Return True ' Erreurs réseau sont récupérables
        End If

        If TypeOf ex Is TaskCanceledException Then
            Return True ' Délai d'attente est récupérable
        End If

        ' Pour les exceptions API, assumer une nouvelle tentative par défaut
        If TypeOf ex Is PennylaneApiException Then
            Return True
        End If

        ' Exceptions de validation et de configuration ne sont pas récupérables
        If TypeOf ex Is ArgumentException Then
            Return False
        End If

        ' Le défaut est de ne pas réessayer
        Return False
    End Function

    ' Méthodes utilitaires de journalisation
    Private Sub LogInfo(message As String)
        Syvoza.slCommun.Utils.LogOperation(idMag, $"[INFO] {message}", 0, 0, TypeOperation.pennylane, TypeCaisse.Inconnu, False, False)
    End Sub

    Private Sub LogError(message As String, Optional details As String = "")
        Dim fullMessage As String = $"[ERREUR] {message}"
        ' Details go on a second line only when present, so an error with no details is logged
        ' as a single line.
        If Not String.IsNullOrEmpty(details) Then
            fullMessage &= $"{vbCrLf}[DÉTAILS] {details}"
        End If
        Syvoza.slCommun.Utils.LogOperation(idMag, fullMessage, 0, 0, TypeOperation.pennylane, TypeCaisse.Inconnu, False, False)

    End Sub

    ' Méthodes utilitaires pour la base de données
    Private Sub UpdateCaisseStatus(caisseId As Integer, status As String, ledgerEntryId As String)
        UpdateCaisseStatusInternal(caisseId, status, ledgerEntryId, "")
    End Sub

    Private Sub UpdateCaisseStatusWithError(caisseId As Integer, status As String, errorMessage As String)
        UpdateCaisseStatusInternal(caisseId, status, "", errorMessage)
    End Sub

    Private Sub UpdateCaisseStatusInternal(caisseId As Integer, status As String, ledgerEntryId As String, errorMessage As String)
        Dim c As CaissePennylane
        Try
            Using dc As New dcCaisseDataContext(defs.gDBConfigMgr.cxString)

                ' This is an upsert keyed on IdCaisse. The first status for a session inserts
                ' a row, and later statuses update it.
                c = dc.CaissePennylane.FirstOrDefault(Function(x) x.IdCaisse = caisseId)
                If c IsNot Nothing Then
                    c.Status = status
                    c.UpdateDate = DateTime.Now
                    ' Len of an empty string or Nothing is 0, which converts to False, so an
                    ' empty value leaves the stored field unchanged. An error update keeps an
                    ' earlier PennylaneEntryId, and a success keeps an earlier ErrorMessage. A
                    ' newly inserted row takes both values as given.
                    If (Len(ledgerEntryId)) Then c.PennylaneEntryId = ledgerEntryId
                    If (Len(errorMessage)) Then c.ErrorMessage = errorMessage
                Else
                    c = New CaissePennylane() With
                    {
                        .IdCaisse = caisseId,
                        .Status = status,
                        .PennylaneEntryId = ledgerEntryId,
                        .ErrorMessage = errorMessage,
                        .UpdateDate = DateTime.Now
                    }
                    dc.CaissePennylane.InsertOnSubmit(c)
                End If

                dc.SubmitChanges()
            End Using
        Catch ex As Exception
            ' A failed status write is shown to the user but not rethrown, so it never changes
            ' the outcome of the send.
            SyvozaMessage.Show("[extPennylane Erreur] Impossible de mettre à jour le statut de la caisse " & caisseId & " : " & ex.Message, "Mise à jour du statut de la caisse", SyvozaMessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try
    End Sub

    ' Implémentation IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls no-ops.
        If Not _disposed Then
            If disposing Then
                ' Libérer les ressources managées ici
            End If

            ' Libérer les ressources non managées ici

            _disposed = True
        End If
    End Sub

    ' Méthode pour traiter plusieurs caisses en une fois (batch processing)
    Public Async Function ProcessMultipleCaissesAsync(caisseIds As List(Of Integer)) As Task
        ' When caisseIds is empty, only the start and summary lines are logged, and no retry
        ' pass runs.
        Dim successCount = 0
        Dim errorCount = 0
        Dim retryQueue As New List(Of Integer)

        ' Configuration initiale 
        LogInfo($"Démarrage du traitement par lot pour {caisseIds.Count} caisses.")

        ' Pour chaque caisse dans la liste
        For Each caisseId In caisseIds
            ' The 100 ms pause follows only a call that returned without throwing. A failed
            ' session goes straight to the next one.
            Try
                ' Traiter individuellement avec un court délai entre les caisses
                ' pour éviter la limitation de débit de l'API
                Await ProcessSaveCaisseToPennylaneAsync(caisseId)
                successCount += 1

                ' Attendre un court moment entre les requêtes pour éviter de surcharger l'API
                Await Task.Delay(100)
            Catch ex As Exception
                errorCount += 1

                ' Vérifier si c'est une erreur récupérable pour nouvelle tentative plus tard
                If IsRetryableError(ex) Then
                    retryQueue.Add(caisseId)
                    LogInfo($"La caisse {caisseId} a été ajoutée à la liste de nouvelles tentatives")
                Else
                    LogError($"La caisse {caisseId} a échoué avec une erreur non récupérable : {ex.Message}")
                End If
            End Try
        Next

        ' Résumé du traitement
        LogInfo($"Traitement par lot terminé. Succès : {successCount}, Erreurs : {errorCount}, Nouvelles tentatives nécessaires : {retryQueue.Count}")

        ' Nouvelle tentative pour les caisses en échec si nécessaire
        If retryQueue.Count > 0 Then
            LogInfo($"Tentative de {retryQueue.Count} caisses après délai...")

            ' Attendre un délai plus long avant de réessayer
            Await Task.Delay(5000)  ' 5 secondes de délai avant nouvelle tentative

            ' Each queued session gets exactly one more attempt, 5 seconds after the first
            ' pass. The 200 ms pause follows every attempt, whether it succeeds or fails.
            For Each caisseId In retryQueue
                Try
                    Await ProcessSaveCaisseToPennylaneAsync(caisseId)
                    successCount += 1
                    ' A success on retry moves one session from errors to successes, so the
                    ' final errorCount is the number of sessions still failing. For example,
                    ' with 10 sessions, 3 failures and 2 successful retries, the summary reads
                    ' 9 successes and 1 error.
                    errorCount -= 1
                Catch ex As Exception
                    ' L'erreur a déjà été enregistrée dans ProcessSaveCaisseToPennylaneAsync
                    LogError($"La nouvelle tentative a échoué pour la caisse {caisseId} : {ex.Message}")
                End Try

                ' Court délai entre les nouvelles tentatives
                Await Task.Delay(200)
            Next

            ' Résumé après nouvelle tentative
            LogInfo($"Traitement des nouvelles tentatives terminé. Total des succès : {successCount}, Total des erreurs : {errorCount}")
        End If
    End Function

    Public Async Function ProcessSaveCaisseToPennylaneAsync(caisseId As Integer) As Task
        Dim client As PennylaneApiClient = Nothing
        Dim response As PennylaneResponse = Nothing

        ' A new client is built and configured for every session, so the mappings are added to
        ' an empty client each time.
        Try
            ' Créer le client Pennylane API
            client = New PennylaneApiClient()

            ' Configurer les mappages du client (IDs de compte, IDs de journaux, etc.)
            ConfigureClientMappings(client)

            ' Valider la configuration avant de procéder
            ValidateClientConfiguration(client)

            ' Saisir la caisse vers Pennylane
            response = Await client.SaveCaisseAsync(caisseId)

            ' Traiter la réponse
            If response.Success Then
                HandleSaveSuccess(response, caisseId)
            Else
                HandleSaveError(response, caisseId)
            End If

        Catch ex As PennylaneApiException
            ' Catch order matters: the specific exception types must come before Exception.
            ' Each handler logs the error, records a status and shows a message, then the
            ' exception goes on to the caller, so a batch counts the failure. Exceptions
            ' raised inside the handlers themselves are not caught here.
            HandlePennylaneApiException(ex, caisseId)
            Throw
        Catch ex As ArgumentException
            HandleConfigurationError(ex, caisseId)
            Throw
        Catch ex As System.Net.Http.HttpRequestException
            HandleNetworkError(ex, caisseId)
            Throw
        Catch ex As System.Net.WebException
            HandleNetworkError(ex, caisseId)
            Throw
        Catch ex As TaskCanceledException
            HandleTimeoutError(ex, caisseId)
            Throw
        Catch ex As Exception
            HandleUnexpectedError(ex, caisseId)
            Throw
        Finally
            ' The client is Nothing if its constructor threw, hence the null-conditional call.
            client?.Dispose()
        End Try

        ' An unsuccessful response has been recorded and shown above; the caller still learns
        ' that the send failed.
        If Not response.Success Then Throw New PennylaneApiException(response.Message)
    End Function

End Class
