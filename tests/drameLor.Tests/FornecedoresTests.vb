''' <summary>
''' The supplier boxes: the code check on leaving a box and the supplier list.
''' </summary>
Public Class FornecedoresTests
    ''' <summary>
    ''' The expected names carry accents and punctuation, so the form must show them unchanged.
    ''' </summary>
    Private Const NomeF001 As String = "Café & Companhia, Lda."
    Private Const NomeF002 As String = "Fábrica São João de Deus, Serralharia e Metalomecânica, S.A."

    ''' <summary>
    ''' Leaving a box with a known code shows its name. An unknown code warns and clears the name,
    ''' and an empty box clears the name silently.
    ''' </summary>
    <Fact>
    Public Sub CodigoAoSair_MostraONome_AvisaODesconhecido_LimpaOVazio()
        RepoeDados()
        Dim frm As FrmConfirming = Arranca()
        Dim lstMensagens As List(Of String) = Corre(frm, Nothing,
            Sub()
                frm.Tb_Forn_1.Focus()
                ' Focus is given before the text so that the following Tab leaves this box and
                ' triggers its check.
                frm.Tb_Forn_1.Text = "F002"
            End Sub,
            Sub() Teclas("Tab"),
            Sub()
                Assert.Equal(NomeF002, frm.Desc_Forn_1.Text)
                frm.Tb_Forn_1.Focus()
                frm.Tb_Forn_1.Text = ""
            End Sub,
            Sub() Teclas("Tab"),
            Sub()
                Assert.Equal("", frm.Desc_Forn_1.Text)
                ' No Focus call is needed here. The previous Tab left the focus in Tb_Forn_2.
                frm.Tb_Forn_2.Text = "F001"
            End Sub,
            Sub() Teclas("Tab"),
            Sub()
                Assert.Equal(NomeF001, frm.Desc_Forn_2.Text)
                frm.Tb_Forn_2.Focus()
                ' F404 is not a supplier, so this Tab triggers the warning.
                frm.Tb_Forn_2.Text = "F404"
            End Sub,
            Sub() Teclas("Tab"),
            Sub() Assert.Equal("", frm.Desc_Forn_2.Text))
        ' Mono validates the box again when the message box gives the focus back.
        Assert.Equal("O Fornecedor indicado não existe!", Assert.Single(lstMensagens.Distinct))
    End Sub

    <Fact>
    Public Sub Lista_EscolhaPreencheOCodigoEONome_CancelarDeixaACaixa()
        RepoeDados()
        Dim frm As FrmConfirming = Arranca()
        Dim lstListas As New List(Of String())
        ' Handles each list window. The first gets the second row chosen and accepted with Return.
        ' The second is dismissed with Escape, which must leave its box as it was.
        Corre(frm, Sub(frmLista)
                       ' The list window is expected to hold exactly one ListView. Each row is
                       ' read as its code followed by the name in subitem 1.
                       Dim Lv_Lista As ListView = frmLista.Controls.OfType(Of ListView).Single
                       lstListas.Add(Lv_Lista.Items.Cast(Of ListViewItem).Select(Function(oItem) oItem.Text & " " & oItem.SubItems(1).Text).ToArray)
                       If lstListas.Count = 1 Then
                           ' Row index 1 is F002 in the code-ordered list checked at the end.
                           Lv_Lista.Items(1).Selected = True
                           Teclas("Return")
                       Else
                           Teclas("Escape")
                       End If
                   End Sub,
            Sub() frm.Bt_Lista_Forn_1.PerformClick(),
            Sub() Assert.Equal({"F002", NomeF002}, {frm.Tb_Forn_1.Text, frm.Desc_Forn_1.Text}),
            Sub() frm.Tb_Forn_2.Focus(),
            Sub() Teclas("ctrl+l"),
            Sub() Assert.Equal("zzzzzzzzz", frm.Tb_Forn_2.Text))
        Assert.Equal(2, lstListas.Count)
        ' The list holds every supplier in code order, including F009, which has no bank data.
        Assert.Equal({"F001 " & NomeF001, "F002 " & NomeF002, "F009 Sem Banco"}, lstListas(0))
    End Sub
End Class
