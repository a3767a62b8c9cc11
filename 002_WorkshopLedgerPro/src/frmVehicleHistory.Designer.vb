Partial Class frmVehicleHistory
    Inherits ThemedForm

    Private _grid As DataGridView
    Private _lblHeader As Label
    Private _lblInfo As Label
    Private _btnPrint As Button
    Private _btnWhatsApp As Button
    Private _btnEmail As Button

End Class
