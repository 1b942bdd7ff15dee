' Stand-in for System.Data.OleDb, compiled in only where the build does not run on Windows:
' Mono's OleDbConnection throws NotImplementedException. It holds just the members that the
' TableAdapters call and hands each call on to System.Data.SqlClient: "Provider=...;" is dropped
' from the connection string and each ? outside quotes becomes @p1, @p2... in order.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Sql As New SqlConnection

        Public Property ConnectionString As String
            Get
                Return Sql.ConnectionString
            End Get
            Set(value As String)
                Sql.ConnectionString = Regex.Replace(value, "Provider\s*=[^;]*;?", "", RegexOptions.IgnoreCase)
            End Set
        End Property

        Public Sub Open()
            Sql.Open()
        End Sub

        Public Sub Close()
            Sql.Close()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Valores As New List(Of Object)

        Public Sub AddWithValue(name As String, value As Object)
            Valores.Add(If(value, DBNull.Value))
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Friend Function ComandoSql() As SqlCommand
            Dim cmd As New SqlCommand With {.Connection = Connection.Sql}
            Dim n As Integer = 0
            ' Splitting on quotes leaves the text outside literals at the even positions.
            Dim partes() As String = CommandText.Split("'"c)
            For i As Integer = 0 To partes.Length - 1 Step 2
                partes(i) = Regex.Replace(partes(i), "\?", Function(m)
                                                              n += 1
                                                              Return "@p" & n
                                                          End Function)
            Next
            cmd.CommandText = String.Join("'", partes)
            For i As Integer = 0 To Parameters.Valores.Count - 1
                cmd.Parameters.AddWithValue("@p" & (i + 1), Parameters.Valores(i))
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return ComandoSql().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return ComandoSql().ExecuteScalar()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Comando As OleDbCommand

        Public Sub New(selectCommand As OleDbCommand)
            Comando = selectCommand
        End Sub

        Public Function Fill(dataTable As DataTable) As Integer
            Return New SqlDataAdapter(Comando.ComandoSql()).Fill(dataTable)
        End Function
    End Class

End Namespace
