' Reads supplier payment documents from doccccab and returns them as DataTables. It selects
' payments of one document type, an emission date range and a supplier code range, optionally
' narrowed to one company bank account given by bank, branch and account number. Summary queries
' group by account, and sometimes by value date, to give totals and counts. Detail queries return
' one row per payment, with column aliases that serve as export headers. When bEnviado is False, a
' left join to isi_CF_SEPA leaves out documents already marked with a DataSepa. GravaSepa writes
' those marks, and the schema methods check for, create and alter that table; each call opens its
' own Geral.AcessoDados from the session connection string, so nothing is shared between calls.
Option Explicit On
Imports System.Linq

Public Class CL_Dados

    ''' <summary>
    ''' With iModo 0, only payments whose supplier has an empty IBAN, NIB or BIC are returned; any
    ''' other value returns all of them. The inner joins drop any payment that has no matching
    ''' Fornec row or no matching company account in Contas.
    ''' </summary>
    Public Function LerConfirming(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, iModo As Int16) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = "Select  c.tpdoc,c.numdoc,c.terceiro,c.numdocbn,c.VlRegul,c.bncemp,c.agebemp,c.cnbnemp,c.dtValor,c.dtmvbn,f.iban As IbanForn,f.nib As NibForn,f.bic As BicForn,"
        sSQL += " cb.IBAN as IbanEmp, cb.Bic as BICEMP "
        sSQL += " From doccccab As c"
        sSQL += " inner Join Fornec as f ON f.Codigo=c.terceiro"
        sSQL += " inner Join Contas as cb ON cb.Banco=c.bncemp And cb.Agencia=c.agebemp And cb.Numconta=c.cnbnemp"
        ' TPTERC = 1 and NVIAS >= 0 are fixed filters that every payment query in this class
        ' repeats, so a change to one should be copied to the others.
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        ' Convert style 102 reads the string as yyyy.mm.dd, so the caller must pass dates in that
        ' pattern; both ends of the range are inclusive.
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        ' Supplier codes are compared as text, not as numbers: with a range of '1' to '2', code
        ' '10' falls inside but code '3' does not.
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        If iModo = 0 Then
            ' The empty-string test does not match a NULL column, so a supplier whose IBAN is NULL
            ' rather than blank is not picked up by this filter.
            sSQL += " And (f.iban='' or f.nib='' or f.bic='')"
        End If
        ' Ordering by account first keeps all the rows of one company account next to each other,
        ' sorted by value date within it.
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp, c.dtValor"
        Dim objConsulta As New Geral.AcessoDados

        ' The connection string is read from the session on every call, and the data object is
        ' released right after its single query.
        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Returns one row holding the sum of VlRegul for the given account. If no payment matches, the
    ''' grouped query returns no rows rather than a zero total.
    ''' </summary>
    Public Function LerConfirming_Valor_Banco(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = " Select  c.bncemp,c.agebemp,c.cnbnemp,sum(c.VlRegul) As Valor "
        sSQL += " From doccccab As c "
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        sSQL += " group  by c.bncemp, c.agebemp, c.cnbnemp"
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Counts the matching payments of one account; the count is exposed as TransBanco, and only
    ''' bncemp is selected alongside it.
    ''' </summary>
    Public Function LerConfirming_Trans_Banco(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = " select c.bncemp,count(c.bncemp) TransBanco "
        sSQL += " From doccccab As c "
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        sSQL += " group  by c.bncemp, c.agebemp, c.cnbnemp"
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Groups the account's payments by value date, giving one row per dtValor with its summed
    ''' VlRegul. Rows are matched on an exact emission date equal to sDataValor, not on the sDataIn
    ''' to sDataFim range.
    ''' </summary>
    Public Function LerConfirming_Valor_Data_Banco(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String, sDataValor As String) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = " Select c.bncemp,c.agebemp,c.cnbnemp,c.dtValor,sum(c.VlRegul) as Valor "
        sSQL += " From doccccab As c "
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data=Convert(DateTime, '" & TextoSQL(sDataValor) & "', 102) "  'Baseamos data de emis. para qua haja dados "
        sSQL += " And c.terceiro >='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        sSQL += " group  by c.bncemp, c.agebemp, c.cnbnemp, c.dtValor"
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp, c.dtValor"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Same selection as LerConfirming_Valor_Data_Banco, but it returns the number of payments per
    ''' value date as TransDataBanco instead of the amount.
    ''' </summary>
    Public Function LerConfirming_Trans_Data_Banco(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String, sDataValor As String) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = " Select c.bncemp,c.dtValor,count(c.bncemp) TransDataBanco "
        sSQL += " From doccccab As c "
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data=Convert(DateTime, '" & TextoSQL(sDataValor) & "', 102) " 'Baseamos data de emis. para qua haja dados "
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        sSQL += " group  by c.bncemp, c.agebemp, c.cnbnemp, c.dtValor"
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp, c.dtValor"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Lists every company account that has matching payments, with the summed amount (ValorBanco)
    ''' and the payment count (TransBanco) of each.
    ''' </summary>
    Public Function LerConfirming_Quais_Bancos(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, bEnviado As Boolean) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = " Select  c.bncemp,c.agebemp,c.cnbnemp,sum(c.VlRegul) As ValorBanco,count(c.bncemp) TransBanco"
        sSQL += " From doccccab As c "
        If bEnviado = False Then
            ' The join and the DataSepa test below are added under the same condition because the
            ' WHERE clause refers to alias s. Adding one without the other would make the
            ' statement fail.
            sSQL += " left outer join isi_CF_SEPA as s ON s.TpDoc=c.TpDoc and s.NumDoc=c.NumDoc and s.Serie=c.SeriePgt and c.Ano=s.Ano"
        End If
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        If bEnviado = False Then
            ' A payment passes this filter when isi_CF_SEPA has no row for it or when its row has
            ' a NULL DataSepa. After GravaSepa writes a date, the payment drops out of later runs
            ' with bEnviado False.
            sSQL += " and s.DataSepa is null "
        End If
        sSQL += " group  by c.bncemp, c.agebemp, c.cnbnemp"
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Breaks down one account by value date and document. The sMensg label is part of the GROUP
    ''' BY, so each distinct document label within a date forms its own row.
    ''' </summary>
    Public Function LerConfirming_Quais_Bancos_Datas(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String, bEnviado As Boolean) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        ' sMensg joins type, series and number, for example TpDoc 'PAG', SeriePgt 'A' and Numdoc
        ' 15 give 'PAG A/15'. Ano is not part of the label, so the same label in two years falls
        ' into one group.
        sSQL = " Select  c.bncemp,c.agebemp,c.cnbnemp,c.dtValor,sum(c.VlRegul) As ValorData,count(c.bncemp) TransData,c.TpDoc+' '+c.SeriePgt +'/'+cast(c.Numdoc as nvarchar(10)) as sMensg "
        sSQL += " From doccccab As c "
        If bEnviado = False Then
            sSQL += " left outer join isi_CF_SEPA as s ON s.TpDoc=c.TpDoc and s.NumDoc=c.NumDoc and s.Serie=c.SeriePgt and c.Ano=s.Ano"
        End If
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        If bEnviado = False Then
            sSQL += " and s.DataSepa is null "
        End If
        sSQL += " group  by c.bncemp, c.agebemp, c.cnbnemp,c.dtValor,c.TpDoc+' '+c.SeriePgt+'/'+cast(c.Numdoc as nvarchar(10))"
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp,c.dtValor"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Returns the individual payments of one account whose value date equals sDataValor and whose
    ''' emission date lies inside the range. SeriePgt and Ano are included so that each row can
    ''' identify its isi_CF_SEPA key.
    ''' </summary>
    Public Function LerConfirming_Detalhe(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String, sDataValor As String, bEnviado As Boolean) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = "Select  c.tpdoc,c.numdoc,c.terceiro,c.numdocbn,c.VlRegul,c.bncemp,c.agebemp,c.cnbnemp,c.dtValor,c.dtmvbn,f.iban As IbanForn,f.nib As NibForn,f.bic As BicForn,"
        sSQL += " cb.IBAN as IbanEmp, cb.Bic as BICEMP,c.SeriePgt,c.Ano "
        If bEnviado = False Then
            ' With bEnviado False, DataSepa is selected, but the filter below keeps only rows
            ' where it is NULL, so the column is always empty in that case.
            sSQL += ",s.DataSepa"
        End If
        sSQL += " From doccccab As c"
        sSQL += " inner Join Fornec as f ON f.Codigo=c.terceiro"
        sSQL += " inner Join Contas as cb ON cb.Banco=c.bncemp And cb.Agencia=c.agebemp And cb.Numconta=c.cnbnemp"
        If bEnviado = False Then
            sSQL += " left outer join isi_CF_SEPA as s ON s.TpDoc=c.TpDoc and s.NumDoc=c.NumDoc and s.Serie=c.SeriePgt and c.Ano=s.Ano"
        End If
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.dtvalor=Convert(DateTime, '" & TextoSQL(sDataValor) & "', 102) " 'Baseamos data de emis. para qua haja dados "
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        If bEnviado = False Then
            sSQL += " and s.DataSepa is null "
        End If
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp, c.dtValor"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Looks up the company account's IBAN, BIC and OrgId; the detail export queries read OrgId
    ''' directly through their own join to Contas.
    ''' </summary>
    Public Function LerContaBancaria(sBnc As String, sAge As String, sCnt As String) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = "Select  "
        sSQL += " cb.IBAN as IbanEmp, cb.Bic as BICEMP,cb.OrgId "
        sSQL += " From Contas As cb"
        sSQL += " where  cb.banco='" & TextoSQL(sBnc) & "' and cb.agencia='" & TextoSQL(sAge) & "' and cb.NumConta='" & TextoSQL(sCnt) & "' "

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Returns every row and column of Empresa without any filter.
    ''' </summary>
    Public Function LerEmpresa() As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = "SELECT * From Empresa "

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Returns the Tpdoc rows whose Codigo equals the given code; an empty table means the code is
    ''' unknown.
    ''' </summary>
    Public Function LerTipoDocumento(sTpdoc As String) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = "SELECT * From Tpdoc where Codigo='" & TextoSQL(sTpdoc) & "' "

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Looks up the isi_CF_SEPA row for one document key. An empty table means the document was
    ''' never recorded; lNumDoc and iAno are placed in the SQL as plain numbers.
    ''' </summary>
    Public Function LerDocEnviado(sTpdoc As String, lNumDoc As Int64, sSerie As String, iAno As Int16) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = "SELECT * From isi_CF_SEPA where TpDoc='" & TextoSQL(sTpdoc) & "' and NumDoc=" & lNumDoc & " and Serie='" & TextoSQL(sSerie) & "' and Ano=" & iAno & " "

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' With bNovo False, DataSEPA is updated on rows that already exist. With True, new rows are
    ''' inserted, and the insert fails on a key already present. dtIn needs TpDoc, NumDoc, Serie and
    ''' Ano columns; an empty table gives an empty statement list.
    ''' </summary>
    Public Function GravaSepa(dtIn As DataTable, bNovo As Boolean) As Boolean
        Dim sSQL As String = String.Empty
        Dim bOK As Boolean = False
        Dim lstSql As New List(Of String)

        ' Builds one statement per DataRow. All of them are handed together to
        ' ExecutaSqlEmTransacao, and its Boolean result is returned.
        For Each dr As DataRow In dtIn.Rows
            If bNovo = False Then
                sSQL = " UPDATE isi_CF_Sepa "
                ' The date comes from the local clock with the time part left out, so every row
                ' written on the same day gets the same DataSEPA.
                sSQL += " SET DataSEPA = '" & Format(Now, "yyyy-MM-dd") & "'"
                ' The WHERE clause names all four primary key columns, so each statement touches
                ' at most one row.
                sSQL = sSQL & " Where Tpdoc='" & dr("TpDoc") & "' and NumDoc=" & dr("NumDoc") & " and Serie='" & dr("Serie") & "' and Ano=" & dr("Ano") & ""
            Else
                sSQL = " INSERT INTO isi_CF_Sepa "
                sSQL += " (TpDoc ,NumDoc,Serie,Ano,DataSEPA)"
                sSQL += " VALUES "
                sSQL = sSQL & "('" & dr("TpDoc") & "' ,"
                sSQL = sSQL & dr("NumDoc") & " ,"
                sSQL = sSQL & "'" & dr("Serie") & "' ,"
                sSQL = sSQL & dr("Ano") & " ,"
                ' NumDoc and Ano are written unquoted, so the row values must be numeric to give a
                ' valid statement.
                sSQL = sSQL & "'" & Format(Now, "yyyy-MM-dd") & "' )"
            End If
            lstSql.Add(sSQL)
        Next

        Dim objGrava As New Geral.AcessoDados

        objGrava.ConectionString = Variaveis.mySession.ConnectionString.ToString
        bOK = objGrava.ExecutaSqlEmTransacao(lstSql)
        objGrava = Nothing
        Return bOK
    End Function
    ''' <summary>
    ''' Lists the accounts that have matching payments, together with the bank abbreviation and BIC
    ''' from Bancos and the branch name from Balcoes. The left joins keep an account even when it
    ''' has no bank or branch record; those columns are then NULL.
    ''' </summary>
    Public Function Selecionar_Quais_Bancos(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, bEnviado As Boolean) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = " Select  c.BncEmp ,b.Abrev ,c.AgebEmp ,bl.Agencia , c.CnbnEmp ,"
        sSQL += " b.BIC "
        sSQL += " From doccccab As c "
        If bEnviado = False Then
            sSQL += " left outer join isi_CF_SEPA as s ON s.TpDoc=c.TpDoc and s.NumDoc=c.NumDoc and s.Serie=c.SeriePgt and c.Ano=s.Ano"
        End If
        sSQL += " Left outer join Bancos as b ON c.bncemp=b.Codigo"
        sSQL += " Left outer join Balcoes as bl ON bl.Banco=c.bncemp And bl.Codigo=c.agebemp"
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        If bEnviado = False Then
            sSQL += " and s.DataSepa is null "
        End If
        ' The bank and branch columns must appear in the GROUP BY because they are selected
        ' without being aggregated.
        sSQL += " group  by c.bncemp, c.agebemp, c.cnbnemp,b.Bic,b.Abrev,bl.Agencia"
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Same as LerConfirming_Quais_Bancos restricted to one account, so the result has at most one
    ''' row.
    ''' </summary>
    Public Function LerConfirming_Qual_Banco(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String, bEnviado As Boolean) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = " Select  c.bncemp,c.agebemp,c.cnbnemp,sum(c.VlRegul) As ValorBanco,count(c.bncemp) TransBanco"
        sSQL += " From doccccab As c "
        If bEnviado = False Then
            sSQL += " left outer join isi_CF_SEPA as s ON s.TpDoc=c.TpDoc and s.NumDoc=c.NumDoc and s.Serie=c.SeriePgt and c.Ano=s.Ano"
        End If
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        If bEnviado = False Then
            sSQL += " and s.DataSepa is null "
        End If
        sSQL += " group  by c.bncemp, c.agebemp, c.cnbnemp"
        sSQL += " order by c.bncemp, c.agebemp, c.cnbnemp"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Produces one row per payment with fixed header names. The result is sorted by emission date
    ''' and then by value date, not by account.
    ''' </summary>
    Public Function LerConfirming_DetalheCGD(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String, bEnviado As Boolean) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        ' In the SQL text, '''' is a literal holding one apostrophe, so a supplier code 123 is
        ' output as '123. The document number is built as TpDoc/NumDoc/SeriePgt/Ano.
        sSQL = "Select cb.OrgId as 'Numero Contrato', ''''+c.terceiro as  'FORNECEDOR','FT' as 'TIPO DOC',c.TpDoc+'/'+cast(c.NumDoc as nvarchar(10))+'/'+c.SeriePgt+'/'+cast(c.Ano as nvarchar(4)) as 'No Doc',"
        ' Style 102 gives yyyy.mm.dd, and replacing the dots turns it into yyyy-mm-dd.
        sSQL += " replace(convert(varchar,c.Data,102),'.','-') as 'Data EMISSAO',replace(convert(varchar,c.dtvalor,102),'.','-') as 'Data PAGAMENTO',"
        sSQL += " round(c.VlRegul,2)  as 'VALOR LIQ PAGAR','EUR' as MOEDA,'FT' as 'DOC'"
        sSQL += " From doccccab As c"
        sSQL += " inner Join Fornec as f ON f.Codigo=c.terceiro"
        sSQL += " inner Join Contas as cb ON cb.Banco=c.bncemp And cb.Agencia=c.agebemp And cb.Numconta=c.cnbnemp"
        If bEnviado = False Then
            sSQL += " left outer join isi_CF_SEPA as s ON s.TpDoc=c.TpDoc and s.NumDoc=c.NumDoc and s.Serie=c.SeriePgt and c.Ano=s.Ano"
        End If
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        If bEnviado = False Then
            sSQL += " and s.DataSepa is null "
        End If
        sSQL += " order by c.data,c.dtValor"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' The caller's sNif is placed as a constant in every row, after its quotes are escaped. The
    ''' supplier name is cut to its first 40 characters.
    ''' </summary>
    Public Function LerConfirming_DetalheMIL(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String, bEnviado As Boolean, sNif As String) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = "Select  cb.OrgId As 'No Protocolo','" & TextoSQL(sNif) & "'  as 'NIF Comprador',f.Ncontrib as 'NIF Fornecedor', substring(f.NOME,1,40) as 'Nome Fornecedor',"
        sSQL += " f.Pais as 'País Fiscal',f.Morada as 'Morada',f.CdPostal as 'Cod.Postal',f.Pais as 'País Morada','' as 'Telefone', '' as 'Telemóvel',f.Email as 'email',"
        sSQL += " f.Iban as 'IBAN', '' as 'SWIFT','' as 'NoConta', "
        sSQL += " c.TpDoc+'/'+cast(c.NumDoc as nvarchar(10))+'/'+c.SeriePgt+'/'+cast(c.Ano as nvarchar(4)) as 'No Documento', 'FAC' as 'Tipo Documento',"
        sSQL += " c.VlRegul as 'Valor', "
        ' Style 105 formats the dates as dd-mm-yyyy, unlike the yyyy-mm-dd used by
        ' LerConfirming_DetalheCGD.
        sSQL += " Convert(nvarchar, c.Data, 105) as 'Data Emissão',convert(nvarchar,c.dtvalor,105) as 'Data Pagamento', "
        sSQL += " 'EUR' as MOEDA, "
        sSQL += " '' as  'Ref. Aviso Pagamento' "
        sSQL += " From doccccab As c"
        sSQL += " inner Join Fornec as f ON f.Codigo=c.terceiro"
        sSQL += " inner Join Contas as cb ON cb.Banco=c.bncemp And cb.Agencia=c.agebemp And cb.Numconta=c.cnbnemp"
        If bEnviado = False Then
            sSQL += " left outer join isi_CF_SEPA as s ON s.TpDoc=c.TpDoc and s.NumDoc=c.NumDoc and s.Serie=c.SeriePgt and c.Ano=s.Ano"
        End If
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        If bEnviado = False Then
            sSQL += " and s.DataSepa is null "
        End If
        sSQL += " order by c.data,c.dtValor"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Builds one row per payment, with the supplier's IBAN, name, address and BIC under Portuguese
    ''' header names. The supplier name fills three separate columns.
    ''' </summary>
    Public Function LerConfirming_DetalheTota(sDoc As String, sPrimForn As String, sUltForn As String, sDataIn As String, sDataFim As String, sBnc As String, sAge As String, sCnt As String, bEnviado As Boolean, sNif As String) As DataTable
        Dim sSQL As String = String.Empty
        Dim dt As DataTable

        sSQL = "Select f.Iban as 'IBAN do Beneficiário',f.Nome as 'Nome Empresa Destinatário',f.Nome as 'Nome Correspondente',f.Nome as 'Nome Beneficiário do Cheque', "
        sSQL += " ''''+f.Ncontrib as 'NPC Beneficiário',''''+c.terceiro as 'Código Fornecedor','F – Fatura' as 'Código Tipo de Documento (F/N)', "
        sSQL += " c.TpDoc+'/'+cast(c.NumDoc as nvarchar(10))+'/'+c.SeriePgt+'/'+cast(c.Ano as nvarchar(4)) as 'Código Documento', "
        sSQL += " 'T – Transferência' as 'Modalidade Pagamento (C/T)', ''''+replace(convert(nvarchar,c.dtvalor,102),'.','-') as 'Data Vencimento do Documento',"
        sSQL += " c.VlRegul as 'Montante','EUR - EURO' as 'Código Moeda', 'V – Vossa' as 'Código Tipo Despesa',substring(f.Morada,1,30) as 'Nome Rua','' as 'No Porta',f.Local as 'Localidade',"
        ' The postal code is split by position: for a value such as '1234-567', characters 1 to 4
        ' give '1234' and characters 6 to 8 give '567'. Each part gets a leading apostrophe.
        sSQL += " ''''+substring(f.CdPostal, 1, 4) As 'Código Postal Principal', ''''+substring(f.CdPostal,6,3) as 'Código Postal Auxiliar',"
        sSQL += " '' as 'No Andar','' as 'Apartado',''''+f.Fax as 'Fax','PRT' as 'Código País',f.BIC as 'Swift', f.Email as 'Email'"
        sSQL += " From doccccab As c"
        sSQL += " inner Join Fornec as f ON f.Codigo=c.terceiro"
        sSQL += " inner Join Contas as cb ON cb.Banco=c.bncemp And cb.Agencia=c.agebemp And cb.Numconta=c.cnbnemp"
        If bEnviado = False Then
            sSQL += " left outer join isi_CF_SEPA as s ON s.TpDoc=c.TpDoc and s.NumDoc=c.NumDoc and s.Serie=c.SeriePgt and c.Ano=s.Ano"
        End If
        sSQL += " where(c.TPTERC = 1) And (c.TPDOC = '" & TextoSQL(sDoc) & "')  AND (c.NVIAS >= 0)"
        sSQL += " And c.data>=Convert(DateTime, '" & TextoSQL(sDataIn) & "', 102) and c.data<=Convert(DateTime, '" & TextoSQL(sDataFim) & "', 102)"
        sSQL += " And c.terceiro>='" & TextoSQL(sPrimForn) & "' and c.terceiro<='" & TextoSQL(sUltForn) & "'"
        sSQL += " and c.bncemp='" & TextoSQL(sBnc) & "' and c.agebemp='" & TextoSQL(sAge) & "' and c.cnbnemp='" & TextoSQL(sCnt) & "' "
        If bEnviado = False Then
            sSQL += " and s.DataSepa is null "
        End If
        sSQL += " order by c.data,c.dtValor"

        Dim objConsulta As New Geral.AcessoDados

        objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = objConsulta.DataTable_Get(sSQL)
        objConsulta = Nothing

        Return dt
    End Function
    ''' <summary>
    ''' Creates isi_CF_Sepa with a primary key on TpDoc, NumDoc, Serie and Ano and a nullable
    ''' DataSEPA. The CREATE fails if the table already exists, so NaoExisteTabela is the check to
    ''' make first.
    ''' </summary>
    Public Function CriaTabela() As Boolean
        Dim sSql As String = String.Empty
        Dim bOK As Boolean = False
        Dim lstSql As New List(Of String)

        sSql = " CREATE TABLE [dbo].[isi_CF_Sepa]("
        sSql += " [TpDoc] [nvarchar](3) NOT NULL,"
        sSql += " [NumDoc] [int] NOT NULL,"
        sSql += " [Serie] [nvarchar](10) NOT NULL,"
        sSql += " [Ano] [smallint] NOT NULL,"
        sSql += " [DataSEPA] [datetime] NULL,"
        sSql += " CONSTRAINT [PK_isi_CF_Sepa] PRIMARY KEY CLUSTERED "
        sSql += " ("
        sSql += " [TpDoc] ASC,"
        sSql += "  [NumDoc] ASC,"
        sSql += " [Serie] ASC,"
        sSql += " [Ano] ASC"
        ' With IGNORE_DUP_KEY OFF, inserting a key that is already present is an error rather than
        ' being skipped.
        sSql += " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
        sSql += " ) ON [PRIMARY] "
        lstSql.Add(sSql)

        Dim objGrava As New Geral.AcessoDados

        objGrava.ConectionString = Variaveis.mySession.ConnectionString.ToString
        bOK = objGrava.ExecutaSqlEmTransacao(lstSql)
        objGrava = Nothing
        Return bOK
    End Function
    ''' <summary>
    ''' Returns True when INFORMATION_SCHEMA reports no base table named isi_CF_Sepa.
    ''' </summary>
    Public Function NaoExisteTabela() As Boolean
        Dim dtm As DataTable
        Dim sSql As String = String.Empty

        Try
            sSql = "SELECT COUNT(TABLE_CATALOG) AS Contador "
            sSql += " FROM            INFORMATION_SCHEMA.TABLES "
            sSql += " WHERE        (TABLE_TYPE = 'BASE TABLE') AND (TABLE_NAME = 'isi_CF_Sepa')"
            Dim objConsulta As New Geral.AcessoDados
            objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
            dtm = objConsulta.DataTable_Get(sSql)

            If dtm.Rows.Count = 0 Then
                Return True
            End If
            ' The comparison is late bound: Contador is an object from the row and is compared to
            ' 0 numerically.
            If dtm.Rows(0)("Contador") = 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            dtm = Nothing
            ' A failing query returns False, the same answer as an existing table, so an error
            ' never leads on to a CreateTable attempt.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns False only when the Serie column is found and its type is not nvarchar. A missing
    ''' column, a missing table or an error all return True; Tamanho is read but its length is not
    ''' checked.
    ''' </summary>
    Public Function TipoDadosSerie() As Boolean
        Dim dtm As DataTable
        Dim sSql As String = String.Empty

        Try
            sSql = "Select  DATA_TYPE As TipoDado,coalesce(Character_Maximum_length,0) As Tamanho,Column_Name"
            sSql += " From INFORMATION_SCHEMA.COLUMNS "
            sSql += " Where TABLE_NAME = 'isi_CF_SEPA' and Column_Name='Serie' "
            Dim objConsulta As New Geral.AcessoDados
            objConsulta.ConectionString = Variaveis.mySession.ConnectionString.ToString
            dtm = objConsulta.DataTable_Get(sSql)

            If dtm.Rows.Count = 0 Then
                Return True
            End If
            If dtm.Rows(0)("TipoDado") = "nvarchar" Then
                Return True
            End If
            Return False
        Catch ex As Exception
            dtm = Nothing
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Re-adds the primary key on the four key columns. It fails if a key already exists or if the
    ''' rows hold duplicate keys. It belongs after AlteraSerie_AlteraTipo.
    ''' </summary>
    Public Function AlteraSerie_AddChave() As Boolean
        Dim bOK As Boolean = False
        Dim sSql As String = String.Empty
        Dim lstSql As New List(Of String)

        sSql = "ALTER TABLE isi_CF_SEPA"
        sSql += " ADD Constraint PK_isi_CF_SEPA PRIMARY KEY ( "
        sSql += " TpDoc Asc, NumDoc Asc,Serie Asc, Ano Asc)"
        lstSql.Add(sSql)
        Dim objGrava As New Geral.AcessoDados
        objGrava.ConectionString = Variaveis.mySession.ConnectionString.ToString

        bOK = objGrava.ExecutaSqlEmTransacao(lstSql)
        objGrava = Nothing
        Return bOK
    End Function
    ''' <summary>
    ''' Drops the primary key, by the name given here, ahead of the type change. SQL Server does not
    ''' allow a column that belongs to a primary key to be altered.
    ''' </summary>
    Public Function AlteraSerie_DropChave() As Boolean
        Dim bOK As Boolean = False
        Dim sSql As String = String.Empty
        Dim lstSql As New List(Of String)

        sSql = " ALTER TABLE isi_CF_SEPA"
        sSql += " DROP Constraint PK_isi_CF_SEPA"
        lstSql.Add(sSql)
        Dim objGrava As New Geral.AcessoDados
        objGrava.ConectionString = Variaveis.mySession.ConnectionString.ToString

        bOK = objGrava.ExecutaSqlEmTransacao(lstSql)
        objGrava = Nothing
        Return bOK
    End Function
    ''' <summary>
    ''' Changes Serie to nvarchar(10) NOT NULL, the type CriaTabela uses. The statement fails if
    ''' existing Serie values cannot be converted to that type.
    ''' </summary>
    Public Function AlteraSerie_AlteraTipo() As Boolean
        Dim bOK As Boolean = False
        Dim sSql As String = String.Empty
        Dim lstSql As New List(Of String)

        sSql = " ALTER TABLE  isi_CF_SEPA ALTER COLUMN"
        sSql += " Serie nvarchar(10) Not NULL"
        lstSql.Add(sSql)

        Dim objGrava As New Geral.AcessoDados
        objGrava.ConectionString = Variaveis.mySession.ConnectionString.ToString

        bOK = objGrava.ExecutaSqlEmTransacao(lstSql)
        objGrava = Nothing
        Return bOK
    End Function
    ''' <summary>
    ''' For example, the input A'B becomes A''B, which the server reads back as A'B inside a quoted
    ''' literal.
    ''' </summary>
    Private Function TextoSQL(sValor As String) As String
        'Duplica as plicas para o valor ficar dentro do literal SQL
        Return Replace(sValor, "'", "''")
    End Function
End Class
