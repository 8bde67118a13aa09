''' <summary>
''' Confirmar's checks and account list, and the buttons and keys that reset or leave the form.
''' </summary>
Public Class ConfirmarTests

    ''' <summary>
    ''' Each row expects one message. The order is: empty type, unknown type, a type that exists but
    ''' is not a payment type, a period whose supplier F009 lacks bank data, and a year with no
    ''' documents.
    ''' </summary>
    <Theory>
    <InlineData("", "2026-01-01", "2026-01-31", "Deve preencher o Tipo de Documento!")>
    <InlineData("XXX", "2026-01-01", "2026-01-31", "Tipo de Documento não existente!")>
    <InlineData("FAT", "2026-01-01", "2026-01-31", "Tipo de Documento inválido!")>
    <InlineData("PAG", "2026-03-01", "2026-03-31", "Deve conferir os dados bancários do(s) seguinte(s) Fornecedor(es):" & vbCrLf & vbCrLf & "     F009" & vbCrLf)>
    <InlineData("PAG", "2025-01-01", "2025-12-31", "Não existe informação para as condições solicitadas!")>
    Public Sub Confirmar_Recusa(sTipo As String, sDesde As String, sAte As String, sMensagem As String)
        RepoeDados()
        Dim frm As FrmConfirming = Arranca()
        ' The first step fills in the criteria and confirms. The second runs after the message and
        ' checks that the form stayed in its criteria state.
        Dim lstMensagens As List(Of String) = Corre(frm, Nothing,
            Sub()
                Criterios(frm, sTipo, sDesde, sAte)
                frm.Bt_Conf.PerformClick()
            End Sub,
            Sub()
                Assert.False(frm.GroupBox2.Visible)
                Assert.True(frm.Bt_Conf.Enabled)
            End Sub)
        ' Exactly one message was shown, and it is the expected one.
        Assert.Equal({sMensagem}, lstMensagens)
    End Sub

    <Fact>
    Public Sub Confirmar_ListaAsContas_ComAsJaEnviadasSoQuandoPedidas()
        RepoeDados()
        Dim frm As FrmConfirming = Arranca()
        Corre(frm, Nothing,
            Sub()
                ' Documents 1 and 2 are recorded as already sent. They are the ones behind account
                ' 01, so that account drops out of the normal list.
                Consulta("INSERT INTO isi_CF_SEPA VALUES ('PAG', 1, 'A', 2026, '2026-02-01'), ('PAG', 2, 'A', 2026, '2026-02-01')")
                ' The lower-case "pag" shows the document type is matched without regard to case.
                Criterios(frm, "pag", "2026-01-01", "2026-01-31")
                frm.Bt_Conf.PerformClick()
            End Sub,
            Sub()
                Assert.Equal({"02", "03", "04", "05"}, Contas(frm))
                Dim oConta As Syncfusion.Grouping.Record = frm.GridBancos.Table.Records(0)
                ' The first record is account 02, and its Sel. tick starts unset (Marca False).
                Assert.Equal({"CGD", "001", "Sede CGD", "200", "CGDIPTPL", "False"}, {"Abrev", "AgebEmp", "Agencia", "CnbnEmp", "BIC", "Marca"}.Select(Function(sColuna) oConta.GetValue(sColuna).ToString))
                Assert.Equal({"Banco", "Abrev", "Balcão", "Nome Balcão", "Conta Bancária", "BIC", "Sel."}, {"BncEmp", "Abrev", "AgebEmp", "Agencia", "CnbnEmp", "BIC", "Marca"}.Select(Function(sColuna) frm.GridBancos.TableDescriptor.Columns(sColuna).HeaderText))
                Assert.True(frm.GroupBox2.Visible)
                ' Bt_Conf stays disabled while the accounts are shown, so a second Confirmar needs
                ' a cancel first.
                Assert.False(frm.Bt_Conf.Enabled)
                Assert.Equal(570, frm.Height)
                ' Cancelling clears the criteria, so they are filled in again before Confirmar
                ' with Cb_Especial ticked.
                frm.bt_cancelar.PerformClick()
                Criterios(frm, "PAG", "2026-01-01", "2026-01-31")
                frm.Cb_Especial.Checked = True
                frm.Bt_Conf.PerformClick()
            End Sub,
            Sub() Assert.Equal({"01", "02", "03", "04", "05"}, Contas(frm)))
    End Sub

    <Fact>
    Public Sub Cancelar_AmbosRepoemOsCriterios_EnterEEscapeMudamOFoco_SairFecha()
        RepoeDados()
        Dim frm As FrmConfirming = Arranca()
        ' Shared check after each cancel. The result group is hidden, Confirmar is enabled again,
        ' and the criteria are back to their start values, with Cb_Especial unticked.
        Dim Repostos As Action = Sub()
                                     Assert.False(frm.GroupBox2.Visible)
                                     Assert.True(frm.Bt_Conf.Enabled)
                                     Assert.Equal({"", "zzzzzzzzz", "", "False"}, {frm.Tb_TpDoc.Text, frm.Tb_Forn_2.Text, frm.Tb_Folder.Text, frm.Cb_Especial.Checked.ToString})
                                 End Sub
        Dim lstMensagens As List(Of String) = Corre(frm, Nothing,
            Sub()
                Criterios(frm, "PAG", "2026-01-01", "2026-01-31")
                frm.Cb_Especial.Checked = True
                frm.Bt_Conf.PerformClick()
                Assert.True(frm.GroupBox2.Visible)
                ' btCancGerar and bt_cancelar are each checked to reset the same way.
                frm.btCancGerar.PerformClick()
                Repostos()
                Criterios(frm, "PAG", "2026-01-01", "2026-01-31")
                frm.Bt_Conf.PerformClick()
                Assert.True(frm.GroupBox2.Visible)
                frm.bt_cancelar.PerformClick()
                Repostos()
                ' F002 is a known code, so leaving this box later raises no warning. That is why
                ' no message is expected at the end.
                frm.Tb_Forn_2.Text = "F002"
                frm.Tb_Forn_1.Focus()
            End Sub,
            Sub() Teclas("Return"),
            Sub()
                ' Return in Tb_Forn_1 moved the focus forward to Tb_Forn_2.
                Assert.Same(frm.Tb_Forn_2, frm.ActiveControl)
                Teclas("Escape")
            End Sub,
            Sub()
                ' Escape in Tb_Forn_2 moved the focus back to Tb_Forn_1.
                Assert.Same(frm.Tb_Forn_1, frm.ActiveControl)
                frm.Bt_sair.PerformClick()
            End Sub)
        Assert.Empty(lstMensagens)
        ' Sair closes the form and disposes it.
        Assert.True(frm.IsDisposed)
    End Sub
End Class
