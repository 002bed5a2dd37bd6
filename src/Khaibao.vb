' Holds connection settings shared by the whole program and runs SQL script files through the osql
' command-line tool. GetSystemInfo fills sServer, sUID, sPwd and sDatabase from Config.ini in the
' startup folder. ThucthiSQLFile builds its command from those values, so GetSystemInfo has to run
' first. Callers must also set sOutPutFile before each call, because it names the file that
' receives osql's output.
Imports System.Data.SqlClient
Imports GeneralObject.mdlGeneral
Module Khaibao
    Public strBackupDevice As String
    Public strAppPath As String
    Public sNgonNgu As String
    Public sServer As String
    Public sDatabase As String
    Public sUID As String
    Public sPwd As String
    Public iNamLamViec As Integer
    Public objServer As New SQLDMO.SQLServer
    Public blnKetNoi As Boolean = False
    Public sTempFile As String
    Public sOutPutFile As String
    Public sTempPath As String = "C:\temp\"
    Public mTuDien As New GeneralObject.TuDien("", "VN")
    Public myProgress As New TVProgressForm
#Region "Ketnoidulieu"
    Public Sub GetSystemInfo()
        FileOpen(1, System.Windows.Forms.Application.StartupPath & "\Config.ini", OpenMode.Input)
        Dim iViTri As Integer
        Dim sKhoa As String
        Dim sDong As String
        'System info
        Do While Not EOF(1)
            sDong = LineInput(1)
            ' The line is split at the first "=" only, so a value may itself contain "=". For
            ' example, "Server=ABC" gives iViTri 7, key "Server" and value "ABC".
            iViTri = InStr(1, sDong, "=")
            If iViTri > 0 Then
                sKhoa = sDong.Substring(0, iViTri - 1)
                sDong = sDong.Substring(iViTri)
                ' Keys are matched without regard to case. Lines with no "=" and unknown keys are
                ' ignored, and a repeated key overwrites the earlier value.
                Select Case UCase(sKhoa)
                    Case "SERVER"
                        sServer = sDong
                    Case "UID"
                        sUID = sDong
                    Case "PWD"
                        sPwd = sDong
                    Case "DATABASE"
                        sDatabase = sDong
                End Select
            End If
        Loop
        FileClose(1)
    End Sub
#End Region
    Public Sub ThucthiSQLFile(ByVal sSQLFile As String, ByVal sDatabaseName As String)
        Dim sLenh As String
        Try
            ' Every argument is quoted by ThamSoLenh, so paths and passwords that contain spaces
            ' stay one argument.
            sLenh = "osql -S " & ThamSoLenh(sServer) & " -U " & ThamSoLenh(sUID) & " -P " & ThamSoLenh(sPwd) & " -d " & ThamSoLenh(sDatabaseName) & " -i " & ThamSoLenh(sSQLFile) & " -o" & ThamSoLenh(sOutPutFile)
            ' The True argument makes Shell wait until osql exits, so the output file is finished
            ' when this returns.
            Shell(sLenh, AppWinStyle.Hide, True)
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
    End Sub
    Private Function ThamSoLenh(ByVal s As String) As String
        ' For example, the text a b"c becomes "a b\"c".
        Return """" & Replace(s, """", "\""") & """"
    End Function
End Module
