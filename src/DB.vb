Option Explicit On
Imports System.Text
Imports System.Web

''' <summary>
''' Wraps the database connection opened for one call context. InitGlobalDBVariables must run first,
''' because it sets DatabaseName, ActiveDatabases and InnDatabase, and nearly every other instance
''' member uses them. The commit, rollback and close methods then act on each connection recorded in
''' ActiveDatabases.
''' </summary>
Public Class DB : Inherits CCProxy
    Public DatabaseName As String
    Public DatabaseConnectType As String
    ''' <summary>
    ''' Used as a set of opened connections: the keys are InnovatorDatabase objects and each value
    ''' is the set size at insertion time (0, 1, ...), so key iteration order is not guaranteed.
    ''' </summary>
    Public ActiveDatabases As Hashtable
    ''' <summary>
    ''' Primary connection, set by InitGlobalDBVariables and Nothing until that call finds a
    ''' configuration; the sql* helpers and the request handlers all dereference it.
    ''' </summary>
    Public InnDatabase As InnovatorDatabase
    ''' <summary>
    ''' Physical table names resolved through InnDatabase.GetTableName for the logical names ACCESS,
    ''' IDENTITY, ALIAS, MEMBER, SEQUENCE, USER and PERMISSION; they are assigned only when a
    ''' configuration is found.
    ''' </summary>
    Public tblAccess As String
    Public tblIdentity As String
    Public tblAlias As String
    Public tblMember As String
    Public tblSequence As String
    Public tblUser As String
    Public tblPermission As String

    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

    ''' <summary>
    ''' Returns True only when a configuration element exists for dbName and a connection was
    ''' opened. On False the table-name fields keep their earlier values. Each call replaces
    ''' ActiveDatabases with a new table, so connections recorded by an earlier call leave the set
    ''' that the commit, rollback and close methods walk.
    ''' </summary>
    Public Function InitGlobalDBVariables(ByVal dbName As String) As Boolean
        InitGlobalDBVariables = False
        InnDatabase = Nothing
        ' Must exist before GetDatabase runs, because GetDatabase adds the newly opened connection
        ' to it.
        ActiveDatabases = New Hashtable()

        ' GetDatabase reads DatabaseName, so it has to be assigned first.
        DatabaseName = dbName
        InnDatabase = GetDatabase()

        If Not InnDatabase Is Nothing Then
            tblAlias = InnDatabase.GetTableName("ALIAS")
            tblAccess = InnDatabase.GetTableName("ACCESS")
            tblUser = InnDatabase.GetTableName("USER")
            tblMember = InnDatabase.GetTableName("MEMBER")
            tblIdentity = InnDatabase.GetTableName("IDENTITY")
            tblSequence = InnDatabase.GetTableName("SEQUENCE")
            tblPermission = InnDatabase.GetTableName("PERMISSION")
            ' Passes the same configuration element to the shared SQLServerDatabase initializer,
            ' after the instance connection is already open.
            Aras.Server.CoreCS.SQLServerDatabase.InitDatabase(InnovatorServerConfig.GetServerConfig().GetDBXmlConfig(DatabaseName))
            InitGlobalDBVariables = True
        End If
    End Function

    ''' <summary>
    ''' Looks up the XML configuration for DatabaseName, builds a SQL Server connection from it,
    ''' opens it and records it in ActiveDatabases. Returns Nothing and leaves ActiveDatabases
    ''' untouched when no configuration element exists. ActiveDatabases must already be created.
    ''' </summary>
    Public Function GetDatabase() As InnovatorDatabase
        Dim dbElement As System.Xml.XmlElement
        Dim Database As InnovatorDatabase = Nothing
        dbElement = InnovatorServerConfig.GetServerConfig().GetDBXmlConfig(DatabaseName)
        If Not IsNothing(dbElement) Then
            Database = New InnovatorSQLServerDatabase(dbElement)
            If Not IsNothing(Database) Then
                ' The timeout is read from the operating parameter CommandTimeout with "3900" as
                ' the fallback argument; CInt throws if the resulting value is not numeric.
                Database.CommandTimeout = CInt(InnovatorApplication.GetOperatingParameter("CommandTimeout", "3900"))
                Database.OpenConnection()
                ' A new object is added on each call, and its value is the set size before
                ' insertion: the first connection gets 0 and the second gets 1.
                ActiveDatabases.Add(Database, ActiveDatabases.Count)
            End If
        End If
        Return Database
    End Function

    ''' <summary>
    ''' Commits only the connections that report an open transaction, so calling it when none was
    ''' started does nothing; an exception from one commit stops the loop before later connections.
    ''' </summary>
    Public Sub CommitTransactions()
        Dim db As InnovatorDatabase
        For Each db In ActiveDatabases.Keys
            If db.HasActiveTransaction Then
                db.CommitTransaction()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same walk as CommitTransactions, with a rollback instead of a commit; connections without an
    ''' active transaction are skipped.
    ''' </summary>
    Public Sub RollbackDBTransactions()
        Dim db As InnovatorDatabase
        For Each db In ActiveDatabases.Keys
            If db.HasActiveTransaction Then
                db.RollbackTransaction()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Closes each recorded connection that is not already closed, so repeated calls do not close
    ''' twice; the connections stay in ActiveDatabases afterwards.
    ''' </summary>
    Public Sub CloseDBConnections()
        Dim db As InnovatorDatabase
        For Each db In ActiveDatabases.Keys
            If db.ConnectionState <> ConnectionState.Closed Then
                db.CloseConnection()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The sql* functions return dialect-specific SQL fragments from InnDatabase (the
    ''' null-replacement function, current time, substring, length, string concatenation, casts, a
    ''' select without a table); RebuildKeyedName stitches these into generated expressions.
    ''' </summary>
    Public Function sqlNull() As String
        Return InnDatabase.sqlNull()
    End Function

    Public Function sqlNow() As String
        Return InnDatabase.sqlNow()
    End Function

    Public Function sqlSubstring() As String
        Return InnDatabase.sqlSubstring()
    End Function

    Public Function sqlLength() As String
        Return InnDatabase.sqlLength()
    End Function

    Public Function sqlStringPlus() As String
        Return InnDatabase.sqlStringPlus()
    End Function

    Public Function sqlCast(ByVal data As String, ByVal InnovatorType As String) As String
        Return InnDatabase.sqlCast(data, InnovatorType)
    End Function

    Public Function sqlSelectFromNothing() As String
        Return InnDatabase.sqlSelectFromNothing()
    End Function

    ''' <summary>
    ''' Example: "Part BOM" becomes "PART_BOM". Only spaces are replaced; every other character
    ''' passes through apart from upper-casing.
    ''' </summary>
    Public Function GenerateTableName(ByVal itemTypeName As String) As String
        Dim tableName As String
        tableName = UCase(Replace(itemTypeName, " ", "_"))
        Return tableName
    End Function

    ''' <summary>
    ''' Queries Alias items whose source_id is the given user (the current user when userID is
    ''' empty) through GetItem. It returns the related Identity ids joined with commas, such as
    ''' "A1,B2". It returns an empty string when there are no aliases, or when any Identity element
    ''' lacks an id, in which case ids already collected are dropped.
    ''' </summary>
    Public Function GetUserAliases(ByVal userID As String) As String
        Dim curElem As System.Xml.XmlElement
        Dim RetVal As String
        Dim userItem As System.Xml.XmlDocument = CreateXMLDocument()
        Dim identityList As System.Xml.XmlNodeList
        Dim userResult As System.Xml.XmlDocument = CreateXMLDocument()
        Dim iID As String
        If userID = "" Then
            ' The id is concatenated into the XML text as is, so it must not contain markup
            ' characters or LoadXml will throw.
            userItem.LoadXml("<Item type='Alias'><source_id>" & GetUserID() & "</source_id></Item>")
        Else
            userItem.LoadXml("<Item type='Alias'><source_id>" & userID & "</source_id></Item>")
        End If
        Me.GetItem(userItem, userResult)
        ' The XPath expects the Envelope/Body/Result response shape filled in by GetItem, with
        ' each Alias carrying its related Identity expanded inline.
        identityList = userResult.SelectNodes("/Envelope/Body/Result/Item[@type='Alias']/related_id/Item[@type='Identity']")
        RetVal = ""
        For Each curElem In identityList
            iID = curElem.GetAttribute("id")
            If iID = "" Then
                GetUserAliases = ""
                Exit Function
            End If
            If RetVal <> "" Then RetVal = RetVal & ","
            RetVal = RetVal & iID
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' Recomputes the keyed_name column for item types, optionally limited to the comma-separated
    ''' names in the request's ItemTypes element. That list is expanded with the members of any
    ''' polymorphic type named in it. Types with a keyed-name event are updated row by row through
    ''' CCO.Utilities.UpdateKeyedName; every other type gets one set-based UPDATE. Writes "ok" to
    ''' outDom on success, or stops at the first error.
    ''' </summary>
    Friend Sub RebuildKeyedName(ByVal inDom As System.Xml.XmlDocument, ByVal outDom As System.Xml.XmlDocument)
        Dim Database As InnovatorDatabase = InnDatabase
        Dim idIdx As String
        Dim ids As ArrayList
        Dim ItemtypeTbl As String = InnDatabase.GetTableName("ItemType")
        Dim sSQL As String
        Dim rs As InnovatorDataSet
        Dim TableName As String
        Dim plusMarker As String
        Dim substrMark As String
        Dim ItemTypeIDs As String = ""
        Dim RequestItemTypes As System.Xml.XmlElement = inDom.SelectSingleNode("//ItemTypes")

        If Not RequestItemTypes Is Nothing Then
            ItemTypeIDs = RequestItemTypes.InnerText
            If ItemTypeIDs <> "" Then
                Dim PropertyTableName As String = InnDatabase.GetTableName("Morphae")
                Dim itemTypeNames As New StringBuilder()
                ' Each entry is treated as an item type name and added quoted. If it names a
                ' polymorphic type, the names of its member types are looked up through the
                ' Morphae table and added after it. Example: "Part,Doc", where Doc is polymorphic
                ' over DocA and DocB, yields ,'Part','Doc','DocA','DocB'.
                For Each id As String In ItemTypeIDs.Split(","c)
                    If id <> "" Then
                        id = EscapeString(id)
                        itemTypeNames.AppendFormat(",'{0}'", id)
                        sSQL = String.Format("SELECT name FROM {0} WHERE id IN (SELECT related_id FROM {1} WHERE source_id IN (SELECT id FROM {0} WHERE name ='{2}' AND implementation_type='polymorphic'))", ItemtypeTbl, PropertyTableName, id)
                        rs = Database.ExecuteSelect(sSQL)
                        While Not rs.Eof
                            itemTypeNames.AppendFormat(",'{0}'", EscapeString(CStr(rs.Item("name"))))
                            rs.MoveNext()
                        End While
                        rs.Close()
                        rs = Nothing
                    End If
                Next
                ' Drops the leading comma written before the first name, so ",'Part','Doc'"
                ' becomes "'Part','Doc'", ready for the IN list below.
                ItemTypeIDs = itemTypeNames.ToString(1, itemTypeNames.Length - 1)
            End If
        End If

        ' Polymorphic types are never rebuilt directly. With no name filter, every other item type
        ' is selected.
        sSQL = "SELECT id FROM " & ItemtypeTbl & " WHERE implementation_type != 'polymorphic' "
        If ItemTypeIDs <> "" Then
            sSQL = sSQL & " AND name IN (" & ItemTypeIDs & ")"
        End If
        rs = Database.ExecuteSelect(sSQL)

        ' RowsNumber only presizes the list. All ids are read and this result set is closed before
        ' any per-type query opens another.
        ids = New ArrayList(rs.RowsNumber)
        While Not rs.Eof
            ids.Add(rs.Item("id"))
            rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing

        plusMarker = sqlStringPlus()
        substrMark = sqlSubstring()
        Dim prop_table_name As String = InnDatabase.GetTableName("Property")

        For Each idIdx In ids
            ' Item type definitions come from the server cache by id. A cache miss aborts the
            ' whole rebuild with an error in outDom, and types already processed stay updated.
            Dim ItemType As System.Xml.XmlElement = CCO.Cache.GetItemTypeFromCache(idIdx, "id")
            Dim fieldName As String
            If ItemType Is Nothing Then
                Dim errMessage As String = CCO.ErrorLookup.Lookup("RebuildKeyedName_ItemTypeWithIDNotFound", idIdx)
                CCO.XML.SetErrorMessage(outDom, 1, errMessage, "GetItemTypeFromCache for id " & idIdx & " returned Nothing")
                Exit Sub
            End If

            TableName = InnDatabase.GetTableName(ItemType.GetAttribute("instance_data"))
            ' For types with a keyed-name event, each row id of the instance table is passed to
            ' UpdateKeyedName, which reports into outDom; the first fault ends the whole rebuild.
            If CCO.Utilities.ItemTypeHasGetKeyedNameEvent(ItemType) Then
                Dim item As String
                'We will call to the method just for refresh keyed_name field
                sSQL = String.Format("SELECT id FROM {0}", TableName)
                rs = Database.ExecuteSelect(sSQL)
                While Not rs.Eof
                    item = rs.Item("id")
                    CCO.Utilities.UpdateKeyedName(ItemType, item, outDom)

                    'Exit if error detected
                    If CCO.XML.HasFault(outDom, False) Then
                        Exit Sub
                    End If
                    rs.MoveNext()
                End While
                rs.Close()
                rs = Nothing
            Else

                ' Reads the properties that make up the keyed name, in keyed_name_order; foreign
                ' and federated properties are left out.
                sSQL = String.Format("SELECT name FROM {0} WHERE source_id='{1}' AND keyed_name_order IS NOT NULL AND data_type!='foreign' AND data_type!='federated' ORDER BY keyed_name_order", prop_table_name, DB.EscapeString(idIdx))
                rs = Database.ExecuteSelect(sSQL)

                ' With no ordered properties, the keyed name falls back to the row's id.
                If rs.Eof Then
                    fieldName = "id"
                Else
                    fieldName = ""
                    While Not rs.Eof
                        If fieldName <> "" Then
                            fieldName = fieldName & " " & plusMarker & " "
                        End If
                        ' Each property becomes the null-replacement function around NULLIF(' ' +
                        ' value cast to VARCHAR(128), ' '). An empty or null value therefore
                        ' contributes nothing, and a non-empty value contributes a leading space
                        ' plus its text. The terms are joined with the concatenation operator.
                        fieldName = fieldName & _
                         sqlNull() & "(NULLIF(' ' " & plusMarker & " " & _
                         sqlNull() & "(" & _
                         sqlCastEx(CStr(rs.Item("name")), "string", "128", "", "") & _
                         ",''),' '),'')"
                        rs.MoveNext()
                    End While
                    ' Taking the substring from position 2 removes the first leading space and
                    ' caps the result at 128 characters. Example: name "A1" and rev "B" give " A1
                    ' B", which is stored as "A1 B".
                    fieldName = substrMark & "(" & fieldName & ", 2, 128)"
                End If
                rs.Close()
                rs = Nothing
                ' One UPDATE without a WHERE clause sets keyed_name on every row of the type's
                ' table.
                sSQL = String.Format("UPDATE {0} SET keyed_name={1}", TableName, fieldName)
                Database.ExecuteSQL(sSQL)
            End If
        Next

        CCO.XML.MakeResponseMessage(outDom, "ok")
    End Sub

    ''' <summary>
    ''' Superuser-only. Sets locked_by_id to null on every table named by an ItemType's
    ''' instance_data, so every item of every type ends up unlocked.
    ''' </summary>
    Public Sub unlockAll(ByRef inDom As System.Xml.XmlDocument, ByRef outDom As System.Xml.XmlDocument)
        If CCO.Permissions.set_error_if_not_superuser(outDom, "unlockAll", True) Then Exit Sub

        Dim inext As Integer
        Dim tbllist As New ArrayList
        Dim sSQL As String
        Dim Database As InnovatorDatabase = InnDatabase
        Dim rs As InnovatorDataSet
        Dim tbl As String

        sSQL = "select instance_data from " & InnDatabase.GetTableName("itemType")
        rs = Database.ExecuteSelect(sSQL)
        While Not rs.Eof
            ' Instance names are mapped to physical table names, and empty results are skipped.
            tbl = InnDatabase.GetTableName(rs.Item(0))
            If tbl <> "" Then
                tbllist.Add(tbl)
            End If
            rs.MoveNext()
        End While

        ' The updates run only after the select has been fully read, one statement per table.
        For inext = 0 To tbllist.Count - 1
            sSQL = "update " & tbllist.Item(inext).ToString & " set locked_by_id = null"
            Database.ExecuteSQL(sSQL)
        Next

        MakeResponseMessage(outDom, "Ok")
    End Sub


    ''' <summary>
    ''' The Invoke_ methods forward the same request and response documents unchanged to the
    ''' matching method.
    ''' </summary>
    Public Sub Invoke_SetUserWorkingDirectory(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        Me.SetUserWorkingDirectory(itemDom, responseDom)
    End Sub


    ''' <summary>
    ''' Stores the request Item's workingDir attribute in working_directory for the user given by
    ''' the Item's id attribute, or the current user when id is absent. An empty workingDir is
    ''' rejected with an error rather than clearing the column.
    ''' </summary>
    Public Sub SetUserWorkingDirectory(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        Dim DB As InnovatorDatabase = InnDatabase
        Dim Item As System.Xml.XmlElement = GetRequestItem(itemDom)
        Dim sSQL As String
        Dim userID, workingDir, messg, errorString As String
        If Item Is Nothing Then
            messg = CCO.ErrorLookup.Lookup("SetUserWorkingDirectory_InternalError")
            SetErrorMessage(responseDom, -1, messg, "GetRequestItem of itemDom returned Nothing: tag Item expected")
            Exit Sub
        End If
        userID = Item.GetAttribute("id")
        If userID = "" Then
            userID = GetUserID()
        End If

        workingDir = Item.GetAttribute("workingDir")
        If workingDir = "" Then
            errorString = CCO.ErrorLookup.Lookup("SetUserWorkingDirectory_DirectoryNotSpecified")
            SetErrorMessage(responseDom, -1, errorString, "SetUserWorkingDirectory: GetAttribute of workingDir returned an empty String")
            Exit Sub
        End If

        ' Both values are passed through EscapeString before being embedded as SQL literals. An id
        ' that matches no row still gets an "Ok" response.
        sSQL = "update " & InnDatabase.GetTableName("USER") & " set working_directory='" & EscapeString(workingDir) & "' where id = '" & EscapeString(userID) & "'"
        'update working directory
        DB.ExecuteSQL(sSQL)
        MakeResponseMessage(responseDom, "Ok")
    End Sub

    Public Sub Invoke_GetUserWorkingDirectory(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        Me.GetUserWorkingDirectory(itemDom, responseDom)
    End Sub


    ''' <summary>
    ''' Reads working_directory for the Item's id, or the current user when id is absent, and places
    ''' it as the inner XML of the element returned by MakeBorders.
    ''' </summary>
    Public Sub GetUserWorkingDirectory(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        Dim DB As InnovatorDatabase = Me.InnDatabase
        Dim Item As System.Xml.XmlElement = GetRequestItem(itemDom)
        Dim sSQL As String
        Dim userID, workingDirectory, errorMessage, errorString As String
        If Item Is Nothing Then
            errorMessage = CCO.ErrorLookup.Lookup("GetUserWorkingDirectory_InternalError")
            SetErrorMessage(responseDom, -1, errorMessage, "GetUserWorkingDirectory: getRequestItem of itemDom returned Nothing")
            Exit Sub
        End If
        userID = Item.GetAttribute("id")
        If userID = "" Then
            userID = GetUserID()
        End If

        ' Any exception from the query or from reading column 0 is trapped into Err and reported
        ' with its number and description instead of being thrown.
        On Error Resume Next
        sSQL = _
        "select working_directory " & _
         "from " & InnDatabase.GetTableName("USER") & _
         " where id = '" & EscapeString(userID) & "'"
        workingDirectory = DB.ExecuteSelect(sSQL).Item(0)

        If Err.Number <> 0 Then
            errorString = CCO.ErrorLookup.Lookup("GetUserWorkingDirectory_InternalError")
            SetErrorMessage(responseDom, Err.Number, errorString, "GetUserWorkingDirectory: " & Err.Description)
            Exit Sub
        End If
        ' Restores normal exception handling before the response is built.
        On Error GoTo 0

        Dim newElement As System.Xml.XmlElement = MakeBorders(responseDom)
        ' The value is assigned as InnerXml, so any markup characters in it are parsed rather than
        ' kept as text.
        newElement.InnerXml = workingDirectory
    End Sub

    Public Sub Invoke_GetNextSequence(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        Me.GetNextSequence(itemDom, responseDom)
    End Sub


    ''' <summary>
    ''' Resolves a sequence by the Item's id attribute, or by its name property when id is absent,
    ''' and returns GetNextSequenceValue's result inside the response element. Error codes: 1 no
    ''' Item, 2 neither id nor name, 3 name not found, 4 empty value.
    ''' </summary>
    Public Sub GetNextSequence(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        Dim DB As InnovatorDatabase = Me.InnDatabase
        Dim newElement As System.Xml.XmlElement
        Dim itemNode As System.Xml.XmlElement
        Dim name As String
        Dim seq_id As String
        Dim retval As String
        Dim result As InnovatorDataSet
        Dim sSQL As String
        Dim errorString As String
        Dim errorMessage As String

        itemNode = itemDom.SelectSingleNode("//Item")
        If itemNode Is Nothing Then
            errorString = CCO.ErrorLookup.Lookup("GetNextSequence_InternalError")
            SetErrorMessage(responseDom, 1, errorString, "Tag Item expected")
            Exit Sub
        End If

        seq_id = itemNode.GetAttribute("id")
        If seq_id = "" Then
            name = GetItemProperty(itemNode, "name")
            If name = "" Then
                errorString = CCO.ErrorLookup.Lookup("GetNextSequence_NoNameNoID")
                SetErrorMessage(responseDom, 2, errorString, "GetItemProperty of ID and of name both returned an empty string")
                Exit Sub
            End If

            ' The name is looked up in the table named sequence, and only the first matching row's
            ' id is used.
            sSQL = "select id from sequence" & " where name='" & EscapeString(name) & "'"
            result = DB.ExecuteSelect(sSQL)
            If result.Eof Then
                errorMessage = CCO.ErrorLookup.Lookup("GetNextSequence_SequenceNotFound", name)
                SetErrorMessage(responseDom, 3, errorMessage, "Sequence with the specified name not found in DB")
                Exit Sub
            Else
                seq_id = CStr(result.Item("id"))
            End If
            result.Close()
        End If

        ' An empty return from either the id or the name path is reported below as a corrupted
        ' sequence.
        retval = DB.GetNextSequenceValue(seq_id, "id")

        If retval = "" Then
            errorMessage = CCO.ErrorLookup.Lookup("GetNextSequence_SequenceCorrupted")
            SetErrorMessage(responseDom, 4, errorMessage, "GetNextSequenceValue returned Nothing.")
            Exit Sub
        End If

        newElement = MakeBorders(responseDom)
        newElement.InnerXml = retval
    End Sub

    ''' <summary>
    ''' Superuser-only. Clears all server caches, then deletes every row of the HISTORY table and
    ''' replies "ok".
    ''' </summary>
    Public Sub ClearHistory(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        If CCO.Permissions.set_error_if_not_superuser(responseDom, "ClearHistory", False) Then Exit Sub
        'first, let's erase cache
        CCO.Cache.ClearAllServerCaches()
        With InnDatabase
            'erase cache
            CCO.Cache.ClearAllServerCaches()
            'clear history
            Dim sSQL As String = "delete from " & InnDatabase.GetTableName("HISTORY")
            ' The delete has no WHERE clause, so the whole history is removed.
            .ExecuteSQL(sSQL)
        End With
        MakeResponseMessage(responseDom, "ok")
    End Sub

    Public Sub Invoke_GetCurrentUserID(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        Me.GetCurrentUserID(itemDom, responseDom)
    End Sub

    ''' <summary>
    ''' Sends the current user's id back as the response message.
    ''' </summary>
    Public Sub GetCurrentUserID(ByRef itemDom As System.Xml.XmlDocument, ByRef responseDom As System.Xml.XmlDocument)
        MakeResponseMessage(responseDom, GetUserID())
    End Sub

    ''' <summary>
    ''' Maps a property data type to a SQL column type. An empty prec or scale defaults to 38 or 0,
    ''' so decimal with prec "10" and scale "" gives DECIMAL(10,0). stored_length is used only for
    ''' string, and unrecognised types fall back to VARCHAR(128).
    ''' </summary>
    Public Function GetSQLType(ByVal data_type As String, ByVal stored_length As String, ByVal prec As String, ByVal scale As String) As String
        If prec = "" Then prec = "38"
        If scale = "" Then scale = "0"
        Select Case data_type
            Case "integer", "xsd:positiveInteger"
                GetSQLType = "INTEGER"
            Case "float"
                GetSQLType = "FLOAT"
            Case "decimal"
                GetSQLType = "DECIMAL(" & prec & "," & scale & ")"
            Case "string"
                ' The length is inserted as given, so string callers must pass a non-empty
                ' stored_length.
                GetSQLType = "VARCHAR(" & stored_length & ")"
            Case "date"
                GetSQLType = "DATETIME"
            Case "boolean"
                GetSQLType = "CHAR(1)"
            Case "list", "color list", "filter list"
                GetSQLType = "VARCHAR(64)"
            Case "text", "HTML", "language", "formatted text" 'formatted text is for compatibility
                GetSQLType = "TEXT"
            Case "aras_id", "item", "md5"
                GetSQLType = "CHAR(32)"
            Case "color"
                GetSQLType = "CHAR(7)"
            Case "image"
                GetSQLType = "VARCHAR(128)"
            Case "sequence"
                GetSQLType = "VARCHAR(256)"
            Case Else
                GetSQLType = "VARCHAR(128)"
        End Select
    End Function

    ''' <summary>
    ''' Uses the database's own sqlCast only when all three sizing arguments are Nothing. An empty
    ''' string counts as supplied, so RebuildKeyedName's call with "128", "", "" takes the CAST
    ''' branch and gets VARCHAR(128).
    ''' </summary>
    Public Function sqlCastEx(ByVal data As String, ByVal data_type As String, ByVal stored_length As String, ByVal prec As String, ByVal scale As String) As String
        Dim nullLngth As Boolean = IsNothing(stored_length)
        Dim nullPrec As Boolean = IsNothing(prec)
        Dim nullScale As Boolean = IsNothing(scale)

        If nullLngth And nullPrec And nullScale Then
            sqlCastEx = sqlCast(data, data_type)
        Else
            sqlCastEx = "CAST(" & data & " AS " & GetSQLType(data_type, stored_length, prec, scale) & ")"
        End If
    End Function


    ''' <summary>
    ''' Builds the type part of a column definition: the SQL type from GetSQLType, an optional
    ''' DEFAULT clause, then NULL or NOT NULL. Example: string, length 32, default "x", not
    ''' nullable, action "add" gives "VARCHAR(32) DEFAULT 'x' NOT NULL".
    ''' </summary>
    Public Function GetColumnDefinition(ByVal tableName As String, ByVal columnName As String, ByVal data_type As String, ByVal stored_length As String, ByVal prec As String, ByVal scale As String, ByVal default_value As String, ByVal nullable As Boolean, ByVal action As String) As String

        If IsNothing(nullable) Then nullable = True

        Dim sqlType As String
        sqlType = GetSQLType(data_type, stored_length, prec, scale)

        ' Defaults are converted per type. Dates go through sqlCast of a quoted literal, integers
        ' and decimals stay as given, and floats lose commas and dollar signs, so "1,234.5"
        ' becomes 1234.5. Everything else is quoted, with embedded quotes doubled.
        If Not IsNothing(default_value) Then
            'Change the default_value depends on the data_type
            Select Case data_type
                Case "date"
                    default_value = sqlCast("'" & Replace(default_value, "'", "''") & "'", "date")
                Case "integer", "xsd:positiveInteger", "decimal"
                    'do nothing
                Case "float"
                    'Convert float number according to US format convention
                    default_value = Replace(default_value, ",", "")
                    default_value = Replace(default_value, "$", "")
                Case Else
                    default_value = "'" & Replace(default_value, "'", "''") & "'"
            End Select
            If Not default_value = "" Then
                ' With action "alter", the default is computed but not emitted; only the type and
                ' nullability are returned.
                If Not action = "alter" Then
                    sqlType = sqlType & " DEFAULT " & default_value
                End If
            End If
        Else
            ' With no default, a non-nullable column being added gets an explicit DEFAULT NULL
            ' ahead of NOT NULL.
            If (Not nullable) And (action = "add") Then
                '"ALTER TABLE [tblName] ADD COLUMN [colName] VARCHAR(64) NOT NULL" does not work in SQL Server
                sqlType = sqlType & " DEFAULT NULL"
            End If
        End If

        If nullable Then
            sqlType = sqlType & " NULL"
        Else
            sqlType = sqlType & " NOT NULL"
        End If

        Return sqlType
    End Function

    ''' <summary>
    ''' Drops the table's existing unique constraint, if any. It then recreates one over
    ''' additionalColumns plus every is_keyed property of the item type except propertyToExcludeId,
    ''' leaving out foreign and federated properties. Nothing happens when the table does not exist.
    ''' </summary>
    Private Shared Sub RebuildUniqueConstraintOnTable(ByVal dbConnection As InnovatorDatabase, ByVal itemTypeID As String, ByVal tableName As String, ByVal propertyToExcludeId As String, ByVal additionalColumns As String)
        Dim errorMessage As String

        If dbConnection Is Nothing Then Throw New ArgumentNullException("dbConnection")
        If itemTypeID Is Nothing Then Throw New ArgumentNullException("itemTypeID")
        If tableName Is Nothing Then Throw New ArgumentNullException("tableName")
        If propertyToExcludeId Is Nothing Then Throw New ArgumentNullException("propertyToExcludeId")
        ' additionalColumns is the only argument allowed to be null; null is treated as no extra
        ' columns.
        If additionalColumns Is Nothing Then additionalColumns = ""

        If Not dbConnection.TableExists(tableName) Then
            Exit Sub
        End If

        ' The existing constraint name is looked up with the logical table name, before tableName
        ' is replaced by the physical name used in the DDL.
        Dim existentUConstrName As String = dbConnection.GetExistentUConstrName(tableName)
        tableName = dbConnection.GetTableName(tableName)

        If Not existentUConstrName = "" Then
            'Drop unique constraint if exists
            Dim sql As String = String.Format("ALTER TABLE {0} DROP CONSTRAINT {1}", tableName, existentUConstrName)
            errorMessage = ""
            dbConnection.ExecuteDDL(sql, errorMessage)
        End If

        Dim columnsSQL As String = String.Format("SELECT name FROM {0} WHERE source_id='{1}' AND is_keyed='1' AND id!='{2}' AND data_type!='foreign' AND data_type!='federated'", dbConnection.GetTableName("PROPERTY"), DB.EscapeString(itemTypeID), DB.EscapeString(propertyToExcludeId))
        Dim rs As InnovatorDataSet = dbConnection.ExecuteSelect(columnsSQL)
        ' Extra columns come first: additionalColumns "code" with keyed properties name and rev
        ' gives "code,name,rev".
        Dim ctstr As New Text.StringBuilder(additionalColumns.Trim())

        While Not rs.Eof
            If ctstr.Length > 0 Then ctstr.Append(",")
            ctstr.Append(CStr(rs.Item("name")))
            rs.MoveNext()
        End While

        rs.Close()
        rs = Nothing

        Dim columnsList As String = ctstr.ToString()
        If columnsList.Length > 0 Then
            ' A column list that is only generation, in any case, gets no constraint.
            If columnsList.ToLower <> "generation" Then
                'Create new constraint
                existentUConstrName = dbConnection.GetNewUConstrName()
                columnsSQL = String.Format("ALTER TABLE {0} ADD CONSTRAINT {1} UNIQUE ({2})", tableName, existentUConstrName, columnsList)
                errorMessage = ""
                dbConnection.ExecuteDDL(columnsSQL, errorMessage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds from the item type element's id and instance_data, with no excluded property and no
    ''' extra column.
    ''' </summary>
    Friend Shared Sub RebuildUniqueConstraintOnTable(ByVal dbConnection As InnovatorDatabase, ByVal itemType As System.Xml.XmlElement)
        If itemType Is Nothing Then Throw New ArgumentNullException("itemType")
        RebuildUniqueConstraintOnTable(dbConnection, itemType.GetAttribute("id"), itemType.GetAttribute("instance_data"), "", "")
    End Sub

    ''' <summary>
    ''' The new column is passed as an extra column, and its property id is excluded from the keyed
    ''' query, so it appears once in the list.
    ''' </summary>
    Friend Shared Sub AddToUniqueConstraint(ByVal dbConnection As InnovatorDatabase, ByVal itemTypeID As String, ByVal tableName As String, ByVal propertyID As String, ByVal columnName As String)
        RebuildUniqueConstraintOnTable(dbConnection, itemTypeID, tableName, propertyID, columnName)
    End Sub

    ''' <summary>
    ''' The property id is excluded and no extra column is given, so that property's column is left
    ''' out of the rebuilt constraint.
    ''' </summary>
    Friend Shared Sub RemoveFromUniqueConstraint(ByVal dbConnection As InnovatorDatabase, ByVal itemTypeID As String, ByVal tableName As String, ByVal propertyID As String, ByVal columnName As String)
        RebuildUniqueConstraintOnTable(dbConnection, itemTypeID, tableName, propertyID, "")
    End Sub

    ''' <summary>
    ''' Builds one SELECT per relationship type element, each against the physical table for its
    ''' parent_instance_data, joined with UNION ALL. An empty sequence gives an empty string, and
    ''' each element must be an XmlElement for the loop's cast.
    ''' </summary>
    Public Function BuildSelect1(ByVal selectClause As String, ByVal relationshipTypes As IEnumerable, ByVal whereClause As String) As String
        Dim sSQL As String = ""
        Dim relElem As System.Xml.XmlElement
        Dim instanceType As String
        For Each relElem In relationshipTypes
            instanceType = relElem.GetAttribute("parent_instance_data")

            instanceType = InnDatabase.GetTableName(instanceType)
            If sSQL <> "" Then
                sSQL = sSQL & "UNION ALL "
            End If
            sSQL = sSQL & " SELECT " & selectClause & " FROM " & instanceType & " WHERE " & whereClause
        Next
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a query that counts references to itemID from each property whose data_source is
    ''' ctId, skipping related_id and system properties. It issues one count per owning item type's
    ''' table and sums them. Returns an empty string when no such property exists.
    ''' </summary>
    Public Function BuildSelect2(ByVal itemID As String, ByVal ctId As String) As String
        Dim DB As InnovatorDatabase = InnDatabase
        Dim rs As InnovatorDataSet
        Dim sSQL As String

        Dim propertyTable As String = InnDatabase.GetTableName("PROPERTY")
        Dim ItemTable As String = InnDatabase.GetTableName("ITEMTYPE")

        'Get list of tables and properties of TypeID
        sSQL = _
        " SELECT " & propertyTable & ".name, " & ItemTable & ".instance_data " & _
        " FROM " & propertyTable & _
        " INNER JOIN " & ItemTable & " ON PROPERTY.source_id = ITEMTYPE.id " & _
        " WHERE " & propertyTable & ".data_source = '" & EscapeString(ctId) & "' AND " & _
        propertyTable & ".name!='related_id'"
        rs = DB.ExecuteSelect(sSQL)
        sSQL = ""
        While Not rs.Eof
            If Not Constants.systemProperties.IsMatch(CType(rs.Item("name"), String)) Then
                sSQL = sSQL & " SELECT count(*) counter " & _
                 " FROM " & InnDatabase.GetTableName(rs.Item("instance_data")) & _
                 " WHERE " & CStr(rs.Item("name")) & " = '" & EscapeString(itemID) & "'" & _
                 "  UNION ALL "
            End If
            rs.MoveNext()
        End While
        If sSQL <> "" Then
            ' Cutting the last 11 characters removes the trailing "UNION ALL" and one of its
            ' spaces. The result is a query such as SELECT sum(counter) FROM ( SELECT count(*)
            ' counter FROM T1 WHERE ... UNION ALL SELECT ... ) a.
            sSQL = Left(sSQL, Len(sSQL) - 11)
            sSQL = " SELECT sum(counter) FROM (" & sSQL & ") a "
        End If
        BuildSelect2 = sSQL
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside a SQL string literal, so it's becomes it''s; Nothing is
    ''' returned unchanged.
    ''' </summary>
    Friend Shared Function EscapeString(ByVal strIn As String) As String
        If IsNothing(strIn) Then Return Nothing
        Return strIn.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Forwards to InnovatorApplication.GetOperatingParameter, passing default_value as the
    ''' fallback argument.
    ''' </summary>
    Public Function get_operating_parameter(ByVal key As String, ByVal default_value As Object) As Object
        Return InnovatorApplication.GetOperatingParameter(key, default_value)
    End Function
End Class
