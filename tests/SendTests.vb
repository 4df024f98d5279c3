Imports Newtonsoft.Json.Linq
Imports Syvoza.slConnect

''' <summary>
''' Tests sending a till's day statistics as a ledger entry to a local fake API server, then
''' checking the recorded sync status, the posted lines, the titles of the windows shown to the user
''' and the operations log. Each test instance gets its own free port, fake server and temporary
''' folder holding the database, and writes the module's configuration before starting the module.
''' Dispose stops the server and removes both the configuration and the folder. AddTill seeds shop,
''' till and statistics rows, Status reads what the module recorded, and Lines flattens an entry for
''' comparison.
''' </summary>
Public Class SendTests
    Implements IDisposable

    Private Const Mag As Integer = 7
    ''' <summary>
    ''' Chosen once per instance, before the server and the configuration's ApiBaseUrl both use it.
    ''' </summary>
    Private ReadOnly _port As Integer = FreePort()
    Private ReadOnly _api As New PennylaneApi.ApiServer(_port, "<API_TOKEN>")
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(_folder)
        ' Log reads operations.log from this same per-test folder.
        defs.gDBConfigMgr.DatabaseFile = Path.Combine(_folder, "caisse.db")
        ' Started before StartModule, because the configuration written next points the module at
        ' this server.
        _api.Start()
        ' These accounts are the ones the expected entry lines name, e.g. 7062 for revenue and 530
        ' for cash.
        StartModule($"{{""JournalId"": ""12"", ""RevenueAccount20"": ""7062"", ""VATAccount20"": ""44571009"",
            ""PaymentCashAccount"": ""530"", ""PaymentCardAccount"": ""511501"", ""PaymentCheckAccount"": ""5112"",
            ""MiscIncomeAccount"": ""758"", ""MiscExpenseAccount"": ""658"", ""ApiBaseUrl"": ""{ApiBaseUrl(_port)}""}}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _api.Stop()
        File.Delete(ConfigFile)
        Directory.Delete(_folder, True)
    End Sub

    ' A till on its own day (2026-12-01 plus its id), with that day's statistics unless told otherwise:
    ' sales 100.00 net and 20.00 VAT, paid in cash (50.00 unless told otherwise), 60.00 by card and 10.00 by cheque.
    Private Shared Sub AddTill(id As Integer, Optional closed As Boolean = True, Optional cash As Decimal = 50D,
                               Optional withStats As Boolean = True, Optional idMag As Integer = Mag)
        ' id Mod 1000 keeps each test's tills on distinct days: till 1 falls on 2026-12-02, and
        ' till 35229 on 2027-07-18.
        Dim day = New Date(2026, 12, 1).AddDays(id Mod 1000)
        Using dc As New dcCaisseDataContext(defs.gDBConfigMgr.cxString)
            ' OR IGNORE lets several tills of one shop share a single shop row.
            dc.ExecuteCommand("INSERT OR IGNORE INTO dbo.FournMag (id, raison_sociale) VALUES ({0}, {1})", idMag, "Boutique Centre")
            dc.ExecuteCommand("INSERT INTO dbo.Caisse (id, closed, idMag, date) VALUES ({0}, {1}, {2}, {3})", id, closed, idMag, day)
            If withStats Then
                ' Credits total 100 + 20 = 120 and debits cash + 60 + 10, so the default cash of
                ' 50 balances the entry exactly.
                dc.ExecuteCommand("INSERT INTO dbo.StatMag (idmag, date, totVenteHT, montantTVA1, especes, carte, cheque) VALUES ({0}, {1}, 100, 20, {2}, 60, 10)", idMag, day, cash)
            End If
        End Using
    End Sub

    Private Shared Function Status(id As Integer) As CaissePennylane
        Using dc As New dcCaisseDataContext(defs.gDBConfigMgr.cxString)
            ' Nothing until the module has recorded an outcome for the till, which is what the
            ' WaitFor calls poll for.
            Return dc.CaissePennylane.FirstOrDefault(Function(c) c.IdCaisse = id)
        End Using
    End Function

    ' The entry's lines as "account debit credit".
    Private Function Lines(entryId As String) As String()
        Return _api.Entry(entryId)("ledger_entry_lines").Select(Function(l) $"{l("ledger_account")("id")} {l("debit")} {l("credit")}").ToArray()
    End Function

    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(_folder, "operations.log"))
    End Function

    <Fact>
    Public Async Function DayValidationPostsABalancedEntryAndAResendReplacesItsLines() As Task
        AddTill(1)
        Dim windows = Await Answering(Async Function()
                                          ' The host's handler returns without being awaited, so
                                          ' completion is detected by polling the status row.
                                          Syvoza.slCaisse.Defs.SendCaisseStatsHandler(1, Mag)
                                          Await WaitFor(Function() Status(1) IsNot Nothing)
                                      End Function)

        Assert.Empty(windows)
        Dim first = Status(1)
        Assert.Equal("Synchronisé", first.Status)
        Dim entry = _api.Entry(first.PennylaneEntryId)
        Assert.Equal("2026-12-02", CStr(entry("date")))
        Assert.Equal("Caisse – Boutique Centre – 2026-12-02", CStr(entry("label")))
        ' Revenue and VAT are credited and the three payments debited, in this order, 120.00 on
        ' each side.
        Dim expected = {"7062 0.00 100.00", "44571009 0.00 20.00", "530 50.00 0.00", "511501 60.00 0.00", "5112 10.00 0.00"}
        Assert.Equal(expected, Lines(first.PennylaneEntryId))
        Assert.Contains($"[INFO] La caisse 1 a été posté avec succès à Pennylane. ID de l'entrée : {first.PennylaneEntryId}", Log())

        ' Kept so the resend can be checked to have replaced the lines, not only to have matched
        ' them.
        Dim firstLineIds = entry("ledger_entry_lines").Select(Function(l) CLng(l("id"))).ToList()
        Await frmDetail.SendCaisseToPennylaneAsync(1, Mag)

        Dim second = Status(1)
        Assert.Equal("Synchronisé", second.Status)
        Assert.Equal(first.PennylaneEntryId, second.PennylaneEntryId)
        ' A resend keeps the same entry ID but must advance the update date.
        Assert.True(second.UpdateDate > first.UpdateDate)
        Assert.Equal(expected, Lines(first.PennylaneEntryId))
        ' Same content but none of the old line IDs: the previous lines were removed and new ones
        ' added.
        Assert.Empty(_api.Entry(first.PennylaneEntryId)("ledger_entry_lines").Where(Function(l) firstLineIds.Contains(CLng(l("id")))))

        ' When the old lines can't be read (the sandbox token is refused), the update stops there.
        def.gUseSandBox = True
        Assert.Equal({"Erreur inattendue"}, Await Answering(Function() frmDetail.SendCaisseToPennylaneAsync(1, Mag)))
        Assert.Equal("Erreur_Inattendue", Status(1).Status)
        Assert.Contains("Impossible de lire les lignes existantes", Status(1).ErrorMessage)
    End Function

    <Fact>
    Public Async Function AnyGapGoesToTheMiscellaneousAccounts() As Task
        ' Cash 50.01 gives debits of 120.01 against credits of 120.00; cash 49.50 gives debits of
        ' 119.50.
        AddTill(2, cash:=50.01D)
        AddTill(3, cash:=49.5D)
        Assert.Empty(Await Answering(Async Function()
                                         Await frmDetail.SendCaisseToPennylaneAsync(2, Mag)
                                         Await frmDetail.SendCaisseToPennylaneAsync(3, Mag)
                                     End Function))

        ' The 0.01 surplus is credited to the income account and the 0.50 shortfall debited to the
        ' expense account, each as the entry's last line.
        Assert.Equal("758 0.00 0.01", Lines(Status(2).PennylaneEntryId).Last())
        Assert.Equal("658 0.50 0.00", Lines(Status(3).PennylaneEntryId).Last())
    End Function

    <Fact>
    Public Async Function EachFailureRecordsItsOwnStatusAndTellsTheUser() As Task
        AddTill(4, closed:=False)
        AddTill(5, withStats:=False)
        AddTill(6)
        AddTill(7)
        ' Each send returns the titles of the windows it showed, so every failure is checked for
        ' exactly one message.
        Dim send = Function(id As Integer) Answering(Function() frmDetail.SendCaisseToPennylaneAsync(id, Mag))

        ' Till 4 is still open, so it fails before anything reaches the server.
        Assert.Equal({"Erreur inattendue"}, Await send(4))
        Assert.Equal("Erreur_Inattendue", Status(4).Status)
        Assert.Contains("Caisse non clôturée", Status(4).ErrorMessage)

        Assert.Equal({"Erreur inattendue"}, Await send(5))
        Assert.Contains("Statistiques non validees", Status(5).ErrorMessage)

        ' An empty revenue account passes the configuration check, and the API refuses the entry.
        def.gConfig.RevenueAccount20 = ""
        Assert.Equal({"Erreur Pennylane"}, Await send(6))
        Assert.Equal("Erreur_Validation", Status(6).Status)
        Assert.Contains("ledger_account_id est requis", Status(6).ErrorMessage)
        def.gConfig.RevenueAccount20 = "7062"

        def.gConfig.JournalId = ""
        ' An empty journal ID is caught by the configuration check and gets its own status and
        ' window title.
        Assert.Equal({"Erreur de configuration"}, Await send(7))
        Assert.Equal("Erreur_Configuration", Status(7).Status)
        Assert.Contains("L'ID du journal n'est pas configuré", Status(7).ErrorMessage)
        Assert.Contains("[ERREUR] Erreur de configuration pour la caisse 7", Log())
        def.gConfig.JournalId = "12"

        def.gUseSandBox = True
        Assert.Equal({"Erreur Pennylane"}, Await send(7))
        ' The refused token is recorded as an authentication error, not as a general one.
        Assert.Equal("Erreur_Authentification", Status(7).Status)
        def.gUseSandBox = False

        ' With nothing listening on the port, the send fails with a network error.
        _api.Stop()
        Assert.Equal({"Erreur inattendue"}, Await send(7))
        Assert.Equal("Erreur_Inattendue", Status(7).Status)
        Assert.Contains("Erreur réseau", Status(7).ErrorMessage)
    End Function

    <Fact>
    Public Async Function ABatchSendsEachTillAndLogsItsSummary() As Task
        AddTill(8)
        AddTill(9)
        AddTill(10, closed:=False)
        ' Till 10 is open, so of the three only it fails and shows one window.
        Assert.Equal({"Erreur inattendue"}, Await Answering(Function() New Pennylane(Mag).ProcessMultipleCaissesAsync(New List(Of Integer) From {8, 9, 10})))

        Assert.Equal({"Synchronisé", "Synchronisé"}, {Status(8).Status, Status(9).Status})
        Assert.Contains("Traitement par lot terminé. Succès : 2, Erreurs : 1, Nouvelles tentatives nécessaires : 0", Log())

        ' A refused entry (the sandbox token) is an error, and is tried once more.
        AddTill(11)
        def.gUseSandBox = True
        ' Two identical windows because the refused entry is tried a second time.
        Assert.Equal({"Erreur Pennylane", "Erreur Pennylane"}, Await Answering(Function() New Pennylane(Mag).ProcessMultipleCaissesAsync(New List(Of Integer) From {11})))
        Assert.Contains("Traitement par lot terminé. Succès : 0, Erreurs : 1, Nouvelles tentatives nécessaires : 1", Log())
        Assert.Contains("Total des succès : 0, Total des erreurs : 1", Log())
    End Function

    <Fact>
    Public Async Function SendCaisseSendsTill35229OfShop125() As Task
        AddTill(35229, idMag:=125)
        ' The till and shop are fixed here, and the call returns before the send finishes.
        frmDetail.SendCaisse()
        Await WaitFor(Function() Status(35229) IsNot Nothing)

        Assert.Equal("Synchronisé", Status(35229).Status)
    End Function
End Class
