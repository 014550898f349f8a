Imports System.Net

''' <summary>
''' Talks to the account server at UpdateManager.ServerAddress.
''' </summary>
Public Module Server_Comms
    ' The products listed for the account, one name per line of the server's answer.
    Public Function GetProductsForAccount(accountId As Integer) As List(Of Product)
        Dim wc As WebClient = New WebClient()
        Dim answer As String = wc.DownloadString(UpdateManager.ServerAddress & "products?account=" & accountId)
        Return answer.Split(New Char() {ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) New Product() With {.Name = n}).ToList()
    End Function

    Public Sub LogActivity(activity As String, status As String)
        Try
            Dim wc As WebClient = New WebClient()
            wc.DownloadString(UpdateManager.ServerAddress & "activity?activity=" & Uri.EscapeDataString(activity) & "&status=" & Uri.EscapeDataString(status))
        Catch ex As Exception
            ' A record that can't be sent must not stop an install or change its outcome.
        End Try
    End Sub
End Module

Public Class Product
    Public Property Name As String
End Class
