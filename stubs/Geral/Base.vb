' Stand-in for the maker's Geral library (class Base): the folder and the .isi settings file that
' name the database. The .isi is this stand-in's own plain file of Chave=Valor lines, and its
' defaults point at the stand-in PostgreSQL database on this machine (stubs/db/setup.sh).
Imports System.IO

Namespace Geral
    Public Class Base

        Public Sub Directoria_Criar(sPasta As String)
            Directory.CreateDirectory(sPasta)
        End Sub

        ''' <summary>
        ''' Writes the .isi with the default settings.
        ''' </summary>
        Public Sub Ligacaodados_Criar(sFicheiroIni As String)
            File.WriteAllLines(sFicheiroIni, {"Servidor=localhost", "Porta=5432", "BaseDados=dramelor", "Utilizador=dramelor", "Password=dramelor"})
        End Sub

        ''' <summary>
        ''' Reads the .isi into the connection string and its parts. False when the file cannot be
        ''' read or names no server or database.
        ''' </summary>
        Public Function LigacaoBaseDados(ByRef sConnectionString As String, ByRef sServidor As String, ByRef sUtilizador As String, ByRef sPassword As String, ByRef sBaseDados As String, sFicheiroIni As String) As Boolean
            Dim oValores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Try
                For Each sLinha As String In File.ReadAllLines(sFicheiroIni)
                    Dim nPos As Integer = sLinha.IndexOf("="c)
                    If nPos > 0 Then oValores(sLinha.Substring(0, nPos).Trim) = sLinha.Substring(nPos + 1).Trim
                Next
            Catch ex As Exception
                Return False
            End Try
            If Not oValores.ContainsKey("Servidor") OrElse Not oValores.ContainsKey("BaseDados") Then Return False

            sServidor = oValores("Servidor")
            sBaseDados = oValores("BaseDados")
            oValores.TryGetValue("Utilizador", sUtilizador)
            oValores.TryGetValue("Password", sPassword)
            Dim sPorta As String = Nothing
            If Not oValores.TryGetValue("Porta", sPorta) Then sPorta = "5432"
            sConnectionString = "Host=" & sServidor & ";Port=" & sPorta & ";Database=" & sBaseDados & ";Username=" & sUtilizador & ";Password=" & sPassword
            Return True
        End Function
    End Class
End Namespace
