' Stand-in for the host's Syvoza.slCommun library: its operation log, a text file beside the database.
Namespace slCommun

    Public Enum TypeOperation
        pennylane
    End Enum

    Public Enum TypeCaisse
        Inconnu
    End Enum

    Public Class Utils
        Public Shared Sub LogOperation(idMag As Integer, message As String, idCaisse As Integer, idUser As Integer, typeOp As TypeOperation, typeCaisse As TypeCaisse, showMessage As Boolean, isError As Boolean)
            Dim logFile = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(Syvoza.slConnect.defs.gDBConfigMgr.DatabaseFile)), "operations.log")
            File.AppendAllText(logFile, $"{Now:yyyy-MM-dd HH:mm:ss} [mag {idMag}] [{typeOp}] {message}{vbLf}")
        End Sub
    End Class
End Namespace
