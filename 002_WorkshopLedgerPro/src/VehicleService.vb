Option Strict On
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.Data

''' <summary>
''' Result of the duplicate-plate guard -- the record that already holds the
''' plate and the person currently attached to it. Surfaced to the form so it
''' can offer the relevant workflow instead of naming a raw vehicle id.
''' </summary>
Public NotInheritable Class PlateClash
    ''' <summary>
    ''' Existing is the full vehicle record re-read through the repository, so the form can open
    ''' or transfer it directly.
    ''' </summary>
    Public Property Existing As Vehicle
    ''' <summary>
    ''' ExistingOwnerId is copied from Existing.CustomerId even when the customer row cannot be
    ''' loaded, so it can be set while the name shows the fallback text.
    ''' </summary>
    Public Property ExistingOwnerId As Long
    Public Property ExistingOwnerName As String
End Class

Public Class VehicleService
    ' Audit event recorded when an existing vehicle (and its whole service
    ' history) is re-attached to a different customer.
    Public Const TransferEvent As String = "Vehicle.Transferred"

    ''' <summary>
    ''' _db runs the raw plate scans and feeds the CustomerRepository instances created per
    ''' call; _vehicles does single-row reads and writes; _audit records inserts, updates and
    ''' transfers.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _vehicles As VehicleRepository
    Private ReadOnly _audit As AuditRepository

    Public Sub New(provider As IDbProvider)
        _db = provider
        _vehicles = New VehicleRepository(provider)
        _audit = New AuditRepository(provider)
    End Sub

    ''' <summary>Canonical form used for duplicate-plate comparison
    ''' (case-, space- and dash-insensitive).</summary>
    Public Shared Function NormalisePlate(plate As String) As String
        ' Null or empty input becomes an empty string, which FindByPlate and
        ' DuplicatePlateWorklist treat as having no plate. Only spaces and hyphens are
        ' stripped, so "ab-12 cd" becomes "AB12CD" while any other separator stays in the key.
        If String.IsNullOrEmpty(plate) Then Return ""
        Return plate.ToUpperInvariant().Replace(" ", "").Replace("-", "")
    End Function

    ''' <summary>Returns the vehicle already holding this plate, or Nothing.
    ''' <paramref name="excludeVehicleId"/> lets an edit ignore its own row.</summary>
    Public Function FindByPlate(plate As String, Optional excludeVehicleId As Long = 0) As Vehicle
        Dim norm As String = NormalisePlate(plate)
        ' A plate that normalises to nothing never clashes, so any number of vehicles with
        ' blank plates can be saved.
        If norm.Length = 0 Then Return Nothing
        ' Every vehicle is read and normalised in memory because stored plates can differ in
        ' case or separators; a plain SQL equality would not match "AB 12" against "ab-12".
        ' The work grows with the number of vehicles.
        Dim table As DataTable = _db.ExecuteQuery(
            "SELECT VehicleId, CustomerId, PlateNumber FROM tblVehicles ORDER BY VehicleId",
            New Object() {})
        For Each row As DataRow In table.Rows
            Dim vid As Long = RowMap.GetLong(row, "VehicleId")
            ' With the default of 0, nothing is skipped unless a row has VehicleId 0. The
            ' first match in VehicleId order is returned.
            If vid = excludeVehicleId Then Continue For
            If NormalisePlate(RowMap.GetString(row, "PlateNumber")) = norm Then
                Return _vehicles.GetById(vid)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Like <see cref="FindByPlate"/> but also resolves the current
    ''' owner of the clashing vehicle, so the caller can report it as a
    ''' customer rather than a vehicle id. Returns
    ''' Nothing when the plate is free.</summary>
    Public Function CheckPlate(plate As String,
                               Optional excludeVehicleId As Long = 0) As PlateClash
        Dim existing As Vehicle = FindByPlate(plate, excludeVehicleId)
        If existing Is Nothing Then Return Nothing
        ' A missing customer row does not stop the check; the name falls back to "(unknown
        ' owner)".
        Dim owner As Customer = New CustomerRepository(_db).GetById(existing.CustomerId)
        Return New PlateClash With {
            .Existing = existing,
            .ExistingOwnerId = existing.CustomerId,
            .ExistingOwnerName = If(owner Is Nothing, "(unknown owner)", owner.FullName)}
    End Function

    ''' <summary>Guarded insert -- refuses a plate already on another vehicle.
    ''' Records who did the work in the audit trail when an actor is named.</summary>
    Public Function Insert(v As Vehicle, actorUserId As Long?, actorName As String) As Long
        ' No exclusion is passed because the new row has no id yet, so any vehicle with an
        ' equal normalised plate blocks the insert before anything is written.
        Dim clash As Vehicle = FindByPlate(v.PlateNumber)
        If clash IsNot Nothing Then
            Throw New InvalidOperationException(PlateTakenMessage(clash))
        End If
        Dim newId As Long = _vehicles.Insert(v)
        ' With a blank actor name the vehicle is still inserted, but no audit entry is made.
        If Not String.IsNullOrWhiteSpace(actorName) Then
            _audit.Write("Insert", actorName, actorUserId, "Vehicle", newId,
                         "Vehicle " & v.PlateNumber & " added", Nothing, Nothing)
        End If
        Return newId
    End Function

    ''' <summary>Guarded update -- refuses to move onto a plate that is
    ''' already held by a *different* vehicle.</summary>
    Public Sub Update(v As Vehicle, actorUserId As Long?, actorName As String)
        ' Excluding the vehicle's own id lets an edit keep its plate, or re-space it from
        ' "AB12" to "AB 12", without colliding with itself.
        Dim clash As Vehicle = FindByPlate(v.PlateNumber, v.VehicleId)
        If clash IsNot Nothing Then
            Throw New InvalidOperationException(PlateTakenMessage(clash))
        End If
        _vehicles.Update(v)
        If Not String.IsNullOrWhiteSpace(actorName) Then
            _audit.Write("Update", actorName, actorUserId, "Vehicle", v.VehicleId,
                         "Vehicle " & v.PlateNumber & " updated", Nothing, Nothing)
        End If
    End Sub

    ''' <summary>Re-attach an existing vehicle to a different customer. The
    ''' vehicle row keeps every foreign key to its job cards, jobs,
    ''' invoices and documents, so the service history follows the car:
    ''' only the displayed OWNER changes. Deliberate and named -- never a
    ''' silent side-effect of an edit -- and audited with both parties so
    ''' the paper trail records who took the car from whom and when.
    ''' <para>Requires a named actor: an unattributed transfer fails before
    ''' anything changes.</para></summary>
    Public Sub Transfer(vehicleId As Long, toCustomerId As Long,
                        actorUserId As Long?, actorName As String)
        ' The actor check comes before any read, so an unnamed transfer fails without touching
        ' the database.
        If String.IsNullOrWhiteSpace(actorName) Then
            Throw New InvalidOperationException(
                "A vehicle transfer must record who performed it. " &
                "Open the vehicle from a signed-in context.")
        End If
        Dim car As Vehicle = _vehicles.GetById(vehicleId)
        If car Is Nothing Then
            Throw New InvalidOperationException("Vehicle not found.")
        End If
        ' Moving a vehicle to its current owner returns quietly after the lookup.
        If car.CustomerId = toCustomerId Then Return
        Dim customers As New CustomerRepository(_db)
        ' The previous owner may be missing and is only used in the audit text. The receiving
        ' customer must exist, and that check runs before the vehicle row is changed.
        Dim fromOwner As Customer = customers.GetById(car.CustomerId)
        Dim toOwner As Customer = customers.GetById(toCustomerId)
        If toOwner Is Nothing Then
            Throw New InvalidOperationException("The receiving customer was not found.")
        End If
        car.CustomerId = toCustomerId
        ' The repository Update is called directly, not this class's guarded Update, so no
        ' plate check runs; a transfer leaves the plate unchanged.
        _vehicles.Update(car)
        ' A no-op transfer (same customer) returned above and is not audited.
        _audit.Write(TransferEvent, actorName, actorUserId, "Vehicle", vehicleId,
                     "Vehicle " & car.PlateNumber & " transferred from " &
                     If(fromOwner Is Nothing, "(unknown)", fromOwner.FullName) & " to " & toOwner.FullName &
                     " (service history preserved)", Nothing, Nothing)
    End Sub

    ''' <summary>UI worklist of duplicate plates (normalised-equal clusters of
    ''' two or more vehicles) for the controller. One row per cluster -- the
    ''' normalised plate, the vehicle count and every vehicle with its owner --
    ''' so the manager can decide who keeps the plate.</summary>
    Public Function DuplicatePlateWorklist() As List(Of String())
        ' Keys are normalised plates and values are descriptions of the vehicles that share
        ' them. Rows arrive in VehicleId order, so each cluster lists its vehicles by id.
        Dim byNorm As New Dictionary(Of String, List(Of String))
        ' The LEFT JOIN keeps vehicles whose customer row is absent in the grouping.
        For Each row As DataRow In _db.ExecuteQuery(
            "SELECT v.VehicleId, v.PlateNumber, v.CustomerId, c.FullName AS OwnerName " &
            "FROM tblVehicles v LEFT JOIN tblCustomers c ON c.CustomerId = v.CustomerId " &
            "ORDER BY v.VehicleId", New Object() {}).Rows
            Dim norm As String = NormalisePlate(RowMap.GetString(row, "PlateNumber"))
            If norm.Length = 0 Then Continue For
            If Not byNorm.ContainsKey(norm) Then byNorm(norm) = New List(Of String)
            byNorm(norm).Add("#" & RowMap.GetLong(row, "VehicleId") & " '" &
                RowMap.GetString(row, "PlateNumber") & "' -> " & RowMap.GetString(row, "OwnerName"))
        Next
        Dim result As New List(Of String())
        For Each kv As KeyValuePair(Of String, List(Of String)) In byNorm
            ' Keys held by a single vehicle are dropped. For example, #3 'AB 12' and #7 'ab12'
            ' give the row {"AB12", "2", "#3 'AB 12' -> owner | #7 'ab12' -> owner"}.
            If kv.Value.Count > 1 Then
                result.Add(New String() {kv.Key, kv.Value.Count.ToString(), String.Join(" | ", kv.Value.ToArray())})
            End If
        Next
        Return result
    End Function

    Private Shared Function PlateTakenMessage(existing As Vehicle) As String
        ' The message quotes the plate as stored on the clashing vehicle, which may differ in
        ' spacing or case from the plate being saved.
        Return "Plate '" & existing.PlateNumber & "' is already on record for another " &
               "vehicle. Open a job for that vehicle, transfer it to this customer, or " &
               "correct the plate."
    End Function

End Class
