Public Interface IMigration
    ''' <summary>
    ''' Version identifies the step; Apply runs it through the provider.
    ''' </summary>
    ReadOnly Property Version As Integer
    ReadOnly Property Description As String
    Sub Apply(provider As IDbProvider)
End Interface
