''' <summary>
''' Checks the codes typed in the form.
''' </summary>
Public Class CL_Validacoes

    ''' <summary>
    ''' Element 0 is "0" when no supplier has the code; otherwise "1", with the supplier's name as
    ''' element 1.
    ''' </summary>
    Public Function Fornecedor(sCodigo As String) As List(Of String)
        Dim oLista As New List(Of String)
        Dim dt As DataTable = New CL_Fornecedores().Ler(sCodigo)

        If dt.Rows.Count = 0 Then
            oLista.Add("0")
        Else
            oLista.Add("1")
            oLista.Add(dt.Rows(0)("Nome").ToString)
        End If

        Return oLista
    End Function
End Class
