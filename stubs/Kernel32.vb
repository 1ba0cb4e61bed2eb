' Substituto das funções GetPrivateProfileString e WritePrivateProfileString do kernel32 do
' Windows, que o Mono não tem. Compilado no programa: Fu_le_Meuini e EscreveIni chamam estas, com
' os mesmos nomes e parâmetros, e elas leem e gravam o arquivo INI como o Windows faz.
Imports System.IO

Module Kernel32

    ''' <summary>
    ''' Copia para lpReturnedString o valor da chave (lpDefault quando ela não existe), com no máximo
    ''' nSize - 1 caracteres, e devolve quantos copiou. Seção e chave não distinguem maiúsculas.
    ''' </summary>
    Public Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim valor As String = If(lpDefault, "")
        If File.Exists(lpFileName) Then
            Dim linhas As String() = File.ReadAllLines(lpFileName)
            Dim linha As Integer = AcharChave(linhas, lpAppName, lpKeyName)
            If linha >= 0 Then valor = linhas(linha).Substring(linhas(linha).IndexOf("="c) + 1).Trim()
        End If
        If valor.Length > nSize - 1 Then valor = valor.Substring(0, Math.Max(nSize - 1, 0))
        lpReturnedString = valor
        Return valor.Length
    End Function

    ''' <summary>
    ''' Troca o valor da chave, ou a acrescenta ao fim da seção (e a seção ao fim do arquivo).
    ''' Devolve 0 quando o arquivo não pôde ser gravado.
    ''' </summary>
    Public Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Try
            Dim linhas As New List(Of String)
            If File.Exists(lpFileName) Then linhas.AddRange(File.ReadAllLines(lpFileName))
            Dim linha As Integer = AcharChave(linhas, lpAppName, lpKeyName)
            If linha >= 0 Then
                linhas(linha) = lpKeyName & "=" & lpString
            Else
                Dim secao As Integer = AcharSecao(linhas, lpAppName)
                If secao < 0 Then
                    linhas.Add("[" & lpAppName & "]")
                    secao = linhas.Count - 1
                End If
                Dim fim As Integer = secao + 1
                While fim < linhas.Count AndAlso Not linhas(fim).Trim().StartsWith("[")
                    fim += 1
                End While
                While fim > secao + 1 AndAlso linhas(fim - 1).Trim() = ""
                    fim -= 1
                End While
                linhas.Insert(fim, lpKeyName & "=" & lpString)
            End If
            File.WriteAllLines(lpFileName, linhas)
            Return 1
        Catch ex As IOException
            Return 0
        Catch ex As UnauthorizedAccessException
            Return 0
        End Try
    End Function

    Private Function AcharSecao(ByVal linhas As IList(Of String), ByVal secao As String) As Integer
        For i As Integer = 0 To linhas.Count - 1
            Dim texto As String = linhas(i).Trim()
            If texto.StartsWith("[") AndAlso String.Equals(texto.Trim("["c, "]"c).Trim(), secao, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Private Function AcharChave(ByVal linhas As IList(Of String), ByVal secao As String, ByVal chave As String) As Integer
        Dim inicio As Integer = AcharSecao(linhas, secao)
        If inicio < 0 Then Return -1
        For i As Integer = inicio + 1 To linhas.Count - 1
            Dim texto As String = linhas(i).Trim()
            If texto.StartsWith("[") Then Exit For
            Dim igual As Integer = texto.IndexOf("="c)
            If igual > 0 AndAlso String.Equals(texto.Substring(0, igual).Trim(), chave, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

End Module
