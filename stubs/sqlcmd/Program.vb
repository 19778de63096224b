' Stand-in for SQL Server's command-line tool (sqlcmd), built from the SqlClient stand-in sources: runs a T-SQL
' script (batches split on lines "GO") or one query through the stand-in.
'   sqlcmd -S host[,port] -d database -U user -P password (-i file | -Q query)
' Result sets are printed tab-separated. It stops at the first error and then exits with 1.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

Module Program
    Function Main(args As String()) As Integer
        Dim opt As New Dictionary(Of String, String)
        For i As Integer = 0 To args.Length - 2 Step 2
            opt(args(i)) = args(i + 1)
        Next
        Dim text As String = If(opt.ContainsKey("-Q"), opt("-Q"), If(opt.ContainsKey("-i"), File.ReadAllText(opt("-i")), Nothing))
        If text Is Nothing OrElse Not opt.ContainsKey("-S") Then
            Console.Error.WriteLine("usage: sqlcmd -S host[,port] -d database -U user -P password (-i file | -Q query)")
            Return 1
        End If
        Dim cs As String = "server=" & opt("-S") & ";database=" & opt("-d") & ";user=" & opt("-U") & ";password=" & opt("-P") & ";Connect Timeout=30"
        Using conn As New SqlConnection(cs)
            conn.Open()
            For Each batch As String In Regex.Split(text, "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If batch.Trim() = "" Then Continue For
                Try
                    Using rd As Data.Common.DbDataReader = New SqlCommand(batch, conn, Nothing) With {.CommandTimeout = 0}.ExecuteReader()
                        Do
                            If rd.FieldCount > 0 Then
                                Dim names As New List(Of String)
                                For c As Integer = 0 To rd.FieldCount - 1 : names.Add(rd.GetName(c)) : Next
                                Console.WriteLine(String.Join(vbTab, names))
                                While rd.Read()
                                    Dim vals As New List(Of String)
                                    For c As Integer = 0 To rd.FieldCount - 1 : vals.Add(If(rd.IsDBNull(c), "NULL", Convert.ToString(rd.GetValue(c)))) : Next
                                    Console.WriteLine(String.Join(vbTab, vals))
                                End While
                            ElseIf rd.RecordsAffected >= 0 Then
                                Console.WriteLine("(" & rd.RecordsAffected & " rows affected)")
                            End If
                        Loop While rd.NextResult()
                    End Using
                Catch ex As Exception
                    Console.Error.WriteLine("Msg: " & ex.Message)
                    Return 1
                End Try
            Next
        End Using
        Return 0
    End Function
End Module
