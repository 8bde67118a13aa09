''' <summary>
''' Connection settings of the running session. LigaBD fills them from the .isi file, and every
''' CL_Dados method reads ConnectionString.
''' </summary>
Public Class cl_sessao
    Public Property FicheiroIni As String
    Public Property ConnectionString As String
    Public Property Servidor As String
    Public Property SqlUser As String
    Public Property SqlPassword As String
    Public Property NomeBaseDados As String
End Class
