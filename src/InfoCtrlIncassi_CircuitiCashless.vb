Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer
Public Class InfoCtrlIncassi_CircuitiCashless
   Inherits AnagBase

   ''' <summary>
   ''' Holds the cashless-circuit amounts for one parent record. DescrCircuitoCashless is read only
   ''' through the view and is never sent on insert.
   ''' </summary>
   Public Const TableName As String = "InfoCtrlIncasso_CricuitoCashless"
   Public Const ViewName As String = "viewInfoCtrlIncasso_CricuitoCashless"

   Public Const TableField_IDInfoCtrlIncasso As String = "IDInfoCtrlIncasso"
   Public Const TableField_IDCircuitoCassless As String = "IDCircuitoCassless"
   Public Const TableField_Importo As String = "Importo"
   Public Const TableField_Nota As String = "Nota"
   Public Const TableField_TimeStampCol As String = "TimeStampCol"

   Public Const TableField_DescrCircuitoCashless As String = "DescrCircuitoCashless"

   ''' <summary>
   ''' Follows the same -1 "not set" convention as the parent struct. DescrCircuitoCashless is
   ''' display data filled by GetItem and ignored by AddItem.
   ''' </summary>
   Structure InfoCtrlIncasso_CircuitiCashless
       Dim IDInfoCtrlIncasso As Long
       Dim IDCircuitoCassless As Integer
       Dim Importo As Decimal
       Dim Nota As String
       Dim TimeStamp As Object

       Dim DescrCircuitoCashless As String

       Sub SetDefault()
           IDInfoCtrlIncasso = -1
           IDCircuitoCassless = -1
           Importo = New Decimal
           Nota = String.Empty
           TimeStamp = Nothing

           DescrCircuitoCashless = String.Empty
       End Sub
   End Structure


   ''' <summary>
   ''' Looks up one line by parent key plus circuit ID. Both are integers, so no quoting or culture
   ''' formatting is needed. With no match, the SetDefault values come back with both IDs -1.
   ''' </summary>
   Function GetItem(IDInfoCtrlIncasso As Long, IDCircuitoCashless As Integer) As InfoCtrlIncasso_CircuitiCashless
       Dim sSQL As String
       sSQL = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}", _
                        ViewName, _
                        TableField_IDInfoCtrlIncasso, IDInfoCtrlIncasso, _
                        TableField_IDCircuitoCassless, IDCircuitoCashless)
       Dim rd As SqlDataReader = New MSSqlServer().ExecuteReader(sSQL, _DBConn, System.Data.CommandBehavior.SingleResult, 360)
       Dim toRet As InfoCtrlIncasso_CircuitiCashless
       toRet.SetDefault()

       ' Unlike the VAT-rate variant, Nota is not trimmed here. DBNull in Nota or in the
       ' description becomes an empty string through ToString, while DBNull in the numeric columns
       ' makes CLng, CInt or CDec throw.
       If rd.Read() Then
           toRet.IDInfoCtrlIncasso = CLng(rd(TableField_IDInfoCtrlIncasso))
           toRet.IDCircuitoCassless = CInt(rd(TableField_IDCircuitoCassless))
           toRet.Importo = CDec(rd(TableField_Importo))
           toRet.Nota = rd(TableField_Nota).ToString()
           toRet.TimeStamp = rd(TableField_TimeStampCol)
           toRet.DescrCircuitoCashless = rd(TableField_DescrCircuitoCashless).ToString()
       End If
       rd.Close()

       Return toRet
   End Function


   ''' <summary>
   ''' The caller must set both the parent key and the circuit ID, because the procedure returns
   ''' only a TimeStamp. The trailing Nothing in the values array is the slot for that returned
   ''' value. Names and values pair up by position.
   ''' </summary>
   Sub AddItem(ByRef Item As InfoCtrlIncasso_CircuitiCashless)
       Dim ExecSP As StoredProcedureProperty = New StoredProcedureProperty("uspInsInfoCtrlIncasso_CricuitoCashless", "@" & TableField_TimeStampCol, Nothing)
       ExecSP.ParametersName = {"@" & TableField_IDInfoCtrlIncasso, "@" & TableField_IDCircuitoCassless, "@" & TableField_Importo, "@" & TableField_Nota, "@" & TableField_TimeStampCol}
       ExecSP.ParametersValue = {Item.IDInfoCtrlIncasso, Item.IDCircuitoCassless, Item.Importo, Item.Nota, Nothing}
       Dim MSDB As New MSSqlServer()
       MSDB.ExecStoredProcedure(ExecSP, _DBConn, ReturnValueType.NoReturn, 360)
       Item.TimeStamp = ExecSP.TimeStampFieldValue
   End Sub


   ''' <summary>
   ''' The parent key and the circuit ID together form the key column pair given to the base.
   ''' </summary>
   Sub New(DBParams As DBParameters)
       MyBase.New(DBParams, TableName, ViewName, "", "", {TableField_IDInfoCtrlIncasso, TableField_IDCircuitoCassless})
   End Sub

End Class
