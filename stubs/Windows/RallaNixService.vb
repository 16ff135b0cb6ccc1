' Stand-in for the vendor's licence web service (the RallaNixService web reference), which can't
' be reached here. It refuses every request, as an unreachable licence server does.
Namespace RallaNixService
    Public Class registration
        Implements IDisposable

        Private Sub Refuse()
            Throw New Net.WebException("The licence service refused the request.", Net.WebExceptionStatus.ProtocolError)
        End Sub

        Public Sub RegisterSnapInTool(ByVal Request As String)
            Refuse()
        End Sub

        Public Sub AddSerial(ByVal Serial As String, ByVal ProductName As String, ByVal ProductID As String, ByVal CustomerNumber As Integer, ByVal ActivationsAllowed As Integer, ByVal [Class] As Integer, ByVal Version As Double, ByVal CustomerID As String, ByVal OrderID As String, ByVal MachineCode As String, ByVal Comment As String, ByVal IsNFR As String, ByVal IsActivated As String, ByVal ActivationCode As String, ByVal PassCode As String)
            Refuse()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
