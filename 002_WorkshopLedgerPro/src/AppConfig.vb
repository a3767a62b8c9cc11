Public Class AppConfig
    ''' <summary>
    ''' Compared case-insensitively with "SqlServer" by the provider factory; any other value,
    ''' including this default, selects the encrypted SQLite database.
    ''' </summary>
    Public Property DatabaseProvider As String = "SQLite"
    ''' <summary>
    ''' When empty, the factory falls back to the default SQLite path.
    ''' </summary>
    Public Property SQLiteDatabasePath As String = ""
    Public Property SqlServerHost As String = ""
    Public Property SqlServerDatabaseName As String = ""
    ''' <summary>
    ''' Only "Sql" in any case switches to a SQL login with the user and decrypted password below;
    ''' every other value uses integrated Windows security.
    ''' </summary>
    Public Property SqlServerAuthMode As String = "Windows"
    Public Property SqlServerUser As String = ""
    ''' <summary>
    ''' Unprotected only when the auth mode is "Sql".
    ''' </summary>
    Public Property SqlServerEncryptedPassword As String = ""
    Public Property BackupFolder As String = ""
    Public Property BackupReminderDays As Integer = 3
    Public Property LastBackupAt As String = ""
    Public Property DefaultPrinter As String = ""
    Public Property ReceiptPrinter As String = ""
    Public Property ReceiptWidthMm As Integer = 80
    Public Property SmtpHost As String = ""
    Public Property SmtpPort As Integer = 587
    Public Property SmtpUseSsl As Boolean = True
    Public Property SmtpFromAddress As String = ""
    Public Property SmtpUsername As String = ""
    Public Property SmtpEncryptedPassword As String = ""
    Public Property WindowStates As New Dictionary(Of String, String)
    Public Property VatEnabled As Boolean = False

    ' Shop id; 0 until it is set.
    Public Property WorkshopId As Long = 0

    ' Edition name; a fresh install reads as "Trial".
    Public Property Edition As String = "Trial"

    ' Whether the first-run setup has been completed.
    Public Property FirstRunComplete As Boolean = False
End Class
