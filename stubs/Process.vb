' Substituto de System.Diagnostics.Process para a verificação de instância única do
' PedidoSiteServer_Load. No Mono os outros processos do Mono se chamam "mono-sgen" e só o próprio
' processo tem o nome do programa, então a verificação nunca acharia a outra instância. Aqui o nome
' de cada processo é o do programa que ele executa, lido de /proc/<pid>/cmdline: o .exe que o Mono
' roda, ou o binário. Só os membros que o PedidoSiteServer_Load chama.
Imports System.IO

Namespace Global.System.Diagnostics

    Friend Class Process

        Private ReadOnly nome As String

        Private Sub New(ByVal nome As String)
            Me.nome = nome
        End Sub

        Public ReadOnly Property ProcessName As String
            Get
                Return nome
            End Get
        End Property

        Public Shared Function GetCurrentProcess() As Process
            Return New Process(Path.GetFileNameWithoutExtension(Reflection.Assembly.GetEntryAssembly().Location))
        End Function

        Public Shared Function GetProcessesByName(ByVal processName As String) As Process()
            Dim achados As New List(Of Process)
            For Each pasta As String In Directory.GetDirectories("/proc")
                If Not Path.GetFileName(pasta).All(AddressOf Char.IsDigit) Then Continue For
                Dim argumentos As String()
                Try
                    argumentos = File.ReadAllText(Path.Combine(pasta, "cmdline")).Split(ChrW(0))
                Catch ex As IOException
                    Continue For
                Catch ex As UnauthorizedAccessException
                    Continue For
                End Try
                Dim programa As String = argumentos(0)
                If Path.GetFileName(programa).StartsWith("mono") Then
                    programa = argumentos.FirstOrDefault(Function(a) a.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
                End If
                If programa IsNot Nothing AndAlso String.Equals(Path.GetFileNameWithoutExtension(programa), processName, StringComparison.OrdinalIgnoreCase) Then
                    achados.Add(New Process(processName))
                End If
            Next
            Return achados.ToArray()
        End Function

    End Class

End Namespace
