Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer

Public Class InfoCtrlIncassi
    Inherits AnagBase

    ''' <summary>
    ''' GetItem reads through ViewName, while the direct change-log UPDATE targets this table. The
    ''' Cod/Descr field names further down are not among the parameters AddItem or UpdItem send.
    ''' </summary>
    Public Const TableName As String = "InfoCtrlIncasso"
    Public Const ViewName As String = "viewInfoCtrlIncasso"

    Public Const TableField_ID As String = "IDInfoCtrlIncasso"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDRegCassa As String = "IDRegCassa"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_Corrispettivo As String = "Corrispettivo"
    Public Const TableField_VersamentiBanca As String = "VersamentiBanca"
    Public Const TableField_UsciteCassa As String = "UsciteCassa"
    Public Const TableField_FLInfoVerificate As String = "FLInfoVerificate"
    Public Const TableField_LogModifiche As String = "LogModifiche"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_CodRegCassa As String = "CodRegCassa"
    Public Const TableField_DescrRegCassa As String = "DescrRegCassa"

    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_CodRegCassa As String = "Cassa"
    Public Const CaptionField_Corrispettivo As String = "Corrispettivo"
    ''' <summary>
    ''' Chr(13) &amp; Chr(10) splits the caption into two lines, "Versamenti" above "Banca",
    ''' wherever it is shown as text. UsciteCassa's caption is split the same way.
    ''' </summary>
    Public Const CaptionField_VersamentiBanca As String = "Versamenti" & Chr(13) & Chr(10) & "Banca"
    Public Const CaptionField_UsciteCassa As String = "Uscite" & Chr(13) & Chr(10) & "Cassa"
    Public Const CaptionField_FLInfoVerificate As String = "Ver."

    ''' <summary>
    ''' Finds the key of the record for one point of sale, register and day. Data is formatted as
    ''' eight digits (year, month, day), so any time part is dropped and only the calendar day takes
    ''' part in the match.
    ''' </summary>
    Function GetItemID(IDPV As Integer, IDRegCassa As Integer, Data As Date) As Long
        Dim sSQL As String
        sSQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5} AND {6} = '{7:yyyyMMdd}'", _
                             TableField_ID, TableName, _
                             TableField_IDPV, IDPV, _
                             TableField_IDRegCassa, IDRegCassa, _
                             "Data", Data)
        Dim res As Object = New MSSqlServer().ExecuteScalar(sSQL, _DBConn)
        If res Is Nothing Then
            ' -1 is the same value SetDefault gives an unset ID, so GetItem can treat "no row" and
            ' "not loaded" alike.
            Return -1
        Else
            Return CLng(res)
        End If
    End Function

    ''' <summary>
    ''' An in-memory copy of one record. After SetDefault, -1 in the IDs means "not set". TimeStamp
    ''' carries the TimeStampCol value read by GetItem or returned by the stored procedures, and
    ''' UpdItem sends it back.
    ''' </summary>
    Structure InfoCtrlIncasso
        Dim ID As Long
        Dim IDPV As Integer
        Dim IDRegCassa As Integer
        Dim Data As Date
        Dim Corrispettivo As Decimal
        Dim VersamentiBanca As Decimal
        Dim UsciteCassa As Decimal
        Dim InfoVerificate As Boolean
        Dim LogModifiche As String
        Dim Nota As String
        Dim TimeStamp As Object

        Sub SetDefault()
            ID = -1
            IDPV = -1
            IDRegCassa = -1
            Data = #1/1/1900#
            Corrispettivo = New Decimal
            VersamentiBanca = New Decimal
            UsciteCassa = New Decimal
            InfoVerificate = False
            LogModifiche = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub

    End Structure

    ''' <summary>
    ''' A two-step lookup: GetItemID finds the key, then the overload by ID loads the full row from
    ''' the view. When nothing matches, the defaults come back with ID -1, which marks the record as
    ''' new.
    ''' </summary>
    Function GetItem(IDPV As Integer, IDRegCassa As Integer, Data As Date) As InfoCtrlIncasso
        Dim Inf As InfoCtrlIncasso
        Inf.SetDefault()

        'get id and current data
        Inf.ID = GetItemID(IDPV, IDRegCassa, Data)
        ' Only a positive key triggers the second query. The -1 from GetItemID, and any key of 0
        ' or less, leaves the defaults in place.
        If Inf.ID > 0 Then
            Inf = GetItem(Inf.ID)
        End If
        Return Inf
    End Function

    Function GetItem(IDInfoCtrlIncasso As Long) As InfoCtrlIncasso
        Dim sSQL As String
        sSQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", ViewName, TableField_ID, IDInfoCtrlIncasso)
        Dim rd As SqlDataReader = New MSSqlServer().ExecuteReader(sSQL, _DBConn, System.Data.CommandBehavior.SingleResult, 360)
        Dim toRet As InfoCtrlIncasso
        toRet.SetDefault()

        Try
            ' Only the first row is read. The numeric, date and flag columns are converted
            ' implicitly, so a DBNull in any of them throws. LogModifiche and Nota use ToString,
            ' which turns DBNull into an empty string, and only Nota is trimmed.
            If rd.Read() Then
                toRet.ID = rd(TableField_ID)
                toRet.IDPV = rd(TableField_IDPV)
                toRet.IDRegCassa = rd(TableField_IDRegCassa)
                toRet.Data = rd(TableField_Data)
                toRet.Corrispettivo = rd(TableField_Corrispettivo)
                toRet.VersamentiBanca = rd(TableField_VersamentiBanca)
                toRet.UsciteCassa = rd(TableField_UsciteCassa)
                toRet.InfoVerificate = rd(TableField_FLInfoVerificate)
                toRet.LogModifiche = rd(TableField_LogModifiche).ToString()
                toRet.Nota = rd(TableField_Nota).ToString().Trim()
                toRet.TimeStamp = rd(TableField_TimeStampCol)
            End If
        Finally
            rd.Close()
        End Try

        Return toRet
    End Function

    ''' <summary>
    ''' Inserts through the stored procedure and writes the generated ID and TimeStamp back into the
    ''' caller's struct through ByRef, so the same struct can go straight to UpdItem. The names and
    ''' values arrays pair up by position and must keep the same length and order. Nothing and -1
    ''' fill the slots for the TimeStamp and ID the procedure hands back.
    ''' </summary>
    Sub AddItem(ByRef Item As InfoCtrlIncasso)
        Dim ExecSP As StoredProcedureProperty = New StoredProcedureProperty("uspInsInfoCtrlIncasso", "@" & TableField_TimeStampCol, "@" & TableField_ID)
        ExecSP.ParametersName = {"@" & TableField_IDPV, "@" & TableField_IDRegCassa, "@" & TableField_Data, "@" & TableField_Corrispettivo, "@" & TableField_VersamentiBanca, "@" & TableField_UsciteCassa, "@FLInfoVerificatate", "@" & TableField_LogModifiche, "@" & TableField_Nota, "@" & TableField_TimeStampCol, "@" & TableField_ID}
        ' The Boolean is sent as a number: True becomes 1 and False becomes 0.
        ExecSP.ParametersValue = {Item.IDPV, Item.IDRegCassa, Item.Data, Item.Corrispettivo, Item.VersamentiBanca, Item.UsciteCassa, If(Item.InfoVerificate, 1, 0), Item.LogModifiche, Item.Nota, Nothing, -1}
        Dim MSDB As New MSSqlServer()
        MSDB.ExecStoredProcedure(ExecSP, _DBConn, ReturnValueType.NoReturn, 360)
        Item.ID = ExecSP.IDFieldValue
        Item.TimeStamp = ExecSP.TimeStampFieldValue
    End Sub


    ''' <summary>
    ''' Sends the TimeStamp the caller last obtained as the Original parameter, then stores the
    ''' value returned. Repeated updates of one struct therefore carry the latest value. A struct
    ''' that never came from GetItem or AddItem sends Nothing there.
    ''' </summary>
    Sub UpdItem(ByRef Item As InfoCtrlIncasso)
        Dim ExecSP As StoredProcedureProperty = New StoredProcedureProperty("uspUpdInfoCtrlIncasso", "@" & TableField_TimeStampCol, Nothing)
        ExecSP.ParametersName = {"@" & TableField_ID, "@" & TableField_IDPV, "@" & TableField_IDRegCassa, "@" & TableField_Data, "@" & TableField_Corrispettivo, "@" & TableField_VersamentiBanca, "@" & TableField_UsciteCassa, "@FLInfoVerificatate", "@" & TableField_LogModifiche, "@" & TableField_Nota, "@Original" & TableField_TimeStampCol, "@" & TableField_TimeStampCol}
        ExecSP.ParametersValue = {Item.ID, Item.IDPV, Item.IDRegCassa, Item.Data, Item.Corrispettivo, Item.VersamentiBanca, Item.UsciteCassa, If(Item.InfoVerificate, 1, 0), Item.LogModifiche, Item.Nota, Item.TimeStamp, Nothing}
        Dim MSDB As New MSSqlServer()
        MSDB.ExecStoredProcedure(ExecSP, _DBConn, ReturnValueType.NoReturn, 360)
        Item.TimeStamp = ExecSP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Rewrites only the change-log column with a plain UPDATE, outside the stored procedures and
    ''' without a TimeStamp parameter. Nothing is stored as an empty string, and single quotes are
    ''' doubled, e.g. l'utente is written as 'l''utente'.
    ''' </summary>
    Sub UpdLogModifiche(IDInfoCtrlIncasso As Long, LogModifiche As String)
        Dim MSDB As New MSSqlServer
        MSDB.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = '{2}' WHERE {3} = {4}", _
                                          TableName, TableField_LogModifiche, If(LogModifiche, "").Replace("'", "''"), TableField_ID, IDInfoCtrlIncasso), _
                                          _DBConn, 30)

    End Sub


    ''' <summary>
    ''' Passes the table, the view and the IDRegCassa/Data column pair to AnagBase. The _DBConn that
    ''' every method here queries is inherited from that base.
    ''' </summary>
    Sub New(DBParams As DBParameters)
        MyBase.New(DBParams, TableName, ViewName, "", "", {"IDRegCassa", "Data"})
    End Sub

End Class
