' Shows the journal and account settings held in the shared def.gConfig in a form, and on OK
' copies the edited values back into def.gConfig before calling ConfigurationManager.WriteConfig.
Imports Syvoza.slCaisse

Public Class frmOptions

    Private Sub frmOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The mode suffix is appended to the title set at design time, so the caption shows
        ' whether def.gUseSandBox is on.
        If def.gUseSandBox Then
            Me.Text &= " (Mode SandBox)"
        Else
            Me.Text &= " (Mode Production)"
        End If

        tbCompteJournal.Text = def.gConfig.JournalId
        tbCompteRevenu20.Text = def.gConfig.RevenueAccount20
        tbCompteTVA20.Text = def.gConfig.VATAccount20
        tbCompteReglEsp.Text = def.gConfig.PaymentCashAccount
        tbCompteReglCarte.Text = def.gConfig.PaymentCardAccount
        tbCompteReglCheque.Text = def.gConfig.PaymentCheckAccount
        tbCompteMiscIncome.Text = def.gConfig.MiscIncomeAccount
        tbCompteMiscExpense.Text = def.gConfig.MiscExpenseAccount
    End Sub

    ''' <summary>
    ''' Each text box goes back to the def.gConfig field it was filled from in Load, with no checks.
    ''' WriteConfig runs only after every assignment.
    ''' </summary>
    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        def.gConfig.JournalId = tbCompteJournal.Text
        def.gConfig.RevenueAccount20 = tbCompteRevenu20.Text
        def.gConfig.VATAccount20 = tbCompteTVA20.Text
        def.gConfig.PaymentCashAccount = tbCompteReglEsp.Text
        def.gConfig.PaymentCardAccount = tbCompteReglCarte.Text
        def.gConfig.PaymentCheckAccount = tbCompteReglCheque.Text
        def.gConfig.MiscIncomeAccount = tbCompteMiscIncome.Text
        def.gConfig.MiscExpenseAccount = tbCompteMiscExpense.Text

        ConfigurationManager.WriteConfig()
    End Sub
End Class
