Public Class CapNhatTests
    <Fact>
    Public Sub ThucHienCapNhatCauTrucHaiLanTrongMotPhien()
        Dim sThuMuc As String = TaoThuMucLamViec("KeToan2024", "BanHang2025")
        GhiConfig("Server=" & sServerThu, "UID=sa", "PWD=", "Database=KeToan2024")
        Using frm As New frmDataupdate
            frm.Show()
            frm.cboDatabase.Select()
            For Each sDatabase As String In {"KeToan2024", "BanHang2025"}
                frm.cboDatabase.Text = sDatabase
                Assert.Equal({"Hoàn tất!"}, TraLoiThongBao(Sub() frm.btnUpdate.PerformClick()))
                Dim sNoiDung As String = File.ReadAllText(Path.Combine(sThuMuc, sServerThu, sDatabase & ".sql"))
                Assert.Contains("Create Table PS_NhacViec", sNoiDung)
                Assert.Contains("CREATE TRIGGER trg_ThemMaVatTu ON DM_VatTu", sNoiDung)
                Assert.Contains("CREATE PROCEDURE sp_rptKheUocChoVay" & Environment.NewLine, sNoiDung)
                Assert.EndsWith("sp_TonghopToanBo" & Environment.NewLine & "GO" & Environment.NewLine, sNoiDung)
            Next
        End Using
        ' Each script has its own report.
        For Each sKichBan As String In Directory.GetFiles(Path.Combine(sThuMuc, "C:", "temp"), "*.sql")
            Assert.True(File.Exists(sKichBan.Replace(".sql", "_report.txt")), sKichBan)
        Next
    End Sub

    <Fact>
    Public Sub DuongDanCoDauCachVaDauNhayDenOsqlNguyenVen()
        ' An apostrophe, since a Windows path can't hold a double quote and Mono's Shell passes none.
        Dim sThuMuc As String = TaoThuMucLamViec("KeToan2024")
        GhiConfig("Server=" & sServerThu, "UID=sa", "PWD=", "Database=KeToan2024")
        GetSystemInfo()
        Dim sKichBan As String = Path.Combine(sThuMuc, "it's a b", "q x.sql")
        Directory.CreateDirectory(Path.GetDirectoryName(sKichBan))
        File.WriteAllText(sKichBan, "select 1")
        sOutPutFile = Path.Combine(sThuMuc, "it's a b", "q x_report.txt")
        ThucthiSQLFile(sKichBan, "KeToan2024")
        Assert.Contains("select 1", File.ReadAllText(Path.Combine(sThuMuc, sServerThu, "KeToan2024.sql")))
        Assert.True(File.Exists(sOutPutFile))
    End Sub
End Class
