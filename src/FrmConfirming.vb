' Runs a Windows Forms screen that picks supplier payment documents by document type, supplier
' range and date range, lets the user tick company bank accounts, and exports each ticked
' account's payments in a format chosen by its BIC: an ISO 20022 pain.001 XML file for one BIC and
' Syncfusion Excel workbooks for three others. Load first connects to the database through an ini
' file, then makes sure the sent-documents table exists, fills the character substitution table
' and caches the company's converted name, address and tax number for the XML writers. Confirm
' checks the document type and the suppliers' bank data before CarregaBancos fills the bank grid.
' Generate then walks the ticked rows and writes one output per account into the chosen folder.
' After writing, it records each exported document through LerDocEnviado and GravaSepa. Every
' query reads its criteria straight from the form controls at the moment it runs, so the values
' present when Generate is pressed are the ones used.
Imports System.IO
Imports System.Xml
Imports Syncfusion.XlsIO
Imports Syncfusion.Grouping
Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports Syncfusion.Windows.Forms.Grid
Imports System.ComponentModel


Public Class FrmConfirming

    Dim myQueroSair As Boolean = False
    ''' <summary>
    ''' Full path of the last file chosen in the save dialog or built by an XML writer; each XML
    ''' routine overwrites it with the name it creates.
    ''' </summary>
    Public Fx As String
    ''' <summary>
    ''' File name part of Fx after its last backslash, set only by EscolheFxXml.
    ''' </summary>
    Public Mensagem As String
    ''' <summary>
    ''' Data access object shared by every query and by GravaSepa for the whole life of the form.
    ''' </summary>
    Dim oDados As CL_Dados = New CL_Dados
    Dim oForn As CL_Fornecedores = New CL_Fornecedores
    ''' <summary>
    ''' Substitution table filled by CarregaLetras: rows 1 to 64 are used, column 1 holding a source
    ''' character and column 2 its replacement; row 0 and column 0 stay empty and ConverteLetras
    ''' never reads them.
    ''' </summary>
    Dim Letras(64, 2) As String
    ''' <summary>
    ''' Company fields cached by LerEmpresa, already passed through ConverteLetras and cut to
    ''' length; the XML writers copy them into the initiating-party and debtor blocks.
    ''' </summary>
    Dim NomeEmpresa As String
    Dim MoradaEmpresa As String
    Dim CodPostalEmpresa As String
    Dim PaisEmpresa As String
    Dim NIFEmpresa As String
    ''' <summary>
    ''' Rows shown in GridBancos; CarregaBancos rebuilds it on every confirmation, and its Marca
    ''' column holds the user's tick that BtGerar_Click reads back through the grid.
    ''' </summary>
    Dim dtBancosSel As DataTable
    ''' <summary>
    ''' Raw command-line text; LigaBD treats an empty value as "use the default ini folder" and
    ''' anything else as a path split by the Load handler.
    ''' </summary>
    Dim sCmdLineStr As String
    Dim sPercursoAlt As String
    Dim sFicheiroisi As String

    ''' <summary>
    ''' The calls below run in a fixed order: LigaBD must put the connection into mySession before
    ''' CriaTabelaSepa and LerEmpresa query the database, and CarregaLetras must fill the
    ''' substitution table before LerEmpresa converts the company fields.
    ''' </summary>
    Private Sub FrmConfirming_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        sCmdLineStr = Command()
        ' Splits at the last backslash into the folder, including the backslash, and the file
        ' name. An argument with no backslash is the file name alone. Command() keeps any quotes,
        ' and they stay in the parts.
        If sCmdLineStr > "" Then
            sFicheiroisi = sCmdLineStr
            For nContador As Integer = Len(sCmdLineStr) To 1 Step -1
                If Mid(sCmdLineStr, nContador, 1) = "\" Then
                    sPercursoAlt = Mid(sCmdLineStr, 1, nContador)
                    sFicheiroisi = Mid(sCmdLineStr, nContador + 1)
                    Exit For
                End If
            Next
        Else
            ' Default ini file name when the program starts with no argument; LigaBD places it
            ' under the public LORVENO folder.
            sFicheiroisi = "drameLor.isi"
        End If


        ' Depends on sCmdLineStr, sPercursoAlt and sFicheiroisi set just above, so it cannot move
        ' before the command-line parsing.
        LigaBD()

        ' Cria Tabela de Sepa
        CriaTabelaSepa()

        ' Centres the form in the working area, e.g. a working height of 1040 and a form height of
        ' 600 give Top = 520 - 300 = 220; Limpar then sets the height to 300 without re-centring.
        Me.Top = (My.Computer.Screen.WorkingArea.Height \ 2) - (Me.Height \ 2)
        Me.Left = (My.Computer.Screen.WorkingArea.Width \ 2) - (Me.Width \ 2)
        Label3.Text = "Versão: " & My.Application.Info.Version.ToString

        Limpar()
        CarregaLetras()
        LerEmpresa()

    End Sub

    ''' <summary>
    ''' Works out which ini file to use, creates a default one if it is missing, and loads the
    ''' connection settings from it into the shared mySession object that the data classes use.
    ''' </summary>
    Private Sub LigaBD()

        Dim _Ficheiroisi As String = String.Empty
        ' Turning KeyPreview on here is what lets FrmConfirming_KeyDown see Enter and Escape
        ' before the focused control does.
        Me.KeyPreview = True

        Dim [myBase] As Geral.Base = New Geral.Base
        ' With no argument the ini is PUBLIC\LORVENO\ plus sFicheiroisi, after making sure that
        ' folder exists; with an argument the folder and name split in Load are joined back, and
        ' when the argument had no backslash sPercursoAlt is Nothing, so the path is the bare file
        ' name, resolved against the current directory.
        If sCmdLineStr = "" Then
            [myBase].Directoria_Criar(Environment.GetEnvironmentVariable("PUBLIC") & "\LORVENO")
            [myBase] = Nothing
            _Ficheiroisi = Environment.GetEnvironmentVariable("PUBLIC") & "\LORVENO\" & sFicheiroisi
        Else
            _Ficheiroisi = sPercursoAlt & sFicheiroisi
        End If

        mySession = New cl_sessao With {.FicheiroIni = _Ficheiroisi}

        Dim sWork_ConnectionString As String = String.Empty
        Dim sWork_Servidor As String = String.Empty
        Dim sWork_SqlUser As String = String.Empty
        Dim sWork_SqlPassword As String = String.Empty
        Dim sWork_NomeBaseDados As String = String.Empty

        ' A missing ini file is first created by Ligacaodados_Criar, so LigacaoBaseDados below has
        ' a file to read even on a first run.
        If Not System.IO.File.Exists(mySession.FicheiroIni.ToString) Then
            Dim myIniFile As Geral.Base = New Geral.Base
            myIniFile.Ligacaodados_Criar(mySession.FicheiroIni.ToString)
            myIniFile = Nothing
        End If

        Dim myIniFile2 As Geral.Base = New Geral.Base
        ' LigacaoBaseDados fills the five strings passed ByRef; only when it returns True are they
        ' copied into mySession, otherwise the session keeps just FicheiroIni and no connection
        ' values are set here.
        If myIniFile2.LigacaoBaseDados(sWork_ConnectionString, sWork_Servidor, sWork_SqlUser, sWork_SqlPassword, sWork_NomeBaseDados, mySession.FicheiroIni.ToString) Then
            With mySession
                .ConnectionString = sWork_ConnectionString
                .Servidor = sWork_Servidor.ToString
                .SqlUser = sWork_SqlUser.ToString
                .SqlPassword = sWork_SqlPassword.ToString
                .NomeBaseDados = sWork_NomeBaseDados
                ' nome fixo por força
                .FicheiroIni = Environment.GetEnvironmentVariable("PUBLIC") & "\LORVENO\drameLor.isi"
            End With
        End If
        myIniFile2 = Nothing

        Dim iGerSistema As Geral.Sistema = New Geral.Sistema

        iGerSistema = Nothing
        myIniFile2 = Nothing

    End Sub
    ''' <summary>
    ''' Returns the screen to its starting state: both dates set to now, criteria emptied, the bank
    ''' grid hidden and the form shrunk, and Bt_Conf re-enabled so a new confirmation can run;
    ''' CarregaBancos does the opposite of the last three steps.
    ''' </summary>
    Public Sub Limpar()

        dtp_UltData.Value = Now
        dtp_PrData.Value = Now
        Cb_Especial.Checked = False
        Tb_Forn_1.Text = ""
        ' The second supplier field starts as a run of z's while the first starts empty; both go
        ' unchanged as the two supplier limits of every confirming query.
        Tb_Forn_2.Text = "zzzzzzzzz"
        Desc_Forn_1.Text = ""
        Desc_Forn_2.Text = ""
        Tb_TpDoc.Text = ""
        Tb_Folder.Text = ""
        GroupBox2.Visible = False
        ' 300 is the collapsed height without GroupBox2; CarregaBancos grows the form to 570 when
        ' it shows the bank grid.
        Me.Height = 300
        Bt_Conf.Enabled = True
    End Sub

    ''' <summary>
    ''' Only clears the criteria; the form stays open.
    ''' </summary>
    Private Sub Bt_cancelar_Click(sender As System.Object, e As System.EventArgs) Handles bt_cancelar.Click
        myQueroSair = True
        Limpar()
    End Sub

    ''' <summary>
    ''' Opens the supplier list from cl_Listas; an empty return means nothing was picked and the
    ''' field just gets focus back.
    ''' </summary>
    Private Sub Bt_Lista_Forn_1_Click(sender As System.Object, e As System.EventArgs) Handles Bt_Lista_Forn_1.Click
        Dim myLista As cl_Listas = New cl_Listas
        Dim sValor As String

        sValor = myLista.Fornecedores
        If sValor > "" Then
            Tb_Forn_1.Text = sValor.ToString
            Tb_Forn_1.Select()
            ' Tabbing out of the field raises its Validating event, which looks the supplier up
            ' and fills Desc_Forn_1 with the name.
            SendKeys.Send("{TAB}")
        Else
            Tb_Forn_1.Select()
        End If

        myLista = Nothing
    End Sub

    ''' <summary>
    ''' Same flow as the first supplier picker, filling Tb_Forn_2 and, through its Validating
    ''' handler, Desc_Forn_2.
    ''' </summary>
    Private Sub Bt_Lista_Forn_2_Click(sender As System.Object, e As System.EventArgs) Handles Bt_Lista_Forn_2.Click
        Dim myLista As cl_Listas = New cl_Listas
        Dim sValor As String

        sValor = myLista.Fornecedores
        If sValor > "" Then
            Tb_Forn_2.Text = sValor.ToString
            Tb_Forn_2.Select()
            SendKeys.Send("{TAB}")
        Else
            Tb_Forn_2.Select()
        End If

        myLista = Nothing

    End Sub
    ''' <summary>
    ''' Ctrl+L in the field opens the same picker as the list button; the button handler is called
    ''' directly with the key event arguments.
    ''' </summary>
    Private Sub Tb_Forn_1_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Tb_Forn_1.KeyUp
        Select Case e.KeyCode
            Case Keys.L
                If e.Control Then Call Bt_Lista_Forn_1_Click(sender, e)
        End Select
    End Sub
    Private Sub Tb_Forn_2_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Tb_Forn_2.KeyUp
        Select Case e.KeyCode
            Case Keys.L
                If e.Control Then Call Bt_Lista_Forn_2_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Fornecedor returns a list whose element 0 is "0" for an unknown code and whose element 1
    ''' holds the name otherwise; e.Cancel is False on every path, so an unknown supplier only shows
    ''' a message and clears the name without holding focus.
    ''' </summary>
    Private Sub Tb_Forn_2_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Tb_Forn_2.Validating

        Dim myValidacoes As CL_Validacoes = New CL_Validacoes
        Dim oListValida As List(Of String)

        If Trim(Tb_Forn_2.Text) > "" Then
            oListValida = myValidacoes.Fornecedor(Tb_Forn_2.Text)
            If oListValida(0) = "0" Then
                e.Cancel = False
                MsgBox("O Fornecedor indicado não existe!", MsgBoxStyle.Critical, "")
                Desc_Forn_2.Text = ""
            Else
                Desc_Forn_2.Text = oListValida(1)
                e.Cancel = False
            End If
        Else
            Desc_Forn_2.Text = ""
            e.Cancel = False
        End If

    End Sub
    ''' <summary>
    ''' Mirrors the second supplier's Validating handler for Tb_Forn_1 and Desc_Forn_1; a blank
    ''' field clears the name without calling Fornecedor.
    ''' </summary>
    Private Sub Tb_Forn_1_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Tb_Forn_1.Validating

        Dim myValidacoes As CL_Validacoes = New CL_Validacoes
        Dim oListValida As List(Of String)

        If Trim(Tb_Forn_1.Text) > "" Then
            oListValida = myValidacoes.Fornecedor(Tb_Forn_1.Text)
            If oListValida(0) = "0" Then
                e.Cancel = False
                MsgBox("O Fornecedor indicado não existe!", MsgBoxStyle.Critical, "")
                Desc_Forn_1.Text = ""
            Else
                Desc_Forn_1.Text = oListValida(1)
                e.Cancel = False
            End If
        Else
            Desc_Forn_1.Text = ""
            e.Cancel = False
        End If

    End Sub

    Private Sub Bt_sair_Click(sender As System.Object, e As System.EventArgs) Handles Bt_sair.Click
        myQueroSair = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Never cancels the close, whatever raised it.
    ''' </summary>
    Private Sub FrmConfirming_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        myQueroSair = True
        e.Cancel = False
    End Sub

    ''' <summary>
    ''' Enter moves focus to the next control and Escape to the previous one; SuppressKeyPress keeps
    ''' the original key from reaching the focused control.
    ''' </summary>
    Private Sub FrmConfirming_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyData = Keys.Enter Then
            e.SuppressKeyPress = True
            SendKeys.Send("{TAB}")
        End If

        If e.KeyData = Keys.Escape Then
            e.SuppressKeyPress = True
            SendKeys.Send("+{TAB}")
        End If
    End Sub

    ''' <summary>
    ''' Asks for an output XML path with a timestamped default name, empties any existing file at
    ''' that path, and stores the path in Fx and its file name in Mensagem.
    ''' </summary>
    Public Sub EscolheFxXml()
        Dim Pos As Int16
        Dim fs As FileStream

        SaveFileDialog1.Filter = "XML Files (*.xml*)|*.xml"
        SaveFileDialog1.FileName = "SEPA-" & Format(Now, "yyyy-MM-dd-HH-mm") & "-AIM"

        If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Fx = SaveFileDialog1.FileName

            If IO.File.Exists(Fx) Then
                ' Opening with FileMode.Truncate cuts an existing file to zero length at once,
                ' before anything new is written to it.
                fs = New FileStream(Fx, FileMode.Truncate)
                fs.Close()
            End If

            ' Scans back to the last backslash; a path with no backslash leaves Mensagem as it
            ' was.
            For Pos = Len(Fx) To 1 Step -1
                If Mid(Fx, Pos, 1) = "\" Then
                    Mensagem = Mid(Fx, Pos + 1)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lets the user choose the output folder; the text box is enabled only while the dialog is
    ''' open, so the folder can only come from the dialog.
    ''' </summary>
    Public Sub EscolheFolder()
        Tb_Folder.Enabled = True
        If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Tb_Folder.Text = FolderBrowserDialog1.SelectedPath
            ' Forces a trailing backslash because every export routine appends its file name
            ' directly to this text, e.g. a chosen folder "Out" becomes "Out\"; a drive root
            ' already ends in a backslash and is left alone.
            If Mid(Tb_Folder.Text, Len(Tb_Folder.Text), 1) = "\" Then
            Else
                Tb_Folder.Text = Tb_Folder.Text & "\"
            End If
        Else
            ' Cancelling the dialog clears the folder, which makes BtGerar_Click refuse to
            ' generate.
            Tb_Folder.Text = ""
        End If
        Tb_Folder.Enabled = False
    End Sub

    ''' <summary>
    ''' Runs the checks in order: document type filled, document type valid, then no suppliers
    ''' flagged by TestaConfirming; only when all pass does CarregaBancos show the bank grid, and
    ''' each failure returns focus or shows its own message.
    ''' </summary>
    Private Sub Bt_Conf_Click(sender As Object, e As System.EventArgs) Handles Bt_Conf.Click

        Dim bPode As Boolean = True

        If Tb_TpDoc.Text = "" Then
            MsgBox("Deve preencher o Tipo de Documento!", MsgBoxStyle.Critical, "")
            Tb_TpDoc.Focus()
        Else
            ' bPode is passed ByRef and reset by each test, so its starting value of True does not
            ' carry over between them.
            TestaTipoDoc(bPode, Tb_TpDoc.Text)
            If Not bPode Then
                Tb_TpDoc.Focus()
            Else
                TestaConfirming(bPode)
                If Not bPode Then
                    Exit Sub
                End If
                CarregaBancos()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Blocks confirmation when LerConfirming, called with its last argument 0, returns any row;
    ''' the Terceiro of every returned row is listed in one message so all flagged suppliers are
    ''' shown together.
    ''' </summary>
    Public Sub TestaConfirming(ByRef bPode As Boolean)

        Dim oTabela As DataTable
        Dim sUltData As String
        Dim sPrData As String
        Dim oLinha As DataRow
        Dim sTerceiros As String = String.Empty

        sPrData = Format(dtp_PrData.Value, "yyyy-MM-dd")
        sUltData = Format(dtp_UltData.Value, "yyyy-MM-dd")

        ' Uses the same criteria and yyyy-MM-dd dates as the later export queries, so the
        ' suppliers checked here match the documents exported.
        oTabela = oDados.LerConfirming(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, 0)

        If oTabela.Rows.Count > 0 Then
            bPode = False
            sTerceiros = "Deve conferir os dados bancários do(s) seguinte(s) Fornecedor(es):" & vbCrLf & vbCrLf
            For Each oLinha In oTabela.Rows
                sTerceiros = sTerceiros & "     " & oLinha.Item("Terceiro") & vbCrLf
            Next
            MsgBox(sTerceiros, MsgBoxStyle.Critical, "")
        Else
            bPode = True
        End If
    End Sub

    ''' <summary>
    ''' Accepts the document type only when its first row has AreaG 7, TpOper 5, Entidade 1 and
    ''' NatConta 1 together; And does not short-circuit, so all four fields are read each time.
    ''' </summary>
    Public Sub TestaTipoDoc(ByRef bPode As Boolean, sTpDoc As String)

        Dim oTabela As DataTable

        oTabela = oDados.LerTipoDocumento(sTpDoc)
        If oTabela.Rows.Count > 0 Then
            If oTabela.Rows(0)("AreaG") = 7 And oTabela.Rows(0)("TpOper") = 5 And oTabela.Rows(0)("Entidade") = 1 And oTabela.Rows(0)("NatConta") = 1 Then
                bPode = True
            Else
                bPode = False
                MsgBox("Tipo de Documento inválido!", MsgBoxStyle.Critical, "")
            End If
        Else
            bPode = False
            MsgBox("Tipo de Documento não existente!", MsgBoxStyle.Critical, "")
        End If

    End Sub

    ''' <summary>
    ''' Builds, for every bank account returned by LerConfirming_Quais_Bancos, per-date arrays of
    ''' amounts, IBANs, BICs, names and document keys, then marks each collected document as sent
    ''' through GravaSepa; no file is written inside this routine.
    ''' </summary>
    Public Sub Processa()

        Dim oTabelaImportar As DataTable
        Dim oTabelaImportarDatas As DataTable
        Dim oTabelaImportarDetalhe As DataTable
        Dim oTabelaSepa As DataTable
        Dim oLinha As DataRow
        Dim oLinhaDatas As DataRow
        Dim oLinhaDetalhe As DataRow
        Dim sPrData As String
        Dim sUltData As String
        Dim sDataValor As String = String.Empty
        Dim dValorBanco As Decimal
        Dim dTransBanco As Decimal
        Dim sIbanEmp As String
        Dim sBicEmp As String
        Dim dValorData() As Decimal = New Decimal(0) {}
        Dim dTransData() As Decimal = New Decimal(0) {}
        Dim sDataValorAux() As String = New String(0) {}
        Dim dValorDetalhe() As Decimal = New Decimal(0) {}
        Dim sBicDetalhe() As String = New String(0) {}
        Dim sIbanDetalhe() As String = New String(0) {}
        Dim sNome() As String = New String(0) {}
        Dim sMensagens() As String = New String(0) {}
        Dim Contador As Int16
        Dim nContador As Int16
        Dim nContador2 As Short
        Dim bEspecial As Boolean = False
        Dim sNomeConv As String

        If Cb_Especial.Checked Then
            bEspecial = True
        End If

        sPrData = Format(dtp_PrData.Value, "yyyy-MM-dd")
        sUltData = Format(dtp_UltData.Value, "yyyy-MM-dd")

        ' Carrega os bancos a processar
        oTabelaImportar = oDados.LerConfirming_Quais_Bancos(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, bEspecial)

        If oTabelaImportar.Rows.Count > 0 Then
            For Each oLinha In oTabelaImportar.Rows
                ' Carrega os Valores do Banco a Emitir
                oTabelaSepa = oDados.LerContaBancaria(oLinha("BncEmp"), oLinha("AgeBemp"), oLinha("CnbnEmp"))
                ' An account missing from LerContaBancaria leaves its IBAN and BIC as empty
                ' strings rather than stopping the loop.
                If oTabelaSepa.Rows.Count > 0 Then
                    sIbanEmp = oTabelaSepa.Rows(0)("IbanEmp").ToString
                    sBicEmp = oTabelaSepa.Rows(0)("BicEmp").ToString
                Else
                    sIbanEmp = ""
                    sBicEmp = ""
                End If

                dValorBanco = oLinha("ValorBanco")
                dTransBanco = oLinha("TransBanco")

                ' Quais as datas a emitir
                oTabelaImportarDatas = oDados.LerConfirming_Quais_Bancos_Datas(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, oLinha("BncEmp"), oLinha("AgeBemp"), oLinha("CnbnEmp"), bEspecial)
                Contador = 0
                nContador2 = oTabelaImportarDatas.Rows.Count
                ' Sized to the date count so slots 1 to count are used, matching the 1-based
                ' Contador below; slot 0 is never filled.
                Dim dValorArray(nContador2)() As Decimal
                Dim sNomeArray(nContador2)() As String
                Dim sBicArray(nContador2)() As String
                Dim sIbanArray(nContador2)() As String
                Dim sMsgArray(nContador2)() As String
                For Each oLinhaDatas In oTabelaImportarDatas.Rows
                    Contador += 1
                    ' ReDim Preserve grows the per-date arrays by one slot per date while keeping
                    ' earlier dates; slot 0 stays the unused starter element.
                    ReDim Preserve dValorData(0 To Contador)
                    ReDim Preserve dTransData(0 To Contador)
                    ReDim Preserve sDataValorAux(0 To Contador)
                    sDataValor = Format(oLinhaDatas("DtValor"), "yyyy-MM-dd")
                    dValorData(Contador) = oLinhaDatas("ValorData")
                    dTransData(Contador) = oLinhaDatas("TransData")
                    sDataValorAux(Contador) = sDataValor

                    ' $$
                    ' Lê os Detalhes para a data
                    ' $$
                    oTabelaImportarDetalhe = oDados.LerConfirming_Detalhe(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, oLinhaDatas("BncEmp"), oLinhaDatas("AgeBemp"), oLinhaDatas("CnbnEmp"), sDataValor, bEspecial)

                    nContador = 0
                    For Each oLinhaDetalhe In oTabelaImportarDetalhe.Rows
                        nContador += 1
                        ReDim Preserve dValorDetalhe(nContador)
                        ReDim Preserve sNome(nContador)
                        ReDim Preserve sBicDetalhe(nContador)
                        ReDim Preserve sIbanDetalhe(nContador)
                        ReDim Preserve sMensagens(nContador)

                        dValorDetalhe(nContador) = oLinhaDetalhe("VlRegul")
                        sBicDetalhe(nContador) = oLinhaDetalhe("BicForn")
                        sIbanDetalhe(nContador) = oLinhaDetalhe("IbanForn")
                        ' The document key is TpDoc/NumDoc/SeriePgt/Ano joined with slashes; the
                        ' marking loop later splits it back into four parts, so no part may
                        ' contain a slash.
                        sMensagens(nContador) = oLinhaDetalhe("TpDoc") & "/" & oLinhaDetalhe("NumDoc") & "/" & oLinhaDetalhe("SeriePgt") & "/" & oLinhaDetalhe("Ano")

                        ' Lê o Nome do fornecedor
                        oTabelaSepa = oForn.Ler(oLinhaDetalhe("Terceiro"))
                        If oTabelaSepa.Rows.Count > 0 Then
                            sNomeConv = ""
                            ' Supplier names go through ConverteLetras and are cut to 140
                            ' characters; a supplier not found by oForn.Ler gets an empty name
                            ' instead of an error.
                            ConverteLetras(oTabelaSepa.Rows(0)("Nome").ToString, sNomeConv)
                            sNome(nContador) = Mid(sNomeConv, 1, 140)
                        Else
                            sNome(nContador) = ""
                        End If
                    Next

                    ' Stores references to the current detail arrays; the ReDim statements that
                    ' follow replace the variables with new arrays, so the stored ones keep their
                    ' contents.
                    dValorArray(Contador) = dValorDetalhe
                    sIbanArray(Contador) = sIbanDetalhe
                    sBicArray(Contador) = sBicDetalhe
                    sNomeArray(Contador) = sNome
                    sMsgArray(Contador) = sMensagens

                Next

                ' $$
                ' Actualiza o Sepa para os recibos em questão
                ' $$

                For nData As Integer = 1 To sDataValorAux.Length - 1
                    ' For each date slot, every document key gathered for it is looked up in the
                    ' sent table: a new row is added and GravaSepa called with insert True when
                    ' none exists, otherwise the existing table goes back with insert False.
                    Dim sMsgData() As String = sMsgArray(nData)
                    For nDoc As Integer = 1 To sMsgData.Length - 1
                        Dim docs() As String
                        ' Splits the key into TpDoc, NumDoc, Serie and Ano in that order, e.g.
                        ' "FT/15/2/X" gives four elements FT, 15, 2 and X.
                        docs = Split(sMsgData(nDoc), "/")

                        oTabelaSepa = oDados.LerDocEnviado(docs(0), docs(1), docs(2), docs(3))
                        ' Verifica se já está gravado como enviado
                        Dim insert As Boolean
                        If oTabelaSepa.Rows.Count = 0 Then
                            insert = True
                            Dim oLinhaSepa2 As DataRow = oTabelaSepa.NewRow
                            oLinhaSepa2("TpDoc") = docs(0)
                            oLinhaSepa2("NumDoc") = docs(1)
                            oLinhaSepa2("Serie") = docs(2)
                            oLinhaSepa2("Ano") = docs(3)
                            oTabelaSepa.Rows.Add(oLinhaSepa2)
                        Else
                            insert = False
                        End If
                        oDados.GravaSepa(oTabelaSepa, insert)

                    Next
                Next

                ' Resets every working array to a single empty slot so the next bank account
                ' starts its own dates and details from index 1.
                ReDim dValorData(0 To 0)
                ReDim dTransData(0 To 0)
                ReDim sDataValorAux(0 To 0)
                ReDim dValorDetalhe(0 To 0)
                ReDim sBicDetalhe(0 To 0)
                ReDim sNome(0 To 0)
                ReDim sIbanDetalhe(0 To 0)
                ReDim sMensagens(0 To 0)

            Next

        Else
            MsgBox("Não existe informação para as condições solicitadas!", MsgBoxStyle.Critical, "")
        End If

    End Sub

    ''' <summary>
    ''' Reads the company record and caches its fields converted by ConverteLetras and cut to
    ''' length: name 140, address 70, postal code 70, country 2 and tax number 12; with no record
    ''' all five become empty strings.
    ''' </summary>
    Public Sub LerEmpresa()

        Dim oTabela As DataTable
        Dim Saida As String = String.Empty

        oTabela = oDados.LerEmpresa()

        If oTabela.Rows.Count > 0 Then
            ' Saida can be reused for each field because ConverteLetras clears its output argument
            ' before building the new text.
            ConverteLetras(oTabela.Rows(0)("Nome").ToString, Saida)
            NomeEmpresa = Mid(Saida, 1, 140)
            ConverteLetras(oTabela.Rows(0)("Morada").ToString, Saida)
            MoradaEmpresa = Mid(Saida, 1, 70)
            ConverteLetras(oTabela.Rows(0)("CodPosta").ToString, Saida)
            CodPostalEmpresa = Mid(Saida, 1, 70)
            ConverteLetras(oTabela.Rows(0)("Pais").ToString, Saida)
            PaisEmpresa = Mid(Saida, 1, 2)
            ConverteLetras(oTabela.Rows(0)("NumContr").ToString, Saida)
            NIFEmpresa = Mid(Saida, 1, 12)
        Else
            NomeEmpresa = ""
            MoradaEmpresa = ""
            CodPostalEmpresa = ""
            PaisEmpresa = ""
            NIFEmpresa = ""
        End If

    End Sub

    ''' <summary>
    ''' Fills the substitution table used by ConverteLetras: accented Portuguese letters map to
    ''' their plain letters in either case, and most punctuation and symbols map to a space; the
    ''' position of each entry only matters if two rows share the same source character.
    ''' </summary>
    Public Sub CarregaLetras()

        Letras(1, 1) = "à"
        Letras(1, 2) = "a"
        Letras(2, 1) = "á"
        Letras(2, 2) = "a"
        Letras(3, 1) = "ã"
        Letras(3, 2) = "a"
        Letras(4, 1) = "â"
        Letras(4, 2) = "a"
        Letras(5, 1) = "é"
        Letras(5, 2) = "e"
        Letras(6, 1) = "è"
        Letras(6, 2) = "e"
        Letras(7, 1) = "ê"
        Letras(7, 2) = "e"
        Letras(8, 1) = "í"
        Letras(8, 2) = "i"
        Letras(9, 1) = "ó"
        Letras(9, 2) = "o"
        Letras(10, 1) = "ò"
        Letras(10, 2) = "o"
        Letras(11, 1) = "ô"
        Letras(11, 2) = "o"
        Letras(12, 1) = "ú"
        Letras(12, 2) = "u"
        Letras(13, 1) = "û"
        Letras(13, 2) = "u"
        Letras(14, 1) = "ç"
        Letras(14, 2) = "c"

        Letras(15, 1) = "À"
        Letras(15, 2) = "A"
        Letras(16, 1) = "Á"
        Letras(16, 2) = "A"
        Letras(17, 1) = "Ã"
        Letras(17, 2) = "A"
        Letras(18, 1) = "Â"
        Letras(18, 2) = "A"
        Letras(19, 1) = "È"
        Letras(19, 2) = "E"
        Letras(20, 1) = "É"
        Letras(20, 2) = "E"
        Letras(21, 1) = "Ê"
        Letras(21, 2) = "E"
        Letras(22, 1) = "Í"
        Letras(22, 2) = "I"
        Letras(23, 1) = "Ò"
        Letras(23, 2) = "O"
        Letras(24, 1) = "Ó"
        Letras(24, 2) = "O"
        Letras(25, 1) = "Õ"
        Letras(25, 2) = "O"
        Letras(26, 1) = "Õ"
        Letras(26, 2) = "O"
        Letras(27, 1) = "Ú"
        Letras(27, 2) = "U"
        Letras(28, 1) = "Ù"
        Letras(28, 2) = "U"
        Letras(29, 1) = "Ç"
        Letras(29, 2) = "C"

        ' From here on every symbol maps to a single space, so text keeps its length after
        ' conversion, e.g. "A/B" becomes "A B".
        Letras(30, 1) = "|"
        Letras(30, 2) = " "
        Letras(31, 1) = "\"
        Letras(31, 2) = " "
        Letras(32, 1) = "!"
        Letras(32, 2) = " "
        Letras(33, 1) = """"
        Letras(33, 2) = " "
        Letras(34, 1) = "@"
        Letras(34, 2) = " "
        Letras(35, 1) = "#"
        Letras(35, 2) = " "
        Letras(36, 1) = "$"
        Letras(36, 2) = " "
        Letras(37, 1) = "%"
        Letras(37, 2) = " "
        Letras(38, 1) = "&"
        Letras(38, 2) = " "
        Letras(39, 1) = "/"
        Letras(39, 2) = " "
        Letras(40, 1) = "="
        Letras(40, 2) = " "
        Letras(41, 1) = "«"
        Letras(41, 2) = " "
        Letras(42, 1) = "»"
        Letras(42, 2) = " "
        Letras(43, 1) = "'"
        Letras(43, 2) = " "
        Letras(44, 1) = "}"
        Letras(44, 2) = " "
        Letras(45, 1) = "{"
        Letras(45, 2) = " "
        Letras(46, 1) = "]"
        Letras(46, 2) = " "
        Letras(47, 1) = "["
        Letras(47, 2) = " "
        Letras(48, 1) = "§"
        Letras(48, 2) = " "
        Letras(49, 1) = "£"
        Letras(49, 2) = " "
        Letras(50, 1) = "´"
        Letras(50, 2) = " "
        Letras(51, 1) = "`"
        Letras(51, 2) = " "
        Letras(52, 1) = "*"
        Letras(52, 2) = " "
        Letras(53, 1) = "~"
        Letras(53, 2) = " "
        Letras(54, 1) = "^"
        Letras(54, 2) = " "
        Letras(55, 1) = "º"
        Letras(55, 2) = " "
        Letras(56, 1) = "ª"
        Letras(56, 2) = " "
        Letras(57, 1) = ">"
        Letras(57, 2) = " "
        Letras(58, 1) = "<"
        Letras(58, 2) = " "
        Letras(59, 1) = ";"
        Letras(59, 2) = " "
        Letras(60, 1) = "_"
        Letras(60, 2) = " "
        ' Lower-case o with tilde sits after the symbols and maps to "o" like the other accented
        ' vowels.
        Letras(61, 1) = "õ"
        Letras(61, 2) = "o"
        Letras(62, 1) = "."
        Letras(62, 2) = " "
        Letras(63, 1) = ","
        Letras(63, 2) = " "
        Letras(64, 1) = "-"
        Letras(64, 2) = " "

    End Sub

    ''' <summary>
    ''' Rebuilds Texto character by character: each character is compared with rows 1 to 64 of
    ''' Letras, the first match appends its replacement and an unmatched character is copied as it
    ''' is; e.g. "Ação, Lda." becomes "Acao  Lda " because the comma and full stop each turn into a
    ''' space.
    ''' </summary>
    Public Sub ConverteLetras(ByRef Texto As String, ByRef TextoFinal As String)
        TextoFinal = ""
        ' Pos is an Int16, so input longer than 32767 characters overflows the loop counter.
        Dim Pos As Int16
        Dim Pos2 As Int16
        Dim Ok As Boolean

        For Pos = 1 To Len(Texto)
            Ok = False
            Pos2 = 1
            Do
                If Mid(Texto, Pos, 1) = Letras(Pos2, 1) Then
                    TextoFinal = TextoFinal & Letras(Pos2, 2)
                    Ok = True
                    Exit Do
                End If
                Pos2 += 1
            Loop Until Pos2 > 64
            If Not Ok Then
                TextoFinal = TextoFinal & Mid(Texto, Pos, 1)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes one XML file for a bank account from parallel 1-based arrays: sDatasValor, dTotalData
    ''' and dNoTrData give one payment block per date, and the jagged arrays give, for each date
    ''' slot, its payments' amounts, IBANs, BICs and names.
    ''' </summary>
    Public Sub EscreveXML(ByVal IBANBanco As String, ByVal BICBanco As String, ByVal dTotalBanco As Decimal, ByVal dNoTrBanco As Decimal, ByVal dTotalData() As Decimal, ByVal dNoTrData() As Decimal, ByVal sDatasValor() As String, ByVal dValorDetalhe()() As Decimal, ByVal sIbanDetalhe()() As String, ByVal sBicDetalhe()() As String, ByVal sNomeDetalhe()() As String, ByVal sLocalFx As String, ByVal dTotData As Decimal, ByVal dNumeroTraData As Decimal, ByVal sMensagens() As String)

        ' apresentação do xml
        Dim settings As XmlWriterSettings = New XmlWriterSettings
        ' para não mostrar o cabeçalho, onde vem a codificação
        Dim sXml As String
        Dim sDateTime As String = Format(Now, "yyyy-MM-ddTHH:mm:ss")
        Dim sMensagem As String
        Dim Obrigatorio As Boolean = True

        settings.Indent = True
        settings.IndentChars = vbTab

        ' The file name joins the chosen folder, the account IBAN and a timestamp to the second,
        ' so two calls for the same IBAN within one second produce the same path.
        Fx = sLocalFx & "CF_SEPA_" & IBANBanco & "_" & Format(Now, "yyyy_MM_dd_HH_mm_ss") & ".xml"
        Using myWriter As XmlWriter = XmlWriter.Create(Fx, settings)

            ' Começa por escrever o início do documento 
            myWriter.WriteStartDocument()
            myWriter.WriteStartElement("Document", "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03")
            myWriter.WriteAttributeString("xmlns", "xsi", "", "http://www.w3.org/2001/XMLSchema-instance")
            myWriter.WriteAttributeString("xmlns", "xsd", "", "http://www.w3.org/2001/XMLSchema")

            ' Apresenta os descontos XML
            myWriter.WriteStartElement("CstmrDrctDbtInitn")
            myWriter.WriteStartElement("GrpHdr")
            myWriter.WriteStartElement("MsgId")
            ' The message identifier is the IBAN from its ninth character on, e.g. the last 17
            ' characters of a 25-character IBAN.
            sMensagem = Mid(IBANBanco, 9)
            myWriter.WriteString(sMensagem)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("CreDtTm")
            myWriter.WriteString(sDateTime)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("NbOfTxs")
            ' Assigning the rounded value to a String uses the current culture, so a comma decimal
            ' separator is replaced by a point; e.g. 1234,50 becomes 1234.50.
            sXml = Math.Round(dNumeroTraData, 0)
            sXml = Replace(sXml, ",", ".")
            myWriter.WriteString(sXml)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("CtrlSum")
            sXml = Math.Round(dTotData, 2)
            sXml = Replace(sXml, ",", ".")
            myWriter.WriteString(sXml)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("InitgPty")
            myWriter.WriteStartElement("Nm")
            myWriter.WriteString(NomeEmpresa)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("Id")
            myWriter.WriteStartElement("PrvtId")
            myWriter.WriteStartElement("Othr")
            myWriter.WriteStartElement("Id")
            myWriter.WriteString("NOT PROVIDED")
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()

            '----------------------------------------------
            ' Cabeçalho por Banco e data
            For nContador1 As Integer = 1 To sDatasValor.Length - 1
                myWriter.WriteStartElement("PmtInf")
                myWriter.WriteStartElement("PmtInfId")
                ' The block identifier appends the date slot as four digits: slot 1 gives "0001"
                ' and slot 12 gives "0012", both after the same IBAN-derived prefix as MsgId.
                sMensagem = Mid(IBANBanco, 9) & Strings.Right("0000" & nContador1, 4)
                myWriter.WriteString(sMensagem)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("PmtMtd")
                myWriter.WriteString("TRF")
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("NbOfTxs")
                sXml = Math.Round(dNoTrData(nContador1), 0)
                sXml = Replace(sXml, ",", ".")
                myWriter.WriteString(sXml)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("CtrlSum")
                sXml = Math.Round(dTotalData(nContador1), 2)
                sXml = Replace(sXml, ",", ".")
                myWriter.WriteString(sXml)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("PmtTpInf")
                myWriter.WriteStartElement("SvcLvl")
                myWriter.WriteStartElement("Cd")
                myWriter.WriteString("SEPA")
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("CtgyPurp")
                myWriter.WriteStartElement("Cd")
                myWriter.WriteString("SUPP")
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("ReqdExctnDt")
                myWriter.WriteString(sDatasValor(nContador1))
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("Dbtr")
                myWriter.WriteStartElement("Nm")
                myWriter.WriteString(NomeEmpresa)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("PstlAdr")
                myWriter.WriteStartElement("Ctry")
                myWriter.WriteString(PaisEmpresa)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("AdrLine")
                myWriter.WriteString(MoradaEmpresa)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("AdrLine")
                myWriter.WriteString(CodPostalEmpresa)
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("DbtrAcct")
                myWriter.WriteStartElement("Id")
                myWriter.WriteStartElement("IBAN")
                myWriter.WriteString(IBANBanco)
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("Ccy")
                myWriter.WriteString("EUR")
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("DbtrAgt")
                myWriter.WriteStartElement("FinInstnId")
                myWriter.WriteStartElement("BIC")
                myWriter.WriteString(BICBanco)
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()

                ' Picks the payment arrays stored for this date slot; their element 0 is unused,
                ' so the inner loop starts at 1.
                Dim dVlr() As Decimal = dValorDetalhe(nContador1)
                Dim sIban() As String = sIbanDetalhe(nContador1)
                Dim sBic() As String = sBicDetalhe(nContador1)
                Dim sNome() As String = sNomeDetalhe(nContador1)

                '----------------------------------------------
                ' Corpo para cada pagamento
                '----------------------------------------------
                For nContador2 As Integer = 1 To dVlr.Length - 1
                    myWriter.WriteStartElement("CdtTrfTxInf")
                    myWriter.WriteStartElement("PmtId")
                    sMensagem = sMensagens(nContador1)
                    myWriter.WriteStartElement("InstrId")
                    myWriter.WriteString(sMensagem)
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("EndToEndId")
                    myWriter.WriteString(sMensagem)
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("Amt")
                    myWriter.WriteStartElement("InstdAmt")
                    myWriter.WriteAttributeString("Ccy", "EUR")
                    sXml = Math.Round(dVlr(nContador2), 2)
                    sXml = Replace(sXml, ",", ".")
                    myWriter.WriteString(sXml)
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("CdtrAgt")
                    myWriter.WriteStartElement("FinInstnId")
                    myWriter.WriteStartElement("BIC")
                    myWriter.WriteString(sBic(nContador2))
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("Cdtr")
                    myWriter.WriteStartElement("Nm")
                    myWriter.WriteString(sNome(nContador2))
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("CdtrAcct")
                    myWriter.WriteStartElement("Id")
                    myWriter.WriteStartElement("IBAN")
                    myWriter.WriteString(sIban(nContador2))
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                Next
                '----------------------------------------------
                myWriter.WriteEndElement()
            Next
            '----------------------------------------------
            myWriter.WriteEndElement()
            myWriter.WriteEndDocument()
            myWriter.Flush()
            myWriter.Close()
        End Using

    End Sub

    Private Sub Bt_Folder_Click(sender As Object, e As System.EventArgs) Handles Bt_Folder.Click
        EscolheFolder()
    End Sub

    ''' <summary>
    ''' Saves the CGD detail table as an Excel 97-2003 workbook with a header row, formatting
    ''' columns E and F as dates and G as a number with two decimals.
    ''' </summary>
    Public Sub ProcessaXlsx_CGD(TabelaImportar As DataTable, sLocalFx As String)

        Dim sFx As String
        Dim nNumLinhas As Int16
        Dim sRange As String

        Using excelEngine As New ExcelEngine
            'Sets one instance of Excelengine
            Dim excelApplication As IApplication = excelEngine.Excel
            excelApplication.DefaultVersion = ExcelVersion.Excel97to2003
            'Creates the workbook 
            Dim workbook As IWorkbook = excelApplication.Workbooks.Create(1)

            Dim sheet As IWorksheet = workbook.Worksheets(0)
            sheet.Name = "Banco"
            ' The header row lands in row 1 and the data from row 2, which is why every range
            ' below starts at row 2 and ends at the row count plus one.
            sheet.ImportDataTable(TabelaImportar, True, 1, 1)

            nNumLinhas = TabelaImportar.Rows.Count
            ' e.g. a table of 3 rows gives the range E2:E4; nNumLinhas is an Int16, so the table
            ' must stay under 32768 rows.
            sRange = "E2:E" & nNumLinhas + 1
            sheet.Range(sRange).NumberFormat = "yyyy-mm-dd"
            sRange = "F2:F" & nNumLinhas + 1
            sheet.Range(sRange).NumberFormat = "yyyy-mm-dd"
            sRange = "G2:G" & nNumLinhas + 1
            sheet.Range(sRange).NumberFormat = "#########.00"

            ' The name carries a timestamp to the second but no account, so two CGD exports within
            ' one second target the same file.
            sFx = sLocalFx & "CGD_" & Format(Now, "yyyy_MM_dd_HH_mm_ss") & ".xls"
            workbook.SaveAs(sFx)
            workbook.Close()
            excelEngine.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Saves the MIL detail table as an xlsx workbook on a sheet named Folha1, formatting column Q
    ''' as a number with two decimals over the data rows.
    ''' </summary>
    Public Sub ProcessaXlsx_MIL(TabelaImportar As DataTable, sLocalFx As String)

        Dim sFx As String
        Dim nNumLinhas As Int16
        Dim sRange As String

        Using excelEngine As New ExcelEngine
            'Sets one instance of Excelengine
            Dim excelApplication As IApplication = excelEngine.Excel
            excelApplication.DefaultVersion = ExcelVersion.Excel2007
            'Creates the workbook 
            Dim workbook As IWorkbook = excelApplication.Workbooks.Create(1)

            Dim sheet As IWorksheet = workbook.Worksheets(0)
            sheet.Name = "Folha1"
            sheet.ImportDataTable(TabelaImportar, True, 1, 1)

            nNumLinhas = TabelaImportar.Rows.Count

            sRange = "Q2:Q" & nNumLinhas + 1
            sheet.Range(sRange).NumberFormat = "#########.00"

            sFx = sLocalFx & "MIL_" & Format(Now, "yyyy_MM_dd_HH_mm_ss") & ".xlsx"
            workbook.SaveAs(sFx)
            workbook.Close()
            excelEngine.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Builds the TOTA workbook: A1 and B1 carry the CONFIRMING marker and its version text, a
    ''' one-row header table from CriaDataTableTota sits at row 6, and the detail table starts at
    ''' row 10.
    ''' </summary>
    Public Sub ProcessaXlsx_Tota(TabelaImportar As DataTable, sLocalFx As String, TabelaTota As DataTable)

        Dim sFx As String

        Using excelEngine As New ExcelEngine
            'Sets one instance of Excelengine
            Dim excelApplication As IApplication = excelEngine.Excel
            excelApplication.DefaultVersion = ExcelVersion.Excel97to2003
            'Creates the workbook 
            Dim workbook As IWorkbook = excelApplication.Workbooks.Create(1)

            Dim sheet As IWorksheet = workbook.Worksheets(0)
            sheet.Name = "Banco"
            ' The header table fills rows 6 and 7, leaving rows 8 and 9 empty before the detail
            ' headers in row 10 and the data from row 11.
            sheet.ImportDataTable(TabelaTota, True, 6, 1)
            sheet.ImportDataTable(TabelaImportar, True, 10, 1)
            ' The number format covers column K from row 2 to row 1000 whatever the actual row
            ' count.
            sheet.Range("K2:K1000").NumberFormat = "#########.00"
            sheet.Range("A1:A1").Value = "CONFIRMING"
            sheet.Range("B1:B1").Value = "v2"

            sFx = sLocalFx & "TOTA_" & Format(Now, "yyyy_MM_dd_HH_mm_ss") & ".xls"
            workbook.SaveAs(sFx)
            workbook.Close()
            excelEngine.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Loads the bank accounts that have documents for the current criteria into a fresh
    ''' dtBancosSel with every Marca unticked, then shows the grid, enlarges the form and disables
    ''' Bt_Conf until Limpar re-enables it.
    ''' </summary>
    Public Sub CarregaBancos()

        Dim oTabelaSelBancos As DataTable
        Dim oLinha As DataRow
        Dim sPrData As String
        Dim sUltData As String
        Dim sDataValor As String = String.Empty
        Dim oLinhaSel As DataRow
        Dim bEspecial As Boolean = False

        If Cb_Especial.Checked Then
            bEspecial = True
        End If

        ' A new table on each call drops any earlier ticks, so the user always chooses again after
        ' confirming.
        dtBancosSel = CriaDataTable()

        sPrData = Format(dtp_PrData.Value, "yyyy-MM-dd")
        sUltData = Format(dtp_UltData.Value, "yyyy-MM-dd")

        oTabelaSelBancos = oDados.Selecionar_Quais_Bancos(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, bEspecial)

        If oTabelaSelBancos.Rows.Count > 0 Then
            For Each oLinha In oTabelaSelBancos.Rows
                oLinhaSel = dtBancosSel.NewRow
                oLinhaSel("BncEmp") = oLinha("BncEmp")
                oLinhaSel("Abrev") = oLinha("Abrev")
                oLinhaSel("AgebEmp") = oLinha("AgebEmp")
                oLinhaSel("Agencia") = oLinha("Agencia")
                oLinhaSel("CnbnEmp") = oLinha("CnbnEmp")
                oLinhaSel("BIC") = oLinha("BIC")
                oLinhaSel("Marca") = False
                dtBancosSel.Rows.Add(oLinhaSel)
            Next
            GroupBox2.Visible = True
            Me.Height = 570
            ' With Bt_Conf disabled the criteria cannot be re-confirmed while the grid is open;
            ' cancelling through Limpar is the way back.
            Bt_Conf.Enabled = False
        Else
            GroupBox2.Visible = False
            MsgBox("Não existe informação para as condições solicitadas!", MsgBoxStyle.Critical, "")
            Bt_Conf.Enabled = True
            ' With no accounts the grid is neither rebound nor styled, and the confirm button
            ' stays usable.
            Exit Sub
        End If

        ' Editing is enabled so the Marca checkbox can be ticked; ActGrelhaCampos then makes every
        ' other column read-only.
        ActGrelha(GridBancos, False, False, True)
        ActGrelhaCampos()


    End Sub

    ''' <summary>
    ''' Binds dtBancosSel to GridBancos and sets widths, headers and alignment per column; the
    ''' column names here must match those created by CriaDataTable or the descriptor lookups fail.
    ''' </summary>
    Public Sub ActGrelhaCampos()

        With GridBancos
            .DataSource = dtBancosSel
            .TableOptions.AllowSelection = GridSelectionFlags.Row Or GridSelectionFlags.AlphaBlend
            .TableModel.Options.AlphaBlendSelectionColor = Color.Blue

            .TableDescriptor.Columns("BncEmp").Width = 50
            .TableDescriptor.Columns("BncEmp").HeaderText = "Banco"
            .TableDescriptor.Columns("BncEmp").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("BncEmp").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("BncEmp").ReadOnly = True

            .TableDescriptor.Columns("Abrev").Width = 70
            .TableDescriptor.Columns("Abrev").HeaderText = "Abrev"
            .TableDescriptor.Columns("Abrev").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("Abrev").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("Abrev").ReadOnly = True

            .TableDescriptor.Columns("AgebEmp").Width = 50
            .TableDescriptor.Columns("AgebEmp").HeaderText = "Balcão"
            .TableDescriptor.Columns("AgebEmp").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("AgebEmp").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("AgebEmp").ReadOnly = True

            .TableDescriptor.Columns("Agencia").Width = 120
            .TableDescriptor.Columns("Agencia").HeaderText = "Nome Balcão"
            .TableDescriptor.Columns("Agencia").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("Agencia").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("Agencia").ReadOnly = True

            .TableDescriptor.Columns("CnbnEmp").Width = 140
            .TableDescriptor.Columns("CnbnEmp").HeaderText = "Conta Bancária"
            .TableDescriptor.Columns("CnbnEmp").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("CnbnEmp").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("CnbnEmp").ReadOnly = True

            .TableDescriptor.Columns("BIC").Width = 70
            .TableDescriptor.Columns("BIC").HeaderText = "BIC"
            .TableDescriptor.Columns("BIC").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("BIC").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("BIC").ReadOnly = True

            .TableDescriptor.Columns("Marca").Width = 38
            .TableDescriptor.Columns("Marca").HeaderText = "Sel."
            .TableDescriptor.Columns("Marca").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Center
            .TableDescriptor.Columns("Marca").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            ' Marca is drawn as a checkbox and is the only column left editable, so the tick is
            ' the only value the user can change.
            .TableDescriptor.Columns("Marca").Appearance.AnyRecordFieldCell.CellType = GridCellTypeName.CheckBox
            .TableDescriptor.Columns("Marca").Appearance.AnyRecordFieldCell.ValueMember = "Marca"
            .TableDescriptor.Columns("Marca").ReadOnly = False
        End With

    End Sub

    ''' <summary>
    ''' Applies the shared grid look and the add, remove and edit permissions passed in; the numeric
    ''' enum values are cast as they are given.
    ''' </summary>
    Public Sub ActGrelha(ByVal Grelha As GridGroupingControl, _
                         ByVal bPodeAdicionar As Boolean, _
                         ByVal bPodeApagar As Boolean, _
                         ByVal bPodeEditar As Boolean)

        With Grelha
            .GridVisualStyles = CType(9, Syncfusion.Windows.Forms.GridVisualStyles)
            .EnableAutoSize = True
            .Table.DefaultRecordRowHeight = 20
            .AllowedOptimizations = CType(1, Syncfusion.Grouping.EngineOptimizations)
            .TableOptions.AllowSortColumns = True
            .TableOptions.ListBoxSelectionMode = SelectionMode.One
            .TableOptions.ListBoxSelectionColorOptions = CType(1, GridListBoxSelectionColorOptions)

            .TableDescriptor.AllowEdit = bPodeEditar
            .TableDescriptor.AllowNew = bPodeAdicionar
            .TableDescriptor.AllowRemove = bPodeApagar

            .TopLevelGroupOptions.ShowCaption = False
            .GridGroupDropArea.Visible = False
            .BorderStyle = Windows.Forms.BorderStyle.None

        End With

    End Sub

    ''' <summary>
    ''' Defines the grid table: six text columns copied from Selecionar_Quais_Bancos plus the
    ''' Boolean Marca tick that BtGerar_Click reads.
    ''' </summary>
    Public Function CriaDataTable() As DataTable

        Dim dtbanco As DataTable = New DataTable

        dtbanco.Columns.Add("BncEmp", GetType(String))
        dtbanco.Columns.Add("Abrev", GetType(String))
        dtbanco.Columns.Add("AgebEmp", GetType(String))
        dtbanco.Columns.Add("Agencia", GetType(String))
        dtbanco.Columns.Add("CnbnEmp", GetType(String))
        dtbanco.Columns.Add("BIC", GetType(String))
        dtbanco.Columns.Add("Marca", GetType(Boolean))

        CriaDataTable = dtbanco
    End Function

    ''' <summary>
    ''' Defines the one-row header table written at row 6 of the TOTA workbook; all four columns are
    ''' text.
    ''' </summary>
    Public Function CriaDataTableTota() As DataTable

        Dim dtbanco As DataTable = New DataTable

        dtbanco.Columns.Add("Conta Confirming", GetType(String))
        dtbanco.Columns.Add("Data Saída", GetType(String))
        dtbanco.Columns.Add("Número Banda", GetType(String))
        dtbanco.Columns.Add("Código Ficheiro", GetType(String))

        CriaDataTableTota = dtbanco
    End Function

    ''' <summary>
    ''' Requires an output folder, then walks every grid record and, for each ticked one, sends its
    ''' bank, branch and account to the export routine chosen by the BIC; only four BIC values are
    ''' handled and any other ticked row is passed over without a message.
    ''' </summary>
    Private Sub BtGerar_Click(sender As System.Object, e As System.EventArgs) Handles BtGerar.Click
        If Tb_Folder.Text = "" Then
            MsgBox("Deve preencher a Pasta!", MsgBoxStyle.Critical, "")
            Bt_Folder.Focus()
        Else

            Dim oLinha As Syncfusion.Grouping.Record
            Dim nRowCount As Int16
            Dim sBIC As String

            ' Records.Count - 1 is -1 for an empty grid, so the loop does not run; the Int16
            ' counter limits the grid to 32767 records.
            nRowCount = GridBancos.Table.Records.Count - 1
            For Contador As Int16 = 0 To nRowCount
                oLinha = GridBancos.Table.Records(Contador)
                If oLinha.GetValue("Marca") = True Then
                    sBIC = oLinha.GetValue("BIC").ToString
                    Select Case sBIC
                        Case "BESCPTPL"
                            Call ProcessaNB_Novo(oLinha.GetValue("BncEmp").ToString, oLinha.GetValue("AgebEmp").ToString, oLinha.GetValue("CnbnEmp").ToString)

                        Case "CGDIPTPL"
                            Call ProcessaCGD(oLinha.GetValue("BncEmp").ToString, oLinha.GetValue("AgebEmp").ToString, oLinha.GetValue("CnbnEmp").ToString)

                        Case "TOTAPTPL"
                            Call ProcessaTOTA(oLinha.GetValue("BncEmp").ToString, oLinha.GetValue("AgebEmp").ToString, oLinha.GetValue("CnbnEmp").ToString)

                        Case "BCOMPTPL"
                            Call ProcessaMIL(oLinha.GetValue("BncEmp").ToString, oLinha.GetValue("AgebEmp").ToString, oLinha.GetValue("CnbnEmp").ToString)

                    End Select
                End If
            Next

            ' The completion message and the reset run after the loop whether or not any row was
            ' ticked or exported.
            MsgBox("Geração concluída!" & vbCrLf & "Deve consultar a pasta!", MsgBoxStyle.Information, "")
            Call Limpar()
        End If
    End Sub

    ' Obsoleta
    Public Sub ProcessaNB(ByVal sBanco As String, ByVal sAgencia As String, ByVal sConta As String)
        ' Same flow as Processa, but LerConfirming_Qual_Banco restricts the rows to the bank,
        ' branch and account passed in; the per-date arrays are built and every collected document
        ' is marked as sent, with no file written here.
        Dim oTabelaImportar As DataTable
        Dim oTabelaImportarDatas As DataTable
        Dim oTabelaImportarDetalhe As DataTable
        Dim oTabelaSepa As DataTable
        Dim oLinha As DataRow
        Dim oLinhaDatas As DataRow
        Dim oLinhaDetalhe As DataRow
        Dim sPrData As String
        Dim sUltData As String
        Dim sDataValor As String = String.Empty
        Dim dValorBanco As Decimal
        Dim dTransBanco As Decimal
        Dim sIbanEmp As String
        Dim sBicEmp As String
        Dim dValorData() As Decimal = New Decimal(0) {}
        Dim dTransData() As Decimal = New Decimal(0) {}
        Dim sDataValorAux() As String = New String(0) {}
        Dim dValorDetalhe() As Decimal = New Decimal(0) {}
        Dim sBicDetalhe() As String = New String(0) {}
        Dim sIbanDetalhe() As String = New String(0) {}
        Dim sNome() As String = New String(0) {}
        Dim sMensagens() As String = New String(0) {}
        Dim Contador As Int16
        Dim nContador As Int16
        Dim nContador2 As Short
        Dim bEspecial As Boolean = False
        Dim sNomeConv As String

        If Cb_Especial.Checked Then
            bEspecial = True
        End If

        sPrData = Format(dtp_PrData.Value, "yyyy-MM-dd")
        sUltData = Format(dtp_UltData.Value, "yyyy-MM-dd")

        ' Carrega os bancos a processar
        oTabelaImportar = oDados.LerConfirming_Qual_Banco(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, sBanco, sAgencia, sConta, bEspecial)

        ' An account with no matching documents only shows the "no information" message.
        If oTabelaImportar.Rows.Count > 0 Then
            For Each oLinha In oTabelaImportar.Rows
                ' Carrega os Valores do Banco a Emitir
                oTabelaSepa = oDados.LerContaBancaria(oLinha("BncEmp"), oLinha("AgeBemp"), oLinha("CnbnEmp"))
                If oTabelaSepa.Rows.Count > 0 Then
                    sIbanEmp = oTabelaSepa.Rows(0)("IbanEmp").ToString
                    sBicEmp = oTabelaSepa.Rows(0)("BicEmp").ToString
                Else
                    sIbanEmp = ""
                    sBicEmp = ""
                End If

                dValorBanco = oLinha("ValorBanco")
                dTransBanco = oLinha("TransBanco")

                ' Quais as datas a emitir
                oTabelaImportarDatas = oDados.LerConfirming_Quais_Bancos_Datas(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, oLinha("BncEmp"), oLinha("AgeBemp"), oLinha("CnbnEmp"), bEspecial)
                Contador = 0
                nContador2 = oTabelaImportarDatas.Rows.Count
                Dim dValorArray(nContador2)() As Decimal
                Dim sNomeArray(nContador2)() As String
                Dim sBicArray(nContador2)() As String
                Dim sIbanArray(nContador2)() As String
                Dim sMsgArray(nContador2)() As String
                For Each oLinhaDatas In oTabelaImportarDatas.Rows
                    Contador += 1
                    ReDim Preserve dValorData(0 To Contador)
                    ReDim Preserve dTransData(0 To Contador)
                    ReDim Preserve sDataValorAux(0 To Contador)
                    sDataValor = Format(oLinhaDatas("DtValor"), "yyyy-MM-dd")
                    dValorData(Contador) = oLinhaDatas("ValorData")
                    dTransData(Contador) = oLinhaDatas("TransData")
                    sDataValorAux(Contador) = sDataValor

                    ' $$
                    ' Lê os Detalhes para a data
                    ' $$
                    oTabelaImportarDetalhe = oDados.LerConfirming_Detalhe(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, oLinhaDatas("BncEmp"), oLinhaDatas("AgeBemp"), oLinhaDatas("CnbnEmp"), sDataValor, bEspecial)

                    nContador = 0
                    For Each oLinhaDetalhe In oTabelaImportarDetalhe.Rows
                        nContador += 1
                        ReDim Preserve dValorDetalhe(nContador)
                        ReDim Preserve sNome(nContador)
                        ReDim Preserve sBicDetalhe(nContador)
                        ReDim Preserve sIbanDetalhe(nContador)
                        ReDim Preserve sMensagens(nContador)

                        dValorDetalhe(nContador) = oLinhaDetalhe("VlRegul")
                        sBicDetalhe(nContador) = oLinhaDetalhe("BicForn")
                        sIbanDetalhe(nContador) = oLinhaDetalhe("IbanForn")
                        sMensagens(nContador) = oLinhaDetalhe("TpDoc") & "/" & oLinhaDetalhe("NumDoc") & "/" & oLinhaDetalhe("SeriePgt") & "/" & oLinhaDetalhe("Ano")

                        ' Lê o Nome do fornecedor
                        oTabelaSepa = oForn.Ler(oLinhaDetalhe("Terceiro"))
                        If oTabelaSepa.Rows.Count > 0 Then
                            sNomeConv = ""
                            ConverteLetras(oTabelaSepa.Rows(0)("Nome").ToString, sNomeConv)
                            sNome(nContador) = Mid(sNomeConv, 1, 140)
                        Else
                            sNome(nContador) = ""
                        End If
                    Next

                    dValorArray(Contador) = dValorDetalhe
                    sIbanArray(Contador) = sIbanDetalhe
                    sBicArray(Contador) = sBicDetalhe
                    sNomeArray(Contador) = sNome
                    sMsgArray(Contador) = sMensagens

                Next

                ' $$
                ' Actualiza o Sepa para os recibos em questão
                ' $$

                For nData As Integer = 1 To sDataValorAux.Length - 1
                    Dim sMsgData() As String = sMsgArray(nData)
                    For nDoc As Integer = 1 To sMsgData.Length - 1
                        Dim docs() As String
                        docs = Split(sMsgData(nDoc), "/")

                        oTabelaSepa = oDados.LerDocEnviado(docs(0), docs(1), docs(2), docs(3))
                        ' Verifica se já está gravado como enviado
                        Dim insert As Boolean
                        If oTabelaSepa.Rows.Count = 0 Then
                            insert = True
                            Dim oLinhaSepa2 As DataRow = oTabelaSepa.NewRow()
                            oLinhaSepa2("TpDoc") = docs(0)
                            oLinhaSepa2("NumDoc") = docs(1)
                            oLinhaSepa2("Serie") = docs(2)
                            oLinhaSepa2("Ano") = docs(3)
                            oTabelaSepa.Rows.Add(oLinhaSepa2)
                        Else
                            insert = False
                        End If
                        oDados.GravaSepa(oTabelaSepa, insert)

                    Next
                Next

                ReDim dValorData(0 To 0)
                ReDim dTransData(0 To 0)
                ReDim sDataValorAux(0 To 0)
                ReDim dValorDetalhe(0 To 0)
                ReDim sBicDetalhe(0 To 0)
                ReDim sNome(0 To 0)
                ReDim sIbanDetalhe(0 To 0)
                ReDim sMensagens(0 To 0)

            Next

        Else
            MsgBox("Não existe informação para as condições solicitadas!", MsgBoxStyle.Critical, "")
        End If

    End Sub

    ''' <summary>
    ''' Exports the CGD detail rows for one account to a workbook and then records each exported
    ''' document as sent; with no rows nothing is written and no message is shown.
    ''' </summary>
    Public Sub ProcessaCGD(ByVal sBanco As String, ByVal sAgencia As String, ByVal sConta As String)

        Dim sPrData As String
        Dim sUltData As String
        Dim bEspecial As Boolean = False

        If Cb_Especial.Checked Then
            bEspecial = True
        End If

        sPrData = Format(dtp_PrData.Value, "yyyy-MM-dd")
        sUltData = Format(dtp_UltData.Value, "yyyy-MM-dd")

        Dim oTabelaImportarCGD As DataTable = oDados.LerConfirming_DetalheCGD(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, sBanco, sAgencia, sConta, bEspecial)
        Dim oTabelaSepaLocal As DataTable

        ' The file is written before any document is marked, so an export that throws leaves every
        ' document unmarked for the next run.
        If oTabelaImportarCGD.Rows.Count > 0 Then
            ' vamos exportar para ficheiro
            Call ProcessaXlsx_CGD(oTabelaImportarCGD, Tb_Folder.Text.ToString)
            ' grava Docs enviados
            For Each oLinha As DataRow In oTabelaImportarCGD.Rows
                ' The "No Doc" column holds the same slash-separated four-part key as the XML
                ' flows, split into TpDoc, NumDoc, Serie and Ano.
                Dim myString As String = oLinha("No Doc")
                Dim Docs() As String = Split(myString, "/")
                oTabelaSepaLocal = oDados.LerDocEnviado(Docs(0), Docs(1), Docs(2), Docs(3))
                Dim bInsert As Boolean
                If oTabelaSepaLocal.Rows.Count = 0 Then
                    bInsert = True
                    Dim oLinhaSepa As DataRow = oTabelaSepaLocal.NewRow()
                    oLinhaSepa("TpDoc") = Docs(0)
                    oLinhaSepa("NumDoc") = Docs(1)
                    oLinhaSepa("Serie") = Docs(2)
                    oLinhaSepa("Ano") = Docs(3)
                    oTabelaSepaLocal.Rows.Add(oLinhaSepa)
                Else
                    bInsert = False
                End If
                oDados.GravaSepa(oTabelaSepaLocal, bInsert)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Exports the TOTA detail rows for one account together with a one-row header holding the
    ''' account's OrgId and today's date, then records each exported document as sent.
    ''' </summary>
    Public Sub ProcessaTOTA(ByVal sBanco As String, ByVal sAgencia As String, ByVal sConta As String)

        Dim sPrData As String
        Dim sUltData As String
        Dim bEspecial As Boolean = False

        If Cb_Especial.Checked Then
            bEspecial = True
        End If

        sPrData = Format(dtp_PrData.Value, "yyyy-MM-dd")
        sUltData = Format(dtp_UltData.Value, "yyyy-MM-dd")

        Dim oTabelaImportarTota As DataTable = oDados.LerConfirming_DetalheTota(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, sBanco, sAgencia, sConta, bEspecial, NIFEmpresa)
        Dim oTabelaSepaLocal As DataTable
        Dim oTabelaIbanBanco As DataTable
        Dim oTabelaTota As DataTable
        Dim oLinhaTota As DataRow
        Dim sNumeroContaTota As String

        If oTabelaImportarTota.Rows.Count > 0 Then
            ' Apresenta Conta Confirming
            oTabelaIbanBanco = oDados.LerContaBancaria(sBanco, sAgencia, sConta)
            If oTabelaIbanBanco.Rows.Count > 0 Then
                ' The header's account number comes from the OrgId column of the company bank
                ' account; a missing account leaves it empty.
                sNumeroContaTota = oTabelaIbanBanco.Rows(0)("OrgId").ToString
            Else
                sNumeroContaTota = ""
            End If

            oTabelaTota = CriaDataTableTota()
            oLinhaTota = oTabelaTota.NewRow
            ' Both filled header values get a leading apostrophe; the two remaining header columns
            ' are written empty.
            oLinhaTota("Conta Confirming") = "'" & sNumeroContaTota
            oLinhaTota("Data Saída") = "'" & Format(Now, "yyyy-MM-dd")
            oLinhaTota("Número Banda") = ""
            oLinhaTota("Código Ficheiro") = ""
            oTabelaTota.Rows.Add(oLinhaTota)

            ' vamos exportar para ficheiro
            Call ProcessaXlsx_Tota(oTabelaImportarTota, Tb_Folder.Text.ToString, oTabelaTota)
            ' grava Docs enviados
            For Each oLinha As DataRow In oTabelaImportarTota.Rows
                ' Here the document key is read from the "Código Documento" column; it must hold
                ' the four slash-separated parts.
                Dim myString As String = oLinha("Código Documento")
                Dim Docs() As String = Split(myString, "/")
                oTabelaSepaLocal = oDados.LerDocEnviado(Docs(0), Docs(1), Docs(2), Docs(3))
                Dim bInsert As Boolean
                If oTabelaSepaLocal.Rows.Count = 0 Then
                    bInsert = True
                    Dim oLinhaSepa As DataRow = oTabelaSepaLocal.NewRow()
                    oLinhaSepa("TpDoc") = Docs(0)
                    oLinhaSepa("NumDoc") = Docs(1)
                    oLinhaSepa("Serie") = Docs(2)
                    oLinhaSepa("Ano") = Docs(3)
                    oTabelaSepaLocal.Rows.Add(oLinhaSepa)
                Else
                    bInsert = False
                End If
                oDados.GravaSepa(oTabelaSepaLocal, bInsert)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Exports the MIL detail rows for one account after cleaning supplier names in place, then
    ''' records each exported document as sent.
    ''' </summary>
    Public Sub ProcessaMIL(ByVal sBanco As String, ByVal sAgencia As String, ByVal sConta As String)

        Dim sPrData As String
        Dim sUltData As String
        Dim bEspecial As Boolean = False

        If Cb_Especial.Checked Then
            bEspecial = True
        End If

        sPrData = Format(dtp_PrData.Value, "yyyy-MM-dd")

        sUltData = Format(dtp_UltData.Value, "yyyy-MM-dd")
        Dim oTabelaImportarMIL As DataTable = oDados.LerConfirming_DetalheMIL(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, sBanco, sAgencia, sConta, bEspecial, NIFEmpresa)
        Dim oTabelaSepaLocal As DataTable

        If oTabelaImportarMIL.Rows.Count > 0 Then
            ' Conversão de Letras
            Dim sNomeConv As String
            Dim nIndice As Int16
            ' nIndice advances in step with the For Each, so Rows(nIndice) is always the current
            ' row.
            nIndice = 0
            For Each oLinha As DataRow In oTabelaImportarMIL.Rows
                sNomeConv = ""
                ConverteLetras(oTabelaImportarMIL.Rows(nIndice)("Nome Fornecedor").ToString, sNomeConv)
                ' Names are converted and cut to 40 characters before the export, so the workbook
                ' receives the shortened text.
                oTabelaImportarMIL.Rows(nIndice)("Nome Fornecedor") = Mid(sNomeConv, 1, 40)
                nIndice += 1
            Next
            ' vamos exportar para ficheiro
            Call ProcessaXlsx_MIL(oTabelaImportarMIL, Tb_Folder.Text.ToString)
            ' grava Docs enviados
            For Each oLinha As DataRow In oTabelaImportarMIL.Rows
                ' The key column for MIL is "No Documento"; the marking logic is the same as for
                ' CGD and TOTA.
                Dim myString As String = oLinha("No Documento")
                Dim Docs() As String = Split(myString, "/")
                oTabelaSepaLocal = oDados.LerDocEnviado(Docs(0), Docs(1), Docs(2), Docs(3))
                Dim bInsert As Boolean
                If oTabelaSepaLocal.Rows.Count = 0 Then
                    bInsert = True
                    Dim oLinhaSepa As DataRow = oTabelaSepaLocal.NewRow()
                    oLinhaSepa("TpDoc") = Docs(0)
                    oLinhaSepa("NumDoc") = Docs(1)
                    oLinhaSepa("Serie") = Docs(2)
                    oLinhaSepa("Ano") = Docs(3)
                    oTabelaSepaLocal.Rows.Add(oLinhaSepa)
                Else
                    bInsert = False
                End If
                oDados.GravaSepa(oTabelaSepaLocal, bInsert)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Clears the criteria and collapses the bank grid, returning the form to its pre-confirmation
    ''' state.
    ''' </summary>
    Private Sub btCancGerar_Click(sender As System.Object, e As System.EventArgs) Handles btCancGerar.Click
        myQueroSair = True
        Call Limpar()
    End Sub

    ''' <summary>
    ''' Makes sure the sent-documents table exists and, when TipoDadosSerie reports the series
    ''' column in another type, converts it.
    ''' </summary>
    Public Sub CriaTabelaSepa()
        If oDados.NaoExisteTabela Then
            oDados.CriaTabela()
        End If
        If Not oDados.TipoDadosSerie() Then
            ' The key is dropped before the type change and added back after it, since a column
            ' covered by a key constraint generally cannot have its type changed while the
            ' constraint exists.
            oDados.AlteraSerie_DropChave()
            oDados.AlteraSerie_AlteraTipo()
            oDados.AlteraSerie_AddChave()
        End If

    End Sub

    ''' <summary>
    ''' For one account, writes a separate pain.001 XML file per value date through EscreveXML_NB,
    ''' pausing between files, and only after all dates are written marks every collected document
    ''' as sent.
    ''' </summary>
    Public Sub ProcessaNB_Novo(ByVal sBanco As String, ByVal sAgencia As String, ByVal sConta As String)
        Dim oTabelaImportar As DataTable
        Dim oTabelaImportarDatas As DataTable
        Dim oTabelaImportarDetalhe As DataTable
        Dim oTabelaSepa As DataTable
        Dim oLinha As DataRow
        Dim oLinhaDatas As DataRow
        Dim oLinhaDetalhe As DataRow
        Dim sPrData As String
        Dim sUltData As String
        Dim sDataValor As String = String.Empty
        Dim sDataMsg As String = String.Empty
        Dim dValorBanco As Decimal
        Dim dTransBanco As Decimal
        Dim sIbanEmp As String
        Dim sBicEmp As String
        Dim dValorData() As Decimal = New Decimal(0) {}
        Dim dTransData() As Decimal = New Decimal(0) {}
        Dim sDataValorAux() As String = New String(0) {}
        Dim sDataMensg() As String = New String(0) {}
        Dim dValorDetalhe() As Decimal = New Decimal(0) {}
        Dim sBicDetalhe() As String = New String(0) {}
        Dim sIbanDetalhe() As String = New String(0) {}
        Dim sNome() As String = New String(0) {}
        Dim sMensagens() As String = New String(0) {}
        Dim Contador As Int16
        Dim nContador As Int16
        Dim nContador2 As Short
        Dim bEspecial As Boolean = False
        Dim sNomeConv As String
        Dim dVlrDt As Decimal
        Dim dVltDt As Decimal

        If Cb_Especial.Checked Then
            bEspecial = True
        End If

        sPrData = Format(dtp_PrData.Value, "yyyy-MM-dd")
        sUltData = Format(dtp_UltData.Value, "yyyy-MM-dd")

        ' Carrega os bancos a processar
        oTabelaImportar = oDados.LerConfirming_Qual_Banco(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, sBanco, sAgencia, sConta, bEspecial)

        If oTabelaImportar.Rows.Count > 0 Then
            For Each oLinha In oTabelaImportar.Rows
                ' Carrega os Valores do Banco a Emitir
                oTabelaSepa = oDados.LerContaBancaria(oLinha("BncEmp"), oLinha("AgeBemp"), oLinha("CnbnEmp"))
                If oTabelaSepa.Rows.Count > 0 Then
                    sIbanEmp = oTabelaSepa.Rows(0)("IbanEmp").ToString
                    sBicEmp = oTabelaSepa.Rows(0)("BicEmp").ToString
                Else
                    sIbanEmp = ""
                    sBicEmp = ""
                End If

                dValorBanco = oLinha("ValorBanco")
                dTransBanco = oLinha("TransBanco")

                ' Quais as datas a emitir
                oTabelaImportarDatas = oDados.LerConfirming_Quais_Bancos_Datas(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, oLinha("BncEmp"), oLinha("AgeBemp"), oLinha("CnbnEmp"), bEspecial)
                Contador = 0
                nContador2 = oTabelaImportarDatas.Rows.Count
                Dim dValorArray(nContador2)() As Decimal
                Dim sNomeArray(nContador2)() As String
                Dim sBicArray(nContador2)() As String
                Dim sIbanArray(nContador2)() As String
                Dim sMsgArray(nContador2)() As String
                Dim nDataMsg As Int16 = 0
                For Each oLinhaDatas In oTabelaImportarDatas.Rows
                    ' Contador is reset to 1 and the per-date arrays are recreated with two slots
                    ' for each date, so each file carries exactly one payment block in slot 1.
                    Contador = 1
                    ReDim dValorData(0 To Contador)
                    ReDim dTransData(0 To Contador)
                    ReDim sDataValorAux(0 To Contador)
                    ReDim sDataMensg(0 To Contador)
                    sDataValor = Format(oLinhaDatas("DtValor"), "yyyy-MM-dd")
                    ' The per-date message joins the value date with the date row's sMensg column;
                    ' EscreveXML_NB writes it as InstrId, EndToEndId and reference for every
                    ' payment in that file.
                    sDataMsg = Format(oLinhaDatas("DtValor"), "yyyy-MM-dd") & oLinhaDatas("sMensg")

                    dValorData(Contador) = oLinhaDatas("ValorData")
                    dTransData(Contador) = oLinhaDatas("TransData")
                    sDataValorAux(Contador) = sDataValor
                    sDataMensg(Contador) = sDataMsg

                    ' The date's own totals also go into the file header, so its group totals
                    ' equal its single payment block.
                    dVlrDt = oLinhaDatas("ValorData")
                    dVltDt = oLinhaDatas("TransData")

                    ' $$
                    ' Lê os Detalhes para a data
                    ' $$
                    oTabelaImportarDetalhe = oDados.LerConfirming_Detalhe(Tb_TpDoc.Text.ToString, Tb_Forn_1.Text.ToString, Tb_Forn_2.Text.ToString, sPrData, sUltData, oLinhaDatas("BncEmp"), oLinhaDatas("AgeBemp"), oLinhaDatas("CnbnEmp"), sDataValor, bEspecial)

                    nContador = 0
                    For Each oLinhaDetalhe In oTabelaImportarDetalhe.Rows
                        nContador += 1
                        ReDim Preserve dValorDetalhe(nContador)
                        ReDim Preserve sNome(nContador)
                        ReDim Preserve sBicDetalhe(nContador)
                        ReDim Preserve sIbanDetalhe(nContador)
                        ReDim Preserve sMensagens(nContador)

                        dValorDetalhe(nContador) = oLinhaDetalhe("VlRegul")
                        sBicDetalhe(nContador) = oLinhaDetalhe("BicForn")
                        sIbanDetalhe(nContador) = oLinhaDetalhe("IbanForn")
                        sMensagens(nContador) = oLinhaDetalhe("TpDoc") & "/" & oLinhaDetalhe("NumDoc") & "/" & oLinhaDetalhe("SeriePgt") & "/" & oLinhaDetalhe("Ano")

                        ' Lê o Nome do fornecedor
                        oTabelaSepa = oForn.Ler(oLinhaDetalhe("Terceiro"))
                        If oTabelaSepa.Rows.Count > 0 Then
                            sNomeConv = ""
                            ConverteLetras(oTabelaSepa.Rows(0)("Nome").ToString, sNomeConv)
                            ' Names for this flow are cut to 35 characters instead of the 140 used
                            ' in Processa.
                            sNome(nContador) = Mid(sNomeConv, 1, 35)
                        Else
                            sNome(nContador) = ""
                        End If
                    Next

                    dValorArray(Contador) = dValorDetalhe
                    sIbanArray(Contador) = sIbanDetalhe
                    sBicArray(Contador) = sBicDetalhe
                    sNomeArray(Contador) = sNome
                    ' nDataMsg counts every date processed, so sMsgArray keeps each date's
                    ' document keys even though the other jagged arrays reuse slot 1.
                    nDataMsg += 1
                    sMsgArray(nDataMsg) = sMensagens
                    ' The bank totals dValorBanco and dTransBanco are passed through but the
                    ' written totals come from the current date's values.
                    Call EscreveXML_NB(sIbanEmp, sBicEmp, dValorBanco, dTransBanco, dValorData, dTransData, sDataValorAux, dValorArray, sIbanArray, sBicArray, sNomeArray, Tb_Folder.Text, dVlrDt, dVltDt, sDataMensg)

                    ' New empty arrays are created so the next date does not reuse the references
                    ' already stored in the jagged arrays or in sMsgArray.
                    ReDim dValorData(0 To 0)
                    ReDim dTransData(0 To 0)
                    ReDim sDataValorAux(0 To 0)
                    ReDim sDataMensg(0 To 0)
                    ReDim dValorDetalhe(0 To 0)
                    ReDim sBicDetalhe(0 To 0)
                    ReDim sNome(0 To 0)
                    ReDim sIbanDetalhe(0 To 0)
                    ReDim sMensagens(0 To 0)
                    ' Each file name ends with a timestamp to the second, so the two-second pause
                    ' makes the next date's file name differ from the one just written.
                    System.Threading.Thread.Sleep(2000)
                Next

                ' $$
                ' Actualiza o Sepa para os recibos em questão

                For nData As Integer = 1 To sMsgArray.Length - 1
                    ' Marking runs after all files for the account are written; sMsgArray has one
                    ' slot per date row, all filled by nDataMsg.
                    Dim sMsgData() As String = sMsgArray(nData)
                    For nDoc As Integer = 1 To sMsgData.Length - 1
                        Dim docs() As String
                        docs = Split(sMsgData(nDoc), "/")

                        oTabelaSepa = oDados.LerDocEnviado(docs(0), docs(1), docs(2), docs(3))
                        ' Verifica se já está gravado como enviado
                        Dim insert As Boolean
                        If oTabelaSepa.Rows.Count = 0 Then
                            insert = True
                            Dim oLinhaSepa2 As DataRow = oTabelaSepa.NewRow
                            oLinhaSepa2("TpDoc") = docs(0)
                            oLinhaSepa2("NumDoc") = docs(1)
                            oLinhaSepa2("Serie") = docs(2)
                            oLinhaSepa2("Ano") = docs(3)
                            oTabelaSepa.Rows.Add(oLinhaSepa2)
                        Else
                            insert = False
                        End If
                        oDados.GravaSepa(oTabelaSepa, insert)

                    Next
                Next

                ' Resets the working arrays before the next account row.
                ReDim dValorData(0 To 0)
                ReDim dTransData(0 To 0)
                ReDim sDataValorAux(0 To 0)
                ReDim dValorDetalhe(0 To 0)
                ReDim sBicDetalhe(0 To 0)
                ReDim sNome(0 To 0)
                ReDim sIbanDetalhe(0 To 0)
                ReDim sMensagens(0 To 0)

            Next

        Else
            MsgBox("Não existe informação para as condições solicitadas!", MsgBoxStyle.Critical, "")
        End If

    End Sub

    ''' <summary>
    ''' Writes a pain.001.001.03 credit transfer initiation file: a group header with the given
    ''' totals, then one payment block per date slot from 1, each listing its payments with amount,
    ''' creditor BIC, name and IBAN, purpose code and a structured creditor reference.
    ''' </summary>
    Public Sub EscreveXML_NB(ByVal IBANBanco As String,
                             ByVal BICBanco As String,
                             ByVal dTotalBanco As Decimal,
                             ByVal dNoTrBanco As Decimal,
                             ByVal dTotalData() As Decimal,
                             ByVal dNoTrData() As Decimal,
                             ByVal sDatasValor() As String,
                             ByVal dValorDetalhe()() As Decimal,
                             ByVal sIbanDetalhe()() As String,
                             ByVal sBicDetalhe()() As String,
                             ByVal sNomeDetalhe()() As String,
                             ByVal sLocalFx As String,
                             ByVal dTotData As Decimal,
                             ByVal dNumeroTraData As Decimal,
                             ByVal sMensagens() As String)

        ' apresentação do xml
        Dim settings As XmlWriterSettings = New XmlWriterSettings
        ' para não mostrar o cabeçalho, onde vem a codificação
        Dim sXml As String
        Dim sDateTime As String = Format(Now, "yyyy-MM-ddTHH:mm:ss")
        Dim sMensagem As String
        Dim Obrigatorio As Boolean = True

        settings.Indent = True
        settings.IndentChars = vbTab

        ' Same naming rule as the other XML writer: folder, IBAN and a timestamp to the second,
        ' with the result also stored in Fx.
        Fx = sLocalFx & "CF_SEPA_" & IBANBanco & "_" & Format(Now, "yyyy_MM_dd_HH_mm_ss") & ".xml"
        Using myWriter As XmlWriter = XmlWriter.Create(Fx, settings)
            ' Começa por escrever o início do documento 
            myWriter.WriteStartDocument()
            myWriter.WriteStartElement("Document", "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03")
            myWriter.WriteAttributeString("xmlns", "xsi", "", "http://www.w3.org/2001/XMLSchema-instance")

            ' Apresenta os descontos XML
            myWriter.WriteStartElement("CstmrCdtTrfInitn")
            myWriter.WriteStartElement("GrpHdr")
            myWriter.WriteStartElement("MsgId")
            ' Same ninth-character rule as the block identifiers below, so MsgId and each PmtInfId
            ' share one IBAN-derived prefix.
            sMensagem = Mid(IBANBanco, 9)
            myWriter.WriteString(sMensagem)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("CreDtTm")
            myWriter.WriteString(sDateTime)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("NbOfTxs")
            ' The transaction count is rounded to a whole number and any comma becomes a point,
            ' e.g. a count of 3 becomes "3".
            sXml = Math.Round(dNumeroTraData, 0)
            sXml = Replace(sXml, ",", ".")
            myWriter.WriteString(sXml)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("CtrlSum")
            sXml = Math.Round(dTotData, 2)
            sXml = Replace(sXml, ",", ".")
            myWriter.WriteString(sXml)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("InitgPty")
            myWriter.WriteStartElement("Nm")
            myWriter.WriteString(NomeEmpresa)
            myWriter.WriteEndElement()
            myWriter.WriteStartElement("Id")
            myWriter.WriteStartElement("PrvtId")
            myWriter.WriteStartElement("Othr")
            myWriter.WriteStartElement("Id")
            myWriter.WriteString("NOT PROVIDED")
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()
            myWriter.WriteEndElement()

            '----------------------------------------------
            ' Cabeçalho por Banco e data
            For nContador1 As Integer = 1 To sDatasValor.Length - 1
                myWriter.WriteStartElement("PmtInf")
                myWriter.WriteStartElement("PmtInfId")
                ' e.g. slot 1 gives the IBAN suffix followed by "0001"; beyond slot 9999 only the
                ' last four digits are kept.
                sMensagem = Mid(IBANBanco, 9) & Strings.Right("0000" & nContador1, 4)
                myWriter.WriteString(sMensagem)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("PmtMtd")
                myWriter.WriteString("TRF")
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("NbOfTxs")
                sXml = Math.Round(dNoTrData(nContador1), 0)
                sXml = Replace(sXml, ",", ".")
                myWriter.WriteString(sXml)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("CtrlSum")
                sXml = Math.Round(dTotalData(nContador1), 2)
                sXml = Replace(sXml, ",", ".")
                myWriter.WriteString(sXml)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("PmtTpInf")
                ' Each payment block carries priority NORM, service level SEPA and category
                ' purpose SUPP, followed by the requested execution date from sDatasValor.
                myWriter.WriteStartElement("InstrPrty")
                myWriter.WriteString("NORM")
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("SvcLvl")
                myWriter.WriteStartElement("Cd")
                myWriter.WriteString("SEPA")
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("CtgyPurp")
                myWriter.WriteStartElement("Cd")
                myWriter.WriteString("SUPP")
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("ReqdExctnDt")
                myWriter.WriteString(sDatasValor(nContador1))
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("Dbtr")
                myWriter.WriteStartElement("Nm")
                myWriter.WriteString(NomeEmpresa)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("PstlAdr")
                myWriter.WriteStartElement("Ctry")
                myWriter.WriteString(PaisEmpresa)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("AdrLine")
                myWriter.WriteString(MoradaEmpresa)
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("AdrLine")
                myWriter.WriteString(CodPostalEmpresa)
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("DbtrAcct")
                myWriter.WriteStartElement("Id")
                myWriter.WriteStartElement("IBAN")
                myWriter.WriteString(IBANBanco)
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("Ccy")
                myWriter.WriteString("EUR")
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteStartElement("DbtrAgt")
                myWriter.WriteStartElement("FinInstnId")
                myWriter.WriteStartElement("BIC")
                myWriter.WriteString(BICBanco)
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                myWriter.WriteEndElement()
                ' Charge bearer SLEV is written once per payment block, after the debtor agent.
                myWriter.WriteStartElement("ChrgBr")
                myWriter.WriteString("SLEV")
                myWriter.WriteEndElement()

                ' Selects the arrays for this date slot; every payment loop runs from 1 to the
                ' array's upper bound.
                Dim dVlr() As Decimal = dValorDetalhe(nContador1)
                Dim sIban() As String = sIbanDetalhe(nContador1)
                Dim sBic() As String = sBicDetalhe(nContador1)
                Dim sNome() As String = sNomeDetalhe(nContador1)

                '----------------------------------------------
                ' Corpo para cada pagamento
                '----------------------------------------------
                For nContador2 As Integer = 1 To dVlr.Length - 1
                    myWriter.WriteStartElement("CdtTrfTxInf")
                    myWriter.WriteStartElement("PmtId")
                    ' The identifier comes from the date slot, not the payment, so every payment
                    ' in the block shares the same InstrId, EndToEndId and reference.
                    sMensagem = sMensagens(nContador1)
                    myWriter.WriteStartElement("InstrId")
                    myWriter.WriteString(sMensagem)
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("EndToEndId")
                    myWriter.WriteString(sMensagem)
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("Amt")
                    myWriter.WriteStartElement("InstdAmt")
                    myWriter.WriteAttributeString("Ccy", "EUR")
                    ' Amounts are rounded to two decimals and written with a point separator, e.g.
                    ' 99,5 becomes 99.5.
                    sXml = Math.Round(dVlr(nContador2), 2)
                    sXml = Replace(sXml, ",", ".")
                    myWriter.WriteString(sXml)
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("CdtrAgt")
                    myWriter.WriteStartElement("FinInstnId")
                    myWriter.WriteStartElement("BIC")
                    myWriter.WriteString(sBic(nContador2))
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("Cdtr")
                    myWriter.WriteStartElement("Nm")
                    myWriter.WriteString(sNome(nContador2))
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("CdtrAcct")
                    myWriter.WriteStartElement("Id")
                    myWriter.WriteStartElement("IBAN")
                    myWriter.WriteString(sIban(nContador2))
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("Ccy")
                    myWriter.WriteString("EUR")
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("Purp")
                    myWriter.WriteStartElement("Cd")
                    myWriter.WriteString("SUPP")
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    ' The remittance block names the supplier as issuer of an SCOR reference whose
                    ' value is the block's message text.
                    myWriter.WriteStartElement("RmtInf")
                    myWriter.WriteStartElement("Strd")
                    myWriter.WriteStartElement("CdtrRefInf")
                    myWriter.WriteStartElement("Tp")
                    myWriter.WriteStartElement("CdOrPrtry")
                    myWriter.WriteStartElement("Cd")
                    myWriter.WriteString("SCOR")
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("Issr")
                    myWriter.WriteString(sNome(nContador2))
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteStartElement("Ref")
                    myWriter.WriteString(sMensagem)
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                    myWriter.WriteEndElement()
                Next
                '----------------------------------------------
                myWriter.WriteEndElement()
            Next
            '----------------------------------------------
            myWriter.WriteEndElement()
            ' Closes the Document element and the file; the Using block disposes the writer even
            ' if a write throws.
            myWriter.WriteEndDocument()
            myWriter.Flush()
            myWriter.Close()
        End Using
    End Sub
End Class
