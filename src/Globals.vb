' Plain holder classes: socket state with receive and send buffers, plus a shared integer flag.
Imports System
Imports System.Net.Sockets
Imports System.Text

Imports WEBSlave
Imports LoggerClass

Public Class StateObject
    Public workSocket As Socket = Nothing
    ''' <summary>
    ''' Declared without a size, so it stays Nothing until assigned.
    ''' </summary>
    Public buffer() As Byte
    Public sb As New StringBuilder
    Public send_buffer As String
End Class

Public Class WaitFlgObject
    Public Flg As Integer = 0
End Class
