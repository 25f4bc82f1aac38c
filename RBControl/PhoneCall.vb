''' <summary>A telephone call; referencedObject is its caller (a Contact, Customer or Vendor), Nothing when unknown.</summary>
Public Class PhoneCall
    Public Property referencedObject As Object
End Class

''' <summary>The address of a customer, vendor or contact.</summary>
Public Class Address
    Public Property street As String
    Public Property postcode As String
    Public Property location As String
End Class

''' <summary>
''' A contact person (Customer_Employee or Vendor_Employee). referencedID is the customer or vendor
''' it belongs to, referencedObject that Customer or Vendor (Nothing when there is none).
''' </summary>
Public Class Contact
    Public Property contactID As Integer
    Public Property title As String
    Public Property name As String
    Public Property surName As String
    Public Property address As Address
    Public Property referencedID As Integer
    Public Property referencedObject As Object
End Class

Public Class Customer
    Public Property customerID As Integer
    Public Property name1 As String
    Public Property name2 As String
    Public Property address As Address
End Class

Public Class Vendor
    Public Property vendorID As Integer
    Public Property name1 As String
    Public Property name2 As String
    Public Property address As Address
End Class

''' <summary>
''' Finds the caller of a phone number in dsData, comparing digits only: first the contacts
''' (Phone, Phone2, Mobile) of customers, then those of vendors, then the customers' and the
''' vendors' own Phone. A withheld number (Nothing or "") finds nobody.
''' </summary>
Public Class CallerLookup
    ''' <summary>The call with its caller, Nothing when the number is unknown.</summary>
    Public Shared Function getPhoneCall(RNS As String, phoneNumber As String) As PhoneCall
        Dim db As DBs.TroubleTicketDB = DBs.DataBaseManager.DataBase(RNS)
        Dim digits As String = onlyDigits(phoneNumber)
        If digits = "" Then Return Nothing
        Dim matches = Function(r As DataRow, cols As String()) cols.Any(Function(c) r.Table.Columns.Contains(c) AndAlso onlyDigits(r(c).ToString) = digits)
        For Each kind In {"Customer", "Vendor"}
            Dim e As DataRow = db.getTable(kind & "_Employee").Rows.Cast(Of DataRow).FirstOrDefault(Function(r) matches(r, {"Phone", "Phone2", "Mobile"}))
            If e IsNot Nothing Then
                Dim company As DataRow = If(IsDBNull(e("ReferencedID")), Nothing, db.getTable(kind).Rows.Find(e("ReferencedID")))
                Return New PhoneCall With {.referencedObject = New Contact With {
                    .contactID = CInt(e(0)), .title = e("Title").ToString, .name = e("Name").ToString, .surName = e("SurName").ToString,
                    .referencedID = If(IsDBNull(e("ReferencedID")), 0, CInt(e("ReferencedID"))), .referencedObject = If(company Is Nothing, Nothing, toCompany(kind, company))}}
            End If
        Next
        For Each kind In {"Customer", "Vendor"}
            Dim company As DataRow = db.getTable(kind).Rows.Cast(Of DataRow).FirstOrDefault(Function(r) matches(r, {"Phone"}))
            If company IsNot Nothing Then Return New PhoneCall With {.referencedObject = toCompany(kind, company)}
        Next
        Return Nothing
    End Function

    Friend Shared Function onlyDigits(s As String) As String
        Return New String(If(s, "").Where(Function(ch) Char.IsDigit(ch)).ToArray)
    End Function

    Private Shared Function toCompany(kind As String, r As DataRow) As Object
        Dim adr As New Address With {.street = r("Street").ToString, .postcode = r("Zip").ToString, .location = r("City").ToString}
        If kind = "Customer" Then Return New Customer With {.customerID = CInt(r(0)), .name1 = r("Name1").ToString, .name2 = r("Name2").ToString, .address = adr}
        Return New Vendor With {.vendorID = CInt(r(0)), .name1 = r("Name1").ToString, .name2 = r("Name2").ToString, .address = adr}
    End Function
End Class
