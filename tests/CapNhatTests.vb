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

Public Class CauLenhCapNhatTests
    <Fact>
    Public Sub TenCoSoDuLieuKhongCoThiDungVaBaoLoi()
        Dim sThuMuc As String = TaoThuMucLamViec("KeToan2024")
        GhiConfig("Server=" & sServerThu, "UID=sa", "PWD=", "Database=KeToan2024")
        Using frm As New frmDataupdate
            frm.Show()
            frm.cboDatabase.Text = "KeToan2099"
            Dim lstThongBao As List(Of String) = TraLoiThongBao(Sub() frm.btnUpdate.PerformClick())
            Assert.Single(lstThongBao)
            Assert.DoesNotContain("Hoàn tất!", lstThongBao)
        End Using
        Assert.Empty(Directory.GetFiles(Path.Combine(sThuMuc, "C:", "temp")))
    End Sub

    <Fact>
    Public Sub CauTrucBangGuiCauLenhHopLe()
        Dim sGui As String = File.ReadAllText(Path.Combine(CapNhat("KeToan2024"), sServerThu, "KeToan2024.sql"))
        Dim TruocSau = Sub(sTruoc As String, sSau As String) Assert.InRange(sGui.IndexOf(sTruoc), 0, sGui.IndexOf(sSau))
        ' A bracketed name is one identifier, so [numeric(24,0)] names no type.
        Assert.DoesNotMatch("\[\w+\s*\(\d", sGui)
        ' Every new table opens its column list right after its name.
        For Each m As Match In Regex.Matches(sGui, "(?i)create table\s+(\[dbo\]\.)?\[?\w+\]?\s*(.)")
            Assert.True(m.Groups(2).Value = "(", m.Value)
        Next
        ' Keys name the table and the column that the upgrade made.
        Assert.Contains("Alter table PS_PhanBoChiPhiTraTruoc  Add Constraint", sGui)
        Assert.Contains("FOREIGN KEY (KhoanMucChiPhi) REFERENCES DM_KhoanMucChiPhi(ID)", sGui)
        ' A column goes in after its table is created, and stored rates move before their column goes.
        TruocSau("CREATE TABLE [dbo].[GT_DM_KetChuyenChiPhiCongTrinh]", "ADD [TieuThucKetChuyen]")
        TruocSau("Update PS_CongNoHoaDon set TyGiaHoaDon=TyGia", "Alter Table PS_CongNoHoaDon Drop column TyGia")
        ' Accented source documents stay Unicode, and receiving accounts already entered stay.
        Assert.Contains("alter column CTGoc nvarchar(300)", sGui)
        Assert.Matches("Update PS_Chitiet set TkKhoNhapID=TkCoID .* and TkKhoNhapID is null", sGui)
    End Sub

    <Fact>
    Public Sub TriggerXetMoiDongCuaCauLenh()
        For Each sKichBan As String In Directory.GetFiles(Path.Combine(CapNhat("KeToan2024"), "C:", "temp"), "trg_*.sql")
            Dim sTrigger As String = File.ReadAllText(sKichBan)
            ' A voucher is SoPhieu and Thang together: as one text, 'PT1' of month 11 is 'PT11' of month 1.
            Assert.DoesNotMatch("(?i)cast\(thang\w* as varchar\(\d+\)\)\s*\+|\+\s*cast\(thang", sTrigger)
            ' A variable read from inserted or deleted holds one row, so it is read only when one row changed.
            Dim iMotDong As Integer = sTrigger.IndexOf("(Select count(*) from inserted)=1")
            For Each m As Match In Regex.Matches(sTrigger, "(?i)select @\w+=(?!max\()\w+[^\r\n]*from (inserted|deleted)")
                Assert.True(iMotDong >= 0 AndAlso iMotDong < m.Index, Path.GetFileName(sKichBan) & ": " & m.Value)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ChuyenNamVaCuoiKyHuyKhiMotBuocLoi()
        Dim sTemp As String = Path.Combine(CapNhat("KeToan2024"), "C:", "temp")
        Dim sChuyenNam As String = File.ReadAllText(Path.Combine(sTemp, "sp_TruyenDuLieunamDuocChon.sql"))
        ' A backup name that is declared and never set skips its table.
        For Each m As Match In Regex.Matches(sChuyenNam, "declare (@\w+_DuocChon)")
            Assert.Contains("set " & m.Groups(1).Value & "=", sChuyenNam)
        Next
        For Each m As Match In Regex.Matches(sChuyenNam, "(?im)^set @Sql='Insert into (\w+) select \* from[^\r\n]*\r?\nexec\(@Sql\)\r?\n(.*)")
            ' A copy that fails is caught at once, before the next statement resets @@ERROR.
            Assert.StartsWith("if @@ERROR", m.Groups(2).Value)
            ' The live table is emptied first, so two years' rows don't mix. PS_ChiTiet and
            ' PS_BangKeGTGT are emptied by their cascading keys when PS_ChungTu is; DM_TaiKhoan is merged.
            If Not {"PS_Chitiet", "PS_BangKeGTGT", "DM_TaiKhoan"}.Contains(m.Groups(1).Value) Then
                Assert.Matches("(Delete from|Truncate Table) " & m.Groups(1).Value & "'", sChuyenNam.Substring(0, m.Index))
            End If
        Next
        ' In the year-end procedures every statement's status is read straight after it.
        For Each sKichBan As String In Directory.GetFiles(sTemp, "sp_TongHopCuoiKy*.sql")
            Dim arrDong() As String = File.ReadAllLines(sKichBan)
            For i As Integer = Array.IndexOf(arrDong, "begin tran") + 1 To arrDong.Length - 2
                If Regex.IsMatch(arrDong(i), "(?i)^(exec\b|select \* into |update |delete )") Then
                    Assert.True(arrDong(i + 1).Contains("@@Error"), Path.GetFileName(sKichBan) & ": " & arrDong(i))
                End If
            Next
        Next
    End Sub

    <Fact>
    Public Sub BaoCaoVaTongHopDungPhamVi()
        Dim sTemp As String = Path.Combine(CapNhat("KeToan2024"), "C:", "temp")
        ' A query built around one condition has room for the longest condition.
        For Each sKichBan As String In Directory.GetFiles(sTemp, "*.sql")
            Dim s As String = File.ReadAllText(sKichBan)
            Dim mDieuKien As Match = Regex.Match(s, "@DieuKien nvarchar\((\d+)\)")
            Dim mSql As Match = Regex.Match(s, "declare @Sql nvarchar\((\d+)\)")
            Dim sCauLenh As String = Regex.Match(s, "(?s)set @Sql=.*?exec\(@Sql\)").Value
            If mDieuKien.Success AndAlso mSql.Success AndAlso Regex.Matches(sCauLenh, "@DieuKien").Count = 1 Then
                Dim iCoDinh As Integer = Regex.Matches(sCauLenh, "'((?:[^']|'')*)'").Cast(Of Match).Sum(Function(x) x.Groups(1).Value.Replace("''", "'").Length)
                Assert.True(CInt(mSql.Groups(1).Value) >= CInt(mDieuKien.Groups(1).Value) + iCoDinh, Path.GetFileName(sKichBan))
            End If
        Next
        ' The plan report's union branches give the same number of columns.
        Dim arrSoCot() As Integer = Regex.Matches(File.ReadAllText(Path.Combine(sTemp, "sp_rptKeHoachSanXuatSanPham.sql")), "(?i)Select ([^()]*?) from GT_ThanhPham_DinhMuc62\d").Cast(Of Match).Select(Function(x) If(x.Groups(1).Value.Contains("*"), 0, x.Groups(1).Value.Split(","c).Length)).ToArray()
        Assert.Equal({14, 14, 14}, arrSoCot)
        ' A refresh flags as summarized only the lines it summarized, and opens its transaction
        ' whatever the IF finds, so its commit always has one to end.
        For Each sTen As String In {"sp_TongHopTheoLoaiChungTu", "sp_TongHopTheoSoPhieu", "sp_TongHopTheoThang"}
            Dim s As String = File.ReadAllText(Path.Combine(sTemp, sTen & ".sql"))
            Dim sDanhDau As String = Regex.Match(s, "update PS_Chitiet set Dalapbaocao=1[^\r\n]*").Value
            For Each m As Match In Regex.Matches(Regex.Match(s, "CREATE PROCEDURE [^\r\n]*").Value, "@\w+")
                Assert.Contains(m.Value, sDanhDau)
            Next
            Assert.DoesNotMatch("(?im)^if [^\r\n]*\r?\nbegin tran", s)
        Next
        ' Each exec in sp_DinhDangSoLieu runs the statement set just before it, so no set is conditional.
        Assert.DoesNotMatch("(?im)^if [^\r\n]*\r?\nset @Sql", File.ReadAllText(Path.Combine(sTemp, "sp_DinhDangSoLieu.sql")))
    End Sub
End Class
