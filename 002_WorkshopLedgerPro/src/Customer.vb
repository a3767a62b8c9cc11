''' <summary>A workshop customer; one row of tblCustomers, read and written by CustomerRepository.</summary>
Public Class Customer
    Public Property CustomerId As Long
    ''' <summary>
    ''' Left empty, CustomerRepository.Insert draws the next "CUS-" code from the Customer sequence.
    ''' </summary>
    Public Property CustomerCode As String
    Public Property FullName As String
    Public Property PhoneNumber As String
    Public Property WhatsAppNumber As String
    Public Property EmailAddress As String
    Public Property Address As String
    Public Property CustomerType As String
    Public Property Notes As String
    ''' <summary>
    ''' Defaults to True, so a new customer is listed as active unless the caller says otherwise.
    ''' </summary>
    Public Property IsActive As Boolean = True
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
