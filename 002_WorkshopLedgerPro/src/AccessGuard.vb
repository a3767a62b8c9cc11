Namespace Licensing

    ''' <summary>
    ''' The one access question the forms ask: may this session use a permission key? It joins the
    ''' licence's feature gate and the role's permission grid. A key that belongs to a licensed
    ''' feature needs that feature first and then the role's grant; any other key is the role's
    ''' alone.
    ''' </summary>
    Public Class AccessGuard

        ''' <summary>
        ''' Permission keys that belong to a licensed feature, with the feature code each needs; a
        ''' key not listed here is licence-unrestricted. Keys compare without regard to case, as
        ''' PermissionChecker does.
        ''' </summary>
        Private Shared ReadOnly _featureOf As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Reports.Financial.View", "REPORTS_FINANCIAL"},
            {"Reports.Wip", "JOB_COSTING_WIP"},
            {"JobCosting.View", "JOB_COSTING_WIP"},
            {"JobCosting.WriteOff", "JOB_COSTING_WIP"},
            {"Expenses.View", "EXPENSES_TRACKING"},
            {"Expenses.Record", "EXPENSES_TRACKING"},
            {"Expenses.Void", "EXPENSES_TRACKING"},
            {"Inventory.Issue", "STOCK_ISSUE_TO_JOB"}
        }

        ''' <summary>
        ''' May be Nothing, or a gate with no licence context; either way every feature is off.
        ''' </summary>
        Private ReadOnly _gate As Syrara.Licensing.FeatureGate
        ''' <summary>
        ''' Nothing grants no key at all.
        ''' </summary>
        Private ReadOnly _permissions As PermissionChecker
        Private ReadOnly _roleName As String

        Public Sub New(gate As Syrara.Licensing.FeatureGate, permissions As PermissionChecker, roleName As String)
            _gate = gate
            _permissions = permissions
            _roleName = roleName
        End Sub

        ''' <summary>
        ''' True when the licence carries the key's feature, if it has one, and the role is allowed
        ''' the key. For example, with REPORTS_FINANCIAL off, "Reports.Financial.View" is refused
        ''' even to an Owner, while "Dashboard.View" depends on the role alone.
        ''' </summary>
        Public Function CanAccess(permissionKey As String) As Boolean
            If String.IsNullOrEmpty(permissionKey) Then Return False
            ' A licensed key is refused outright when its feature is off, before the role is asked.
            Dim feature As String = Nothing
            If _featureOf.TryGetValue(permissionKey, feature) Then
                If _gate Is Nothing OrElse Not _gate.IsFeatureEnabled(feature) Then Return False
            End If
            Return _permissions IsNot Nothing AndAlso _permissions.IsAllowed(_roleName, permissionKey)
        End Function

    End Class

End Namespace
