''' <summary>
''' Opens the options dialog through frmDetail.Configuration, edits it from the Answering callback,
''' and checks what ReadConfig then loads back from the settings file. Each test starts from journal
''' VT, revenue account 7062 and sandbox on, and Dispose deletes the file.
''' </summary>
Public Class ConfigurationTests
    Implements IDisposable

    Public Sub New()
        StartModule("{""JournalId"": ""VT"", ""RevenueAccount20"": ""7062"", ""UseSandBox"": true}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(ConfigFile)
    End Sub

    ''' <summary>
    ''' Searches nested controls too, and Single throws unless exactly one control bears the name,
    ''' so a renamed or doubled field fails the test here.
    ''' </summary>
    Private Shared Function Field(form As Form, name As String) As Control
        Return form.Controls.Find(name, True).Single()
    End Function

    Private Shared Function Configuration() As Task
        frmDetail.Configuration()
        Return Task.CompletedTask
    End Function

    <Fact>
    Public Async Function OkShowsTheSavedValuesAndSavesTheNewOnes() As Task
        Dim journal = ""
        Dim windows = Await Answering(AddressOf Configuration, Sub(f)
                                                                  journal = Field(f, "tbCompteJournal").Text
                                                                  Field(f, "tbCompteTVA20").Text = "44571009"
                                                                  Field(f, "tbCompteMiscExpense").Text = "658"
                                                                  CType(f.AcceptButton, Button).PerformClick()
                                                              End Sub)

        Assert.Equal({"Options (Mode SandBox)"}, windows)
        Assert.Equal("VT", journal)
        ' Cleared so the values below come from the file that ReadConfig reads back, not from the
        ' object the dialog edited.
        def.gConfig = Nothing
        ConfigurationManager.ReadConfig()
        Assert.Equal({"VT", "7062", "44571009", "658"}, {def.gConfig.JournalId, def.gConfig.RevenueAccount20, def.gConfig.VATAccount20, def.gConfig.MiscExpenseAccount})
        Assert.True(def.gUseSandBox)
    End Function

    <Fact>
    Public Async Function CancelSavesNothing() As Task
        Dim before = File.ReadAllText(ConfigFile)
        Await Answering(AddressOf Configuration, Sub(f)
                                                     Field(f, "tbCompteJournal").Text = "changed"
                                                     CType(f.CancelButton, Button).PerformClick()
                                                 End Sub)

        ' Compared as text, so the file must not be rewritten with the edited journal.
        Assert.Equal(before, File.ReadAllText(ConfigFile))
        ' Nor may Cancel copy the edited box into the settings held in memory.
        Assert.Equal("VT", def.gConfig.JournalId)
    End Function
End Class
