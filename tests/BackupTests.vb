Public Class BackupTests
    <Fact>
    Public Sub BackupGhiCoSoDuLieuVaoThietBiKeToanDevice()
        Dim sCoSoDuLieu As String = Path.Combine(TaoThuMucLamViec("KeToan2024"), sServerThu, "KeToan2024.sql")
        GhiConfig("Server=" & sServerThu, "UID=sa", "PWD=", "Database=KeToan2024")
        Dim sBackupUpdate As String = Path.Combine(Application.StartupPath, "Backup_Update")
        ' A plain file left at Backup_Update by the other test is removed first.
        If File.Exists(sBackupUpdate) Then File.Delete(sBackupUpdate)
        Dim objServer As New SQLDMO.SQLServer
        objServer.Connect(sServerThu, "sa", "")
        Using frm As New frmDataupdate
            frm.Show()
            ' No message box means the backup reported no error.
            Assert.Empty(TraLoiThongBao(Sub() frm.BackupDuLieu()))
            Dim sBanDau As String = File.ReadAllText(sCoSoDuLieu)
            ' Single fails unless the first backup registered exactly one device.
            Dim sFileDau As String = objServer.BackupDevices.Cast(Of SQLDMO.BackupDevice).Single().PhysicalLocation
            ' The file's name ends in minute and second, so the second backup waits for a new one.
            Threading.Thread.Sleep(1100)
            File.AppendAllText(sCoSoDuLieu, "Create Table PS_Moi (ID int)" & Environment.NewLine)
            Assert.Empty(TraLoiThongBao(Sub() frm.BackupDuLieu()))
            Dim objDevice As SQLDMO.BackupDevice = objServer.BackupDevices.Cast(Of SQLDMO.BackupDevice).Single()
            Assert.Equal("KeToanDevice", objDevice.Name)
            ' The device name is reused, but it now points to a new file.
            Assert.NotEqual(sFileDau, objDevice.PhysicalLocation)
            ' The first file still holds the database as it was before PS_Moi was added.
            Assert.Equal(sBanDau, File.ReadAllText(sFileDau))
            Assert.Equal(File.ReadAllText(sCoSoDuLieu), File.ReadAllText(objDevice.PhysicalLocation))
        End Using
    End Sub

    <Fact>
    Public Sub BackupLoiVanCapNhat()
        Dim sCoSoDuLieu As String = Path.Combine(TaoThuMucLamViec("KeToan2024"), sServerThu, "KeToan2024.sql")
        GhiConfig("Server=" & sServerThu, "UID=sa", "PWD=", "Database=KeToan2024")
        Dim sBackupUpdate As String = Path.Combine(Application.StartupPath, "Backup_Update")
        ' A plain file takes the Backup_Update path, replacing any folder of that name, so the
        ' backup step fails.
        If Directory.Exists(sBackupUpdate) Then Directory.Delete(sBackupUpdate, True)
        File.WriteAllText(sBackupUpdate, "")
        Try
            Using frm As New frmDataupdate
                frm.Show()
                frm.chkBackup.Checked = True
                Dim lstThongBao As List(Of String) = TraLoiThongBao(Sub() frm.btnUpdate.PerformClick())
                ' The finish message comes second, after one other message, so the update went on
                ' past the failed backup.
                Assert.Equal(2, lstThongBao.Count)
                Assert.Equal("Hoàn tất!", lstThongBao(1))
            End Using
            ' The last procedure still reached the database.
            Assert.Contains("sp_TonghopToanBo", File.ReadAllText(sCoSoDuLieu))
        Finally
            ' The file is removed even if an assert fails, so later runs find the path free.
            File.Delete(sBackupUpdate)
        End Try
    End Sub
End Class
