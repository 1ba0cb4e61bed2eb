' Substituto do provedor Jet OLE DB (System.Data.OleDb), que o Mono não implementa: preenche um
' DataSet com o resultado do SQLite.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter

        Private ReadOnly comando As OleDbCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            comando = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        ''' <summary>
        ''' Abre a conexão fechada e a fecha de novo no fim, como o DbDataAdapter.
        ''' </summary>
        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim fechada As Boolean = comando.Connection.State = ConnectionState.Closed
            If fechada Then comando.Connection.Open()
            Try
                Return New SqliteDataAdapter(comando.Preparar()).Fill(dataSet, srcTable)
            Finally
                If fechada Then comando.Connection.Close()
            End Try
        End Function

    End Class

End Namespace
