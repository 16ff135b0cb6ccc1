' Stand-in for the CRM host's SDK: the host application that loads plug-ins.
Namespace Act.UI
    ''' <summary>
    ''' The running host: its database connection, handed to each plug-in it loads.
    ''' </summary>
    Public Class ActApplication
        Public ReadOnly Property ActFramework As Act.Framework.ActFramework
        Public Sub New(ByVal Framework As Act.Framework.ActFramework)
            ActFramework = Framework
        End Sub
    End Class

    ''' <summary>
    ''' What the host calls on a plug-in: when it loads with the application, and when it unloads.
    ''' </summary>
    Public Interface IPlugin
        Sub OnLoad(ByVal ActApplication As ActApplication)
        Sub OnUnLoad()
    End Interface
End Namespace
