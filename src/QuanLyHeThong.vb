''' <summary>
''' Brings the system tables up to the expected layout by sending a fixed series of DDL and data-fix
''' statements through ExecuteImmediate with ContinueOnError. On Error Resume Next is also active,
''' so a statement that fails, for example because the column or table already exists, is passed
''' over and the rest still run; this lets the routine run again against an already-updated
''' database. Order matters: each column is added before the update that fills it. Sys_MaChungTu is
''' created before its columns are added and before PS_ChungTu is rewritten from it.
''' </summary>
Module QuanLyHeThong
    Public Sub ThuTuc_QuanLyHeThong(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next
        'Alter table Thông tin khách hàng 
        objDatabase.ExecuteImmediate("Alter table Sys_ThongTinKhachhang Add MaCty varchar(10)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The column was just added as nullable, so existing rows hold null; this turns them into
        ' an empty string, and on later runs it only touches rows still null.
        objDatabase.ExecuteImmediate("Update Sys_ThongTinKhachHang set MaCty='' where MaCty is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table PS_ChungTu Add MaCty varchar(10)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_ChungTu Add TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table Sys_BaoCao Add NhatKyChung bit ,NhatKySoCai bit,ChungTuGhiSo bit,NhatKyChungTu bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table Sys_ThongTinKhachhang Add NhacNho bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Because the new column is NOT NULL with a default, SQL Server fills every existing row
        ' with 0 when it is added.
        objDatabase.ExecuteImmediate("Alter table Sys_ThongTinKhachhang Add QuyDinhLapPhieu int not null default 0", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table Sys_ThongTinKhachhang Add TuDongThemMoi bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Nine bit flags, each NOT NULL with default 1, so every existing row starts with all nine
        ' set; Sys_Nhom gets the same nine flags below.
        Dim sSQL As String = "Alter Table Sys_ThongTinKhachhang Add MuaHang bit not null default 1,BanHang bit not null default 1,TonKho bit not null default 1,ThuChi bit not null default 1,TaiSan bit not null default 1,NhanSu bit not null default 1,TongHop bit not null default 1,GiaThanhSanXuat bit not null default 1,GiaThanhCongTrinh bit not null default 1"
        objDatabase.ExecuteImmediate(sSQL, SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        sSQL = "Alter Table Sys_Nhom Add MuaHang bit not null default 1,BanHang bit not null default 1,TonKho bit not null default 1,ThuChi bit not null default 1,TaiSan bit not null default 1,NhanSu bit not null default 1,TongHop bit not null default 1,GiaThanhSanXuat bit not null default 1,GiaThanhCongTrinh bit not null default 1"
        objDatabase.ExecuteImmediate(sSQL, SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Both separators are single characters, and existing rows receive ',' for thousands and
        ' '.' for decimals.
        objDatabase.ExecuteImmediate("Alter Table Sys_ThongTinKhachHang Add DauCachHangNghin_BaoCao varchar(1) not null default ',',DauCachThapPhan_BaoCao varchar(1) not null default '.'", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table Sys_ThongTinKhachHang Add PPTTGia tinyint", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table Sys_ThongTinKhachHang Add ChiXuatHangTonKho bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Once this constraint is dropped, Sys_PhanQuyenBaoCao rows are no longer checked against
        ' Sys_BaoCao; a repeat run fails here and moves on.
        objDatabase.ExecuteImmediate("Alter Table Sys_PhanQuyenBaoCao drop constraint FK_Sys_PhanQuyenBaoCao_Sys_BaoCao", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table Sys_ThongTinKhachHang Add LapDuLieuBaoCaoNgayKhiLuu bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table Sys_ThongTinKhachHang Add ChiInDuLieuThue bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Create Table Sys_TinhTrang (ID numeric(24,0) identity constraint PK_Sys_TinhTrang Primary Key,TongHop bit)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Inserts only when the table has no rows, so repeat runs never add a second row; a fresh
        ' table ends with one row whose TongHop is 1.
        objDatabase.ExecuteImmediate("If not exists(Select TongHop from Sys_TinhTrang) Insert into Sys_TinhTrang(TongHop) values(1)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table Sys_ChungTuKetChuyen Add ChiKetChuyenSoLieuPhatSinh bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table Sys_PhanQuyenForm Add Duyet bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table Sys_ThongTinKhachhang Add KhongTuDongLapPhieuXuatkhoKhiBanHang bit,KhongTuDongLapPhieuNhapKhoKhiNhanHangTraVe bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Sets the column type to nvarchar(300) in place; existing values are kept.
        objDatabase.ExecuteImmediate("Alter table Sys_BaoCao Alter Column DieuKien nvarchar(300)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Create Table Sys_TheoDoiNguoiDung (ID numeric(24,0) identity constraint PK_Sys_TheoDoiNguoiDung Primary Key,ThoiGian smalldatetime,UserID varchar(20),TenNguoiDung nvarchar(100),TenForm nvarchar(200),HanhVi nvarchar(100),Noidung nvarchar(300))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table Sys_ThongTinKhachHang Add PhuongPhapLapMaChungTu int not null default 0", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table Sys_ThongTinKhachHang Add KiemTraSoDuTaiKhoan bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The column is added without a default, so rows start as null; each run sets any null to
        ' 1, which also resets values cleared later.
        objDatabase.ExecuteImmediate("Update Sys_ThongTinKhachHang set KiemTraSoDuTaiKhoan=1 where KiemTraSoDuTaiKhoan is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table Sys_ThongTinKhachhang Add GD_XemHinhCay bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table Sys_ThongTinKhachHang Add ThongBaoTonKhoTaiThoiDiemPhatSinh bit,ThongBaoCongNoTaiThoiDiemPhatSinh bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' LoaiHinhBaoCao is both the only column and the key, so each name can appear once;
        ' Sys_BaoCaoDong gets a matching column next, with no foreign key between them.
        objDatabase.ExecuteImmediate("Create table Sys_LoaihinhBaoCaoDong( LoaiHinhBaoCao nvarchar(200) not null constraint PK_Sys_LoaihinhBaoCaoDong Primary key)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table Sys_BaocaoDong Add LoaiHinhbaoCao nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table Sys_BaoCaoDong Alter column DinhDang varchar(300)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Create Table Sys_PhuongThucThanhToan ( ID numeric(24,0) identity constraint PK_Sys_PhuongThucThanhToan Primary key, LanThanhToan nvarchar(100),NoiDungThanhToan nvarchar(250),SoTienThanhToan numeric(24,8),NgayThanhToan datetime,HinhThucThanhToan nvarchar(100),DaThanhToan bit)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' ChungTuID is the key, so each ChungTuID maps to one MaSoCT that the PS_ChungTu updates
        ' below read.
        objDatabase.ExecuteImmediate("CREATE TABLE [Sys_MaChungTu] ([ChungTuID] [varchar] (20) not null constraint PK_Sys_MaChungTu  Primary key, TenForm varchar(100),TieuDeForm nvarchar(200),MaSoCT varchar(20),GhiChu nvarchar(100))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table Sys_MachungTu Add LapTheoSoCTHienTai bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' The three new flags default to 1, so every existing row starts with all three set.
        objDatabase.ExecuteImmediate("Alter Table Sys_MachungTu Add ChonKhachHang bit not null default 1,ChonNhaCungCap bit not null default 1,ChonNhanVienNoiBo bit not null default 1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Run on every pass, this recomputes ChungTuPhatSinhID: rows whose ChungTuID has no entry
        ' in Sys_MaChungTu take their own ChungTuID, e.g. ChungTuID 'Y' absent gives 'Y'.
        objDatabase.ExecuteImmediate("Update PS_ChungTu set ChungTuPhatSinhID=ChungTuID where not ChungTuID in (Select ChungTuID from Sys_MaChungTu)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Rows that do have an entry take that entry's MaSoCT, e.g. ChungTuID 'X' mapped to MaSoCT
        ' 'PX' gives 'PX'; the key on ChungTuID ensures the subquery returns at most one value.
        objDatabase.ExecuteImmediate("Update PS_ChungTu set ChungTuPhatSinhID=(Select MaSoCT from Sys_MaChungTu where ChungTuID=PS_ChungTu.ChungTuID) where ChungTuID in (Select ChungTuID from Sys_MaChungTu)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
    End Sub

End Module
