' Data types of the monitoring product's PelbeVel namespace that the agent fills.
Namespace Global.PelbeVel

    ''' <summary>
    ''' Accessable keeps its spelling here, and renaming it changes every caller that sets or reads
    ''' the field.
    ''' </summary>
    Public Class vmDatastore
        Public vmID As String
        Public Name As String
        Public DatastoreType As String
        Public DatastoreURL As String
        Public Accessable As Boolean
        Public TotalStorage As Long
        Public FreeStorage As Long
        ''' <summary>
        ''' Total, free and used are three independent fields. Nothing here derives one from the
        ''' others, so each holds whatever the filler sets.
        ''' </summary>
        Public UsedStorage As Long
    End Class

    Public Class StorageData
        Public totalstorage As Long
        Public freestorage As Long
        Public usedstorage As Long
        Public response As Long
        Public Loss As Integer
    End Class

    Public Class CPUData
        Public avgval As Integer
        Public Loss As Integer
    End Class

    Public Class vmHost
        Public vmMoref As String
        Public vmUUID As String
        Public Name As String
        Public Hostname As String
        Public IPAddress As String
        Public vmHostRuntimeState As String
        Public vmHostState As String
        Public ProductName As String
        Public ProductVersion As String
        Public ProductBuild As String
        Public CPUMhz As Long
        Public CPUCores As Integer
        Public CPUCount As Integer
    End Class

    Public Class vmNetwork
        Public Name As String
        Public VSwitchName As String
        Public VlanId As Integer
    End Class

    ''' <summary>
    ''' Uses the same Status and StatusText pairing as VMActionResult, with the reading itself kept
    ''' in Value.
    ''' </summary>
    Public Class SNMP_Data
        Public Status As Boolean
        Public StatusText As String
        Public Value As Long
        Public ResponseTime As Long
        Public DataLoss As Integer
    End Class

End Namespace
