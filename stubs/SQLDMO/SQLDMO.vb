' Stand-in for SQL Server's management library (SQLDMO) and for the SQL Server that it manages,
' neither of which can be had here (no COM, no SQL Server). It holds only the members that
' Dataupdate and the osql stand-in call.
' A server is a folder, named by the server name and relative to the working folder. Each database
' is a text file <Name>.sql in that folder. A database keeps the statements that it is sent, not
' tables, so a query finds no rows. The server's backup devices are kept in its folder, in
' BackupDevices.txt, one device a line.
Imports System.IO

Public Enum SQLDMO_EXEC_TYPE
    SQLDMOExec_Default
    SQLDMOExec_ContinueOnError
End Enum

Public Enum SQLDMO_DEVICE_TYPE
    SQLDMODevice_DiskDump
End Enum

Public Enum SQLDMO_BACKUP_TYPE
    SQLDMOBackup_Database
End Enum

Public Class SQLServer
    Private sThuMuc As String

    Public Sub Connect(ByVal ServerName As String, ByVal Login As String, ByVal Password As String)
        If Not Directory.Exists(ServerName) Then Throw New ApplicationException("SQL Server '" & ServerName & "' can't be reached.")
        sThuMuc = Path.GetFullPath(ServerName)
    End Sub

    ' A stand-in has no server process to start, so this only connects.
    Public Sub Start(ByVal StartMode As Boolean, ByVal Server As String, ByVal Login As String, ByVal Password As String)
        Connect(Server, Login, Password)
    End Sub

    Public ReadOnly Property Databases() As Databases
        Get
            Return New Databases(sThuMuc)
        End Get
    End Property

    Public ReadOnly Property BackupDevices() As BackupDevices
        Get
            Return New BackupDevices(Path.Combine(sThuMuc, "BackupDevices.txt"))
        End Get
    End Property
End Class

Public Class SQLServerClass
    Inherits SQLServer
End Class

Public Class Databases
    Implements IEnumerable
    Private ReadOnly lstDatabase As New List(Of Database)

    Friend Sub New(ByVal sThuMuc As String)
        Dim arrFile() As String = Directory.GetFiles(sThuMuc, "*.sql")
        Array.Sort(arrFile)
        For Each sFile As String In arrFile
            lstDatabase.Add(New Database(sFile))
        Next
    End Sub

    Public Function Item(ByVal Name As String) As Database
        For Each objDatabase As Database In lstDatabase
            If String.Compare(objDatabase.Name, Name, True) = 0 Then Return objDatabase
        Next
        Throw New ApplicationException("Database '" & Name & "' does not exist.")
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return lstDatabase.GetEnumerator()
    End Function
End Class

Public Class Database
    Friend ReadOnly FileName As String

    Friend Sub New(ByVal sFile As String)
        FileName = sFile
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return Path.GetFileNameWithoutExtension(FileName)
        End Get
    End Property

    Public Sub ExecuteImmediate(ByVal Command As String, Optional ByVal ExecutionType As SQLDMO_EXEC_TYPE = SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        File.AppendAllText(FileName, Command & Environment.NewLine & "GO" & Environment.NewLine)
    End Sub

    ' The database holds statements, not tables, so every query finds no rows.
    Public Function ExecuteWithResults(ByVal Command As String) As QueryResults
        Return New QueryResults
    End Function
End Class

Public Class QueryResults
    Public ReadOnly Property Rows() As Integer
        Get
            Return 0
        End Get
    End Property
End Class

Public Class BackupDevices
    Implements IEnumerable
    Private ReadOnly sDanhSach As String

    Friend Sub New(ByVal sFile As String)
        sDanhSach = sFile
    End Sub

    Public Sub Add(ByVal Device As BackupDevice)
        For Each objDevice As BackupDevice In Me
            If String.Compare(objDevice.Name, Device.Name, True) = 0 Then Throw New ApplicationException("Backup device '" & Device.Name & "' already exists.")
        Next
        File.AppendAllText(sDanhSach, Device.Name & vbTab & CInt(Device.Type) & vbTab & Device.PhysicalLocation & Environment.NewLine)
        Device.DanhSach = sDanhSach
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim lstDevice As New List(Of BackupDevice)
        If File.Exists(sDanhSach) Then
            For Each sDong As String In File.ReadAllLines(sDanhSach)
                Dim arrCot() As String = sDong.Split(vbTab.ToCharArray(), 3)
                lstDevice.Add(New BackupDevice With {.Name = arrCot(0), .Type = CType(CInt(arrCot(1)), SQLDMO_DEVICE_TYPE), .PhysicalLocation = arrCot(2), .DanhSach = sDanhSach})
            Next
        End If
        Return lstDevice.GetEnumerator()
    End Function
End Class

Public Class BackupDevice
    Public Property Name As String
    Public Property PhysicalLocation As String
    Public Property Type As SQLDMO_DEVICE_TYPE
    Friend DanhSach As String

    Public Sub Remove()
        If DanhSach Is Nothing Then Throw New ApplicationException("Backup device '" & Name & "' belongs to no server.")
        Dim lstDong As New List(Of String)
        For Each sDong As String In File.ReadAllLines(DanhSach)
            If String.Compare(sDong.Split(vbTab.ToCharArray())(0), Name, True) <> 0 Then lstDong.Add(sDong)
        Next
        File.WriteAllLines(DanhSach, lstDong.ToArray())
        DanhSach = Nothing
    End Sub
End Class

Public Class Backup
    Public Property Database As String
    Public Property Devices As String
    Public Property Action As SQLDMO_BACKUP_TYPE

    ' Writes the database to the device's file as a copy of the database's file.
    Public Sub SQLBackup(ByVal Server As SQLServer)
        Dim objDatabase As Database = Server.Databases.Item(Database)
        For Each objDevice As BackupDevice In Server.BackupDevices
            If String.Compare(objDevice.Name, Devices, True) = 0 Then
                File.Copy(objDatabase.FileName, objDevice.PhysicalLocation, True)
                Exit Sub
            End If
        Next
        Throw New ApplicationException("Backup device '" & Devices & "' does not exist.")
    End Sub
End Class
