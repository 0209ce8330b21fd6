Imports FGGeneral
Imports Xunit

Public Class SessionTests

    <Fact>
    Public Sub Login_connects_and_raises_the_success_text()
        ' login:=False leaves the agent unconnected, so the test calls Login itself.
        Using s As New StandIn(login:=False)
            Assert.True(s.Agent.Login(s.HostName, StandIn.VCenterCredential))
            Assert.Equal("Connected to " & s.HostName, s.Agent.StatusMessage)
            ' The success text goes to StatusMessage and is also raised through ErrorMessage,
            ' which StandIn collects in Messages.
            Assert.Contains("Connected to " & s.HostName, s.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub Login_refuses_a_missing_server_or_credential_and_a_wrong_password()
        Using s As New StandIn(login:=False)
            ' The server name is checked before the credential; each missing value gets its own
            ' StatusMessage and no connection is attempted.
            Assert.False(s.Agent.Login("", StandIn.VCenterCredential))
            Assert.Equal("No Servername submitted, please submit an IP Address or Hostname", s.Agent.StatusMessage)
            Assert.False(s.Agent.Login(s.HostName, Nothing))
            Assert.Equal("No Credentials submitted, please submit Credentials", s.Agent.StatusMessage)
            ' A wrong password gives a general StatusMessage, while the server's own fault text
            ' arrives only through Messages.
            Assert.False(s.Agent.Login(s.HostName, New DeviceCredential With {.Username = "monitor@vsphere.local", .Password = "wrong"}))
            Assert.Equal("Failed to connect to " & s.HostName, s.Agent.StatusMessage)
            Assert.Contains("Cannot complete login due to an incorrect user name or password.", s.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub isConnected_checks_the_session_and_logs_in_again_once_the_server_ended_it()
        Using s As New StandIn()
            ' With a live session the status names that session's key.
            Assert.True(s.Agent.isConnected())
            Assert.Equal("SessionerManager Connected " & s.Agent.vmUserSession.Key, s.Agent.StatusMessage)
            ' Once the server has ended all sessions, isConnected logs in again and reports the
            ' key of the new session.
            s.Server.EndSessions()
            Assert.True(s.Agent.isConnected())
            Assert.Equal("Reconnect Success " & s.Agent.vmUserSession.Key, s.Agent.StatusMessage)
            ' A further call finds the restored session live.
            Assert.True(s.Agent.isConnected())
        End Using
    End Sub

    <Fact>
    Public Sub isConnected_is_False_before_login_when_the_login_fails_and_with_the_server_gone()
        Using s As New StandIn(login:=False)
            ' Without a prior login there is no session to check.
            Assert.False(s.Agent.isConnected())
            Assert.True(s.Agent.Login(s.HostName, StandIn.VCenterCredential))
            s.Server.EndSessions()
            ' Changing the server's password makes the automatic re-login fail, so isConnected
            ' reports Reconnect Failed.
            s.Server.Inventory.Password = "changed"
            Assert.False(s.Agent.isConnected())
            Assert.Equal("Reconnect Failed", s.Agent.StatusMessage)
            ' With the server stopped the status carries the network error text.
            s.Server.Stop()
            Assert.False(s.Agent.isConnected())
            Assert.StartsWith("Unable to connect to the remote server", s.Agent.StatusMessage)
        End Using
    End Sub

    <Fact>
    Public Sub Disconnect_ends_the_session_and_is_False_on_an_unreachable_server()
        Using s As New StandIn()
            ' A second agent on the same server can see the first agent's session through its own
            ' session manager.
            Dim other As New VMwareAgent
            Assert.True(other.Login(s.HostName, StandIn.VCenterCredential))
            Dim key = s.Agent.vmUserSession.Key
            Assert.True(other.vmSessionMgr.SessionIsActive(key, StandIn.VCenterCredential.Username))
            Assert.True(s.Agent.Disconnect())
            ' Disconnect ends the first agent's session on the server, not only locally.
            Assert.False(other.vmSessionMgr.SessionIsActive(key, StandIn.VCenterCredential.Username))
            s.Server.Stop()
            ' Disconnect returns False when the server can no longer be reached.
            Assert.False(other.Disconnect())
        End Using
    End Sub
End Class
