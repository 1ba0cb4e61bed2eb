' Substituto do provedor Jet OLE DB (System.Data.OleDb), que o Mono não implementa: os parâmetros
' de um OleDbCommand, na ordem em que foram acrescentados.
Namespace Global.System.Data.OleDb

    Public Class OleDbParameterCollection

        Friend ReadOnly Itens As New List(Of OleDbParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim parametro As New OleDbParameter With {.Value = value}
            Itens.Add(parametro)
            Return parametro
        End Function

        Public Function Add(ByVal name As String, ByVal dataType As OleDbType) As OleDbParameter
            Return AddWithValue(name, Nothing)
        End Function

    End Class

    Public Class OleDbParameter
        Public Property Value As Object
    End Class

End Namespace
