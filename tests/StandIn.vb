Imports System.IO
Imports FGGeneral
Imports VMware.Vim
Imports Xunit

''' <summary>
''' A stand-in vCenter started from the sample inventory under a name of its own, and an agent that
''' logs in to it as the monitoring product does.
''' </summary>
Public Class StandIn
    Implements IDisposable

    ''' <summary>
    ''' Instance UUIDs of the inventory's three VMs, web01, app01 and test01; Esx01 and Esx02 are
    ''' host hardware UUIDs for use with Host.
    ''' </summary>
    Public Const Web01 As String = "5011aa01-2b3c-4d5e-9f60-718293a4b101"
    Public Const App01 As String = "5011aa02-2b3c-4d5e-9f60-718293a4b102"
    Public Const Test01 As String = "5011aa03-2b3c-4d5e-9f60-718293a4b103"
    Public Const Esx01 As String = "4c4c4544-0031-3510-8052-b1c04f4e3231"
    Public Const Esx02 As String = "4c4c4544-0032-3510-8052-b1c04f4e3232"
    ''' <summary>
    ''' Matches the password in the server's inventory; the session tests change Inventory.Password
    ''' to make a re-login fail.
    ''' </summary>
    Public Shared ReadOnly VCenterCredential As New DeviceCredential With {.Username = "monitor@vsphere.local", .Password = "Monitor#2026"}
    Public Shared ReadOnly GuestCredential As New DeviceCredential With {.Domain = "LAB", .Username = "svc-monitor", .Password = "Guest#2026"}

    ''' <summary>
    ''' A fresh GUID gives each instance its own host name; field initializers run in declaration
    ''' order, so HostName is set before Server uses it.
    ''' </summary>
    Public ReadOnly HostName As String = "vcenter-" & Guid.NewGuid().ToString("N") & ".test"
    Public ReadOnly Server As StandInVCenter = StandInVCenter.Start(HostName, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "inventory.xml"))
    Public ReadOnly Agent As New VMwareAgent
    Public ReadOnly Messages As New List(Of String)

    Public Sub New(Optional login As Boolean = True)
        ' The handler is attached before the login so that the login's own messages are collected.
        AddHandler Agent.ErrorMessage, AddressOf Messages.Add
        If login Then Assert.True(Agent.Login(HostName, VCenterCredential))
    End Sub

    Public Function Host(uuid As String) As HostSystem
        ' Single throws unless exactly one host has the given hardware UUID.
        Return Server.Inventory.Entities.OfType(Of HostSystem).Single(Function(h) h.Summary.Hardware.Uuid = uuid)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the server is stopped; the agent is not disconnected first.
        Server.Stop()
    End Sub
End Class
