Imports System.Globalization
Imports SyraFen.Core.Models

''' <summary>オッズ一覧の 1 行（TopMovers の結果）。</summary>
Friend NotInheritable Class OddsRow
    ''' <summary>
    ''' 0 or less is shown as "-" in the grid.
    ''' </summary>
    Public Property Popularity As Integer
    Public Property Combination As String = ""
    Public Property Odds As OddsValue
    ''' <summary>
    ''' Percent change; OddsGrid colors negative values with the accent color, positive ones red,
    ''' and shows zero as "-".
    ''' </summary>
    Public Property PrevPct As Double
    Public Property FiveMinPct As Double
    Public Property StartPct As Double
    Public Property TopPct As Double
    ''' <summary>
    ''' Greater than 0 marks one of the top fallers; the grid shows it as "★n" followed by TopPct.
    ''' </summary>
    Public Property TopRank As Integer
End Class

''' <summary>
''' 選んだ券種の全組番のオッズ（人気順）と、前回・5分前・監視開始からの変化率、下落TOPの印。
''' 行を入れ替えても選んでいた組番は選んだままにする。
''' </summary>
Friend NotInheritable Class OddsGrid
    Inherits DataGridView

    ''' <summary>
    ''' These indices must follow the order of the column list in the constructor.
    ''' </summary>
    Private Const ColPop As Integer = 0, ColCombo As Integer = 1, ColOdds As Integer = 2
    Private Const ColPrev As Integer = 3, ColFive As Integer = 4, ColStart As Integer = 5, ColTop As Integer = 6

    Public Sub New()
        Theme.StyleGrid(Me)
        MultiSelect = True
        AllowUserToResizeRows = False
        RowTemplate.Height = 26
        For Each c As (Header As String, Width As Integer) In {("人気", 54), ("組番", 110), ("オッズ", 96), ("前回比", 80), ("5分前比", 80), ("開始比", 80), ("下落TOP", 80)}
            Dim col As New DataGridViewTextBoxColumn With {.HeaderText = c.Header, .Width = c.Width, .SortMode = DataGridViewColumnSortMode.NotSortable}
            col.DefaultCellStyle.Alignment = If(c.Header = "組番", DataGridViewContentAlignment.MiddleLeft, DataGridViewContentAlignment.MiddleRight)
            Columns.Add(col)
        Next
        Columns(ColOdds).DefaultCellStyle.Font = Theme.MonoFontBold
        ' The last column takes whatever width the fixed columns leave.
        Columns(ColTop).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    ''' <summary>下落TOPの件数を見出しに出す。</summary>
    Public Sub SetTopCount(n As Integer)
        Columns(ColTop).HeaderText = $"下落TOP{n}"
    End Sub

    Public Sub SetRows(rows As IReadOnlyList(Of OddsRow))
        ' Selection and scroll position are taken before Rows.Clear wipes them; selection is
        ' matched back by combination, not row index, because the order may change.
        Dim keep As New HashSet(Of String)(SelectedCombinations())
        Dim first = FirstDisplayedScrollingRowIndex
        SuspendLayout()
        Me.Rows.Clear()
        For Each r In rows
            Dim i = Me.Rows.Add(If(r.Popularity > 0, r.Popularity.ToString(CultureInfo.InvariantCulture), "-"), r.Combination, r.Odds.ToString(),
                                Pct(r.PrevPct), Pct(r.FiveMinPct), Pct(r.StartPct), If(r.TopRank > 0, $"★{r.TopRank}  {Pct(r.TopPct)}", ""))
            Dim row = Me.Rows(i)
            row.Tag = r
            For Each c In {ColPrev, ColFive, ColStart}
                Dim v = CDbl(If(c = ColPrev, r.PrevPct, If(c = ColFive, r.FiveMinPct, r.StartPct)))
                row.Cells(c).Style.ForeColor = If(v < 0, Theme.AccentColor, If(v > 0, Theme.RedColor, Theme.DimColor))
            Next
            If r.TopRank > 0 Then row.Cells(ColTop).Style.ForeColor = Theme.AmberColor
            ' Rows whose combination was selected before are selected again; a combination that
            ' vanished simply loses its selection.
            row.Selected = keep.Contains(r.Combination)
        Next
        ' With nothing selected before, any selection the grid made while rows were added is
        ' removed.
        If keep.Count = 0 Then ClearSelection()
        ' The old top row is restored only if that index still exists in the new list.
        If first >= 0 AndAlso first < RowCount Then FirstDisplayedScrollingRowIndex = first
        ResumeLayout()
    End Sub

    Private Shared Function Pct(v As Double) As String
        ' Zero shows "-" rather than "+0.0%"; other values keep one signed decimal, e.g. 3.456 →
        ' "+3.5%", -12.04 → "-12.0%", while 0.04 still shows "+0.0%".
        If v = 0 Then Return "-"
        Return v.ToString("+0.0;-0.0", CultureInfo.InvariantCulture) & "%"
    End Function

    ''' <summary>選んでいる行の組番（一覧の順）。</summary>
    Public Function SelectedCombinations() As IReadOnlyList(Of String)
        ' Rows without an OddsRow tag are ignored; the order follows the grid, not the order of
        ' selecting.
        Return Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Selected AndAlso TypeOf r.Tag Is OddsRow).
            Select(Function(r) CType(r.Tag, OddsRow).Combination).ToList()
    End Function

    Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
        MyBase.OnCellPainting(e)
        ' Header cells (row index -1) and every other column keep normal painting.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> ColCombo Then Return
        e.PaintBackground(e.CellBounds, True)
        Theme.DrawCombination(e.Graphics, CStr(e.Value), e.CellBounds, Theme.UiFontBold)
        ' Handled stops the grid from drawing the text again over the chips.
        e.Handled = True
    End Sub

End Class
