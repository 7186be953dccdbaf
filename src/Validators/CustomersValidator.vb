' Fills a Customer from plain strings, one setter per column, and returns it from Validate. Each
' setter passes its column length and label to CutToLength with Nothing for both the log list and
' the template. Unlike the other validators, these setters take no logs at all.
Imports ConversionStorage.Domain

''' <summary>
''' Builds a Customer. The caller cleans and logs each value; here it is only cut to its column.
''' </summary>
Public Class CustomersValidator

    ''' <summary>
    ''' Created with the validator and never reset, so one validator serves one customer.
    ''' </summary>
    Private mCustomer As New Customer()

    Public Sub setName(ByVal sName As String)
        mCustomer.Name = CutToLength(sName, 255, "Name", Nothing, Nothing)
    End Sub

    Public Sub setAddress1(ByVal sAddress1 As String)
        mCustomer.Address1 = CutToLength(sAddress1, 255, "Address1", Nothing, Nothing)
    End Sub

    Public Sub setAddress2(ByVal sAddress2 As String)
        mCustomer.Address2 = CutToLength(sAddress2, 255, "Address2", Nothing, Nothing)
    End Sub

    Public Sub setCity(ByVal sCity As String)
        mCustomer.City = CutToLength(sCity, 100, "City", Nothing, Nothing)
    End Sub

    Public Sub setState(ByVal sState As String)
        mCustomer.State = CutToLength(sState, 50, "State", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Zip is the narrowest column at 20. State, Phone, Fax and ExternalID allow 50, and names,
    ''' addresses, EMail and Contact allow 255.
    ''' </summary>
    Public Sub setZip(ByVal sZip As String)
        mCustomer.Zip = CutToLength(sZip, 20, "Zip", Nothing, Nothing)
    End Sub

    Public Sub setPhone(ByVal sPhone As String)
        mCustomer.Phone = CutToLength(sPhone, 50, "Phone", Nothing, Nothing)
    End Sub

    Public Sub setFax(ByVal sFax As String)
        mCustomer.Fax = CutToLength(sFax, 50, "Fax", Nothing, Nothing)
    End Sub

    Public Sub setEMail(ByVal sEMail As String)
        mCustomer.EMail = CutToLength(sEMail, 255, "EMail", Nothing, Nothing)
    End Sub

    Public Sub setContact(ByVal sContact As String)
        mCustomer.Contact = CutToLength(sContact, 255, "Contact", Nothing, Nothing)
    End Sub

    Public Sub setExternalID(ByVal sExternalID As String)
        mCustomer.ExternalID = CutToLength(sExternalID, 50, "ExternalID", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Returns the customer as the setters left it. No field is required, so unset ones keep their
    ''' initial values.
    ''' </summary>
    Public Function Validate() As Customer
        Return mCustomer
    End Function

End Class
