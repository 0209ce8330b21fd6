' Stand-in for VMware's VMware.Vim library and the vCenter server, written from this project's calls:
' the client, its session and the view base types. Every call goes to a StandInVCenter in this process.
Imports System.Collections.Specialized
Imports System.Xml.Serialization

''' <summary>
''' Client and view types that send their calls to a StandInVCenter; Session throws unless Connect
''' and Login ran first.
''' </summary>
Public Enum CommunicationProtocol
    https
End Enum

Public Class VimException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ManagedObjectReference
    <XmlAttribute> Public Property Type As String
    <XmlAttribute> Public Property Value As String

    Public Sub New()
    End Sub

    Public Sub New(type As String, value As String)
        Me.Type = type
        Me.Value = value
    End Sub

    Public Overrides Function ToString() As String
        Return Type & "-" & Value
    End Function
End Class

Public Class ServiceContent
    Public Property RootFolder As ManagedObjectReference
    Public Property SessionManager As ManagedObjectReference
    Public Property EventManager As ManagedObjectReference
    Public Property PerfManager As ManagedObjectReference
    Public Property GuestOperationsManager As ManagedObjectReference
End Class

Public Class UserSession
    Public Property Key As String
End Class

Public MustInherit Class VimClient
    Public Property ServiceContent As ServiceContent
    Friend Server As StandInVCenter
    Friend SessionKey As String
    Friend UserName As String

    Public Sub Logout()
        If Server IsNot Nothing Then
            Server.CheckRunning()
            Server.Sessions.Remove(If(SessionKey, ""))
        End If
        SessionKey = Nothing
    End Sub

    Public Sub Disconnect()
        If Server IsNot Nothing Then Server.CheckRunning()
        Server = Nothing
        ServiceContent = Nothing
    End Sub

    ''' <summary>The server of this client's logged-in session; throws as the server would without one.</summary>
    Friend Function Session() As StandInVCenter
        If Server Is Nothing Then Throw New VimException("The client is not connected to a server.")
        Server.CheckRunning()
        If SessionKey Is Nothing OrElse Not Server.Sessions.ContainsKey(SessionKey) Then Throw New VimException("The session is not authenticated.")
        Return Server
    End Function
End Class

Public Class VimClientImpl
    Inherits VimClient

    Public Function Connect(serviceUrl As String, protocol As CommunicationProtocol, port As Integer) As ServiceContent
        Server = StandInVCenter.Find(serviceUrl)
        ServiceContent = Server.Connect()
        Return ServiceContent
    End Function

    Public Function Login(username As String, password As String) As UserSession
        If Server Is Nothing Then Throw New VimException("The client is not connected to a server.")
        Dim newSession = Server.Login(username, password)
        SessionKey = newSession.Key
        UserName = username
        Return newSession
    End Function

    ''' <summary>
    ''' beginEntity and properties are ignored here; in VMware.Vim they limit the search to a
    ''' subtree and the view to the named properties.
    ''' </summary>
    Public Function FindEntityViews(viewType As Type, beginEntity As ManagedObjectReference, filter As NameValueCollection, properties As String()) As List(Of EntityViewBase)
        Return Session().FindEntityViews(Me, viewType, filter)
    End Function
End Class

Public Class ViewBase
    <XmlIgnore> Public Property Client As VimClient
    Public Property MoRef As ManagedObjectReference

    Public Sub New()
    End Sub

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        Me.Client = client
        Me.MoRef = moRef
    End Sub

    ''' <summary>
    ''' Only checks the session and reloads nothing, unlike VMware.Vim, which refreshes the view's
    ''' properties from the server.
    ''' </summary>
    Public Overridable Sub UpdateViewData()
        Client.Session()
    End Sub
End Class

Public Class EntityViewBase
    Inherits ViewBase
    Public Property Name As String
End Class

Public Class SessionManager
    Inherits ViewBase
    Public Property SessionList As UserSession()

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Overrides Sub UpdateViewData()
        SessionList = Client.Session().Sessions.Keys.Select(Function(key) New UserSession With {.Key = key}).ToArray()
    End Sub

    Public Function SessionIsActive(sessionID As String, userName As String) As Boolean
        Dim owner As String = Nothing
        Return Client.Session().Sessions.TryGetValue(If(sessionID, ""), owner) AndAlso owner = userName
    End Function
End Class

Public Class ServiceInstance
    Inherits ViewBase

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    ''' <summary>
    ''' Returns this machine's local clock, not the server's time as in VMware.Vim.
    ''' </summary>
    Public Function CurrentTime() As DateTime
        Client.Session()
        Return DateTime.Now
    End Function
End Class

Public Class GuestAuthManager
    Inherits ViewBase
End Class
