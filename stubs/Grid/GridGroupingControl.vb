' Stand-in for Syncfusion's GridGroupingControl, which needs a paid licence key: a Windows Forms
' DataGridView that shows the bound DataTable, with only the members that drameLor's form uses.

Namespace Syncfusion.Windows.Forms
    Public Enum GridVisualStyles
        SystemTheme = 0
    End Enum
End Namespace

Namespace Syncfusion.Grouping
    Public Enum EngineOptimizations
        None = 0
    End Enum

    ''' <summary>
    ''' A row as the grid shows it.
    ''' </summary>
    Public Class Record
        Private ReadOnly oLinha As DataGridViewRow

        Friend Sub New(oLinha As DataGridViewRow)
            Me.oLinha = oLinha
        End Sub

        Public Function GetValue(sColuna As String) As Object
            Return oLinha.Cells(sColuna).Value
        End Function
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Grid
    Public Enum GridShowCurrentCellBorder
        AlwaysVisible
        GrayWhenLostFocus
    End Enum

    <Flags>
    Public Enum GridSelectionFlags
        None = 0
        Row = 1
        AlphaBlend = 2
    End Enum

    ' The values are the factors of DataGridViewContentAlignment: its value is vertical times
    ' horizontal.
    Public Enum GridHorizontalAlignment
        Left = 1
        Center = 2
        Right = 4
    End Enum

    Public Enum GridVerticalAlignment
        Top = 1
        Middle = 16
        Bottom = 256
    End Enum

    Public NotInheritable Class GridCellTypeName
        Public Const CheckBox As String = "CheckBox"
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Grid.Grouping
    Public Enum GridListBoxSelectionColorOptions
        None = 0
    End Enum

    Public Class GridGroupingControl
        Inherits DataGridView

        ''' <summary>
        ''' These seven are only stored and nothing in the stub reads them, whereas in Syncfusion's
        ''' control options such as GridVisualStyles and EnableAutoSize change the grid's look or
        ''' sizing.
        ''' </summary>
        Public Property AlphaBlendSelectionColor As Color
        Public Property ShowCurrentCellBorderBehavior As GridShowCurrentCellBorder
        Public Property UseRightToLeftCompatibleTextBox As Boolean
        Public Property VersionInfo As String
        Public Property GridVisualStyles As Syncfusion.Windows.Forms.GridVisualStyles
        Public Property EnableAutoSize As Boolean
        Public Property AllowedOptimizations As Syncfusion.Grouping.EngineOptimizations
        Public ReadOnly Property Table As GridTable
        Public ReadOnly Property TableOptions As GridTableOptions
        Public ReadOnly Property TableModel As New GridTableModel
        Public ReadOnly Property TableDescriptor As GridTableDescriptor
        Public ReadOnly Property TopLevelGroupOptions As New GridGroupOptions
        Public ReadOnly Property GridGroupDropArea As New GridGroupDropArea

        Public Sub New()
            Table = New GridTable(Me)
            TableOptions = New GridTableOptions(Me)
            TableDescriptor = New GridTableDescriptor(Me)
        End Sub

        ' A tick counts as soon as it is made, without leaving the cell first.
        Protected Overrides Sub OnCellContentClick(e As DataGridViewCellEventArgs)
            MyBase.OnCellContentClick(e)
            If IsCurrentCellInEditMode Then EndEdit()
        End Sub

        Protected Overrides Sub OnColumnAdded(e As DataGridViewColumnEventArgs)
            MyBase.OnColumnAdded(e)
            ' The option is read only when each column is added, so setting AllowSortColumns to
            ' False after the grid is bound leaves its columns sortable; in Syncfusion's control
            ' the option applies whenever it is set.
            If Not TableOptions.AllowSortColumns Then e.Column.SortMode = DataGridViewColumnSortMode.NotSortable
        End Sub
    End Class

    Public Class GridTable
        Private ReadOnly oGrelha As GridGroupingControl

        Friend Sub New(oGrelha As GridGroupingControl)
            Me.oGrelha = oGrelha
        End Sub

        Public Property DefaultRecordRowHeight As Integer
            Get
                Return oGrelha.RowTemplate.Height
            End Get
            Set(value As Integer)
                oGrelha.RowTemplate.Height = value
            End Set
        End Property

        Public ReadOnly Property Records As List(Of Syncfusion.Grouping.Record)
            Get
                Return (From oLinha As DataGridViewRow In oGrelha.Rows Where Not oLinha.IsNewRow Select New Syncfusion.Grouping.Record(oLinha)).ToList
            End Get
        End Property
    End Class

    Public Class GridTableOptions
        Private ReadOnly oGrelha As GridGroupingControl
        Private eSelecao As GridSelectionFlags

        Friend Sub New(oGrelha As GridGroupingControl)
            Me.oGrelha = oGrelha
        End Sub

        Public Property AllowSortColumns As Boolean = True
        Public Property ListBoxSelectionColorOptions As GridListBoxSelectionColorOptions

        Public Property AllowSelection As GridSelectionFlags
            Get
                Return eSelecao
            End Get
            Set(value As GridSelectionFlags)
                eSelecao = value
                ' Only the Row flag acts here: None does not turn selection off, and clearing Row
                ' keeps full-row selection, while Syncfusion's control allows no selection with
                ' None.
                If value.HasFlag(GridSelectionFlags.Row) Then oGrelha.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            End Set
        End Property

        Public Property ListBoxSelectionMode As SelectionMode
            Get
                ' Only DataGridView.MultiSelect is kept, so MultiSimple reads back as
                ' MultiExtended and None as One; Syncfusion's control returns the mode as it was
                ' set.
                Return If(oGrelha.MultiSelect, SelectionMode.MultiExtended, SelectionMode.One)
            End Get
            Set(value As SelectionMode)
                oGrelha.MultiSelect = value = SelectionMode.MultiSimple OrElse value = SelectionMode.MultiExtended
            End Set
        End Property
    End Class

    Public Class GridTableModel
        Public ReadOnly Property Options As New GridModelOptions
    End Class

    Public Class GridModelOptions
        Public Property AlphaBlendSelectionColor As Color
    End Class

    Public Class GridGroupOptions
        ''' <summary>
        ''' ShowCaption here and Visible on the drop area are only stored, because the stub has no
        ''' caption row or drop area; Syncfusion's control shows or hides these by them.
        ''' </summary>
        Public Property ShowCaption As Boolean = True
    End Class

    Public Class GridGroupDropArea
        Public Property Visible As Boolean = True
    End Class

    Public Class GridTableDescriptor
        Private ReadOnly oGrelha As GridGroupingControl

        Friend Sub New(oGrelha As GridGroupingControl)
            Me.oGrelha = oGrelha
        End Sub

        Public ReadOnly Property Columns(sNome As String) As GridColumnDescriptor
            Get
                Return New GridColumnDescriptor(oGrelha.Columns(sNome))
            End Get
        End Property

        Public Property AllowEdit As Boolean
            Get
                Return Not oGrelha.ReadOnly
            End Get
            Set(value As Boolean)
                oGrelha.ReadOnly = Not value
            End Set
        End Property

        Public Property AllowNew As Boolean
            Get
                Return oGrelha.AllowUserToAddRows
            End Get
            Set(value As Boolean)
                oGrelha.AllowUserToAddRows = value
            End Set
        End Property

        Public Property AllowRemove As Boolean
            Get
                Return oGrelha.AllowUserToDeleteRows
            End Get
            Set(value As Boolean)
                oGrelha.AllowUserToDeleteRows = value
            End Set
        End Property
    End Class

    Public Class GridColumnDescriptor
        Private ReadOnly oColuna As DataGridViewColumn

        Friend Sub New(oColuna As DataGridViewColumn)
            Me.oColuna = oColuna
        End Sub

        Public ReadOnly Property Appearance As GridColumnAppearance
            Get
                Return New GridColumnAppearance With {.AnyRecordFieldCell = New GridStyleInfo(oColuna)}
            End Get
        End Property

        Public Property Width As Integer
            Get
                Return oColuna.Width
            End Get
            Set(value As Integer)
                oColuna.Width = value
            End Set
        End Property

        Public Property HeaderText As String
            Get
                Return oColuna.HeaderText
            End Get
            Set(value As String)
                oColuna.HeaderText = value
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return oColuna.ReadOnly
            End Get
            Set(value As Boolean)
                oColuna.ReadOnly = value
            End Set
        End Property
    End Class

    Public Class GridColumnAppearance
        Public Property AnyRecordFieldCell As GridStyleInfo
    End Class

    ''' <summary>
    ''' The style of a column's cells. A Boolean column already shows check boxes, so CellType and
    ''' ValueMember are only kept.
    ''' </summary>
    Public Class GridStyleInfo
        Private ReadOnly oColuna As DataGridViewColumn

        Friend Sub New(oColuna As DataGridViewColumn)
            Me.oColuna = oColuna
        End Sub

        Public Property CellType As String
        Public Property ValueMember As String

        ' Alignment = vertical factor (1, 16, 256) times horizontal factor (1, 2, 4); NotSet counts
        ' as MiddleLeft.
        Private ReadOnly Property Alinhamento As Integer
            Get
                Return If(oColuna.DefaultCellStyle.Alignment = DataGridViewContentAlignment.NotSet, DataGridViewContentAlignment.MiddleLeft, oColuna.DefaultCellStyle.Alignment)
            End Get
        End Property

        Public Property VerticalAlignment As GridVerticalAlignment
            Get
                Return If(Alinhamento >= 256, GridVerticalAlignment.Bottom, If(Alinhamento >= 16, GridVerticalAlignment.Middle, GridVerticalAlignment.Top))
            End Get
            Set(value As GridVerticalAlignment)
                oColuna.DefaultCellStyle.Alignment = CType(value * HorizontalAlignment, DataGridViewContentAlignment)
            End Set
        End Property

        Public Property HorizontalAlignment As GridHorizontalAlignment
            Get
                Return CType(Alinhamento \ VerticalAlignment, GridHorizontalAlignment)
            End Get
            Set(value As GridHorizontalAlignment)
                oColuna.DefaultCellStyle.Alignment = CType(VerticalAlignment * value, DataGridViewContentAlignment)
            End Set
        End Property
    End Class
End Namespace
