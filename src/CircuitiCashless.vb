' Maps the CircuitoCashless table onto AnagBase, using its ID column as the key and Codice as the
' second field. It adds no members of its own.
Imports TPSqlServer.MSSqlServer

Public Class CircuitiCashless
    Inherits AnagBase
    ' Tabella
    Public Const TableName As String = "CircuitoCashless"
    ' Campi
    Public Const TableField_ID As String = "IDCircuitoCashless"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"

    Public Sub New(DBParams As DBParameters)
        MyBase.New(DBParams,
                   TableName,
                   TableName,
                   TableField_ID,
                   TableField_Codice,
                   {TableField_ID})
    End Sub
End Class
