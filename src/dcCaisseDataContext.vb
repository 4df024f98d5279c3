Imports System.Data.Linq.Mapping
Imports Syvoza.slCaisse

''' <summary>
''' The host database's tables that the module reads and writes, on the connection that the host
''' hands through defs.gDBConfigMgr.cxString.
''' </summary>
Partial Public Class dcCaisseDataContext
    Inherits System.Data.Linq.DataContext

    ''' <summary>
    ''' Shared so every context uses one AttributeMappingSource, which builds the table mapping from
    ''' the Table and Column attributes on the row classes.
    ''' </summary>
    Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource = New AttributeMappingSource()

    ''' <summary>
    ''' The connection is passed through unopened; LINQ to SQL opens a closed connection for each
    ''' query or SubmitChanges and closes it again afterwards.
    ''' </summary>
    Public Sub New(ByVal connection As System.Data.IDbConnection)
        MyBase.New(connection, mappingSource)
    End Sub

    Public ReadOnly Property Caisse() As System.Data.Linq.Table(Of Caisse)
        Get
            Return Me.GetTable(Of Caisse)
        End Get
    End Property

    Public ReadOnly Property StatMag() As System.Data.Linq.Table(Of StatMag)
        Get
            Return Me.GetTable(Of StatMag)
        End Get
    End Property

    Public ReadOnly Property FournMag() As System.Data.Linq.Table(Of FournMag)
        Get
            Return Me.GetTable(Of FournMag)
        End Get
    End Property

    Public ReadOnly Property CaissePennylane() As System.Data.Linq.Table(Of CaissePennylane)
        Get
            Return Me.GetTable(Of CaissePennylane)
        End Get
    End Property
End Class
