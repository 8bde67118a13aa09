Imports System.Drawing
Imports System.Xml.Linq
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

''' <summary>
''' Gerar: the bank file of each ticked account, by its BIC, and the record of what was sent.
''' </summary>
Public Class GerarTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own output folder.
    ''' </summary>
    Private ReadOnly sSaida As String = Path.Combine(Pasta, "saida-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        RepoeDados()
        Directory.CreateDirectory(sSaida)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the folder with everything generated into it.
        Directory.Delete(sSaida, True)
    End Sub

    ''' <summary>
    ''' As a user: Confirmar for PAG in January 2026, a tick in Sel. for the bank's account, the
    ''' folder from Pasta's dialog, then Gerar. Gives back the messages shown.
    ''' </summary>
    Private Function Gera(sBanco As String, ParamArray passosAntes() As Action) As List(Of String)
        Dim frm As FrmConfirming = Arranca()
        ' Any setup steps run first, before the criteria are filled in.
        Dim lstPassos As New List(Of Action)(passosAntes)
        lstPassos.Add(Sub()
                          Criterios(frm, "PAG", "2026-01-01", "2026-01-31")
                          frm.Bt_Conf.PerformClick()
                      End Sub)
        lstPassos.Add(Sub()
                          ' The row index is the account's position in the listed accounts. For
                          ' example, "02" at position 1 clicks the second row's Marca cell.
                          Dim oCelula As Rectangle = frm.GridBancos.GetCellDisplayRectangle(frm.GridBancos.Columns("Marca").Index, Array.IndexOf(Contas(frm), sBanco), False)
                          ' Targets the cell's centre in screen coordinates. A cell at X 100,
                          ' width 41 gives 100 + 41 \ 2 = 120.
                          Dim oPonto As Point = frm.GridBancos.PointToScreen(New Point(oCelula.X + oCelula.Width \ 2, oCelula.Y + oCelula.Height \ 2))
                          ' The tick is made by a real mouse click. WaitForExit ensures the click
                          ' has happened before the next step runs.
                          Process.Start("xdotool", "mousemove " & oPonto.X & " " & oPonto.Y & " click 1").WaitForExit()
                      End Sub)
        lstPassos.Add(Sub()
                          ' SelectedPath is set before the dialog opens, so accepting it picks
                          ' sSaida.
                          frm.FolderBrowserDialog1.SelectedPath = sSaida
                          frm.Bt_Folder.PerformClick()
                      End Sub)
        lstPassos.Add(Sub() frm.BtGerar.PerformClick())
        lstPassos.Add(Sub()
                          Assert.False(frm.GroupBox2.Visible)
                          ' After Gerar the result group is hidden and the folder box is cleared.
                          Assert.Equal("", frm.Tb_Folder.Text)
                      End Sub)
        ' Every folder dialog that opens is accepted through its AcceptButton.
        Dim lstMensagens As List(Of String) = Corre(frm, Sub(frmPasta) CType(frmPasta.AcceptButton, Button).PerformClick(), lstPassos.ToArray)
        ' Only the last message is fixed here. Callers get the whole list.
        Assert.Equal("Geração concluída!" & vbCrLf & "Deve consultar a pasta!", lstMensagens.Last)
        Return lstMensagens
    End Function

    ' The only file in the folder: the unticked accounts wrote none.
    Private Function Ficheiro(sPadrao As String) As String
        Dim sFicheiro As String = Assert.Single(Directory.GetFiles(sSaida))
        ' Like treats * as any run of characters. "CGD_*.xls" accepts CGD_ followed by anything
        ' and .xls.
        Assert.True(sFicheiro Like Path.Combine(sSaida, sPadrao), sFicheiro)
        Return sFicheiro
    End Function

    Private Shared Function Linha(oFolha As ISheet, nLinha As Integer) As String()
        ' nLinha counts from 1, as in the sheet. Numeric cells are formatted invariantly, so 300
        ' reads "300" and 100.5 reads "100.5". All other cells are read as strings.
        Return oFolha.GetRow(nLinha - 1).Cells.Select(Function(oCelula) If(oCelula.CellType = CellType.Numeric, oCelula.NumericCellValue.ToString(Globalization.CultureInfo.InvariantCulture), oCelula.StringCellValue)).ToArray
    End Function

    <Fact>
    Public Sub ContaCGD_FolhaBancoERegistoDosEnviados()
        ' A row for document 3 already exists with no date. Generation must stamp it rather than
        ' add a second row.
        Gera("02", Sub() Consulta("INSERT INTO isi_CF_SEPA VALUES ('PAG', 3, 'A', 2026, NULL)"))
        Using oFicheiro As FileStream = File.OpenRead(Ficheiro("CGD_*.xls"))
            Dim oFolha As ISheet = New HSSFWorkbook(oFicheiro).GetSheet("Banco")
            Assert.Equal({"Numero Contrato", "FORNECEDOR", "TIPO DOC", "No Doc", "Data EMISSAO", "Data PAGAMENTO", "VALOR LIQ PAGAR", "MOEDA", "DOC"}, Linha(oFolha, 1))
            ' The supplier code carries a leading apostrophe, and dates are written as yyyy-MM-dd.
            Assert.Equal({"ORG-CGD", "'F001", "FT", "PAG/3/A/2026", "2026-01-12", "2026-02-12", "300", "EUR", "FT"}, Linha(oFolha, 2))
            Assert.Equal("PAG/4/A/2026", Linha(oFolha, 3)(3))
            ' Row 4 is absent: the sheet has only the header and two documents.
            Assert.Null(oFolha.GetRow(3))
        End Using
        Dim dtEnviados As DataTable = Consulta("SELECT NumDoc, DataSEPA FROM isi_CF_SEPA ORDER BY NumDoc")
        Assert.Equal({"3", "4"}, dtEnviados.Rows.Cast(Of DataRow).Select(Function(oLinha) oLinha("NumDoc").ToString))
        ' Both the existing row and the new one get today's date.
        Assert.All(dtEnviados.Rows.Cast(Of DataRow), Sub(oLinha) Assert.Equal(Today, oLinha("DataSEPA")))
        Dim frm As FrmConfirming = Arranca()
        Corre(frm, Nothing, Sub()
                                Criterios(frm, "PAG", "2026-01-01", "2026-01-31")
                                frm.Bt_Conf.PerformClick()
                                ' Once its documents are recorded as sent, account 02 no longer
                                ' appears without Cb_Especial.
                                Assert.DoesNotContain("02", Contas(frm))
                            End Sub)
    End Sub

    <Fact>
    Public Sub ContaBES_SepaPorDataDeValor()
        Gera("01")
        Dim ns As XNamespace = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03"
        Dim lstFicheiros As String() = Directory.GetFiles(sSaida)
        ' The two payments have different requested execution dates and land in two files. Each
        ' file name carries the debtor IBAN.
        Assert.Equal(2, lstFicheiros.Length)
        Assert.All(lstFicheiros, Sub(sFicheiro) Assert.Matches("/CF_SEPA_PT50000100000000000000100_[0-9_]+\.xml$", sFicheiro))
        Dim lstPagamentos As New List(Of String)
        For Each sFicheiro As String In lstFicheiros
            Dim oPagamento As XElement = XDocument.Load(sFicheiro).Root.Element(ns + "CstmrCdtTrfInitn").Element(ns + "PmtInf")
            ' Names are written with accents removed and other punctuation turned into spaces.
            ' "Café & Companhia, Lda." becomes "Cafe   Companhia  Lda ".
            Assert.Equal("Dramelor  Lda ", oPagamento.Element(ns + "Dbtr").Element(ns + "Nm").Value)
            Assert.Equal("PT50000100000000000000100", oPagamento.Element(ns + "DbtrAcct").Element(ns + "Id").Element(ns + "IBAN").Value)
            Assert.Equal("BESCPTPL", oPagamento.Element(ns + "DbtrAgt").Element(ns + "FinInstnId").Element(ns + "BIC").Value)
            For Each oTransferencia As XElement In oPagamento.Elements(ns + "CdtTrfTxInf")
                ' Each payment is flattened to execution date, amount, creditor BIC, creditor IBAN
                ' and name. The list is sorted before comparing because Directory.GetFiles gives
                ' no fixed order.
                lstPagamentos.Add(oPagamento.Element(ns + "ReqdExctnDt").Value & " " & oTransferencia.Element(ns + "Amt").Element(ns + "InstdAmt").Value & " " &
                                  oTransferencia.Descendants(ns + "BIC").Single.Value & " " & oTransferencia.Element(ns + "CdtrAcct").Element(ns + "Id").Element(ns + "IBAN").Value & " " &
                                  oTransferencia.Element(ns + "Cdtr").Element(ns + "Nm").Value)
            Next
        Next
        ' The second name is cut to 35 characters: "Fabrica Sao Joao de Deus  Serralhar".
        Assert.Equal({"2026-02-10 100.50 CGDIPTPL PT50000700000000000000001 Cafe   Companhia  Lda ",
                      "2026-02-11 200.25 BESCPTPL PT50000700000000000000002 Fabrica Sao Joao de Deus  Serralhar"}, lstPagamentos.OrderBy(Function(sPagamento) sPagamento))
        ' Both documents paid through account 01 are stamped with today's date.
        Assert.Equal(2, Consulta("SELECT * FROM isi_CF_SEPA WHERE DataSEPA = current_date AND NumDoc IN (1, 2)").Rows.Count)
    End Sub

    <Fact>
    Public Sub ContaTotta_FolhaComBlocoDaContaEDocumentos()
        Gera("03")
        Using oFicheiro As FileStream = File.OpenRead(Ficheiro("TOTA_*.xls"))
            Dim oFolha As ISheet = New HSSFWorkbook(oFicheiro).GetSheet("Banco")
            Assert.Equal({"CONFIRMING", "v2"}, Linha(oFolha, 1))
            ' Rows 6 and 7 hold the account block: the contract, then today's date as text, with
            ' no band number or file code.
            Assert.Equal({"Conta Confirming", "Data Saída", "Número Banda", "Código Ficheiro"}, Linha(oFolha, 6).Take(4))
            Assert.Equal({"'ORG-TOTTA", "'" & Format(Today, "yyyy-MM-dd"), "", ""}, Linha(oFolha, 7).Take(4))
            Assert.Equal({"IBAN do Beneficiário", "Nome Empresa Destinatário"}, Linha(oFolha, 10).Take(2))
            Dim sDocumento As String() = Linha(oFolha, 11)
            ' The document row puts the IBAN in column 0, the document in 7 and the value in 10.
            ' Columns 16 and 17 hold text values with a leading apostrophe.
            Assert.Equal({"PT50000700000000000000001", "PAG/5/A/2026", "500", "'4000", "'001"}, {sDocumento(0), sDocumento(7), sDocumento(10), sDocumento(16), sDocumento(17)})
        End Using
        Assert.Equal(1, Consulta("SELECT * FROM isi_CF_SEPA WHERE DataSEPA = current_date AND NumDoc = 5").Rows.Count)
    End Sub

    <Fact>
    Public Sub ContaBCP_FolhaMilComNomesLimpos()
        Gera("04")
        Using oFicheiro As FileStream = File.OpenRead(Ficheiro("MIL_*.xlsx"))
            Dim oFolha As ISheet = New XSSFWorkbook(oFicheiro).GetSheet("Folha1")
            Assert.Equal({"No Protocolo", "NIF Comprador", "NIF Fornecedor", "Nome Fornecedor"}, Linha(oFolha, 1).Take(4))
            Dim sDocumento As String() = Linha(oFolha, 2)
            ' Here the cleaned name is cut to 40 characters, and the date is written as
            ' dd-MM-yyyy.
            Assert.Equal({"ORG-BCP", "500000000", "501000002", "Fabrica Sao Joao de Deus  Serralharia e ", "PAG/6/A/2026", "600", "15-01-2026"},
                         {sDocumento(0), sDocumento(1), sDocumento(2), sDocumento(3), sDocumento(14), sDocumento(16), sDocumento(17)})
        End Using
        Assert.Equal(1, Consulta("SELECT * FROM isi_CF_SEPA WHERE DataSEPA = current_date AND NumDoc = 6").Rows.Count)
    End Sub

    <Fact>
    Public Sub ContaDeOutroBic_NemFicheiroNemRegisto()
        ' Account 05's BIC matches none of the bank formats. Generation still reports completion
        ' but writes no file and stamps no document.
        Gera("05")
        Assert.Empty(Directory.GetFiles(sSaida))
        Assert.Empty(Consulta("SELECT * FROM isi_CF_SEPA").Rows)
    End Sub

    <Fact>
    Public Sub Pasta_DialogoPoeABarraFinal_CancelarEsvazia_GerarSemPastaRecusa()
        Dim frm As FrmConfirming = Arranca()
        Dim nDialogos As Integer = 0
        ' The counter tells the dialogs apart. The first is accepted and the second cancelled with
        ' Escape.
        Dim lstMensagens As List(Of String) = Corre(frm, Sub(frmPasta)
                                                             nDialogos += 1
                                                             If nDialogos = 1 Then
                                                                 CType(frmPasta.AcceptButton, Button).PerformClick()
                                                             Else
                                                                 Teclas("Escape")
                                                             End If
                                                         End Sub,
            Sub()
                Criterios(frm, "PAG", "2026-01-01", "2026-01-31")
                frm.Bt_Conf.PerformClick()
                frm.FolderBrowserDialog1.SelectedPath = sSaida
                frm.Bt_Folder.PerformClick()
                ' Accepting the dialog puts the path in the box with a trailing backslash.
                Assert.Equal(sSaida & "\", frm.Tb_Folder.Text)
                frm.Bt_Folder.PerformClick()
                ' Cancelling the dialog empties the box.
                Assert.Equal("", frm.Tb_Folder.Text)
                frm.BtGerar.PerformClick()
                ' Gerar with no folder refuses and leaves the accounts shown.
                Assert.True(frm.GroupBox2.Visible)
            End Sub)
        ' The refusal is the only message, and no file was written.
        Assert.Equal({"Deve preencher a Pasta!"}, lstMensagens)
        Assert.Empty(Directory.GetFiles(sSaida))
    End Sub
End Class
