' Wraps a loaded DataSet as a forward-only cursor that keeps a current table index and a current
' row index. The Item accessors and IsNull read or write cells of that row. MoveNext, MoveFirst
' and NextRecordset move the position, and Eof tells the caller when the rows run out. The
' subclasses keep an adapter so that edits to the rows can be written back with Update. The SQL
' Server variant also attaches a SqlCommandBuilder, which generates the adapter's change commands.
Imports System.Data.SqlClient
Imports System.Data.Common

Public Class InnovatorDataSet

    Protected InnDataSet As System.Data.DataSet
    Protected InnDataTable As System.Data.DataTable
    Protected InnDataRowCollection As System.Data.DataRowCollection
    Protected InnDataColumnCollection As System.Data.DataColumnCollection

    Protected InnCurrentRow As Integer
    Protected InnCurrentTable As Integer

    ''' <summary>
    ''' Points the cached table, row and column collections at table i and rewinds to row 0. Every
    ''' accessor reads these cached collections, so they must change together whenever the table
    ''' changes.
    ''' </summary>
    Private Sub InitVariables(ByVal i As Integer)
        InnCurrentTable = i
        InnCurrentRow = 0

        InnDataTable = InnDataSet.Tables(InnCurrentTable)
        InnDataRowCollection = InnDataTable.Rows
        InnDataColumnCollection = InnDataTable.Columns
    End Sub

    Public Sub New(ByVal dataset As System.Data.DataSet)
        InnDataSet = dataset
        ' The dataset must hold at least one table, because Tables(0) is read here.
        InitVariables(0)
    End Sub

    Public Sub WriteXml(ByVal s As System.IO.Stream)
        InnDataSet.WriteXml(s)
    End Sub
    Public ReadOnly Property Fields() As System.Array
        Get
            Dim ColHash As New Hashtable
            Dim drow As System.Data.DataRow

            drow = InnDataRowCollection.Item(InnCurrentRow)
            Return drow.ItemArray

        End Get
    End Property

    ''' <summary>
    ''' Setting a value edits the underlying DataRow, so the change stays pending in the DataSet
    ''' until an adapter Update writes it.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As Object
        Get
            Return InnDataRowCollection.Item(InnCurrentRow).Item(Index)
        End Get
        Set(ByVal Value As Object)
            InnDataRowCollection.Item(InnCurrentRow).Item(Index) = Value
        End Set
    End Property

    Default Public Property Item(ByVal Index As String) As Object
        Get
            Return InnDataRowCollection.Item(InnCurrentRow).Item(Index)
        End Get
        Set(ByVal Value As Object)
            InnDataRowCollection.Item(InnCurrentRow).Item(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the fallback when the cell holds DBNull. For example, Item(2, 0) gives 0 for a null
    ''' in column 2.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer, ByVal IfNullValue As Object) As Object
        Get
            If (Me.IsNull(Index)) Then
                Return IfNullValue
            End If
            Return InnDataRowCollection.Item(InnCurrentRow).Item(Index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As String, ByVal IfNullValue As Object) As Object
        Get
            If (Me.IsNull(Index)) Then
                Return IfNullValue
            End If
            Return InnDataRowCollection.Item(InnCurrentRow).Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' True once the row index reaches the row count. With 3 rows, three MoveNext calls leave the
    ''' index at 3 and Eof becomes true; an empty table is at Eof from the start.
    ''' </summary>
    Public ReadOnly Property Eof() As Boolean
        Get
            Return (InnCurrentRow >= InnDataRowCollection.Count)
        End Get
    End Property

    ''' <summary>
    ''' Linear scan by column name. When nothing matches, the loop ends with i equal to Count, which
    ''' is turned into -1.
    ''' </summary>
    Public Function GetOrdinal(ByVal Name As String) As Integer
        Dim i As Integer
        For i = 0 To InnDataColumnCollection.Count - 1
            If InnDataColumnCollection(i).ColumnName = Name Then
                Exit For
            End If
        Next
        If i = InnDataColumnCollection.Count Then i = -1
        Return i

    End Function

    ''' <summary>
    ''' Finds the column whose Ordinal equals the argument and returns Nothing when none does.
    ''' </summary>
    Public Function GetName(ByVal Ordinal As Integer) As String
        Dim i As Integer
        For i = 0 To InnDataColumnCollection.Count - 1
            If InnDataColumnCollection(i).Ordinal = Ordinal Then
                Exit For
            End If
        Next
        If i = InnDataColumnCollection.Count Then
            Return Nothing
        End If
        Return InnDataColumnCollection(i).ColumnName

    End Function

    ''' <summary>
    ''' Does not check bounds, so callers test Eof before reading the row.
    ''' </summary>
    Public Sub MoveNext()
        InnCurrentRow = InnCurrentRow + 1
    End Sub

    ''' <summary>
    ''' Moves to the next table in the DataSet and starts again at its first row.
    ''' </summary>
    Public Sub NextRecordset()
        Me.InitVariables(InnCurrentTable + 1)
    End Sub

    Public Sub MoveFirst()
        InnCurrentRow = 0
    End Sub

    Public Function IsNull(ByVal i As Integer) As Boolean
        Return InnDataRowCollection(InnCurrentRow).IsNull(i)
    End Function

    ''' <summary>
    ''' Past the last row this reports null, so Item(name, fallback) returns the fallback after Eof.
    ''' </summary>
    Public Function IsNull(ByVal str As String) As Boolean
        If Eof Then
            Return True
        End If
        Return InnDataRowCollection(InnCurrentRow).IsNull(str)
    End Function

    ''' <summary>
    ''' Clears the rows of every table in the DataSet.
    ''' </summary>
    Public Sub Close()
        InnDataSet.Clear()
    End Sub

    Public Function GetFieldType(ByVal Ordinal As Integer) As Type
    End Function

    Public ReadOnly Property RowsNumber() As Integer
        Get
            ' Reports 0 when no row collection is cached.
            If IsNothing(InnDataRowCollection) Then
                Return 0
            End If
            Return InnDataRowCollection.Count

        End Get
    End Property

    Public ReadOnly Property HasRows() As Boolean
        Get
            Return Me.RowsNumber > 0
        End Get
    End Property

    Public ReadOnly Property FieldCount() As Integer
        Get
            Return InnDataColumnCollection.Count
        End Get
    End Property

    Public Function GetBoolean(ByVal Index As String) As Char
    End Function

    Public Function GetInteger(ByVal Index As String) As Integer

    End Function

    Public Function GetDecimal(ByVal Index As String) As Decimal
    End Function

    Public Function GetFloat(ByVal Index As String) As Double
    End Function

    Public Function GetDateType(ByVal Index As String) As DateTime
    End Function

    Public Function GetString(ByVal Index As String) As String
    End Function

    Public Function GetText(ByVal Index As String) As String
    End Function

End Class

Public Class InnovatorDataSet4Update
    Inherits InnovatorDataSet

    ''' <summary>
    ''' Declared as DataAdapter, while the constructor accepts a DbDataAdapter.
    ''' </summary>
    Protected InnDataAdapter As System.Data.Common.DataAdapter

    Public Sub New(ByVal dataset As System.Data.DataSet, ByVal dataAdapter As System.Data.Common.DbDataAdapter)
        MyBase.New(dataset)
        Me.InnDataAdapter = dataAdapter
    End Sub

    Public Sub Update()
        ' Sends the pending row changes of the whole DataSet through the adapter, which needs
        ' insert, update or delete commands for the kinds of changes present.
        InnDataAdapter.Update(InnDataSet)
    End Sub

End Class

Public Class InnovatorSqlServerDataSet4Update
    Inherits InnovatorDataSet4Update

    Protected InnDataBuilder As System.Data.SqlClient.SqlCommandBuilder

    Public Sub New(ByVal dataset As System.Data.DataSet, ByVal dataAdapter As System.Data.Common.DbDataAdapter)
        MyBase.New(dataset, dataAdapter)
        ' The builder generates those commands from the adapter's select command. CType throws
        ' InvalidCastException unless the adapter is a SqlDataAdapter.
        Me.InnDataBuilder = New SqlCommandBuilder(CType(dataAdapter, SqlDataAdapter))
    End Sub
End Class

Public Class InnovatorDatabaseException
    Inherits Exception

    Public Sub New(ByVal msg As String)
        ' Prefixes the message so that these errors are recognizable in logs and messages.
        MyBase.New("InnovatorDatabaseException: " & msg)
    End Sub

End Class
