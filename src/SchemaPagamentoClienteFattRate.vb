' Reads and writes the instalment rows that belong to a customer billing payment schedule, each
' holding Giorni, Percentuale, a FineMese flag and two additional-cost fields. One connection,
' opened in the constructor and closed by Dispose, serves every call. Single rows and lists come
' from the view, and inserts, updates and deletes go through stored procedures that return the new
' ID and timestamp into the item passed ByRef. Two shared methods copy an instalment to and from a
' DataRow whose columns carry the TableField names.
Imports TPSqlServer
Imports System.Data.SqlClient

Public Class SchemaPagamentoClienteFattRate
    Implements IDisposable

    ''' <summary>
    ''' This connection is shared by all instance methods and is set to Nothing by Dispose.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    ''' <summary>
    ''' Count queries the table, while GetItem and ItemList read the view.
    ''' </summary>
    Public Const TableName As String = "ClienteFatturazione_SchemaPagamento_Rata"
    Public Const viewName As String = "viewClienteFatturazione_SchemaPagamento_Rata"

    Public Const TableField_ID As String = "IDSchemaPagClienteFattRata"
    Public Const TableField_IDSchemaPagClienteFatt As String = "IDSchemaPagClienteFatt"
    Public Const TableField_Giorni As String = "Giorni"
    Public Const TableField_Percentuale As String = "Percentuale"
    Public Const TableField_FLFineMese As String = "FLFineMese"
    Public Const TableField_CostoAggVal As String = "CostoAggVal"
    Public Const TableField_CostoAggPerc As String = "CostoAggPerc"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_Giorni As String = "Giorni"
    Public Const CaptionField_Percentuale As String = "Percentuale"
    ''' <summary>
    ''' vbCrLf splits each of these captions over two lines.
    ''' </summary>
    Public Const CaptionField_FLFineMese As String = "Fine" & vbCrLf & "Mese"
    Public Const CaptionField_CostoAggVal As String = "Costo" & vbCrLf & "Agg. Val."
    Public Const CaptionField_CostoAggPerc As String = "Costo" & vbCrLf & "Agg. Perc."

    ''' <summary>
    ''' The fields mirror the columns read by GetItem and DataRow2Item. Giorni is a Short, so each
    ''' value assigned to it is converted.
    ''' </summary>
    Public Structure SchemaPagamentoClienteFattRata
        Public ID As Integer
        Public IDSchemaPagClienteFatt As Integer
        Public Giorni As Short
        Public Percentuale As Decimal
        Public FineMese As Boolean
        Public CostoAggVal As Decimal
        Public CostoAggPerc As Decimal
        Public TimeStamp As Object
        Public Sub SetDefault()
            ID = -1
            IDSchemaPagClienteFatt = -1
            Giorni = 0
            Percentuale = 0
            FineMese = False
            CostoAggVal = 0
            CostoAggPerc = 0
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Returns the matching row, or a default item with ID -1 when none is found.
    ''' </summary>
    Public Function GetItem(ByVal IDSchemaPagClienteFattRata As Integer) As SchemaPagamentoClienteFattRata

        Dim Scp As SchemaPagamentoClienteFattRata
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDSchemaPagClienteFattRata = {1}", viewName, IDSchemaPagClienteFattRata)

        Dim MSDB As New MSSqlServer

        Dim reader As SqlDataReader = MSDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Scp = New SchemaPagamentoClienteFattRata
        Scp.SetDefault()
        ' Finally closes the reader even when a conversion below throws, for example when a DBNull
        ' column is assigned to a numeric field.
        Try
            If reader.Read() Then
                Scp.ID = reader(TableField_ID)
                Scp.IDSchemaPagClienteFatt = reader(TableField_IDSchemaPagClienteFatt)
                Scp.Giorni = reader(TableField_Giorni)
                Scp.Percentuale = reader(TableField_Percentuale)
                Scp.FineMese = reader(TableField_FLFineMese)
                Scp.CostoAggVal = reader(TableField_CostoAggVal)
                Scp.CostoAggPerc = reader(TableField_CostoAggPerc)
                Scp.TimeStamp = reader(TableField_TimeStampCol)
            End If
        Finally
            reader.Close()
        End Try

        Return Scp

    End Function

    ''' <summary>
    ''' Inserts through uspInsSchemaPagRataClienteFatt and writes the returned ID and timestamp into
    ''' Item.
    ''' </summary>
    Public Sub AddItem(ByRef Item As SchemaPagamentoClienteFattRata)

        Dim sp As New MSSqlServer.StoredProcedureProperty("uspInsSchemaPagRataClienteFatt", "@" & TableField_TimeStampCol, "@" & TableField_ID)

        sp.ParametersName = {"@" & TableField_IDSchemaPagClienteFatt,
                             "@" & TableField_Giorni,
                             "@" & TableField_Percentuale,
                             "@" & TableField_FLFineMese,
                             "@" & TableField_CostoAggVal,
                             "@" & TableField_CostoAggPerc,
                             "@" & TableField_TimeStampCol,
                             "@" & TableField_ID
                            }

        ' Values are paired with the names above by position. Nothing and -1 are the initial
        ' values of the two output parameters.
        sp.ParametersValue = {Item.IDSchemaPagClienteFatt,
                              Item.Giorni,
                              Item.Percentuale,
                              Item.FineMese,
                              Item.CostoAggVal,
                              Item.CostoAggPerc,
                              Nothing,
                              -1
                            }

        Dim MSDB As New MSSqlServer
        MSDB.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.ID = sp.IDFieldValue
        Item.TimeStamp = sp.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As SchemaPagamentoClienteFattRata)
        Dim sp As New MSSqlServer.StoredProcedureProperty("uspUpdSchemaPagRataClienteFatt", "@" & TableField_TimeStampCol, Nothing)

        sp.ParametersName = {"@" & TableField_ID,
                             "@" & TableField_IDSchemaPagClienteFatt,
                             "@" & TableField_Giorni,
                             "@" & TableField_Percentuale,
                             "@" & TableField_FLFineMese,
                             "@" & TableField_CostoAggVal,
                             "@" & TableField_CostoAggPerc,
                             "@Original" & TableField_TimeStampCol,
                             "@" & TableField_TimeStampCol
                            }

        sp.ParametersValue = {Item.ID,
                              Item.IDSchemaPagClienteFatt,
                              Item.Giorni,
                              Item.Percentuale,
                              Item.FineMese,
                              Item.CostoAggVal,
                              Item.CostoAggPerc,
                              Item.TimeStamp,
                              Nothing
                             }

        Dim MSDB As New MSSqlServer
        MSDB.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = sp.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by ID together with the held timestamp. Nothing is written back into Item.
    ''' </summary>
    Public Sub DelItem(ByRef Item As SchemaPagamentoClienteFattRata)

        Dim sp As New MSSqlServer.StoredProcedureProperty("uspDelSchemaPagRataClienteFatt", Nothing, Nothing)
        sp.ParametersName = {"@" & TableField_ID,
                             "@" & TableField_TimeStampCol
                            }

        sp.ParametersValue = {Item.ID,
                              Item.TimeStamp}

        Dim MSDB As New MSSqlServer
        MSDB.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    End Sub

#Region "Funzione standard"
    ''' <summary>
    ''' Fields become the select list, or * when Nothing or empty. Filter and Sort are appended as
    ''' raw SQL only when they are not blank.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim Template As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            Template = String.Format(Template, "*", viewName)
        Else
            Template = String.Format(Template, String.Join(",", Fields), viewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then
            Template &= " WHERE " & Filter
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            Template &= " ORDER BY " & Sort
        End If

        Dim MSDB As New MSSqlServer
        Return MSDB.GetDataTable(Template, _DBConn, TableField_ID, 360)

    End Function

    ''' <summary>
    ''' Counts rows in the table rather than the view, so Filter must use the table's column names.
    ''' A blank Filter counts every row.
    ''' </summary>
    Public Function Count(Optional Filter As String = Nothing) As Integer

        Dim Template As String = "SELECT COUNT(*) FROM {0}"

        Template = String.Format(Template, TableName)

        If Not String.IsNullOrWhiteSpace(Filter) Then
            Template &= " WHERE " & Filter
        End If

        Dim MSDB As New MSSqlServer
        ' The scalar result is converted to Integer on return.
        Return MSDB.ExecuteScalar(Template, _DBConn)
    End Function

#End Region

    ''' <summary>
    ''' Writes the eight fields into the given row, which must already contain a column for each
    ''' TableField name.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As SchemaPagamentoClienteFattRata, ByRef ItemRow As DataRow)

        ItemRow(TableField_ID) = Item.ID
        ItemRow(TableField_IDSchemaPagClienteFatt) = Item.IDSchemaPagClienteFatt
        ItemRow(TableField_Giorni) = Item.Giorni
        ItemRow(TableField_Percentuale) = Item.Percentuale
        ItemRow(TableField_FLFineMese) = Item.FineMese
        ItemRow(TableField_CostoAggVal) = Item.CostoAggVal
        ItemRow(TableField_CostoAggPerc) = Item.CostoAggPerc
        ItemRow(TableField_TimeStampCol) = Item.TimeStamp

    End Sub

    ''' <summary>
    ''' With the default of -1, the parent ID is read from the row. Any other value overrides it:
    ''' DataRow2Item(row, 12) gives IDSchemaPagClienteFatt 12 whatever the row holds.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDSchemaPagClienteFatt As Integer = -1) As SchemaPagamentoClienteFattRata
        Dim Rata As New SchemaPagamentoClienteFattRata


        Rata.SetDefault()

        If (IDSchemaPagClienteFatt = -1) Then
            Rata.IDSchemaPagClienteFatt = ItemRow(TableField_IDSchemaPagClienteFatt)
        Else
            Rata.IDSchemaPagClienteFatt = IDSchemaPagClienteFatt
        End If

        ' Each value is converted on assignment, so a DBNull in any of these columns throws.
        Rata.ID = ItemRow(TableField_ID)
        Rata.Giorni = ItemRow(TableField_Giorni)
        Rata.Percentuale = ItemRow(TableField_Percentuale)
        Rata.FineMese = ItemRow(TableField_FLFineMese)
        Rata.CostoAggVal = ItemRow(TableField_CostoAggVal)
        Rata.CostoAggPerc = ItemRow(TableField_CostoAggPerc)
        Rata.TimeStamp = ItemRow(TableField_TimeStampCol)

        Return Rata
    End Function

    ''' <summary>
    ''' Opens the connection that every instance method uses until Dispose.
    ''' </summary>
    Sub New(DBParams As MSSqlServer.DBParameters)

        Dim MSDB As New MSSqlServer
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Enum CheckItemResult
        OK
        RataGiaPresente
    End Enum

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The first Dispose closes and releases the connection, and the calls after it do nothing.
        If Not disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If

            End If

        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
