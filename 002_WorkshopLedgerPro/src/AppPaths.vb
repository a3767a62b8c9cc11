Imports System.IO

''' <summary>
''' Defines the folder structure under C:\ProgramData\WorkshopLedgerPro.
''' The properties are pure path math. Call AppPaths.EnsureAllFolders at startup to create the folders.
''' </summary>
Public NotInheritable Class AppPaths

   ' Private constructor to prevent instantiation; all members are shared.
   Private Sub New()
   End Sub

   ''' <summary>
   ''' Every property is recomputed on each read from the machine-wide common application data
   ''' folder. Nothing is cached, and every data folder below derives from this one value.
   ''' </summary>
   Public Shared ReadOnly Property Root As String
      Get
         Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WorkshopLedgerPro")
      End Get
   End Property

   Public Shared ReadOnly Property ConfigFolder As String
      Get
         Return Path.Combine(Root, "Config")
      End Get
   End Property

   ''' <summary>
   ''' The config file sits inside ConfigFolder, which EnsureAllFolders creates; the file itself is
   ''' never created by this class.
   ''' </summary>
   Public Shared ReadOnly Property ConfigFile As String
      Get
         Return Path.Combine(ConfigFolder, "WorkshopLedgerPro.config")
      End Get
   End Property

   ''' <summary>
   ''' This is the database location used when the configuration gives no SQLite path. It sits
   ''' directly in Root rather than in a subfolder.
   ''' </summary>
   Public Shared ReadOnly Property DefaultSqlitePath As String
      Get
         Return Path.Combine(Root, "WorkshopLedger.db")
      End Get
   End Property

   Public Shared ReadOnly Property BackupsFolder As String
      Get
         Return Path.Combine(Root, "Backups")
      End Get
   End Property

   Public Shared ReadOnly Property PreMigrationBackupsFolder As String
      Get
         Return Path.Combine(BackupsFolder, "PreMigration")
      End Get
   End Property

   ''' <summary> Backups taken by the SQLCipher encryption-at-rest upgrade (ENC-1/ENC-2), before
   ''' any plaintext database is encrypted in place. </summary>
   Public Shared ReadOnly Property PreEncryptionBackupsFolder As String
      Get
         Return Path.Combine(BackupsFolder, "PreEncryption")
      End Get
   End Property

   Public Shared ReadOnly Property PhotosFolder As String
      Get
         Return Path.Combine(Root, "Photos")
      End Get
   End Property

   Public Shared ReadOnly Property ReportsFolder As String
      Get
         Return Path.Combine(Root, "Reports")
      End Get
   End Property

   Public Shared ReadOnly Property LogsFolder As String
      Get
         Return Path.Combine(Root, "Logs")
      End Get
   End Property

   Public Shared ReadOnly Property ExportsFolder As String
      Get
         Return Path.Combine(Root, "Exports")
      End Get
   End Property

   ''' <summary>
   ''' This path is resolved against the application's own base directory rather than Root, and it
   ''' is absent from EnsureAllFolders, so this class never creates it.
   ''' </summary>
   Public Shared ReadOnly Property DocsFolder As String
      Get
         Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Docs")
      End Get
   End Property

   Public Shared Sub EnsureAllFolders()
      ' Parents are listed before their children, and Directory.CreateDirectory also creates any
      ' missing parents. Existing folders are skipped, so the call can be repeated at every start.
      For Each d In {Root, ConfigFolder, BackupsFolder, PreMigrationBackupsFolder, PreEncryptionBackupsFolder, PhotosFolder, ReportsFolder, LogsFolder, ExportsFolder}
         If Not Directory.Exists(d) Then Directory.CreateDirectory(d)
      Next
   End Sub

   ''' <summary>
   ''' Returns the path to today's Reports subfolder, creating it if needed. This ensures all
   ''' of today's reports live in a single folder, while historical reports stay dated.
   ''' </summary>
   Public Shared Function ReportsFolderForToday() As String
      ' Local time and the invariant culture give a zero-padded year-month-day name that sorts
      ' chronologically whatever the user's locale. A report made just after local midnight lands
      ' in the next day's folder.
      Dim p = Path.Combine(ReportsFolder, DateTime.Now.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
      If Not Directory.Exists(p) Then Directory.CreateDirectory(p)
      Return p
   End Function

End Class
