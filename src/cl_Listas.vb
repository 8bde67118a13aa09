''' <summary>
''' Pick lists opened from the form's "..." buttons.
''' </summary>
Public Class cl_Listas

    ''' <summary>
    ''' Shows every supplier (code and name, in code order) in a modal list. Double-click, Enter or
    ''' OK returns the chosen code; Cancelar, Escape or closing the list returns "".
    ''' </summary>
    Public ReadOnly Property Fornecedores As String
        Get
            Dim objConsulta As New Geral.AcessoDados
            objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
            Dim dt As DataTable = objConsulta.DataTable_Get("SELECT Codigo, Nome From Fornec order by Codigo")
            objConsulta = Nothing

            Using frmLista As New Form With {.Text = "Lista de Fornecedores", .Size = New Size(500, 400), .StartPosition = FormStartPosition.CenterParent}
                Dim Lv_Lista As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
                Dim Bt_Ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                Dim Bt_Cancelar As New Button With {.Text = "Cancelar", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
                Lv_Lista.Columns.Add("Código", 120)
                Lv_Lista.Columns.Add("Nome", 340)
                For Each oLinha As DataRow In dt.Rows
                    Lv_Lista.Items.Add(oLinha("Codigo").ToString).SubItems.Add(oLinha("Nome").ToString)
                Next
                If Lv_Lista.Items.Count > 0 Then Lv_Lista.Items(0).Selected = True
                AddHandler Lv_Lista.ItemActivate, Sub(sender As Object, e As EventArgs) frmLista.DialogResult = DialogResult.OK
                frmLista.Controls.Add(Lv_Lista)
                frmLista.Controls.Add(Bt_Ok)
                frmLista.Controls.Add(Bt_Cancelar)
                frmLista.CancelButton = Bt_Cancelar

                Dim frmChamador As Form = Form.ActiveForm
                Dim eResposta As DialogResult = frmLista.ShowDialog(frmChamador)
                ' The window manager gives the focus back to the caller a moment later; the keys that
                ' the caller sends next (its TAB) must reach it.
                Dim dLimite As Date = Now.AddSeconds(2)
                Do While frmChamador IsNot Nothing AndAlso Form.ActiveForm IsNot frmChamador AndAlso Now < dLimite
                    Application.DoEvents()
                Loop
                If eResposta = DialogResult.OK AndAlso Lv_Lista.SelectedItems.Count > 0 Then
                    Return Lv_Lista.SelectedItems(0).Text
                End If
            End Using
            Return ""
        End Get
    End Property
End Class
