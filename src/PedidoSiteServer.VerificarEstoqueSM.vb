' Splits the shared EstoqueSM text at its first ';' into stock and minimum (MinimoSM), then stores
' in EstoqueSM the stock above that minimum, floored at zero.
Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    Function VerificarEstoqueSM(ByVal CodPro As String)
        For d = 1 To Len(EstoqueSM)
            If Mid(EstoqueSM, d, 1) = ";" Then
                MinimoSM = Mid(EstoqueSM, d + 1, Len(EstoqueSM))
                EstoqueSM = Mid(EstoqueSM, 1, d - 1)
            End If
        Next
        ' For example, "10;4" leaves 6 and "3;5" leaves 0.
        EstoqueSM = EstoqueSM - MinimoSM
        If EstoqueSM < 0 Then
            EstoqueSM = 0
        End If

    End Function

End Class
