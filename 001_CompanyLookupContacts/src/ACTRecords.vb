''' <summary>
''' A contact as it comes in from outside, to be copied onto a CRM contact by ACTUpdateContact.
''' Fields and Values are further fields by name and their values, paired by index.
''' </summary>
Public Class ACTContact
    Public FullName As String = ""
    Public FirstName As String = ""
    Public LastName As String = ""
    Public Company As String = ""
    Public Address1 As String = ""
    Public Address2 As String = ""
    Public Address3 As String = ""
    Public City As String = ""
    Public State As String = ""
    Public Zip As String = ""
    Public IDStatus As String = ""
    Public Phone As String = ""
    Public Mobile As String = ""
    Public Email As String = ""
    ''' <summary>
    ''' When the incoming data was last edited; later than the contact's EDITDATE lets it overwrite.
    ''' </summary>
    Public EditDate As String = ""
    Public Fields() As String
    Public Values() As String

    Public Function FieldCount() As Integer
        Return If(Fields Is Nothing, 0, Fields.Length)
    End Function
End Class

''' <summary>
''' A company as it comes in from outside, to be copied onto a CRM company by ACTUpdateCompany.
''' </summary>
Public Class ACTCompany
    Public Name As String = ""
    Public Address1 As String = ""
    Public Address2 As String = ""
    Public Address3 As String = ""
    Public City As String = ""
    Public State As String = ""
    Public Zip As String = ""
    Public Phone As String = ""
    Public Website As String = ""
    Public EditDate As String = ""
    Public Fields() As String
    Public Values() As String

    Public Function FieldCount() As Integer
        Return If(Fields Is Nothing, 0, Fields.Length)
    End Function
End Class
