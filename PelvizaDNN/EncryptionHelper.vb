' Wraps DotNetNuke PortalSecurity encryption with a key taken from the web application's
' machineKey configuration section, so DecryptString reads back strings made by EncryptString
' under the same machineKey settings.
Imports System.Web.Configuration
Imports DotNetNuke.Security

''' <summary>
''' Encryption class to encrypt/decrypt strings.
''' </summary>
Public Class EncryptionHelper

    ''' <summary>
    ''' Encryption method
    ''' </summary>
    Public Shared Function EncryptString(ByVal str As String) As String

        Dim security As New PortalSecurity
        Dim machineKey = CType(WebConfigurationManager.GetSection("system.web/machineKey"), MachineKeySection)
        ' The DecryptionKey value also serves as the encryption key, which matches DecryptString.
        Return security.Encrypt(machineKey.DecryptionKey, str)

    End Function

    ''' <summary>
    ''' Decryption method
    ''' </summary>
    Public Shared Function DecryptString(ByVal str As String) As String

        Dim security As New PortalSecurity
        Dim machineKey = CType(WebConfigurationManager.GetSection("system.web/machineKey"), MachineKeySection)
        Return security.Decrypt(machineKey.DecryptionKey, str)

    End Function

End Class
