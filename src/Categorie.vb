' Reads and writes category rows in SQL Server through one connection that the constructor opens
' and Dispose closes, so every call must come between those two. Lists and GetItem read the view,
' while code lookups and uniqueness counts query the table. Inserts, updates and deletes go
' through stored procedures, and the Categoria passed ByRef carries the returned ID and timestamp
' back to the caller. Validation is done only in CheckItem, and none of the write methods call it.
Imports TPSqlServer
Imports System.Data.SqlClient
Imports TPCommon

Public Class Categorie
    Implements IDisposable

    ''' <summary>
    ''' This connection is shared by every method. The constructor sets it, and Dispose closes it
    ''' and sets it to Nothing, so later calls hand Nothing to the helper.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    Public Const TableName As String = "Categoria"
    Public Const ViewName As String = "viewCategoria"

    ''' <summary>
    ''' The field constants also build the stored-procedure parameter names by prefixing "@", so
    ''' renaming one changes the parameter that is sent.
    ''' </summary>
    Public Const TableField_ID As String = "IDCategoria"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Nota As String = "Nota"

    ''' <summary>
    ''' This timestamp is returned by the insert and update procedures and sent back, as it was last
    ''' held, to the update and delete procedures.
    ''' </summary>
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_Nota As String = "Nota"

    ''' <summary>
    ''' This is a value type, so the write methods take it ByRef in order to store the generated ID
    ''' and timestamp in the caller's own copy.
    ''' </summary>
    Public Structure Categoria
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Nota As String
        Public TimeStamp As Object
        ''' <summary>
        ''' An ID of -1 marks an unsaved item. CheckUniqueItemCod treats -1 as a new item, and
        ''' GetItem returns this default when no row matches.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Returns True when no other row uses this code. With IDCategoria -1 any match counts.
    ''' Otherwise the item's own row is excluded: re-saving item 7 with its own code counts only
    ''' rows whose ID is not 7, so it passes.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal IDCategoria As Integer) As Boolean

        Dim SQLQuery As String

        If IDCategoria = -1 Then
            ' Single quotes are doubled so the code can sit inside the SQL string literal. The
            ' value is also trimmed, so " A1 " is compared as "A1".
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName, Codice.Replace("'", "''").Trim)
        Else
            SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE IDCategoria <> {1} AND Codice = '{2}'", TableName, IDCategoria, Codice.Replace("'", "''").Trim)
        End If


        Dim MSDB As New MSSqlServer
        Dim Ris As Integer = MSDB.ExecuteScalar(SQLQuery, _DBConn)

        CheckUniqueItemCod = (Ris = 0)
    End Function

    ''' <summary>
    ''' Lists categories that have at least one article in the given department, leaving out
    ''' articles whose CodStato is 999 or 998. Fields are joined as the select list, and Nothing or
    ''' an empty array selects every column.
    ''' </summary>
    Public Function ItemListByDepartmentID(ByVal IDRepartoCassa As Integer, Optional ByVal Fields() As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim Template As String = "SELECT {0} FROM {1} WHERE IDCategoria IN (SELECT " &
            "DISTINCT IDCategoria FROM Articolo WHERE IDRepartoCassa = '{2}' AND " &
            "NOT CodStato IN (999,998))"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            Template = String.Format(Template, "*", ViewName, IDRepartoCassa)
        Else
            Template = String.Format(Template, String.Join(",", Fields), ViewName, IDRepartoCassa)
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            ' Sort is appended as raw SQL, and a blank or whitespace Sort adds no ORDER BY.
            Template &= " ORDER BY " & Sort
        End If


        Dim MSDB As New MSSqlServer
        Return MSDB.GetDataTable(Template, _DBConn, TableField_ID, 360)

    End Function

    ''' <summary>
    ''' Works like the overload above, but the inner join keeps only articles that have a counter
    ''' row for point of sale IDPV with QtaGiacenza above zero.
    ''' </summary>
    Public Function ItemListByDepartmentID(ByVal IDRepartoCassa As Integer, ByVal IDPV As Integer, Optional ByVal Fields() As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim Template As String = "SELECT {0} FROM {1} WHERE IDCategoria IN (SELECT " &
            "DISTINCT IDCategoria FROM Articolo " &
            "INNER JOIN viewArticolo_PuntoVendita_Contatori " &
            "ON viewArticolo_PuntoVendita_Contatori.IDPV = {2} AND viewArticolo_PuntoVendita_Contatori.IDArt = Articolo.IDArt " &
            "AND viewArticolo_PuntoVendita_Contatori.QtaGiacenza > 0 " &
            "WHERE IDRepartoCassa = '{3}' AND " &
            "NOT CodStato IN (999,998))"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            ' Placeholder {2} receives IDPV and {3} receives the department ID, the reverse of the
            ' order in which the parameters are declared.
            Template = String.Format(Template, "*", ViewName, IDPV, IDRepartoCassa)
        Else
            Template = String.Format(Template, String.Join(",", Fields), ViewName, IDPV, IDRepartoCassa)
        End If

        If Not String.IsNullOrWhiteSpace(Sort) Then
            Template &= " ORDER BY " & Sort
        End If


        Dim MSDB As New MSSqlServer
        Return MSDB.GetDataTable(Template, _DBConn, TableField_ID, 360)

    End Function


    ''' <summary>
    ''' Filter and Sort are raw SQL fragments placed after WHERE and ORDER BY. When both are blank,
    ''' ItemList() returns every row of the view.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim Template As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            Template = String.Format(Template, "*", ViewName)
        Else
            Template = String.Format(Template, String.Join(",", Fields), ViewName)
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
    ''' Inserts the item through uspInsCategoria, then copies the output ID and timestamp into Item.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Categoria)

        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.APPLOG, String.Format("Insert Categoria: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        ' The second and third arguments name the parameters whose returned values are read below
        ' as TimeStampFieldValue and IDFieldValue.
        Dim sp As New MSSqlServer.StoredProcedureProperty("uspInsCategoria", "@" & TableField_TimeStampCol, "@" & TableField_ID)

        ' Names and values are paired by position, so both arrays must keep the same length and
        ' order.
        sp.ParametersName = {"@" & TableField_Codice,
                             "@" & TableField_Descrizione,
                             "@" & TableField_Nota,
                             "@" & TableField_TimeStampCol,
                             "@" & TableField_ID}

        ' Nothing and -1 are the initial values for the two output parameters.
        sp.ParametersValue = {Item.Codice,
                              Item.Descrizione,
                              Item.Nota,
                              Nothing,
                              -1}

        Dim MSDB As New MSSqlServer
        MSDB.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.ID = sp.IDFieldValue
        Item.TimeStamp = sp.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As Categoria)

        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.APPLOG, String.Format("Update Categoria: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        ' No ID parameter is named here, so Item.ID is left as it was.
        Dim sp As New MSSqlServer.StoredProcedureProperty("uspUpdCategoria", "@" & TableField_TimeStampCol, Nothing)

        sp.ParametersName = {"@" & TableField_ID,
                             "@" & TableField_Codice,
                             "@" & TableField_Descrizione,
                             "@" & TableField_Nota,
                              "@Original" & TableField_TimeStampCol,
                             "@" & TableField_TimeStampCol
                            }

        sp.ParametersValue = {Item.ID,
                              Item.Codice,
                              Item.Descrizione,
                              Item.Nota,
                              Item.TimeStamp,
                             Nothing
                             }

        Dim MSDB As New MSSqlServer
        MSDB.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = sp.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by ID, passing the held timestamp. There are no output parameters, so Item is
    ''' unchanged even though it is passed ByRef.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Categoria)

        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.APPLOG, String.Format("Delete Categoria: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        Dim sp As New MSSqlServer.StoredProcedureProperty("uspDelCategoria", Nothing, Nothing)
        sp.ParametersName = {"@" & TableField_ID,
                             "@" & TableField_TimeStampCol}

        sp.ParametersValue = {Item.ID,
                              Item.TimeStamp}

        Dim MSDB As New MSSqlServer
        MSDB.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    End Sub

    ''' <summary>
    ''' Returns the ID for a code, or -1 when the code is blank or not found. When MakeItem is True,
    ''' a missing code is inserted and the new ID is returned.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, Optional MakeItem As Boolean = False, Optional Descrizione As String = Nothing) As Integer

        If String.IsNullOrWhiteSpace(Codice) Then Return -1

        Dim SQLQuery As String

        SQLQuery = String.Format("SELECT {0} FROM {1} WHERE Codice = '{2}'", TableField_ID, TableName, Codice.Replace("'", "''").Trim)

        Dim MSDB As New MSSqlServer
        Dim Temp As Object
        Temp = MSDB.ExecuteScalar(SQLQuery, _DBConn)

        ' Temp is Nothing when no row matches. Otherwise its value is converted to Integer when
        ' assigned.
        GetItemID = -1
        If Temp IsNot Nothing Then
            GetItemID = Temp
        End If

        ' For example, GetItemID("X9", True) with no such row inserts code "X9" with description
        ' "Categoria X9" and returns the ID set by AddItem.
        If GetItemID = -1 AndAlso MakeItem Then
            Dim Item As Categoria
            Item.SetDefault()
            Item.Codice = Codice.Trim
            If String.IsNullOrEmpty(Descrizione) Then
                ' The default description uses Codice untrimmed, while the stored code is trimmed.
                Item.Descrizione = "Categoria " & Codice
            Else
                Item.Descrizione = Descrizione
            End If
            AddItem(Item)

            GetItemID = Item.ID
        End If

    End Function

    ''' <summary>
    ''' When no description matches, this always inserts a new item with an empty code, so it
    ''' returns -1 only for blank input.
    ''' </summary>
    Public Function GetItemID_ByDescr(ByVal Descrizione As String) As Integer

        If String.IsNullOrWhiteSpace(Descrizione) Then Return -1

        Dim SQLQuery As String

        SQLQuery = String.Format("SELECT {0} FROM {1} WHERE Descrizione = '{2}'", TableField_ID, TableName, Descrizione.Replace("'", "''").Trim)

        Dim MSDB As New MSSqlServer
        Dim Temp As Object
        Temp = MSDB.ExecuteScalar(SQLQuery, _DBConn)

        GetItemID_ByDescr = If(Temp Is Nothing, -1, Temp)

        If GetItemID_ByDescr = -1 Then
            Dim Item As Categoria
            Item.SetDefault()
            Item.Descrizione = Descrizione
            AddItem(Item)

            GetItemID_ByDescr = Item.ID
        End If


    End Function

    ''' <summary>
    ''' Returns the matching row from the view, or a default Categoria with ID -1 when none matches.
    ''' </summary>
    Public Function GetItem(ByVal IDCategoria As Integer) As Categoria

        Dim Item As Categoria
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDCategoria = {1}", ViewName, IDCategoria)

        Dim MSDB As New MSSqlServer

        Dim Reader As SqlDataReader = MSDB.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)


        Item = New Categoria
        Item.SetDefault()
        If Reader.Read Then
            Item.ID = Reader(TableField_ID)
            Item.Codice = Reader(TableField_Codice).ToString
            Item.Descrizione = Reader(TableField_Descrizione).ToString
            Item.Nota = Reader(TableField_Nota).ToString
            ' The timestamp is kept as a raw Object so it can be sent back unchanged to UpdItem or
            ' DelItem.
            Item.TimeStamp = Reader(TableField_TimeStampCol)
        End If
        Reader.Close()

        Return Item

    End Function

    ''' <summary>
    ''' These are CheckItem's results, listed in the order the checks run.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum

    ''' <summary>
    ''' Only the first failure is returned, so an item with both code and description blank reports
    ''' CodiceObbligatorio. The uniqueness query runs only when a code is present.
    ''' </summary>
    Public Function CheckItem(ByRef Item As Categoria) As CheckItemResult

        If String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If

        Return CheckItemResult.OK

    End Function

    Sub New(DBParams As MSSqlServer.DBParameters)

        Dim MSDB As New MSSqlServer
        _DBConn = MSDB.OpenDBConn(DBParams, 400, 120)

    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes every Dispose call after the first do nothing.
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

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
