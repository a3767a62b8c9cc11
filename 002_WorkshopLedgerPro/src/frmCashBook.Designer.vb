Partial Class frmCashBook

    Private _dtFrom As DateTimePicker
    Private _dtTo As DateTimePicker
    Private _grid As DataGridView
    Private _btnIncome As Button
    Private _btnExpense As Button
    Private _btnCategories As Button
    Private _btnVoidRow As Button
    Private _btnOpenInvoice As Button
    Private _btnRefresh As Button
    Private _lblDrawer As Label
    Private _lblMethods As Label
    Private _lblInfo As Label

End Class
