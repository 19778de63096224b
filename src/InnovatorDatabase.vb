' Defines an abstract database layer: a MustInherit base keeps the connection XML node and a
' transaction flag, and exposes overridable hooks for connecting, transactions, queries, schema
' changes and SQL-dialect fragments that a provider subclass fills in. A nested class holds a
' permissions function name and a list-size limit. A separate utility class reads the password
' attribute from the same kind of connection node and reverses a repeating-key XOR encoding when a
' marker prefix is present.
Imports System.Data
Imports System.Xml
Imports System.Collections

''' <summary>
''' Most overridable members here have empty bodies, so unless a subclass overrides them, functions
''' return their type's default (Nothing, 0 or False) and subs do nothing.
''' </summary>
Public MustInherit Class InnovatorDatabase
    Protected connectionString As String
    Protected databaseName As String
    Protected databaseConnectType As String
    ''' <summary>
    ''' Set from the constructor so subclasses can read connection settings; the other string fields
    ''' are not assigned here and stay Nothing until a subclass sets them.
    ''' </summary>
    Protected databaseConnectNd As XmlElement
    Protected isTransactionActive As Boolean ' = False - default initialization

    Public CommandTimeout As Integer = 3900

    Public MustOverride Function sqlSelectFromNothing() As String
    Friend MustOverride Function ConvertDotNetDateToSqlDate(ByVal dt As Date) As String

    ''' <summary>
    ''' Only stores the node and clears the transaction flag; no connection is opened here.
    ''' </summary>
    Public Sub New(ByVal DBConnectNd As XmlElement)
        databaseConnectNd = DBConnectNd
        isTransactionActive = False
    End Sub

    Public Overridable Sub OpenConnection()
    End Sub

    Public Overridable Sub CloseConnection()
    End Sub

    Public Overridable Sub BeginTransaction()
    End Sub

    Public Overridable Sub BeginTransaction(ByVal level As IsolationLevel)
    End Sub

    Public Overridable Sub CommitTransaction()
    End Sub

    Public Overridable Sub RollbackTransaction()
    End Sub

    Public Overridable Sub RollbackAndClose()
    End Sub

    Public Overridable ReadOnly Property HasActiveTransaction() As Boolean
        Get
        End Get
    End Property

    Public Overridable ReadOnly Property ConnectionState() As ConnectionState
        Get
        End Get
    End Property

    Public Overridable Function ExecutePageSelect(ByVal sql As String, ByVal curPage As Integer, ByVal pageSize As Integer, ByVal orderBy As String, ByRef itemCount As Integer, ByVal maxRecords As Integer) As InnovatorDataSet
    End Function

    Public Overridable Function ExecuteSelect(ByVal sql As String) As InnovatorDataSet
    End Function

    ' params: parameter name (@name in sql) -> value
    Public Overridable Function ExecuteSelect(ByVal sql As String, ByVal params As Hashtable) As InnovatorDataSet
    End Function

    Public Overridable Function CallSelect(ByVal procName As String, ByRef params As Hashtable) As InnovatorDataSet

    End Function
    Public Overridable Function CallSelectScalar(ByVal procName As String, ByRef params As Hashtable) As Object

    End Function

    Public Overridable Function ExecuteQuery(ByVal sql As String) As InnovatorDataSet4Update
    End Function

    Public Overridable Function ExecuteSQL(ByVal sql As String) As Integer
    End Function

    Public Overridable Function ExecuteSQL(ByVal sql As String, ByVal params As Hashtable) As Integer
    End Function

    ''' <summary>
    ''' Passes a literal as the ByRef rollback argument, so VB hands over a temporary and any
    ''' rollback SQL the two-argument overload writes back is discarded.
    ''' </summary>
    Public Overridable Function ExecuteDDL(ByVal sql As String) As Boolean
        Return ExecuteDDL(sql, "")
    End Function

    Public Overridable Function ExecuteDDL(ByVal sql As String, ByRef rollback_sql As String) As Boolean
    End Function

    Public Overridable Function GetTableName(ByVal name As String) As String
    End Function

    Public Overridable Function sqlNull() As String
    End Function

    Public Overridable Function sqlNow() As String
    End Function

    Public Overridable Function sqlSubstring() As String
    End Function

    Public Overridable Function sqlLength() As String
    End Function

    Public Overridable Function sqlStringPlus() As String
    End Function

    Public Overridable Function sqlCast(ByVal data As String, ByVal InnovatorType As String) As String
    End Function

    Public Overridable Sub CreateTable(ByVal tableName As String)
    End Sub

    Public Overridable Sub RenameTable(ByVal oldTableName As String, ByVal newTableName As String)
    End Sub

    Public Overridable Sub DropTable(ByVal tableName As String)
    End Sub

    Public Overridable Sub AddColumn(ByVal tableName As String, ByVal columnName As String, ByVal columnDefinition As String)
    End Sub

    Public Overridable Sub RenameColumn(ByVal tableName As String, ByVal oldColumnName As String, ByVal newColumnName As String)
    End Sub

    Public Overridable Sub AlterColumn(ByVal tableName As String, ByVal columnName As String, ByVal oldColumnDefinition As String, ByVal newColumnDefinition As String)
    End Sub

    Public Overridable Sub DropColumn(ByVal tableName As String, ByVal columnName As String)
    End Sub

    Public Overridable Sub AddColumnConstraints(ByVal tableName As String, ByVal columName As String, ByVal defaultConstr As String)
    End Sub

    Public Overridable Sub DropColumnConstraints(ByVal tableName As String, ByVal columnName As String)
    End Sub

    Public Overridable Function GetExistentIndexName(ByVal tableName As String, ByVal columnName As String) As String
    End Function

    Public Overridable Function GetNewIndexName() As String
    End Function

    Public Overridable Sub AddIndex(ByVal tableName As String, ByVal columnName As String)
    End Sub

    Public Overridable Sub RemoveIndex(ByVal tableName As String, ByVal columnName As String)
    End Sub

    Public Overridable Sub InsertOneRow(ByVal tableName As String, ByRef hTable As Hashtable)
    End Sub

    Public Overridable Sub UpdateOneRow(ByVal tableName As String, ByVal whereCond As String, ByRef hTable As Hashtable)
    End Sub

    Public Overridable Function GetNextSequenceValue(ByVal sequenceID As String, ByVal criteriaType As String) As String
    End Function

    Public Overridable Function TableExists(ByVal tableName As String) As Boolean
    End Function

    Public Overridable Function GetExistentPKName(ByVal tableName As String) As String
    End Function

    Public Overridable Function GetNewPKName() As String
    End Function

    Public Overridable Function GetExistentUConstrName(ByVal tableName As String) As String
    End Function

    Public Overridable Function GetNewUConstrName() As String
    End Function

    Public Overridable Function GetExistentFKName(ByVal tableName As String, ByVal columnName As String) As String
    End Function

    Public Overridable Function GetNewFKName() As String
    End Function

    Public Overridable Function GetExistentDefConstrName(ByVal tableName As String, ByVal columnName As String) As String
    End Function

    Public Overridable Function GetNewDefConstrName() As String
    End Function

    Public Overridable Function ParseDBError(ByVal ErrorDescription As String) As String()
    End Function

    ''' <summary>
    ''' Unlike most members, this one has a body: it returns an empty string unless a subclass
    ''' overrides it.
    ''' </summary>
    Public Overridable Function GetDBObjectOwnerPrefix() As String
        Return ""
    End Function

    Friend Class PermissionsFunction
        Private Const VERSION As String = "0002"
        ' 2+3300*5 = 16502 < 16535
        Friend Const MAX_IDENTITY_LIST_LENGTH As Integer = 3300

        ''' <summary>
        ''' Built once from the base name and VERSION, so changing VERSION changes the name every
        ''' caller gets.
        ''' </summary>
        Friend Shared ReadOnly ShortName As String = "aras_getPermissionsEx" & VERSION
        ''' <summary>
        ''' Shared and writable, so there is one value for the whole process, and it starts empty
        ''' until something assigns it.
        ''' </summary>
        Friend Shared FullName As String = ""
    End Class
End Class

Public Class DBUTIL1
    ''' <summary>
    ''' With flag True, encodes str as the decimal code of each character XORed with the matching
    ''' key character, joined by colons; with flag False, splits that text on colons and XORs each
    ''' number back into a character. For example, "AB" with Pass "K" gives 65 Xor 75 = 10 and 66
    ''' Xor 75 = 9, so "10:9", and decoding "10:9" with "K" returns "AB".
    ''' </summary>
    Public Shared Function VignereXOR(ByVal str As String, ByVal Pass As String, ByVal flag As Boolean) As String
        Dim x As Integer = 0
        Dim result As String = ""

        'XOR every character of the string with appropriate character from the pass starting at the beggining,
        'if at the end of pass, return to the begging of pass
        x = 0
        If flag Then
            Dim i As Integer
            For i = 1 To Len(str)
                ' The separator goes before every value except the first, so there is no leading
                ' or trailing colon.
                If result <> "" Then result = result & ":"
                ' Mid is 1-based, so x + 1 picks the key character for the 0-based key position x.
                result = result & (AscW(Mid(str, i, 1)) Xor AscW(Mid(Pass, x + 1, 1)))
                ' Wraps the key index back to 0 after its last character; Pass must be non-empty,
                ' because both the lookup above and this Mod fail on an empty key.
                x = (x + 1) Mod Len(Pass)
            Next
        Else
            Dim splitS() As String
            splitS = Split(str, ":")
            Dim i As Integer
            For i = 0 To UBound(splitS)
                ' CInt fails on any part that is not a number, so the input must be colon-joined
                ' numbers like the encode branch produces; the key walk starts at the first key
                ' character just as in encoding, which is what makes the XOR invert.
                result = result & ChrW(CInt(splitS(i)) Xor AscW(Mid(Pass, x + 1, 1)))
                x = (x + 1) Mod Len(Pass)
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the pwd attribute unchanged unless it starts with the marker prefix; in that case
    ''' the prefix is removed and the rest is decoded with the fixed key. XmlElement.GetAttribute
    ''' returns an empty string for a missing attribute, so an absent password comes back empty, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function getpwd(ByVal DBConnectNd As XmlElement) As String
        Dim pwd As String = DBConnectNd.GetAttribute("pwd")
        Dim obfuscationPrefix As String = "###1#"
        If pwd.StartsWith(obfuscationPrefix) Then
            pwd = pwd.Substring(obfuscationPrefix.Length)
            pwd = VignereXOR(pwd, "/Envelope/Body/Result/Item", False)
        End If
        Return pwd
    End Function
End Class
