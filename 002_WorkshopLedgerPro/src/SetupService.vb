''' <summary>
''' Logic-only provisioning of a brand-new workshop database: it owns the
''' "seed schema + workshop profile + first admin" sequence,
''' driven directly against an IDbProvider.
''' </summary>
Public NotInheritable Class SetupService

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Provisions the database with an open <see cref="IDbProvider"/> (so the call
    ''' can run before the application's global SQLite provider is opened).
    '''
    ''' Steps:
    '''   1. <see cref="MigrationRunner.Run"/> seeds the schema.
    '''   2. The workshop profile is written.
    '''   3. The first administrator is created via <see cref="SecurityService"/>.
    ''' Returns the new admin's id.
    ''' </summary>
    Public Shared Function ProvisionDatabase(provider As IDbProvider, profile As WorkshopProfile, adminUsername As String, adminPassword As String, adminFullName As String, adminRole As String) As Long
        ' The schema runs first because the profile and user writes below need its tables in
        ' place.
        Dim runner As New MigrationRunner(provider, Nothing)
        runner.Run()

        Dim profiles As New WorkshopProfileRepository(provider)
        profiles.Save(profile)

        Dim security As New SecurityService(provider)
        ' Any exception from these steps propagates unchanged. Nothing here undoes the schema
        ' or the saved profile if user creation fails.
        Dim created = security.CreateUser(adminUsername, adminPassword, adminFullName, adminRole, False)
        ' This returns the id of the user just created. The provider is not closed here and
        ' stays with the caller.
        Return created.UserId
    End Function
End Class
