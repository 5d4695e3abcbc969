' Stand-in for Microsoft SQL Server, written for SPRestore's calls only; it is not SQL Server.
' It speaks TDS to SqlClient on a TCP port of 127.0.0.1, answers the SQL Server Browser's
' instance query on UDP 1434 when an instance name is given, and runs the few statements that
' Frm_Restore sends against an XML master catalogue and the stand-in's own XML .bak files.
' Usage: mono SqlServer.exe <catalogue.xml> <tcp port> [instance name]
Module Program
    ' The catalogue file: <master> with <server name product/> and <database name> holding
    ' <file name path/> in file order. Relative paths are beside the catalogue.
    Public Catalogue As String
    ' Open connections; also the lock for every read and write of the catalogue.
    Public ReadOnly Sessions As New List(Of Session)
    Private nextSpid As Integer = 51

    Sub Main(args As String())
        Catalogue = Path.GetFullPath(args(0))
        Environment.CurrentDirectory = Path.GetDirectoryName(Catalogue)
        Dim port = CInt(args(1))
        If args.Length > 2 Then
            Dim browser As New Thread(Sub() Browse(args(2), port)) With {.IsBackground = True}
            browser.Start()
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            SyncLock Sessions
                Dim s As New Session(client, nextSpid)
                nextSpid += 1
                Sessions.Add(s)
                Dim t As New Thread(AddressOf s.Run) With {.IsBackground = True}
                t.Start()
            End SyncLock
        Loop
    End Sub

    ' SQL Server Browser: a query 0x04 + instance name is answered 0x05, length, then the text.
    Private Sub Browse(instance As String, port As Integer)
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Do
            Dim from As IPEndPoint = Nothing
            Dim query = udp.Receive(from)
            Dim asked = Encoding.ASCII.GetString(query, 1, query.Length - 1).TrimEnd(ChrW(0))
            If query(0) <> 4 OrElse Not Same(asked, instance) Then Continue Do
            Dim text = Encoding.ASCII.GetBytes("ServerName;" & Dns.GetHostName() & ";InstanceName;" & instance &
                                               ";IsClustered;No;Version;15.0.2000.5;tcp;" & port & ";;")
            Dim answer = New Byte() {5, CByte(text.Length And 255), CByte(text.Length >> 8)}.Concat(text).ToArray()
            udp.Send(answer, answer.Length, from)
        Loop
    End Sub

    ' Names compare without case, as under the server's default collation.
    Public Function Same(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function LoadCatalogue() As XDocument
        Return XDocument.Load(Catalogue)
    End Function

    Public Function FindDatabase(master As XDocument, name As String) As XElement
        Return master.Root.Elements("database").FirstOrDefault(Function(d) Same(d.@name, name))
    End Function
End Module

' An error as the server reports it: number, class 16, and for RESTORE the closing 3013.
Public Class ServerError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Statement As String

    Public Sub New(number As Integer, message As String, Optional statement As String = Nothing)
        MyBase.New(message)
        Me.Number = number
        Me.Statement = statement
    End Sub
End Class
