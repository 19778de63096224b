' Stand-in for System.Data.SqlClient.SqlDataAdapter and SqlCommandBuilder (written from their callers in src/):
' DbDataAdapter and DbCommandBuilder do the work over the SqlCommand stand-in; generated statements quote names
' with [ ] (the SqlClient default) and name parameters @p1, @p2, ...
Imports System.Data.Common

Namespace Global.System.Data.SqlClient

    Public Class SqlDataAdapter
        Inherits DbDataAdapter

        Public Event RowUpdating As EventHandler(Of RowUpdatingEventArgs)

        Public Shadows Property SelectCommand As SqlCommand
            Get
                Return CType(MyBase.SelectCommand, SqlCommand)
            End Get
            Set(value As SqlCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        Protected Overrides Sub OnRowUpdating(value As RowUpdatingEventArgs)
            RaiseEvent RowUpdating(Me, value)
        End Sub
    End Class

    Public Class SqlCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New()
            QuotePrefix = "["
            QuoteSuffix = "]"
        End Sub

        Public Sub New(adapter As SqlDataAdapter)
            Me.New()
            DataAdapter = adapter
        End Sub

        ''' <summary>
        ''' Empty here, so generated parameters keep their defaults; SqlClient's builder copies each
        ''' column's provider type, precision and scale from the schema row into its parameter.
        ''' </summary>
        Protected Overrides Sub ApplyParameterInfo(parameter As DbParameter, datarow As DataRow, statementType As StatementType, whereClause As Boolean)
        End Sub

        Protected Overrides Function GetParameterName(parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal
        End Function

        Protected Overrides Function GetParameterName(parameterName As String) As String
            Return "@" & parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal
        End Function

        Protected Overrides Sub SetRowUpdatingHandler(adapter As DbDataAdapter)
            Dim a As SqlDataAdapter = CType(adapter, SqlDataAdapter)
            If adapter Is DataAdapter Then
                RemoveHandler a.RowUpdating, AddressOf OnRowUpdating
            Else
                AddHandler a.RowUpdating, AddressOf OnRowUpdating
            End If
        End Sub

        Private Sub OnRowUpdating(sender As Object, e As RowUpdatingEventArgs)
            RowUpdatingHandler(e)
        End Sub
    End Class
End Namespace
