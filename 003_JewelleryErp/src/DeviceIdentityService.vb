Imports System.Security.Cryptography
Imports System.Text
Imports GarsaVia

''' <summary>
''' Identifies this PC to the node register in the common database (sp_Ctrl_ManageNodes, one JSON
''' p_data holding OpMode and the values). The identity is derived from the machine itself (name
''' and Windows machine GUID), so it stays the same across runs and installs: the device id is
''' "DEV-" and the first eight hex digits of the key hash; the device key is the SHA-256 of the
''' machine identity, and only its hash leaves the PC. Whether a PC may be used, and how many
''' PCs a company may have active, is decided by the procedure alone.
''' </summary>
Public Class DeviceIdentityService

    Private Const NodesProcedure As String = "sp_Ctrl_ManageNodes"

    Public Shared Function GetDeviceId() As String
        Return "DEV-" & GetDeviceKeyHash().Substring(0, 8).ToUpperInvariant()
    End Function

    Public Shared Function GetDeviceName() As String
        Return Environment.MachineName
    End Function

    Public Shared Function GetDeviceKeyHash() As String
        Return Convert.ToHexString(SHA256.HashData(GetDeviceKey())).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Makes this PC known to the node register (REGISTER_DEVICE) and returns the procedure's
    ''' first row, or Nothing. isBootstrap asks for the first-install registration by the Super
    ''' user; the procedure then answers with a ChallengeNonce to be signed.
    ''' </summary>
    Public Shared Function EnsureDeviceRegistered(isBootstrap As Boolean) As DataRow
        Dim ds As DataSet = CallManageNodesSp(New Dictionary(Of String, Object) From {
            {"OpMode", "REGISTER_DEVICE"},
            {"DeviceId", GetDeviceId()},
            {"DeviceName", GetDeviceName()},
            {"DeviceKeyHash", GetDeviceKeyHash()},
            {"IsBootstrap", If(isBootstrap, 1, 0)}
        })
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return Nothing
        Return ds.Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' Answers a registration challenge (VERIFY_CHALLENGE) with the SHA-256 of the nonce followed
    ''' by the device key hash, which the procedure can check against the hash it holds.
    ''' </summary>
    Public Shared Sub SignChallenge(nonce As String)
        Dim signature As String = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(nonce & GetDeviceKeyHash()))).ToLowerInvariant()
        CallManageNodesSp(New Dictionary(Of String, Object) From {
            {"OpMode", "VERIFY_CHALLENGE"},
            {"DeviceId", GetDeviceId()},
            {"DeviceKeyHash", GetDeviceKeyHash()},
            {"ChallengeNonce", nonce},
            {"Signature", signature}
        })
    End Sub

    ''' <summary>
    ''' Runs the node register procedure in the common database with the given OpMode and values
    ''' and returns all its result sets.
    ''' </summary>
    Public Shared Function CallManageNodesSp(payload As Dictionary(Of String, Object)) As DataSet
        Return DBHelper.ExecuteProcedureDataSet(NodesProcedure, payload, Nothing, "COMMON")
    End Function

    Private Shared Function GetDeviceKey() As Byte()
        Dim machineGuid As String = ""
        Try
            machineGuid = Convert.ToString(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography", "MachineGuid", ""))
        Catch ex As Exception
            ' No registry on this system: the machine name alone identifies it.
        End Try
        Return SHA256.HashData(Encoding.UTF8.GetBytes(Environment.MachineName.ToUpperInvariant() & "|" & machineGuid))
    End Function

End Class
