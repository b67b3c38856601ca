Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer
Public Class InfoCtrlIncassi_AliquoteIVA
   Inherits AnagBase

   ''' <summary>
   ''' Each row pairs a parent record key with a VAT rate. Together those two columns are the key
   ''' columns this class hands to the base in New.
   ''' </summary>
   Public Const TableName As String = "InfoCtrlIncasso_AliquotaIVA"
   Public Const ViewName As String = "viewInfoCtrlIncasso_AliquotaIVA"

   Public Const TableField_IDInfoCtrlIncasso As String = "IDInfoCtrlIncasso"
   Public Const TableField_Aliquota As String = "Aliquota"
   Public Const TableField_Data As String = "Data"
   Public Const TableField_Importo As String = "Importo"
   Public Const TableField_Nota As String = "Nota"
   Public Const TableField_TimeStampCol As String = "TimeStampCol"

   ''' <summary>
   ''' -1 in IDInfoCtrlIncasso after SetDefault marks a line that was not found or not yet assigned
   ''' to a parent.
   ''' </summary>
   Structure InfoCtrlIncasso_AliquoteIVA
       Dim IDInfoCtrlIncasso As Long
       Dim Aliquota As Decimal
       Dim Importo As Decimal
       Dim Nota As String
       Dim TimeStamp As Object

       Sub SetDefault()
           IDInfoCtrlIncasso = -1
           Aliquota = New Decimal
           Importo = New Decimal
           Nota = String.Empty
           TimeStamp = Nothing
       End Sub
   End Structure


   ''' <summary>
   ''' The rate is formatted with the invariant culture so the SQL literal always uses a dot. For
   ''' example, 22.5 stays 22.5 instead of becoming 22,5 under a comma-decimal culture, which would
   ''' split the number. With no match, the defaults come back with IDInfoCtrlIncasso -1.
   ''' </summary>
   Function GetItem(IDInfoCtrlIncasso As Long, Aliquota As Decimal) As InfoCtrlIncasso_AliquoteIVA
       Dim sSQL As String
       sSQL = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}", _
                        ViewName, _
                        TableField_IDInfoCtrlIncasso, IDInfoCtrlIncasso, _
                        TableField_Aliquota, Aliquota.ToString(Globalization.CultureInfo.InvariantCulture))
       Dim rd As SqlDataReader = New MSSqlServer().ExecuteReader(sSQL, _DBConn, System.Data.CommandBehavior.SingleResult, 360)
       Dim toRet As InfoCtrlIncasso_AliquoteIVA
       toRet.SetDefault()

       ' Only the first row is read. CLng and CDec throw on DBNull, while Nota becomes an empty
       ' string through ToString and is then trimmed.
       If rd.Read() Then
           toRet.IDInfoCtrlIncasso = CLng(rd(TableField_IDInfoCtrlIncasso))
           toRet.Aliquota = CDec(rd(TableField_Aliquota))
           toRet.Importo = CDec(rd(TableField_Importo))
           toRet.Nota = rd(TableField_Nota).ToString().Trim()
           toRet.TimeStamp = rd(TableField_TimeStampCol)
       End If
       rd.Close()

       Return toRet
   End Function


   ''' <summary>
   ''' Inserts a line under an existing parent, so Item.IDInfoCtrlIncasso must already hold a key
   ''' from InfoCtrlIncassi. Only TimeStamp comes back, since the caller supplies the whole key.
   ''' Names and values pair up by position.
   ''' </summary>
   Sub AddItem(ByRef Item As InfoCtrlIncasso_AliquoteIVA)
       Dim ExecSP As StoredProcedureProperty = New StoredProcedureProperty("uspInsInfoCtrlIncasso_AliquotaIVA", "@" & TableField_TimeStampCol, Nothing)
       ExecSP.ParametersName = {"@" & TableField_IDInfoCtrlIncasso, "@" & TableField_Aliquota, "@" & TableField_Importo, "@" & TableField_Nota, "@" & TableField_TimeStampCol}
       ExecSP.ParametersValue = {Item.IDInfoCtrlIncasso, Item.Aliquota, Item.Importo, Item.Nota, Nothing}
       Dim MSDB As New MSSqlServer()
       MSDB.ExecStoredProcedure(ExecSP, _DBConn, ReturnValueType.NoReturn, 360)
       Item.TimeStamp = ExecSP.TimeStampFieldValue
   End Sub


   Sub New(DBParams As DBParameters)
       MyBase.New(DBParams, TableName, ViewName, "", "", {TableField_IDInfoCtrlIncasso, TableField_Aliquota})
   End Sub

End Class
