''' <summary>
''' A record as it comes in from outside, to be copied onto a CRM record. Fields and Values are
''' further fields by name and their values, paired by index.
''' </summary>
Public MustInherit Class ACTRecord
    Public Address1 As String = ""
    Public Address2 As String = ""
    Public Address3 As String = ""
    Public City As String = ""
    Public State As String = ""
    Public Zip As String = ""
    Public Phone As String = ""
    ''' <summary>
    ''' When the incoming data was last edited; later than the record's EDITDATE lets it overwrite.
    ''' </summary>
    Public EditDate As String = ""
    Public Fields() As String
    Public Values() As String

    Public Function FieldCount() As Integer
        Return If(Fields Is Nothing, 0, Fields.Length)
    End Function
End Class

''' <summary>
''' A contact as it comes in, for ACTUpdateContact.
''' </summary>
Public Class ACTContact
    Inherits ACTRecord
    Public FullName As String = ""
    Public FirstName As String = ""
    Public LastName As String = ""
    Public Company As String = ""
    Public IDStatus As String = ""
    Public Mobile As String = ""
    Public Email As String = ""
End Class

''' <summary>
''' A company as it comes in, for ACTUpdateCompany.
''' </summary>
Public Class ACTCompany
    Inherits ACTRecord
    Public Name As String = ""
    Public Website As String = ""
End Class
