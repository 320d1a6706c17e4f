Imports System.Net.NetworkInformation

''' <summary>
''' GST helpers of the main window.
''' </summary>
Public Class clsGST
    ''' <summary>
    ''' True when this machine has a working network connection: a network interface that is up
    ''' and is not the loopback or a tunnel. The main window shows the internet icon from it.
    ''' </summary>
    Public Function dorlelioCheckInternetConnection() As Boolean
        Try
            If Not NetworkInterface.GetIsNetworkAvailable() Then Return False
            For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If ni.OperationalStatus = OperationalStatus.Up AndAlso ni.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso ni.NetworkInterfaceType <> NetworkInterfaceType.Tunnel Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
