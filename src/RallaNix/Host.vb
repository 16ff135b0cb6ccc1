Imports System.Net
Imports Microsoft.Win32

''' <summary>
''' Host is a Structure, so Add(Me) stores a copy holding TheAlive as it was at that moment.
''' </summary>
Structure Host
    ''' <summary>
    ''' Sets the host's address and ID and starts its ping on a thread of its own.
    ''' </summary>
    Public Sub New(ByVal IP As String, ByVal ID As Guid)
        TheIP = IP
        TheID = ID
        Dim objThread As New Threading.Thread(AddressOf DoPing)
        objThread.IsBackground = True
        objThread.Start()
    End Sub
    Private Sub DoPing()
        General.ActiveWorkers = General.ActiveWorkers + 1
        TheAlive = General.SendPing(IP, 1000)
        General.HostResults.Add(Me)
        General.ActiveWorkers = General.ActiveWorkers - 1
    End Sub
#Region "Properties"
    Public ReadOnly Property IP() As String
        Get
            Return TheIP
        End Get
    End Property
    Public ReadOnly Property ID() As Guid
        Get
            Return TheID
        End Get
    End Property
    Public ReadOnly Property HostName() As String
        Get
            ' The DNS lookup is done on the first read and kept for later ones.
            If TheHostName Is Nothing Then TheHostName = Dns.GetHostEntry(TheIP).HostName.ToString()
            Return TheHostName
        End Get
    End Property
    Public ReadOnly Property Alive() As Object
        Get
            Return TheAlive
        End Get
    End Property
#End Region
#Region "Private Variables"
    Private TheHostName As String, TheIP As String, TheAlive As Boolean, TheID As Guid
#End Region
End Structure
