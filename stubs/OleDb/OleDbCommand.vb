' Substituto do provedor Jet OLE DB (System.Data.OleDb), que o Mono não implementa. O comando passa
' ao SQLite o SQL do Jet, trocando só o que o SQLite não tem, e os parâmetros por posição.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand

        Private ReadOnly conexao As OleDbConnection

        Public Property CommandText As String
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            conexao = connection
        End Sub

        Public ReadOnly Property Connection As OleDbConnection
            Get
                Return conexao
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Preparar().ExecuteNonQuery()
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(Preparar().ExecuteReader(behavior))
        End Function

        ''' <summary>
        ''' Os nomes dos parâmetros são ignorados, como no OLE DB: cada valor preenche o próximo ?.
        ''' Nothing vai como NULL, e um texto de data (dd/MM/yyyy) vai como data, como o Jet o
        ''' converte para as colunas de data.
        ''' </summary>
        Friend Function Preparar() As SqliteCommand
            Dim comando As New SqliteCommand(ParaSqlite(CommandText), conexao.Sqlite)
            For Each parametro As OleDbParameter In Parameters.Itens
                Dim valor As Object = If(parametro.Value, DBNull.Value)
                Dim data As Date
                If TypeOf valor Is String AndAlso Date.TryParseExact(CStr(valor), CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, CultureInfo.CurrentCulture, DateTimeStyles.None, data) Then
                    valor = data
                End If
                comando.Parameters.Add(New SqliteParameter With {.Value = valor})
            Next
            Return comando
        End Function

        ''' <summary>
        ''' delete * from, select top N, ccur(x), isnull(x) de um argumento e o convert(date, x,
        ''' 103/104) do T-SQL, na forma do SQLite.
        ''' </summary>
        Friend Shared Function ParaSqlite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\bdelete\s+\*\s+from\b", "delete from", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "^\s*select\s+top\s+(\d+)\s+(.*)$", "select $2 limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sql = Regex.Replace(sql, "\bccur\s*\(([^(),]*)\)", "cast($1 as real)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bisnull\s*\(([^(),]*)\)", "($1 is null)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bconvert\s*\(\s*date\s*,([^,]*),\s*10[34]\s*\)", "$1", RegexOptions.IgnoreCase)
            Return sql
        End Function

    End Class

End Namespace
