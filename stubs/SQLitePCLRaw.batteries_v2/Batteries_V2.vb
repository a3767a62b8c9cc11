' Stand-in for the Batteries_V2 class of SQLitePCLRaw's SQLCipher bundle, which no registry here
' serves. It loads the SQLCipher library built next to this assembly (libwlp_sqlcipher.so) and
' hands it to the served SQLitePCLRaw.provider.dynamic_cdecl. A missing library, or one that is
' not SQLCipher, fails loudly: the database never falls back to plain SQLite.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Global.SQLitePCL

   Public NotInheritable Class Batteries_V2

      Private Const LibraryFileName As String = "libwlp_sqlcipher.so"
      Private Shared ReadOnly InitLock As New Object()
      Private Shared _done As Boolean

      <DllImport("libdl.so.2")>
      Private Shared Function dlopen(fileName As String, flags As Integer) As IntPtr
      End Function

      <DllImport("libdl.so.2")>
      Private Shared Function dlsym(handle As IntPtr, symbol As String) As IntPtr
      End Function

      <DllImport("libdl.so.2")>
      Private Shared Function dlerror() As IntPtr
      End Function

      Private Sub New()
      End Sub

      ''' <summary>Loads SQLCipher and installs it as SQLitePCLRaw's provider, once.</summary>
      Public Shared Sub Init()
         SyncLock InitLock
            If _done Then Return
            Dim folder = Path.GetDirectoryName(GetType(Batteries_V2).Assembly.Location)
            Dim libPath = Path.Combine(folder, LibraryFileName)
            If Not File.Exists(libPath) Then
               Throw New DllNotFoundException("SQLCipher library not found: " & libPath)
            End If
            Dim handle = dlopen(libPath, 2) ' RTLD_NOW
            If handle = IntPtr.Zero Then
               Throw New DllNotFoundException("Cannot load " & libPath & ": " & Marshal.PtrToStringAnsi(dlerror()))
            End If
            If dlsym(handle, "sqlite3_key") = IntPtr.Zero Then
               Throw New DllNotFoundException(libPath & " is not SQLCipher (no sqlite3_key export).")
            End If
            SQLite3Provider_dynamic_cdecl.Setup("sqlcipher", New SymbolLookup(handle))
            raw.SetProvider(New SQLite3Provider_dynamic_cdecl())
            raw.FreezeProvider()
            _done = True
         End SyncLock
      End Sub

      Private NotInheritable Class SymbolLookup
         Implements IGetFunctionPointer

         Private ReadOnly _handle As IntPtr

         Public Sub New(handle As IntPtr)
            _handle = handle
         End Sub

         Public Function GetFunctionPointer(name As String) As IntPtr Implements IGetFunctionPointer.GetFunctionPointer
            Return dlsym(_handle, name)
         End Function
      End Class

   End Class

End Namespace
