''' <summary>
''' Reads the ERP's suppliers (table Fornec).
''' </summary>
Public Class CL_Fornecedores

    ''' <summary>
    ''' The Fornec row of the code, with its Nome; an unknown code gives no row.
    ''' </summary>
    Public Function Ler(sCodigo As String) As DataTable
        Dim dt As DataTable

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get("SELECT * From Fornec where Codigo=@Codigo", New Dictionary(Of String, Object) From {{"@Codigo", sCodigo}})
        objConsulta = Nothing

        Return dt
    End Function
End Class
