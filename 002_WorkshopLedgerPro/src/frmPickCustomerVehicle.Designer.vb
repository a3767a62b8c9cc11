Option Strict On
Option Explicit On

Partial Class frmPickCustomerVehicle
    Inherits ThemedForm

    Private _txtSearch As TextBox
    Private _btnOk As Button
    Private _gridCustomers As DataGridView
    Private _gridVehicles As DataGridView
    Private _lblError As Label
End Class
