Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: the test data in the stand-in database, the program's start with a test .isi, and
''' its message loop with the answers to the windows that a job opens.
''' </summary>
Module Ajuda
    Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "drameLor-testes")
    Public Const Ligacao As String = "Host=localhost;Database=dramelor;Username=dramelor;Password=dramelor"

    <DllImport("__Internal")>
    Private Function mono_runtime_set_main_args(nArgs As Integer, sArgs As String()) As Integer
    End Function

    Public Function Consulta(sSql As String) As DataTable
        Dim dt As New DataTable
        Using oAdaptador As New NpgsqlDataAdapter(sSql, Ligacao)
            oAdaptador.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Loads dados.sql: the ERP's test rows, and no isi_CF_SEPA.
    ''' </summary>
    Public Sub RepoeDados()
        Consulta(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dados.sql")))
    End Sub

    ''' <summary>
    ''' Fills the document type and the date range as a user types them.
    ''' </summary>
    Public Sub Criterios(frm As FrmConfirming, sTipo As String, sDesde As String, sAte As String)
        frm.Tb_TpDoc.Text = sTipo
        frm.dtp_PrData.Value = CDate(sDesde)
        frm.dtp_UltData.Value = CDate(sAte)
    End Sub

    ''' <summary>
    ''' The banks (BncEmp) of the accounts that the list shows.
    ''' </summary>
    Public Function Contas(frm As FrmConfirming) As String()
        Return frm.GridBancos.Table.Records.Select(Function(oConta) oConta.GetValue("BncEmp").ToString).ToArray
    End Function

    ''' <summary>
    ''' Presses keys as a user does, through the X server (xdotool key).
    ''' </summary>
    Public Sub Teclas(sTeclas As String)
        ' "ctrl+l": the modifier is held while the key goes down and up.
        Dim sPartes() As String = sTeclas.Split("+"c)
        Dim sModificadores = sPartes.Take(sPartes.Length - 1)
        Process.Start("xdotool", String.Join(" ", sModificadores.Select(Function(sTecla) "keydown " & sTecla)) & " key " & sPartes.Last & " " &
                                 String.Join(" ", sModificadores.Select(Function(sTecla) "keyup " & sTecla))).WaitForExit()
    End Sub

    ''' <summary>
    ''' The program as "drameLor.exe pasta\drameLor.isi" starts it, before its window is shown.
    ''' </summary>
    Public Function Arranca() As FrmConfirming
        Directory.CreateDirectory(Pasta)
        mono_runtime_set_main_args(2, {"drameLor.exe", Pasta & "\drameLor.isi"})
        Return New FrmConfirming
    End Function

    ''' <summary>
    ''' Shows frm in the program's own message loop and runs the steps there one at a time, as a
    ''' user's clicks and keys come. Each message box is closed and its text kept; any other window
    ''' is handed to responde. The loop ends, closing frm, after the last step or the first failure.
    ''' </summary>
    Public Function Corre(frm As Form, responde As Action(Of Form), ParamArray passos() As Action) As List(Of String)
        Dim lstTextos As New List(Of String)
        Dim lstVistas As New Dictionary(Of Form, Integer)
        Dim nPasso As Integer = 0
        Dim bOcupado As Boolean = False
        Dim bFim As Boolean = False
        Dim nBase As Integer = 0
        Dim oTempo As Stopwatch = Stopwatch.StartNew
        Dim oErro As Exception = Nothing
        Dim oRelogio As New Timer With {.Interval = 150}
        AddHandler oRelogio.Tick, Sub()
                                      ' A window is answered when it shows, and again while it stays open (a dialog may
                                      ' miss an answer given before it is ready, or show the same window again).
                                      Dim lstAbertas As List(Of Form) = Application.OpenForms.Cast(Of Form).Where(Function(oJanela) oJanela IsNot frm AndAlso oJanela.Visible).ToList
                                      For Each oJanela As Form In lstVistas.Keys.Except(lstAbertas).ToList
                                          lstVistas.Remove(oJanela)
                                      Next
                                      For Each oJanela As Form In lstAbertas
                                          Dim nTiques As Integer = 0
                                          lstVistas.TryGetValue(oJanela, nTiques)
                                          lstVistas(oJanela) = (nTiques + 1) Mod 20
                                          If nTiques > 0 Then Continue For
                                          Dim oTexto As FieldInfo = oJanela.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                          If oTexto IsNot Nothing Then
                                              If Not bFim Then lstTextos.Add(CStr(oTexto.GetValue(oJanela)))
                                              oJanela.Close()
                                          Else
                                              oJanela.BeginInvoke(responde, oJanela)
                                          End If
                                      Next
                                      If Not bFim AndAlso oTempo.Elapsed.TotalSeconds > 60 Then
                                          oErro = New TimeoutException("Passo " & nPasso & " por acabar; janelas: " & String.Join(", ", Application.OpenForms.Cast(Of Form).Select(Function(oJanela) oJanela.Text)))
                                          Application.OpenForms.Cast(Of Form).Where(Function(oJanela) oJanela IsNot frm).ToList.ForEach(Sub(oJanela) oJanela.Close())
                                      End If
                                      ' A window that the program opened (its modal loop is on the stack) ends first.
                                      Dim nProfundidade As Integer = New StackTrace().FrameCount
                                      If nBase = 0 Then nBase = nProfundidade
                                      If bFim OrElse frm.IsDisposed OrElse (oErro Is Nothing AndAlso (bOcupado OrElse nProfundidade > nBase)) Then Return
                                      If nPasso = passos.Length OrElse oErro IsNot Nothing Then
                                          ' Closing validates the boxes, which may show a message: the tick ends first.
                                          bFim = True
                                          frm.BeginInvoke(New MethodInvoker(AddressOf frm.Close))
                                          Return
                                      End If
                                      ' The step runs after the tick, so that the windows it opens still get ticks.
                                      bOcupado = True
                                      frm.BeginInvoke(New MethodInvoker(Sub()
                                                                            Try
                                                                                passos(nPasso)()
                                                                            Catch ex As Exception
                                                                                oErro = ex
                                                                            End Try
                                                                            nPasso += 1
                                                                            bOcupado = False
                                                                        End Sub))
                                  End Sub
        oRelogio.Start()
        Application.Run(frm)
        Application.DoEvents()
        oRelogio.Stop()
        oRelogio.Dispose()
        If oErro IsNot Nothing Then ExceptionDispatchInfo.Capture(oErro).Throw()
        Return lstTextos
    End Function
End Module
