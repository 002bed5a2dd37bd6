' Creates and upgrades the payroll tables through SQL-DMO, from a public entry point that hands
' the database to a private routine running a fixed list of DDL and data statements. Every
' statement is sent with ContinueOnError, and On Error Resume Next is active, so a failing
' statement is skipped and the rest still run. Statements that only create or add objects fail on
' a second run because the object exists, so rerunning mostly leaves the schema as it is. Order
' matters: tables come before the constraints that point at them, and columns are added before
' statements that fill or copy them.
Option Strict Off
Option Explicit On
Module QuanLyTienLuong
    ''' <summary>
    ''' Returns nothing, and errors are swallowed inside, so a caller cannot tell which steps took
    ''' effect.
    ''' </summary>
    Public Sub ThuTuc_QuanLyTienLuong(ByVal objDatabase As SQLDMO.Database)
        Call QuanLyBang(objDatabase)
    End Sub
    Private Sub QuanLyBang(ByVal objDatabase As SQLDMO.Database)
        ' Any exception from ExecuteImmediate is ignored here, so one broken statement never stops
        ' the ones after it.
        On Error Resume Next
        ' The identity ID is the clustered key, and rows carry an employee ID, a Thang value and
        ' 31 nullable numeric columns N1 through N31.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[TL_ChamCong] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_TL_ChamCong PRIMARY KEY CLUSTERED," & _
"[NhanVienID] varchar(20) not NULL ,Thang int not null, [SoNgayLam] int NULL," & _
"N1 Numeric(24,8) null,N2 Numeric(24,8) null,N3 Numeric(24,8) null,N4 Numeric(24,8) null,N5 Numeric(24,8) null," & _
"N6 Numeric(24,8) null,N7 Numeric(24,8) null,N8 Numeric(24,8) null,N9 Numeric(24,8) null,N10 Numeric(24,8) null," & _
"N11 Numeric(24,8) null,N12 Numeric(24,8) null,N13 Numeric(24,8) null,N14 Numeric(24,8) null,N15 Numeric(24,8) null," & _
"N16 Numeric(24,8) null,N17 Numeric(24,8) null,N18 Numeric(24,8) null,N19 Numeric(24,8) null,N20 Numeric(24,8) null," & _
"N21 Numeric(24,8) null,N22 Numeric(24,8) null,N23 Numeric(24,8) null,N24 Numeric(24,8) null,N25 Numeric(24,8) null," & _
"N26 Numeric(24,8) null,N27 Numeric(24,8) null,N28 Numeric(24,8) null,N29 Numeric(24,8) null,N30 Numeric(24,8) null," & _
"N31 Numeric(24,8) null)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' With ON DELETE CASCADE, removing a TL_NhanVien row also removes its TL_ChamCong rows,
        ' and a changed employee ID flows into them. SQL Server needs TL_NhanVien.ID to be a
        ' primary or unique key for this constraint.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[TL_ChamCong] ADD CONSTRAINT [FK_TL_Chamcong_TL_NhanVien] FOREIGN KEY ([NhanVienID]) REFERENCES [dbo].[TL_NhanVien] ([ID]) ON DELETE CASCADE " & _
" ON UPDATE CASCADE ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The composite key (Thang, SoPhieu) lets the same SoPhieu appear under different Thang
        ' values but only once within one Thang.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[TL_TamUngLuong] (Thang int not null,[SoPhieu] varchar(20) not NULL, NgayNhap smalldatetime not null,NhanvienID varchar(20),TenNhanVien nvarchar(100),NoiDung nvarchar(200) null," & _
"LoaiTien varchar(20) not null,TyGia Numeric(24,8) not null,SoTienNT Numeric(24,8) null,SoTien Numeric(24,8) not null,ViTri numeric(24,0) not null," & _
"UserID varchar(20) not null " & _
" Constraint PK_TL_TamUngLuong PRIMARY KEY ([Thang],[SoPhieu]) ON [PRIMARY])", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' This key cascades only updates, so deleting an employee who still has rows here is
        ' refused. NhanvienID is nullable, and rows without an employee are allowed.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[TL_TamUngLuong] ADD CONSTRAINT [FK_TL_TamUngLuong_TL_NhanVien] FOREIGN KEY ([NhanVienID]) REFERENCES [dbo].[TL_NhanVien] ([ID])" & _
" ON UPDATE CASCADE ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table TL_BangLuong Add ThuNhapKhac Numeric(24,8) null,KhauTruKhac Numeric(24,8) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table TL_NhanVien Add NgayLamViec smalldatetime null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Must run after the column is added above. Only rows still null get the fixed default, so
        ' values already entered are kept.
        objDatabase.ExecuteImmediate("Update TL_NhanVien set NgayLamViec='01/01/2005' where NgayLamViec is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[TL_BangLuong] ADD [TamUngLuong] Numeric(24,8) null,[ConLai] Numeric(24,8) null ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[TL_NhanVien] ADD [TkTienLuong] varchar(20) ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[TL_BangLuong] ADD [TkTienLuong] varchar(20) ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[TL_BangLuong] ADD [LuongCoBan_TinhBH] Numeric(24,8) null ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table TL_NhanVien Add STT numeric(24,0)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table TL_BangLuong Add STT numeric(24,0)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table TL_BangLuong Add SoNgayLam numeric(24,0)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table TL_BangLuong Add SoNgayThucLam numeric(24,0)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table TL_NhanVien Add UserID varchar(20),ThoiGianNhap smalldatetime", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table TL_BangLuong Add UserID varchar(20),ThoiGianNhap smalldatetime", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table TL_Chamcong Add TongCong numeric(24,8),GhiChu nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table TL_BangLuong Add LuongNgay numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Unlike the schema steps, this runs on every call. If NamLamViec is N, rows whose
        ' NgayNhap year is N-1 or earlier are deleted. If Sys_ThongTinKhachHang is empty, the
        ' subquery yields NULL, the comparison is never true, and nothing is deleted.
        objDatabase.ExecuteImmediate("Delete from TL_TamUngLuong where Year(NgayNhap)<(Select top 1 NamLamViec from Sys_ThongTinKhachHang)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table TL_TamUngLuong Add TKNoID varchar(20),TKCoID varchar(20),SoPhieuChi varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table TL_NhanVien Add SogioLamViecmotNgay tinyint,ChamCongTheoGio bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Thang=0 copies TL_ChamCong's columns, including TongCong and GhiChu added above, plus
        ' any rows with Thang=0. SELECT INTO carries the identity property but not constraints.
        ' Once the table exists, this statement fails and is skipped.
        objDatabase.ExecuteImmediate("Select * into TL_ChamCongTheoGio from TL_ChamCong where Thang=0", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' After a first run, this drop fails because the primary key created below depends on ID.
        objDatabase.ExecuteImmediate("alter table TL_Chamcongtheogio drop column ID", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Recreates ID as an identity column with this table's own primary key, which SELECT INTO
        ' did not copy. Any copied rows get new numbers.
        objDatabase.ExecuteImmediate("alter table TL_Chamcongtheogio add ID numeric(24,0) identity constraint PK_TL_Chamcongtheogio Primary key", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' These columns exist only on the hourly table, so TL_ChamCong is left unchanged.
        objDatabase.ExecuteImmediate("Alter Table TL_ChamCongTheoGio Add SoGioLamViecMotNgay tinyint,TongSoGioLam integer", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
    End Sub
End Module
