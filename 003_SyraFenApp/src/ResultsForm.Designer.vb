Partial Class ResultsForm
    Inherits Form

    Private ReadOnly _datePicker As New DateTimePicker()
    Private ReadOnly _status As New Label()
    Private ReadOnly _venueStrip As New FlowLayoutPanel()
    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _summary As New Label()
    Private ReadOnly _uiTimer As New Timer() With {.Interval = 1000}
End Class
