' Stand-in for the host's Syvoza.slCaisse library: the handler that the host raises when a till's day
' is validated, and the host tables that the module reads.
Imports System.Data.Linq.Mapping

Namespace slCaisse.Defs
    Public Module CaisseDefs
        ''' <summary>Set by a module; the host calls it with idCaisse and idMag.</summary>
        Public SendCaisseStatsHandler As Action(Of Integer, Integer)
    End Module
End Namespace

Namespace slCaisse

    <Table(Name:="dbo.Caisse")>
    Public Class Caisse
        <Column(IsPrimaryKey:=True)> Public Property id As Integer
        <Column> Public Property closed As Boolean
        <Column> Public Property idMag As Integer
        <Column> Public Property [date] As Date
    End Class

    <Table(Name:="dbo.StatMag")>
    Public Class StatMag
        <Column(IsPrimaryKey:=True)> Public Property idmag As Integer
        <Column(IsPrimaryKey:=True)> Public Property [date] As Date
        <Column> Public Property totVenteHT As Decimal
        <Column> Public Property montantTVA1 As Decimal
        <Column> Public Property especes As Decimal
        <Column> Public Property carte As Decimal
        <Column> Public Property cheque As Decimal
    End Class

    <Table(Name:="dbo.FournMag")>
    Public Class FournMag
        <Column(IsPrimaryKey:=True)> Public Property id As Integer
        <Column> Public Property raison_sociale As String
    End Class
End Namespace
