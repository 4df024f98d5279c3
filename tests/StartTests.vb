Imports Syvoza.slBase

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub InitModuleRegistersTheSendHandlerAndAddMenuItemsTheThreeButtons()
        ' Cleared first so the assertion proves InitModule sets the handler rather than finding it
        ' already set.
        Syvoza.slCaisse.Defs.SendCaisseStatsHandler = Nothing
        frmDetail.InitModule()
        Assert.NotNull(Syvoza.slCaisse.Defs.SendCaisseStatsHandler)

        Dim buttons As New List(Of cMenuDest)
        frmDetail.AddMenuItems(buttons)
        ' A sequence comparison, so the order of the three buttons is checked too.
        Assert.Equal({"TestPennylaneConnectionAsync", "Configuration", "UpdateExtModule"}, buttons.Select(Function(b) b.MethodName))
        Assert.All(buttons, Sub(b)
                                Assert.Equal("rbTabCaisses", b.Tab)
                                Assert.Equal("Pennylane", b.Group)
                                Assert.NotNull(b.Image)
                            End Sub)
    End Sub
End Class
