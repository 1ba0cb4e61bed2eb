' Substituto do provedor Jet OLE DB (System.Data.OleDb), que o Mono não implementa. A conexão abre
' como banco SQLite, pelo Mono.Data.Sqlite do Debian, o arquivo que o Data Source nomeia.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection

        Friend ReadOnly Sqlite As SqliteConnection
        Private ReadOnly arquivo As String

        ''' <summary>
        ''' Só o Data Source da cadeia de conexão conta; "\" vale "/".
        ''' </summary>
        Public Sub New(ByVal connectionString As String)
            For Each parte As String In If(connectionString, "").Split(";"c)
                Dim igual As Integer = parte.IndexOf("="c)
                If igual > 0 AndAlso parte.Substring(0, igual).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then
                    arquivo = parte.Substring(igual + 1).Trim().Replace("\", "/")
                End If
            Next
            Sqlite = New SqliteConnection("Data Source=" & arquivo & ";Journal Mode=WAL")
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        ''' <summary>
        ''' Como no Jet, um arquivo que não existe é erro (o SQLite o criaria vazio). O diário WAL
        ''' deixa uma conexão gravar enquanto outra lê o mesmo arquivo, como o Jet permite.
        ''' </summary>
        Public Sub Open()
            If arquivo Is Nothing OrElse Not File.Exists(arquivo) Then
                Throw New FileNotFoundException("Não foi possível encontrar o arquivo '" & arquivo & "'.", arquivo)
            End If
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

    End Class

End Namespace
