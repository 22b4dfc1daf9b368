''' <summary>
''' Holds one customer's contact details, type, discount and status in public fields, and its
''' ToString gives only the customer's name.
''' </summary>
Public Class Customer
    Public customerID As Integer
    Public customerName As String
    Public phoneNumber As String
    Public faxNumber As String
    Public address As String
    Public city As String
    Public state As String
    Public zipCode As String
    Public customerType As String
    Public statusText As String
    Public customerTypeId As Integer
    Public customerDiscount As Integer
    Public status As Integer
    ''' <summary>
    ''' Returns Nothing if customerName was never assigned, because String fields start as Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.customerName
    End Function
End Class
