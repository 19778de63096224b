' Stand-in for the licence check Aras.Innovator.License, written from its callers (InnovatorServerConfig.vb:120,
' InnovatorApplication.vb:95; gaps.md a4). No key is ever made for it, so Validate refuses every key.
' GetMacAddresses gives this machine's network adapter addresses (as XX-XX-XX-XX-XX-XX), those that have one (not loopback).
Imports System.Collections.Specialized
Imports System.Net.NetworkInformation

Namespace Aras.Innovator

    Public Class License

        Public Shared Function Validate(ByVal licKey As String, ByVal licCount As String, ByVal version As Integer, ByVal expiresOn As String, ByVal licType As String) As Boolean
            Return False
        End Function

        Public Shared Function GetMacAddresses() As StringCollection
            Dim macs As New StringCollection()
            For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If adapter.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                Dim bytes As Byte() = adapter.GetPhysicalAddress().GetAddressBytes()
                If bytes.Length = 0 Then Continue For
                Dim parts(bytes.Length - 1) As String
                For i As Integer = 0 To bytes.Length - 1
                    parts(i) = bytes(i).ToString("X2")
                Next
                macs.Add(String.Join("-", parts))
            Next
            Return macs
        End Function
    End Class

End Namespace
