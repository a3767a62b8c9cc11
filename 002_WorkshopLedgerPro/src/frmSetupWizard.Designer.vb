Partial Class frmSetupWizard
    Inherits ThemedForm

    ' --- UI ---
    Private _host As Panel
    Private _lblHeader As Label
    Private _lblError As Label
    Private _btnBack As Button
    Private _btnNext As Button
    Private _btnFinish As Button

    ' Step 1 - setup mode + database location
    Private _rdoSqlite As RadioButton
    Private _rdoSqlServer As RadioButton
    Private _txtSqlitePath As TextBox
    Private _txtSqlHost As TextBox
    Private _txtSqlDb As TextBox

    ' Step 2 - workshop profile
    Private _txtWorkshopName As TextBox
    Private _txtWorkshopPhone As TextBox
    Private _txtWorkshopAddress As TextBox

    ' Step 3 - administrator account
    Private _txtAdminUser As TextBox
    Private _txtAdminFullName As TextBox
    Private _txtAdminPass As TextBox
    Private _txtAdminConfirm As TextBox

    ' Step 4 - backups
    Private _txtBackupFolder As TextBox
    Private _btnBrowseBackup As Button

    ' Step 5 - tax & printing
    Private _chkVat As CheckBox
    Private _txtVatRate As TextBox
    Private _cboPrinter As ComboBox
    Private _rdoRcpt58 As RadioButton
    Private _rdoRcpt80 As RadioButton

    ' Step 6 - Recovery Key (encryption-at-rest boot disclosure)
    Private _lblRecoveryCode As TextBox
    Private _chkRecoveryStored As CheckBox
    Private _lblRecoveryHint As Label

    ' Step 7 - finish
    Private _chkSampleData As CheckBox

End Class
