''' <summary>
''' Start and the isi_CF_SEPA tracking table.
''' </summary>
Public Class ArranqueTests

    ''' <summary>
    ''' Starts the real executable under mono and finds its window through xdotool. PUBLIC points to
    ''' a fresh folder, so any isi file found there must have come from this start.
    ''' </summary>
    <Fact>
    Public Sub SemArgumento_CriaIsiEmPublicEAbreAJanela()
        RepoeDados()
        Dim sPublic As String = Path.Combine(Pasta, "public")
        ' The folder is deleted first so the isi file checked below cannot be left over from an
        ' earlier run.
        If Directory.Exists(sPublic) Then Directory.Delete(sPublic, True)
        ' UseShellExecute must be False. Otherwise Process.Start does not honour the
        ' EnvironmentVariables set on the next line, and PUBLIC would not reach the program.
        Dim oInicio As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "drameLor.exe")) With {.UseShellExecute = False}
        oInicio.EnvironmentVariables("PUBLIC") = sPublic
        Using oPrograma As Process = Process.Start(oInicio)
            Try
                Dim sJanela As String = ""
                ' Sixty tries at 500 ms apart give the window up to 30 seconds to appear.
                For nTentativa As Integer = 1 To 60
                    Threading.Thread.Sleep(500)
                    Dim oProcura As New ProcessStartInfo("xdotool", "search --onlyvisible --name Confirming") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                    Using oXdotool As Process = Process.Start(oProcura)
                        ' xdotool prints the ids of matching visible windows and nothing while
                        ' none is shown. ReadToEnd returns only once xdotool has exited.
                        sJanela = oXdotool.StandardOutput.ReadToEnd
                    End Using
                    ' Any output ends the polling early. If the loop runs out, sJanela is still
                    ' empty and the next assertion fails.
                    If sJanela > "" Then Exit For
                Next
                Assert.NotEqual("", sJanela)
                Assert.Contains("BaseDados=dramelor", File.ReadAllText(Path.Combine(sPublic, "LORVENO", "drameLor.isi")))
                ' PostgreSQL folds unquoted identifiers to lower case, so the table created as
                ' isi_CF_SEPA is looked up as isi_cf_sepa.
                Assert.Equal(1, Consulta("SELECT 1 FROM information_schema.tables WHERE table_name = 'isi_cf_sepa'").Rows.Count)
            Finally
                ' Killing in Finally keeps the window process from outliving a failed assertion.
                oPrograma.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ComArgumento_LeOIsiIndicadoEMostraCriteriosLimpos()
        RepoeDados()
        ' Deleting the file makes the existence check below prove that the start wrote it again.
        File.Delete(Path.Combine(Pasta, "drameLor.isi"))
        Dim frm As FrmConfirming = Arranca()
        Corre(frm, Nothing, Sub()
                                Assert.True(File.Exists(Path.Combine(Pasta, "drameLor.isi")))
                                Assert.Equal("Versão: " & GetType(FrmConfirming).Assembly.GetName.Version.ToString, frm.Label3.Text)
                                ' Three criteria boxes start empty, and the upper supplier box
                                ' starts as "zzzzzzzzz".
                                Assert.Equal({"", "zzzzzzzzz", "", ""}, {frm.Tb_Forn_1.Text, frm.Tb_Forn_2.Text, frm.Tb_TpDoc.Text, frm.Tb_Folder.Text})
                                Assert.Equal({Today, Today}, {frm.dtp_PrData.Value.Date, frm.dtp_UltData.Value.Date})
                                Assert.False(frm.GroupBox2.Visible)
                                ' Before Confirmar the result group is hidden and the form is 300
                                ' high. It grows to 570 once accounts are listed.
                                Assert.Equal(300, frm.Height)
                            End Sub)
    End Sub

    <Fact>
    Public Sub TabelaSepa_CriadaNoPrimeiroArranqueEMantidaNosSeguintes()
        RepoeDados()
        ' The second start must find the existing table and leave its row alone, so the count
        ' stays 1.
        Corre(Arranca(), Nothing)
        ' Values follow the column order TpDoc, NumDoc, Serie, Ano, DataSEPA, with Serie as text.
        Consulta("INSERT INTO isi_CF_SEPA VALUES ('PAG', 1, 'A', 2026, '2026-01-20')")
        Corre(Arranca(), Nothing)
        Assert.Equal(1, Consulta("SELECT * FROM isi_CF_SEPA").Rows.Count)
    End Sub

    <Fact>
    Public Sub TabelaSepa_SerieInteiraPassaATextoEGuardaChaveELinhas()
        RepoeDados()
        ' Builds the table with Serie as int, as a start must find it before converting it. The
        ' single row has Serie 7.
        Consulta("CREATE TABLE isi_CF_SEPA (TpDoc nvarchar NOT NULL, NumDoc int NOT NULL, Serie int NOT NULL, Ano smallint NOT NULL, DataSEPA datetime, " &
                 "CONSTRAINT PK_isi_CF_SEPA PRIMARY KEY (TpDoc, NumDoc, Serie, Ano)); INSERT INTO isi_CF_SEPA VALUES ('PAG', 1, 7, 2026, NULL)")
        Corre(Arranca(), Nothing)
        ' nvarchar is a domain in this database, so information_schema reports it in domain_name
        ' rather than data_type.
        Assert.Equal("nvarchar", Consulta("SELECT domain_name FROM information_schema.columns WHERE table_name = 'isi_cf_sepa' AND column_name = 'serie'").Rows(0)(0))
        ' The converted column keeps the row's value, with 7 now read back as the string "7".
        Assert.Equal("7", Consulta("SELECT Serie FROM isi_CF_SEPA").Rows(0)(0))
        ' Ordering attnames by their position in conkey gives the primary key columns in key
        ' order. The text cast yields "{a,b}" form.
        Assert.Equal("{tpdoc,numdoc,serie,ano}", Consulta("SELECT array_agg(attname ORDER BY array_position(conkey, attnum))::text FROM pg_constraint " &
                                                          "JOIN pg_attribute ON attrelid = conrelid AND attnum = ANY (conkey) WHERE conname = 'pk_isi_cf_sepa'").Rows(0)(0))
    End Sub
End Class
