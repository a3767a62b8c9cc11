Partial Class frmJobs
    Inherits ThemedForm

    Private _cboStatus As ComboBox
    Private _chkToday As CheckBox
    Private _grid As DataGridView
End Class
