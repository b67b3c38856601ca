''' <summary>
''' Reads, inserts, updates, deletes and validates destination address records linked to a billing
''' customer by IDClienteFatt, each carried in the ClienteFattDestinazione structure. GetItem fills
''' a structure from one row of TableName. AddItem, UpdItem and DelItem pass the structure's fields
''' to stored procedures over _DBConn. AddItem and UpdItem write the returned ID and row timestamp
''' back into the caller's structure through ByRef. The timestamp from GetItem, AddItem or UpdItem
''' is what the next UpdItem or DelItem sends back, so callers should keep using the latest copy of
''' the structure. CheckItem validates the required address fields without querying the database.
''' </summary>
Public Class ClienteFattDestinazioni
    Inherits AnagBase

    Public Const TableName As String = "ClienteFatturazione_Destinazioni"
    ''' <summary>
    ''' ViewName and the field names here reach the AnagBase constructor, but GetItem in this class
    ''' reads only from TableName.
    ''' </summary>
    Public Const ViewName As String = "viewClienteFatturazione_Destinazioni"
    Public Const TableField_ID As String = "IDClienteFattDest"
    Public Const TableField_IDClienteFatt As String = "IDClienteFatt"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Citta As String = "Citta"
    Public Const TableField_CAP As String = "CAP"
    Public Const TableField_SiglaProv As String = "SiglaProv"
    Public Const TableField_Indirizzo As String = "Indirizzo"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ''' <summary>
    ''' Localita and IndirizzoCompleto have names but no fields in ClienteFattDestinazione, so
    ''' GetItem never reads them.
    ''' </summary>
    Public Const TableField_Localita As String = "Localita"
    Public Const TableField_IndirizzoCompleto As String = "IndirizzoCompleto"
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Indirizzo As String = "Indirizzo"
    Public Const CaptionField_Localita As String = "Localita"
    Public Const CaptionField_Nota As String = "Nota"

    ''' <summary>
    ''' Struttura minima da utilizzare per la definizione dell'oggetto
    ''' </summary>
    Public Structure ClienteFattDestinazione
        ''' <summary>
        ''' -1 marks a structure with no database row, either never saved or returned by GetItem
        ''' when the ID was not found.
        ''' </summary>
        Dim ID As Integer
        Dim IDClienteFatt As Integer
        Dim Codice As String
        Dim Citta As String
        Dim CAP As String
        Dim SiglaProv As String
        Dim Indirizzo As String
        Dim Nota As String
        ''' <summary>
        ''' Holds the raw TimeStampCol value as read or returned, and stays Nothing until GetItem or
        ''' AddItem sets it.
        ''' </summary>
        Dim TimeStamp As Object
        ''' <summary>
        ''' Imposta i valori di default della struttura
        ''' </summary>
        Public Sub SetDefault()
            ' Callers detect a missing row by ID = -1, since GetItem returns exactly these
            ' defaults when nothing matches.
            ID = -1
            IDClienteFatt = -1
            Codice = String.Empty
            Citta = String.Empty
            CAP = String.Empty
            SiglaProv = String.Empty
            Indirizzo = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Lettura Informazioni dell'oggetto
    ''' </summary>
    ''' <param name="IDClienteFattDest">ID oggetto</param>
    ''' <returns></returns>
    Public Function [GetItem](ByVal IDClienteFattDest As Integer) As ClienteFattDestinazione
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDClienteFattDest = {1}", TableName, IDClienteFattDest)
        Dim MSDB As New TPSqlServer.MSSqlServer
        Dim DBRead As SqlClient.SqlDataReader = MSDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
        Dim ReturnObj As New ClienteFattDestinazione
        ReturnObj.SetDefault()
        ' Only the first row is read; with no match every field keeps its SetDefault value.
        If DBRead.Read Then
            ReturnObj.ID = CInt(DBRead(TableField_ID))
            ReturnObj.IDClienteFatt = CInt(DBRead(TableField_IDClienteFatt))
            ' ToString turns a DBNull column into an empty string, so NULL text columns come back
            ' as "".
            ReturnObj.Codice = DBRead(TableField_Codice).ToString
            ReturnObj.Citta = DBRead(TableField_Citta).ToString
            ReturnObj.CAP = DBRead(TableField_CAP).ToString
            ReturnObj.SiglaProv = DBRead(TableField_SiglaProv).ToString
            ReturnObj.Indirizzo = DBRead(TableField_Indirizzo).ToString
            ReturnObj.Nota = DBRead(TableField_Nota).ToString
            ' Stored without conversion so it can be sent back unchanged as the timestamp
            ' parameter of UpdItem and DelItem.
            ReturnObj.TimeStamp = DBRead(TableField_TimeStampCol)
        End If
        DBRead.Close()
        Return ReturnObj
    End Function
    ''' <summary>
    ''' Inserisci Oggetto
    ''' </summary>
    ''' <param name="Item">Oggetto da inserire Valorizzato</param>
    Public Sub [AddItem](ByRef Item As ClienteFattDestinazione)
        ' The last two arguments name the parameters whose values are read back at the end as
        ' TimeStampFieldValue and IDFieldValue.
        Dim StoredProp As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsClienteFattDestinazione", "@TimeStampCol", "@IDClienteFattDest")
        ' ReDim(8) gives nine slots, 0 to 8, and the ParametersValue array must keep the same
        ' order so each value meets its name by index.
        ReDim StoredProp.ParametersName(8)
        StoredProp.ParametersName(0) = "@IDClienteFatt"
        StoredProp.ParametersName(1) = "@Codice"
        StoredProp.ParametersName(2) = "@Citta"
        StoredProp.ParametersName(3) = "@CAP"
        StoredProp.ParametersName(4) = "@SiglaProv"
        StoredProp.ParametersName(5) = "@Indirizzo"
        StoredProp.ParametersName(6) = "@Nota"
        StoredProp.ParametersName(7) = "@TimeStampCol"
        StoredProp.ParametersName(8) = "@IDClienteFattDest"
        ReDim StoredProp.ParametersValue(8)
        StoredProp.ParametersValue(0) = Item.IDClienteFatt
        StoredProp.ParametersValue(1) = Item.Codice
        StoredProp.ParametersValue(2) = Item.Citta
        StoredProp.ParametersValue(3) = Item.CAP
        StoredProp.ParametersValue(4) = Item.SiglaProv
        StoredProp.ParametersValue(5) = Item.Indirizzo
        StoredProp.ParametersValue(6) = Item.Nota
        ' Nothing and -1 only fill the two slots whose values come back from the procedure as the
        ' new timestamp and ID.
        StoredProp.ParametersValue(7) = Nothing
        StoredProp.ParametersValue(8) = -1
        Dim MSDB As New TPSqlServer.MSSqlServer
        MSDB.ExecStoredProcedure(StoredProp, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.NoReturnValue, 360)
        ' Because Item is ByRef, the caller's structure leaves with its new key and timestamp and
        ' can go straight to UpdItem or DelItem.
        Item.ID = CInt(StoredProp.IDFieldValue)
        Item.TimeStamp = StoredProp.TimeStampFieldValue
    End Sub
    ''' <summary>
    ''' Aggiornamento Singolo Oggetto
    ''' </summary>
    ''' <param name="Item">Oggetto da aggiornare Valorizzato</param>
    Public Sub [UpdItem](ByRef Item As ClienteFattDestinazione)
        ' No ID parameter is read back because an update keeps the existing key; only the new
        ' timestamp returns.
        Dim StoredProp As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdClienteFattDestinazione", "@TimeStampCol", Nothing)
        ReDim StoredProp.ParametersName(9)
        StoredProp.ParametersName(0) = "@IDClienteFattDest"
        StoredProp.ParametersName(1) = "@IDClienteFatt"
        StoredProp.ParametersName(2) = "@Codice"
        StoredProp.ParametersName(3) = "@Citta"
        StoredProp.ParametersName(4) = "@CAP"
        StoredProp.ParametersName(5) = "@SiglaProv"
        StoredProp.ParametersName(6) = "@Indirizzo"
        StoredProp.ParametersName(7) = "@Nota"
        ' The timestamp the caller last held travels as @OriginalTimeStampCol, while the empty
        ' @TimeStampCol slot receives the new value.
        StoredProp.ParametersName(8) = "@OriginalTimeStampCol"
        StoredProp.ParametersName(9) = "@TimeStampCol"
        ReDim StoredProp.ParametersValue(9)
        StoredProp.ParametersValue(0) = Item.ID
        StoredProp.ParametersValue(1) = Item.IDClienteFatt
        StoredProp.ParametersValue(2) = Item.Codice
        StoredProp.ParametersValue(3) = Item.Citta
        StoredProp.ParametersValue(4) = Item.CAP
        StoredProp.ParametersValue(5) = Item.SiglaProv
        StoredProp.ParametersValue(6) = Item.Indirizzo
        StoredProp.ParametersValue(7) = Item.Nota
        StoredProp.ParametersValue(8) = Item.TimeStamp
        StoredProp.ParametersValue(9) = Nothing
        Dim MSDB As New TPSqlServer.MSSqlServer
        MSDB.ExecStoredProcedure(StoredProp, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.NoReturnValue, 360)
        ' Storing the new timestamp lets a later UpdItem or DelItem on this same structure send
        ' the current value; an older copy would still carry the previous one.
        Item.TimeStamp = StoredProp.TimeStampFieldValue
    End Sub
    ''' <summary>
    ''' Eliminazione Singolo Oggetto
    ''' </summary>
    ''' <param name="Item"></param>
    Public Sub [DelItem](ByRef Item As ClienteFattDestinazione)
        ' Both Nothing arguments mean no output is read back, so Item is left unchanged even
        ' though it is passed ByRef.
        Dim StoredProp As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelClienteFattDestinazione", Nothing, Nothing)
        ReDim StoredProp.ParametersName(1)
        StoredProp.ParametersName(0) = "@IDClienteFattDest"
        StoredProp.ParametersName(1) = "@TimeStampCol"
        ReDim StoredProp.ParametersValue(1)
        StoredProp.ParametersValue(0) = Item.ID
        ' The delete sends the timestamp last read or written for this item along with its ID.
        StoredProp.ParametersValue(1) = Item.TimeStamp
        Dim MSDB As New TPSqlServer.MSSqlServer
        MSDB.ExecStoredProcedure(StoredProp, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.NoReturnValue, 360)
    End Sub
    ''' <summary>
    ''' Tipi di Risultati possibili per il controllo Codice
    ''' </summary>
    Public Enum CheckItemResult As Integer
        ''' <summary>
        ''' Codice valido
        ''' </summary>
        OK
        ''' <summary>
        ''' Città obbligatoria
        ''' </summary>
        CittaObbligatoria
        ''' <summary>
        ''' CAP Obbligatorio
        ''' </summary>
        CAPOgglicatorio
        ''' <summary>
        ''' Sigla provincia obbligatoria
        ''' </summary>
        SiglaProvObbligatoria
        ''' <summary>
        ''' Indirizzo obbligatorio
        ''' </summary>
        IndirizzoObbligatorio
    End Enum
    ''' <summary>
    ''' Controllo Correttezza Informazioni Oggetto
    ''' </summary>
    ''' <param name="Item">Elemento da controllare</param>
    ''' <returns></returns>
    Public Function [CheckItem](ByRef Item As ClienteFattDestinazione) As CheckItemResult
        ' The checks run in this order and the first blank field wins. For example, Citta "Roma"
        ' with CAP " " returns CAPOgglicatorio even when Indirizzo is also empty. Whitespace-only
        ' text counts as blank, and Codice and Nota are never checked.
        If String.IsNullOrWhiteSpace(Item.Citta) Then
            Return CheckItemResult.CittaObbligatoria
        ElseIf String.IsNullOrWhiteSpace(Item.CAP) Then
            Return CheckItemResult.CAPOgglicatorio
        ElseIf String.IsNullOrWhiteSpace(Item.SiglaProv) Then
            Return CheckItemResult.SiglaProvObbligatoria
        ElseIf String.IsNullOrWhiteSpace(Item.Indirizzo) Then
            Return CheckItemResult.IndirizzoObbligatorio
        Else
            Return CheckItemResult.OK
        End If
    End Function
    Public Sub New(ByVal DBParams As TPSqlServer.MSSqlServer.DBParameters)
        ' Both constructors pass the same table, view and field names to AnagBase; only this one
        ' also passes DBParams.
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, TableField_Codice, {TableField_ID})
    End Sub
    Public Sub New()
        MyBase.New(TableName, ViewName, TableField_ID, TableField_Codice, {TableField_ID})
    End Sub
End Class
