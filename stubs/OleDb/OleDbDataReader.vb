' Substituto do provedor Jet OLE DB (System.Data.OleDb), que o Mono não implementa: lê as linhas do
' SQLite, com as colunas achadas pelo nome sem distinção de maiúsculas, acentuadas também.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbDataReader

        Private ReadOnly leitor As SqliteDataReader

        Friend Sub New(ByVal leitor As SqliteDataReader)
            Me.leitor = leitor
        End Sub

        Public Function Read() As Boolean
            Return leitor.Read()
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return leitor.HasRows
            End Get
        End Property

        ''' <summary>
        ''' Com CommandBehavior.CloseConnection, fecha também a conexão.
        ''' </summary>
        Public Sub Close()
            leitor.Close()
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                For i As Integer = 0 To leitor.FieldCount - 1
                    If String.Compare(leitor.GetName(i), name, StringComparison.CurrentCultureIgnoreCase) = 0 Then Return leitor.GetValue(i)
                Next
                Throw New IndexOutOfRangeException(name)
            End Get
        End Property

    End Class

End Namespace
