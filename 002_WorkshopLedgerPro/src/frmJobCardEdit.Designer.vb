Imports System.Windows.Forms

Partial Public Class frmJobCardEdit

    Private _btnEstimate As Button
    Private _btnParts As Button
    Private _btnExpense As Button
    Private _btnInvoice As Button
    Private ReadOnly _invoiceTip As New ToolTip()
    Private _lblHeader As Label
    Private _txtComplaint As TextBox
    Private _txtDiagnosis As TextBox
    Private _cboPriority As ComboBox
    Private _cboCategory As ComboBox
    Private _txtOdometer As TextBox
    Private _cboFuel As ComboBox
    Private _cboTechnician As ComboBox
    Private _flowStatus As FlowLayoutPanel
    Private _gridSegments As DataGridView
    Private _btnSegComplete As Button
    Private _btnSegCancel As Button
    Private _btnSegReassign As Button
    Private _lvPhotos As ListView
    Private _photoImages As ImageList
    Private _lblError As Label
    Private _btnPrimary As Button
    Private _btnPrint As Button

End Class
