' Stand-in for Syncfusion.XlsIO, which needs a paid licence key: keeps the cells that drameLor's
' form writes and hands them to NPOI on SaveAs, in the format of the version that the application
' had when the workbook was created (BIFF for Excel97to2003), whatever the file name says. Only the
' members that the form uses.
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel

Namespace Syncfusion.XlsIO
    Public Enum ExcelVersion
        Excel97to2003
        Excel2007
    End Enum

    Public Interface IApplication
        Property DefaultVersion As ExcelVersion
        ReadOnly Property Workbooks As IWorkbooks
    End Interface

    Public Interface IWorkbooks
        Function Create(nFolhas As Integer) As IWorkbook
    End Interface

    Public Interface IWorkbook
        ReadOnly Property Worksheets As IWorksheets
        Sub SaveAs(sFicheiro As String)
        Sub Close()
    End Interface

    Public Interface IWorksheets
        Default ReadOnly Property Item(nIndice As Integer) As IWorksheet
    End Interface

    Public Interface IWorksheet
        Property Name As String
        Sub ImportDataTable(oTabela As DataTable, bCabecalhos As Boolean, nLinha As Integer, nColuna As Integer)
        ReadOnly Property Range(sEndereco As String) As IRange
    End Interface

    Public Interface IRange
        Property NumberFormat As String
        Property Value As String
    End Interface

    Public Class ExcelEngine
        Implements IDisposable

        Public ReadOnly Property Excel As IApplication = New Aplicacao

        ''' <summary>
        ''' Dispose does nothing here, whereas disposing Syncfusion's ExcelEngine releases its
        ''' resources; the stub's cells stay in each Livro until Close clears its sheets.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Class Aplicacao
        Implements IApplication, IWorkbooks

        Public Property DefaultVersion As ExcelVersion Implements IApplication.DefaultVersion

        Public ReadOnly Property Workbooks As IWorkbooks Implements IApplication.Workbooks
            Get
                Return Me
            End Get
        End Property

        Public Function Create(nFolhas As Integer) As IWorkbook Implements IWorkbooks.Create
            Return New Livro(nFolhas) With {.Versao = DefaultVersion}
        End Function
    End Class

    Friend Class Livro
        Implements IWorkbook, IWorksheets

        Private ReadOnly lstFolhas As New List(Of Folha)
        Friend Versao As ExcelVersion

        Public Sub New(nFolhas As Integer)
            For nFolha As Integer = 1 To nFolhas
                lstFolhas.Add(New Folha With {.Name = "Sheet" & nFolha})
            Next
        End Sub

        Public ReadOnly Property Worksheets As IWorksheets Implements IWorkbook.Worksheets
            Get
                Return Me
            End Get
        End Property

        Default Public ReadOnly Property Item(nIndice As Integer) As IWorksheet Implements IWorksheets.Item
            Get
                Return lstFolhas(nIndice)
            End Get
        End Property

        Public Sub SaveAs(sFicheiro As String) Implements IWorkbook.SaveAs
            Dim oLivro As NPOI.SS.UserModel.IWorkbook
            If Versao <> ExcelVersion.Excel97to2003 Then
                oLivro = New XSSFWorkbook
            Else
                oLivro = New HSSFWorkbook
            End If
            Dim oEstilos As New Dictionary(Of String, NPOI.SS.UserModel.ICellStyle)
            For Each oFolha As Folha In lstFolhas
                Dim oSheet As NPOI.SS.UserModel.ISheet = oLivro.CreateSheet(oFolha.Name)
                For Each oCelula In oFolha.Celulas
                    Dim oLinha As NPOI.SS.UserModel.IRow = If(oSheet.GetRow(oCelula.Key.Linha - 1), oSheet.CreateRow(oCelula.Key.Linha - 1))
                    Dim oCell As NPOI.SS.UserModel.ICell = oLinha.CreateCell(oCelula.Key.Coluna - 1)
                    Dim oValor As Object = oCelula.Value.Valor
                    If TypeOf oValor Is DateTime Then
                        oCell.SetCellValue(CDate(oValor))
                    ElseIf oValor IsNot Nothing AndAlso Not IsDBNull(oValor) Then
                        Dim eTipo As TypeCode = Type.GetTypeCode(oValor.GetType)
                        If eTipo >= TypeCode.SByte AndAlso eTipo <= TypeCode.Decimal Then
                            oCell.SetCellValue(CDbl(oValor))
                        Else
                            oCell.SetCellValue(oValor.ToString)
                        End If
                    End If
                    Dim sFormato As String = oCelula.Value.Formato
                    If sFormato IsNot Nothing Then
                        If Not oEstilos.ContainsKey(sFormato) Then
                            oEstilos(sFormato) = oLivro.CreateCellStyle
                            oEstilos(sFormato).DataFormat = oLivro.CreateDataFormat.GetFormat(sFormato)
                        End If
                        oCell.CellStyle = oEstilos(sFormato)
                    End If
                Next
            Next
            Using oFicheiro As New FileStream(sFicheiro, FileMode.Create)
                oLivro.Write(oFicheiro)
            End Using
        End Sub

        Public Sub Close() Implements IWorkbook.Close
            lstFolhas.Clear()
        End Sub
    End Class

    Friend Class Celula
        Public Valor As Object
        Public Formato As String
    End Class

    Friend Class Folha
        Implements IWorksheet

        Public ReadOnly Celulas As New SortedDictionary(Of (Linha As Integer, Coluna As Integer), Celula)

        Public Property Name As String Implements IWorksheet.Name

        Public Function Celula(nLinha As Integer, nColuna As Integer) As Celula
            If Not Celulas.ContainsKey((nLinha, nColuna)) Then Celulas((nLinha, nColuna)) = New Celula
            Return Celulas((nLinha, nColuna))
        End Function

        ''' <summary>
        ''' The column names in row nLinha when bCabecalhos, then a row per record.
        ''' </summary>
        Public Sub ImportDataTable(oTabela As DataTable, bCabecalhos As Boolean, nLinha As Integer, nColuna As Integer) Implements IWorksheet.ImportDataTable
            If bCabecalhos Then
                For nCol As Integer = 0 To oTabela.Columns.Count - 1
                    Celula(nLinha, nColuna + nCol).Valor = oTabela.Columns(nCol).ColumnName
                Next
                nLinha += 1
            End If
            For Each oRegisto As DataRow In oTabela.Rows
                For nCol As Integer = 0 To oTabela.Columns.Count - 1
                    Celula(nLinha, nColuna + nCol).Valor = oRegisto(nCol)
                Next
                nLinha += 1
            Next
        End Sub

        Public ReadOnly Property Range(sEndereco As String) As IRange Implements IWorksheet.Range
            Get
                Return New Intervalo(Me, sEndereco)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A block of cells named as "E2:E4"; what is set applies to each of its cells.
    ''' </summary>
    Friend Class Intervalo
        Implements IRange

        Private ReadOnly lstCelulas As New List(Of Celula)

        Public Sub New(oFolha As Folha, sEndereco As String)
            Dim sPartes() As String = sEndereco.ToUpperInvariant.Split(":"c)
            Dim nInicio() As Integer = Posicao(sPartes(0))
            Dim nFim() As Integer = Posicao(sPartes(sPartes.Length - 1))
            For nLinha As Integer = nInicio(0) To nFim(0)
                For nColuna As Integer = nInicio(1) To nFim(1)
                    lstCelulas.Add(oFolha.Celula(nLinha, nColuna))
                Next
            Next
        End Sub

        ' "K12" gives {12, 11}.
        Private Shared Function Posicao(sCelula As String) As Integer()
            Dim nColuna As Integer = 0
            Dim nPos As Integer = 0
            Do While Char.IsLetter(sCelula(nPos))
                nColuna = nColuna * 26 + AscW(sCelula(nPos)) - AscW("A"c) + 1
                nPos += 1
            Loop
            Return {CInt(sCelula.Substring(nPos)), nColuna}
        End Function

        Public Property NumberFormat As String Implements IRange.NumberFormat
            Get
                Return lstCelulas(0).Formato
            End Get
            Set(value As String)
                lstCelulas.ForEach(Sub(oCelula) oCelula.Formato = value)
            End Set
        End Property

        Public Property Value As String Implements IRange.Value
            Get
                Return Convert.ToString(lstCelulas(0).Valor)
            End Get
            Set(value As String)
                lstCelulas.ForEach(Sub(oCelula) oCelula.Valor = value)
            End Set
        End Property
    End Class
End Namespace
