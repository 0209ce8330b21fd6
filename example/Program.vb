' Plays the monitoring product's part: starts the stand-in vCenter (stubs/VMware.Vim) from an inventory
' file, logs in with the agent, prints each VM's name, power state and IP addresses, and disconnects.
Imports FGGeneral
Imports nsvmware
Imports VMware.Vim

Module Program
    Sub Main(args As String())
        Dim inventoryFile = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "inventory.xml"))
        Dim server = StandInVCenter.Start("vcenter.example.local", inventoryFile)
        Dim agent As New VMwareAgent
        AddHandler agent.ErrorMessage, Sub(message) Console.WriteLine("agent: " & message)
        Try
            If agent.Login("vcenter.example.local", New DeviceCredential With {.Username = server.Inventory.User, .Password = server.Inventory.Password}) Then
                For Each guest In agent.getVMsByState("")
                    Console.WriteLine(guest.Name & "  " & guest.PowerState & "  " & String.Join(", ", guest.IPAddresses))
                Next
                Console.WriteLine("Disconnected: " & agent.Disconnect())
            Else
                Console.WriteLine(agent.StatusMessage)
            End If
        Finally
            server.Stop()
        End Try
    End Sub
End Module
