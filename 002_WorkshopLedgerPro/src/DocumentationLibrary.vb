Imports System.IO

''' <summary>
''' Discovery service for the bundled end-user PDF documentation.
''' Resolves every known guide to its full on-disk path under the
''' <c>Docs</c> folder.
''' </summary>
Public NotInheritable Class DocumentationLibrary

    ''' <summary>One shippable guide: a display title paired with its file name.</summary>
    Public NotInheritable Class DocumentEntry
        ''' <summary>
        ''' Both fields are read-only and set once in the constructor, so an entry cannot change
        ''' after the catalogue is built.
        ''' </summary>
        Public ReadOnly Title As String
        Public ReadOnly FileName As String
        Public Sub New(title As String, fileName As String)
            Me.Title = title
            Me.FileName = fileName
        End Sub
    End Class

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The canonical catalogue of shippable guides, in display order.
    ''' </summary>
    Public Shared Function Documents() As List(Of DocumentEntry)
        ' A new list is built on every call, so a caller may sort or trim it without affecting
        ' later calls. The order written here is the display order.
        Return New List(Of DocumentEntry) From {
            New DocumentEntry("Quick Start Guide", "WLP_QuickStart_Guide.pdf"),
            New DocumentEntry("User Guide", "WLP_User_Guide.pdf"),
            New DocumentEntry("Training Manual", "WLP_Training_Manual.pdf"),
            New DocumentEntry("Installation Guide", "WLP_Installation_Guide.pdf"),
            New DocumentEntry("Release Notes", "WLP_Release_Notes.pdf")
        }
    End Function

    ''' <summary>
    ''' Full path to <paramref name="entry"/> in <paramref name="baseFolder"/>
    ''' (default <see cref="AppPaths.DocsFolder"/>). The caller is responsible
    ''' for checking the file exists before use.
    ''' </summary>
    Public Shared Function PathFor(entry As DocumentEntry, Optional ByVal baseFolder As String = Nothing) As String
        ' A Nothing, empty or whitespace baseFolder falls back to AppPaths.DocsFolder. Only
        ' the entry's FileName is used, and nothing here checks that the file exists.
        Return Path.Combine(If(String.IsNullOrWhiteSpace(baseFolder), AppPaths.DocsFolder, baseFolder), entry.FileName)
    End Function
End Class
