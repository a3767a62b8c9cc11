Partial Class frmJobSegmentEdit
    Inherits ThemedForm

    Private _txtTitle As TextBox
    Private _cboCategory As ComboBox
    Private _cboTechnician As ComboBox
    Private _txtDescription As TextBox
    Private _txtNotes As TextBox
    Private _lblError As Label

End Class
