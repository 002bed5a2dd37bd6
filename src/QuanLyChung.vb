''' <summary>
''' Upgrades an existing SQL Server database in place through the SQL-DMO Database object that the
''' caller passes in. It creates catalog and working tables, adds and retypes columns, fills the new
''' columns from existing data, widens numeric columns and rebuilds the keys around the voucher
''' number SoPhieu. Every statement is sent on its own, and each procedure runs under On Error
''' Resume Next, so a statement that fails is skipped and the next one runs. A statement usually
''' fails because its object already exists or is already gone, so the whole upgrade can be run
''' again on a database that is already partly upgraded. Most backfill updates only touch rows whose
''' new column is still null, so a rerun does not overwrite values users have entered since. The
''' procedures share no state except objDatabase, and QuanLyDuLieuChung calls them in an order that
''' later statements depend on.
''' </summary>
Module QuanLyChung
    ''' <summary>
    ''' Entry point and the only public member; it runs the four steps in a fixed order. Tables must
    ''' be created first so that the foreign keys added in the second step to DM_PhongBan,
    ''' DM_MaThongKe and DM_KhoanMucChiPhi have targets. The second step must add DonGiaChuaCK,
    ''' GiaVon, TonKhoHientai, TyGia_ChiTiet and TienThue_ChungTu before the third step retypes them
    ''' to numeric(24,8). The SoPhieu key rebuild runs last.
    ''' </summary>
    Public Sub QuanLyDuLieuChung(ByVal objDatabase As SQLDMO.Database)
        ' With Resume Next at this level, an error that escapes one step still lets the later
        ' steps run. Each step also has its own handler, so a failing statement inside a step
        ' normally never reaches this one.
        On Error Resume Next
        QuanLyBangmoi(objDatabase)
        ThayDoi_CauTrucBang(objDatabase)
        SuaDoiKieuNumericChoMotSoCot(objDatabase)
        ThayDoiChieuDaiCotSoPhieu(objDatabase)
    End Sub
    ''' <summary>
    ''' Creates tables that later statements rely on. If a table already exists, CREATE TABLE fails
    ''' and is skipped, so an existing table and its rows are never replaced here. Column changes to
    ''' tables created here therefore have to be made later with ALTER, as is done for
    ''' SD_TaiKhoan.LoaiTien and DM_Bo.DVT.
    ''' </summary>
    Private Sub QuanLyBangmoi(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next
        ' ID is varchar(20), the same type as the PhongBanID column added to PS_ChiTiet later; a
        ' foreign key needs matching types on both sides. The collation is case-insensitive, so
        ' 'pb01' and 'PB01' count as the same key and the second insert is rejected. The names are
        ' nvarchar, so they can hold accented Vietnamese text.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[DM_PhongBan] ([ID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL CONSTRAINT PK_DM_PhongBan  PRIMARY KEY ,[TenPhongBan] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[GhiChu] [nvarchar] (200) NULL)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Same layout as DM_PhongBan, and it has the same collation rule. Its varchar(20) ID is
        ' the target of the KhoanMucChiPhi column added to PS_ChiTiet later.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[DM_KhoanMucChiPhi] ([ID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL CONSTRAINT PK_DM_KhoanMucChiPhi  PRIMARY KEY ,[TenKhoanMucChiphi] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[GhiChu] [nvarchar] (200) NULL)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[DM_MaThongke] ([ID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL CONSTRAINT PK_DM_MaThongke  PRIMARY KEY ,[TenMaThongke] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[GhiChu] [nvarchar] (200) NULL)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The primary key is the company name TenCty, so this table can hold at most one row per
        ' name, and the name can never be null. All other fields are optional. MaSoThue allows at
        ' most 15 characters.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[BC_ThongSoToKhai] ([TenCty] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL CONSTRAINT PK_BC_ThongSoToKhai  PRIMARY KEY ,[DiaChi] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ,[QuanHuyen] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ,[ThanhPho] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ,[MaSoThue] [varchar] (15) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ,[DienThoai] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ,[Fax] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ,[Email] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The key is the pair (Thang, Nam), so there is one row per month of a given year. A
        ' second row with the same pair is rejected. Each D column is numeric(24,8): 8 decimal
        ' places and up to 16 digits before the point, so 1234.5 is stored as 1234.50000000.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[BC_DieuChinhToKhai] ([Thang] [int] NOT NULL ,[Nam] [int] NOT NULL , [D11] Numeric(24,8) NULL ,[D18] Numeric(24,8) NULL,[D19] Numeric(24,8) NULL ,[D20] Numeric(24,8) NULL,[D21] Numeric(24,8) NULL, [D34] Numeric(24,8) NULL ,[D35] Numeric(24,8) NULL,[D36] Numeric(24,8) NULL ,[D37] Numeric(24,8) NULL,[D42] Numeric(24,8) NULL Constraint PK_BC_DieuChinhToKhai PRIMARY KEY ([Thang],[Nam]) ON [PRIMARY])", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' ID is an identity starting at 1 and stepping by 1, so the first insert gets 1 and the
        ' next gets 2. Inserts must leave ID out. LoaiTien starts as varchar(5) and is widened to
        ' varchar(20) in ThayDoi_CauTrucBang.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[SD_TaiKhoan] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_SD_TaiKhoan PRIMARY KEY ,Thang int not null,[TKID] varchar(50) not NULL,[Kieu] varchar(1),[SoDu] Numeric(24,8),[SoDuNT] Numeric(24,8),LoaiTien varchar(5))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' TKChenhLech is NOT NULL with a default. An insert that leaves the column out stores
        ' '413', while an insert that passes an explicit NULL is rejected.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[Sys_ChenhLechTyGiaCuoiKy] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_Sys_ChenhLechTyGiaCuoiKy PRIMARY KEY ,TKNgoaiTe varchar(50) not NULL,TKChenhLech varchar(50) not null default '413',NoiDung nvarchar(150),TheoYeuToQuanLy bit)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The key constraint is named PK_Sys_ButToanChenhLechTyGia, not after this table. Any
        ' statement that drops or changes the key must use that name.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[CK_ButToanChenhLechTyGia] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_Sys_ButToanChenhLechTyGia PRIMARY KEY ,Thang integer,Kieu varchar(2),TKNgoaiTe varchar(50) not NULL,LoaiTien varchar(20),YeuToquanLyID varchar(50),SoDuCuoiKyNT numeric(24,8),SoDuCuoiKy numeric(24,8),TyGiaCuoiKy numeric(24,8),ChenhLech numeric(24,8),TKChenhLech varchar(50) not null,Noidung nvarchar(150))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Unlike the tables above, this one is created without the dbo prefix, so it goes into the
        ' default schema of the connected login. The clustered key is built with fill factor 90,
        ' which leaves about a tenth of each index page free when the index is built.
        ' ThayDoi_CauTrucBang later restates DVT as nvarchar(20).
        objDatabase.ExecuteImmediate("CREATE TABLE [DM_BO] ([ID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL , [TenBo] [nvarchar] (200) null, [DVT] [nvarchar] (20) null CONSTRAINT [PK_DM_Bo] PRIMARY KEY  CLUSTERED  ([ID]) WITH  FILLFACTOR = 90  ON [PRIMARY]) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
    End Sub
    ''' <summary>
    ''' Applies a long, ordered list of column changes, mostly to add a column and then fill it.
    ''' When a column already exists, its ADD fails and is skipped. The matching fill is usually
    ''' limited to rows where the column is still null, so values set since an earlier run are kept.
    ''' Some statements rely on earlier ones in this procedure: a foreign key needs its column, a
    ''' bulk update is wrapped in a trigger disable and enable, and a column is copied before the
    ''' old one is dropped.
    ''' </summary>
    Private Sub ThayDoi_CauTrucBang(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next

        ' The three columns are nullable and have no default, so existing rows simply get null. A
        ' null value also satisfies the foreign keys added a few statements later.
        objDatabase.ExecuteImmediate("alter table PS_Chitiet Add PhongBanID varchar(20) null,MaThongKeID varchar(20) null,KhoanMucChiPhi varchar(20) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The year-suffixed BK_PS_ChiTiet tables get the same three columns as PS_ChiTiet, so
        ' their column sets stay matched. Where a year table does not exist, the statement fails
        ' and is skipped.
        objDatabase.ExecuteImmediate("alter table BK_PS_ChiTiet_2005 Add PhongBanID varchar(20) null,MaThongKeID varchar(20) null,KhoanMucChiPhi varchar(20) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table BK_PS_ChiTiet_2006 Add PhongBanID varchar(20) null,MaThongKeID varchar(20) null,KhoanMucChiPhi varchar(20) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table BK_PS_ChiTiet_2007 Add PhongBanID varchar(20) null,MaThongKeID varchar(20) null,KhoanMucChiPhi varchar(20) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' ON UPDATE CASCADE means that renaming a DM_PhongBan ID from 'A' to 'B' rewrites every
        ' PS_ChiTiet row that has PhongBanID 'A'. There is no delete rule, so deleting a
        ' department that rows still use is refused. The constraint needs both the table from
        ' QuanLyBangmoi and the column added above.
        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChiTiet ADD CONSTRAINT FK_PS_ChiTiet_DM_PhongBan FOREIGN KEY (PhongBanID) REFERENCES DM_PhongBan(ID) ON UPDATE CASCADE", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChiTiet ADD CONSTRAINT FK_PS_ChiTiet_DM_MaThongKe FOREIGN KEY (MaThongKeID) REFERENCES DM_MaThongKe(ID) ON UPDATE CASCADE", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChiTiet ADD CONSTRAINT FK_PS_ChiTiet_DM_KhoanMucChiPhi FOREIGN KEY (KhoanMucChiPhi) REFERENCES DM_KhoanMucChiPhi(ID) ON UPDATE CASCADE", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The three Sys_form flags have no default, so existing rows read null until something
        ' sets them.
        objDatabase.ExecuteImmediate("alter table Sys_form Add TheoPhongBan bit null,TheoMaThongKeID bit null,TheoKhoanMucChiPhi bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The column is added as nullable with no default. The next update then sets 0 on rows
        ' that are still null. Rows inserted later without a value still get null, because no
        ' default is declared.
        objDatabase.ExecuteImmediate("alter table PS_BangKeGTGT Add KhongChiuThue bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_BangKeGTGT set KhongChiuThue=0 where KhongChiuThue is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' ThanhToanNgay is nullable with no default and is not backfilled here, so existing
        ' vouchers keep null.
        objDatabase.ExecuteImmediate("alter table PS_ChungTu Add ThanhToanNgay bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table PS_BangKeGTGT Add NhapKhau bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table PS_ChiTiet Add DonGiaChuaCK Numeric(24,8) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table PS_ChiTiet Add DonGiaChuaCKNT Numeric(24,8) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' smalldatetime stores values to the minute, so seconds are not kept in NgayBatDau or
        ' NgayKetThuc.
        objDatabase.ExecuteImmediate("Alter table DM_YeuToQuanLy Add NgayBatDau smalldatetime null,NgayKetThuc smalldatetime null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Once the constraint is gone, later runs fail on this drop and skip it. After the drop,
        ' Sys_BaoCao rows are no longer checked against the table that the constraint referenced.
        objDatabase.ExecuteImmediate("alter table Sys_BaoCao drop constraint FK_Sys_BaoCao_Sys_LoaiNghiepVu", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[DM_NoiDungChungTu] ADD [DuocThayDoiTKNo] Bit null,[DuocThayDoiTKCo] bit null,[DuocThayDoiTKThue] bit null ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' A NOT NULL column with a default is filled on every existing row when it is added. All
        ' current Sys_ButToanGiaVon rows therefore get ThuTu 1, as do new rows that leave the
        ' column out.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[Sys_ButToanGiaVon] ADD [ThuTu] int not null default 1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' This drop and the one below remove both foreign keys from Sys_ButToanGiaVon to
        ' DM_TaiKhoan. After them, account values stored in Sys_ButToanGiaVon are no longer
        ' checked against DM_TaiKhoan.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[Sys_ButToanGiaVon] drop constraint [FK_Sys_ButToanGiaVon_DM_TaiKhoan]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[Sys_ButToanGiaVon] drop constraint [FK_Sys_ButToanGiaVon_DM_TaiKhoan1]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Add [KhoChuyenDen] varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The add is followed by an ALTER COLUMN to the same definition. Where ChuyenKhoNoiBo
        ' already existed with different settings, the add fails and the alter brings it to
        ' nullable bit. On a fresh add, the alter just restates the definition.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Add [ChuyenKhoNoiBo] bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Alter Column [ChuyenKhoNoiBo] bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The year-suffixed tables only get the ALTER, not an ADD. Where a table lacks
        ' ChuyenKhoNoiBo, the statement fails and is skipped.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[BK_PS_ChiTiet_2005] Alter Column [ChuyenKhoNoiBo] bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[BK_PS_ChiTiet_2006] Alter Column [ChuyenKhoNoiBo] bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[BK_PS_ChiTiet_2007] Alter Column [ChuyenKhoNoiBo] bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[DM_TaiKhoan] Add [TKCongNo_PhaiTra] bit null ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' All four flags are NOT NULL with default 1. Existing rows of Sys_ThongTinKhachhang
        ' therefore get 1 in each flag when the columns are added.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[Sys_ThongTinKhachhang] Add  [DuocThayDoiMaTaiKhoan] bit not null default 1, [DuocThayDoiMaVatTu] bit not null default 1, [DuocThayDoiMaDoiTuongCongNo] bit not null default 1, [DuocThayDoiMaKhohang] bit not null default 1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' By default, SQL Server checks existing rows when a foreign key is added. If any TkNoID
        ' value has no matching DM_TaiKhoan.Sohieu, the constraint is not created, the error is
        ' skipped, and later rows stay unchecked. No cascade rule is given, so an account number
        ' in use can be neither renamed nor deleted while the key exists. The next statement does
        ' the same for TkCoID.
        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChiTiet ADD CONSTRAINT FK_PS_ChiTiet_DM_TaiKhoan FOREIGN KEY (TkNoID) REFERENCES DM_TaiKhoan(Sohieu)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChiTiet ADD CONSTRAINT FK_PS_ChiTiet_DM_TaiKhoan_1 FOREIGN KEY (TkCoID) REFERENCES DM_TaiKhoan(Sohieu)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChungTu] Alter Column [CTGoc] nvarchar(200) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Add [DoiTuongCongNoID_ChiTiet] varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' ChiTietTheoDoiTuong is NOT NULL with default 0, so every existing DM_NoiDungChungTu row
        ' starts with 0.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[DM_NoiDungChungTu] Add [ChiTietTheoDoiTuong] bit not null default 0", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Add [LoaiTien_ChiTiet] varchar(20),[TyGia_ChiTiet] Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Adds nine settings in one statement, so if any one of them already exists, none of the
        ' nine are added. The six bit flags default to 0 and LoaiTien defaults to 'VND'. Because
        ' they are NOT NULL, existing rows get those values. KhoHangID and LCTT are left null.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[DM_NoiDungChungTu] Add [TheoVuViec] bit not null default 0,TheoPhongBan bit not null default 0,TheoMaThongKe bit not null default 0,TheoKhoanMucChiPhi bit not null default 0,TheoThanhPham bit not null default 0,CoHoaHong bit not null default 0,LoaiTien varchar(10) not null default 'VND',KhoHangID varchar(20),LCTT varchar(4) ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Add [SoLuong2] Numeric(24,8),MoTaMathang nvarchar(100) ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Both flags default to 0 for existing rows. They sit next to the SoLuong2 and MoTaMathang
        ' columns just added to PS_ChiTiet.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[DM_NoiDungChungTu] Add [CoSoLuong2] bit not null default 0,CoMoTaMathang bit not null default 0 ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[Sys_BaoCao] Add [ChiDuLieuPhatSinh] bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE DM_NoiDungChungTu ADD PhieuIn varchar(100)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChiTiet ADD TonKhoHientai Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" drop table temp_qry_PhatSinh", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Widening a varchar keeps the existing values. Any value up to 254 characters now fits in
        ' TenMaySuDung.
        objDatabase.ExecuteImmediate("ALTER TABLE Sys_ThongTinKhachHang Alter column  TenMaySuDung varchar(254)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Both columns are NOT NULL with defaults, so existing rows get ',' in DauCachHangNghin
        ' and '.' in DauCachThapPhan. Each column holds exactly one character.
        objDatabase.ExecuteImmediate("ALTER TABLE Sys_ThongTinKhachHang Add  DauCachHangNghin char(1) not null default ',',DauCachThapPhan char(1) not null default '.'", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChiTiet ADD GiaVon Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' SapXep is an identity, so existing PS_ChungTu rows are numbered when it is added, and
        ' new rows get the next value. Inserts must not supply SapXep. On a rerun the column
        ' exists, so the add fails and no renumbering happens.
        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChungTu Add SapXep numeric(24,0) identity ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Add [ButToanChietKhau] bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Same add-then-alter pair as ChuyenKhoNoiBo: if ButToanChietKhau existed before with
        ' other settings, this alter leaves it as nullable bit.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Alter column [ButToanChietKhau] bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChungTu] Add ChungTuPhatSinhID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Seeds ChungTuPhatSinhID with each voucher's own ChungTuID. Rows already holding a value
        ' are left alone, so a rerun changes nothing.
        objDatabase.ExecuteImmediate(" Update PS_ChungTu set ChungTuPhatSinhID=ChungTuID where ChungTuPhatSinhID is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Add TKDoiUng varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The three columns are NOT NULL with defaults, so existing rows get these values. The N
        ' prefix makes the default a Unicode literal, which keeps the accented text in NguoiKy.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[Sys_ThongTinKhachHang] Add NguoiKy nvarchar(50) not null default N'Giám đốc',QuyetDinh varchar(4) not null default '15',DinhDangDonGia varchar(10) not null default '#,###'", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ChiTiet] Add TenVatTu_ChiTiet nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The trigger is disabled so that the bulk fill below does not fire trg_CapNhatChitiet. It
        ' is enabled again right after the update. Errors are skipped, so the enable still runs
        ' when the update fails. If the trigger does not exist, both the disable and the enable
        ' fail and are skipped.
        objDatabase.ExecuteImmediate("alter table PS_ChiTiet disable trigger trg_CapNhatChitiet", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' For each line that has a VatTuID but no stored name, the correlated subquery fetches
        ' TenvatTu from the DM_VatTu row with that ID. If no DM_VatTu row matches, the subquery
        ' yields null and the line stays unfilled. The next run then tries it again.
        objDatabase.ExecuteImmediate("Update PS_ChiTiet set TenVatTu_Chitiet=(Select TenvatTu from DM_VatTu where ID=PS_ChiTiet.VatTuID) where VatTuID is not null and TenvatTu_ChiTiet is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table PS_ChiTiet enable trigger trg_CapNhatChitiet", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' TienThue_VAT is numeric(24,0), so it holds whole amounts only: a value such as 1234.6 is
        ' rounded to 1235 when stored. The two account columns are varchar(10), narrower than the
        ' varchar(20) account columns elsewhere.
        objDatabase.ExecuteImmediate("Alter table PS_ChiTiet Add TienThue_VAT numeric(24,0),TkNoID_VAT varchar(10),TKCoID_VAT varchar(10)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_ChiTiet Add ButToanThueGTGT_TuChiTiet bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_ChiTiet Add KhongBangKe bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' These three statements use the default execution type rather than ContinueOnError. An
        ' error from dropping a trigger or procedure that is already gone is still absorbed by On
        ' Error Resume Next, so the statements after them run.
        objDatabase.ExecuteImmediate("Drop trigger  trg_CapNhatChitiet_AU", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        objDatabase.ExecuteImmediate("Drop trigger  trg_CapNhatChitiet_AI", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        objDatabase.ExecuteImmediate("drop proc sp_TongHopPhatSinh", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add KhongLenBangKeThue bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Renames PS_ChiTiet.BKThue to KhongCoThue in place, keeping its data. Once renamed, later
        ' runs find no BKThue column; the call fails and is skipped.
        objDatabase.ExecuteImmediate("EXEC sp_rename 'PS_ChiTiet.[BKThue]', 'KhongCoThue', 'COLUMN';", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add ChiThueNhapKhau bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_BangkeGTGT Add ChiPhiKhongHopLe bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Adds six columns in one statement. If any one of them already exists, none of the six
        ' are added.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add  VAT_Seri_ChiTiet varchar(20), VAT_So_ChiTiet varchar(20), VAT_Ngay_ChiTiet smalldatetime, TenDoiTuongCongNo_ChiTiet nvarchar(200), DiaChi_ChiTiet nvarchar(200), MaSoThue_ChiTiet varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add DaTinhNguocDonGia bit,DaTinhNguocNgoaiTe bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add ChiPhiKhongHopLe bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiChiPhiKhongHopLe bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The two flags are added as nullable, and the two updates below set them to 1 wherever
        ' they are still null. Existing DM_NoiDungChungTu rows therefore start with both flags on,
        ' while rows inserted later without a value get null.
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiKhongLenBangKeThue bit,TheoDoiKhongCoThue bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update DM_NoiDungChungTu Set TheoDoiKhongLenBangKeThue=1 where TheoDoiKhongLenBangKeThue is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update DM_NoiDungChungTu Set TheoDoiKhongCoThue=1 where TheoDoiKhongCoThue is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiChiThueNhapKhau bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiLCTT bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)


        objDatabase.ExecuteImmediate("Alter table Sys_ChungtuKetChuyen Add ChiKetChuyenKhiPhatSinhDoanhThu bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add TKKhoNhapID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Transfer lines (KhoChuyenDen not null and not empty) with no TkKhoNhapID yet take TkCoID,
        ' so values entered since an earlier run stay.
        objDatabase.ExecuteImmediate("Update PS_Chitiet set TkKhoNhapID=TkCoID  where (KhoChuyenDen<>'' and KhoChuyenDen is not null) and TkKhoNhapID is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' ViTri_SoCT is seeded from ViTri only where it is still null. A value changed after the
        ' first run therefore survives later runs.
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add ViTri_SoCT numeric(24,0)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_ChungTu Set ViTri_SoCT=ViTri where ViTri_SoCT is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_TaiKhoan Add NhacNhoSoDu bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Sets the new flag to 0 for all rows that are still null. Rows inserted later without a
        ' value still get null, because no default is declared.
        objDatabase.ExecuteImmediate("Update DM_TaiKhoan set NhacNhoSoDu=0 where NhacNhoSoDu is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add CoChietKhau bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The condition is ChietKhau>0, not a null check. For example, a row with ChietKhau 5 gets
        ' CoChietKhau 1, while a row with 0 or null keeps null. Because a flag already set to 1 is
        ' only set to 1 again, rerunning the update does no harm.
        objDatabase.ExecuteImmediate("Update DM_NoiDungChungTu set CoChietKhau=1 where ChietKhau>0", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add HanSuDung smalldatetime", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add BarCode varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiHanSuDung bit,TheoDoiBarCode bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Adds discount account and amount columns to the voucher header. The update below fills
        ' them from the discount lines of PS_ChiTiet.
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add TkChietKhauNo varchar(20),TKChietKhauCo varchar(20),TienChietKhau Numeric(24,8),TienChietKhauNT Numeric(24,8),ChietKhauTruocThue bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' For each header whose TKChietKhauNo is still null, finds its PS_ChiTiet lines with the
        ' same Thang and SoPhieu that have ButToanChietKhau=1. It takes a debit and a credit
        ' account from one of those lines (TOP 1 without ORDER BY picks an unspecified row) and
        ' sums PhatSinh and PhatSinhNT. For example, discount lines of 100 and 50 give
        ' TienChietKhau 150. A voucher with no discount line gets null in all four columns, so it
        ' is tried again on every run.
        objDatabase.ExecuteImmediate("Update PS_ChungTu set TKChietKhauNo=(Select top 1 TKNoID from PS_ChiTiet where  ButToanChietKhau=1 and Thang=PS_ChungTu.Thang and SoPhieu=PS_ChungTu.SoPhieu), TKChietKhauCo=(Select top 1 TKCoID from PS_ChiTiet where  ButToanChietKhau=1 and Thang=PS_ChungTu.Thang and SoPhieu=PS_ChungTu.SoPhieu),  TienChietKhau=(Select Sum(PhatSinh) from PS_ChiTiet where  ButToanChietKhau=1 and Thang=PS_ChungTu.Thang and SoPhieu=PS_ChungTu.SoPhieu), TienChietKhauNT=(Select sum(PhatSinhNT) from PS_ChiTiet where  ButToanChietKhau = 1 And Thang = PS_ChungTu.Thang And SoPhieu = PS_ChungTu.SoPhieu) where TKChietKhauNo is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add TkThueNo varchar(20),TKThueCo varchar(20),TienThue_ChungTu Numeric(24,8),TienThueNT_ChungTu Numeric(24,8),ThueSuat_ChungTu int", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Same method as the discount fill, but it uses lines with ButToanThueGTGT=1 and also
        ' takes ThueSuat from one such line. For example, VAT lines with PhatSinh 30 and 20 give
        ' TienThue_ChungTu 50. Vouchers without a VAT line keep TKThueNo null and are picked up
        ' again next run.
        objDatabase.ExecuteImmediate("Update PS_ChungTu set TKThueNo=(Select top 1 TKNoID from PS_ChiTiet where  ButToanThueGTGT=1 and Thang=PS_ChungTu.Thang and SoPhieu=PS_ChungTu.SoPhieu), TKThueCo=(Select top 1 TKCoID from PS_ChiTiet where  ButToanThueGTGT=1 and Thang=PS_ChungTu.Thang and SoPhieu=PS_ChungTu.SoPhieu),  TienThue_ChungTu=(Select Sum(PhatSinh) from PS_ChiTiet where  ButToanThueGTGT=1 and Thang=PS_ChungTu.Thang and SoPhieu=PS_ChungTu.SoPhieu), TienThueNT_ChungTu=(Select sum(PhatSinhNT) from PS_ChiTiet where  ButToanThueGTGT = 1 And Thang = PS_ChungTu.Thang And SoPhieu = PS_ChungTu.SoPhieu), ThueSuat_ChungTu=(Select Top 1 ThueSuat from PS_ChiTiet where  ButToanThueGTGT = 1 And Thang = PS_ChungTu.Thang And SoPhieu = PS_ChungTu.SoPhieu) where TKThueNo is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiDoanhSoTheoCap bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Adds the create-time and last-edit fields to the header. ThoiGianNhap is then seeded
        ' from NgayNhap, and only where it is still null.
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add ThoiGianNhap smalldatetime,UserChinhSuaID varchar(20),ThoiGianChinhSua smalldatetime", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_ChungTu set ThoigianNhap=NgayNhap where ThoiGianNhap is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' The same three audit columns are added to PS_Donhang, PS_BaoGia, TL_TamUngLuong and
        ' GT_ThanhPham_LenhSanXuat. Each table's ThoiGianNhap is seeded from its own date column:
        ' NgayDonHang, NgayBaoGia, NgayNhap and NgayLap respectively.
        objDatabase.ExecuteImmediate("Alter Table PS_Donhang Add ThoiGianNhap smalldatetime,UserChinhSuaID varchar(20),ThoiGianChinhSua smalldatetime", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_DonHang set ThoigianNhap=NgayDonHang where ThoiGianNhap is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_BaoGia Add ThoiGianNhap smalldatetime,UserChinhSuaID varchar(20),ThoiGianChinhSua smalldatetime", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_BaoGia set ThoigianNhap=NgayBaoGia where ThoiGianNhap is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table TL_TamUngLuong Add ThoiGianNhap smalldatetime,UserChinhSuaID varchar(20),ThoiGianChinhSua smalldatetime", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update TL_TamUngLuong set ThoigianNhap=NgayNhap where ThoiGianNhap is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table GT_ThanhPham_LenhSanXuat Add ThoiGianNhap smalldatetime,UserChinhSuaID varchar(20),ThoiGianChinhSua smalldatetime", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update GT_ThanhPham_LenhSanXuat set ThoigianNhap=NgayLap where ThoiGianNhap is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add NoiBo bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiNoiBo bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Copies the header's DoiTuongCongNoID to lines where the detail value is null or empty,
        ' matching on SoPhieu and Thang. If the header has no DoiTuongCongNoID, the subquery
        ' returns no row, so a line that held '' becomes null. A line with its own value is left
        ' untouched.
        objDatabase.ExecuteImmediate("Update PS_ChiTiet set DoiTuongCongNoID_ChiTiet=(Select DoiTuongCongNoID from  PS_ChungTu A where DoiTuongCongNoID is not null and A.SoPhieu=PS_ChiTiet.SoPhieu and A.Thang=PS_ChiTiet.Thang ) where DoituongCongNoID_ChiTiet is null or DoiTuongCongNoID_ChiTiet=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add TinhTrang integer", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_BangKeGTGT Add KieuHoaDonDauVao nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add PhiNgoai bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Adds the six invoice-view fields of a line in one statement, so they are added together
        ' or not at all. Amounts use numeric(24,8) like the other money columns.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add VatTuID_HD varchar(50),TenVatTu_HD nvarchar(255),DVT_HD nvarchar(50),DonGia_HD numeric(24,8),SoLuong_HD numeric(24,8),PhatSinh_HD numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiMatHangTheoHoaDon bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_YeuToQuanLy Add DoiTuongCongNoID varchar(50),TenDoiTuongCongNo nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Adds a KhongHienThi flag to five catalog tables. Each is nullable with no default and no
        ' backfill, so existing rows read null.
        objDatabase.ExecuteImmediate("Alter Table DM_VatTu Add KhongHienThi bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_LoaiVatTu Add KhongHienThi bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_DoiTuongCongNo Add KhongHienThi bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_TaiKhoan Add KhongHienThi bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_YeuToQuanLy Add KhongHienThi bit null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' BoID is varchar(20), the same type as DM_Bo.ID. No foreign key is created for it here.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add BoID varchar(20) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add TenBo_ChiTiet nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add SoLuongBo int ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiBo bit null ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_Bo alter column DVT nvarchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_ChiTiet Add DienGiai_Eng nvarchar(250)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table DM_NoiDungChungTu Add TheoDienGiaiEng bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The TyGiaNhoHon flag is added to the daily rate table, voucher headers, lines and both
        ' debt tables, all nullable and left null on existing rows.
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add TamUng numeric(24,8),TamUngNT numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_TyGiaNgay Add TyGiaNhoHon bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add TyGiaNhoHon bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add TyGiaNhoHon_Chitiet bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_CongNoHoaDon Add TyGiaNhoHon bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_CongNoHoaDon_PhaiTra Add TyGiaNhoHon bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' TyGia is replaced by TyGiaHoaDon. The stored rates are copied across before TyGia is
        ' dropped; once it is gone, later runs fail on the copy and skip it.
        objDatabase.ExecuteImmediate("Alter Table PS_CongNoHoadon Add TyGiaHoaDon numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_CongNoHoadon_PhaiTra Add TyGiaHoaDon numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_CongNoHoaDon set TyGiaHoaDon=TyGia where TyGiaHoaDon is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_CongNoHoaDon_PhaiTra set TyGiaHoaDon=TyGia where TyGiaHoaDon is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_CongNoHoaDon Drop column TyGia", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_CongNoHoaDon_PhaiTra Drop column TyGia", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' LoaiVatTuID_ChiTiet is a plain varchar(20) with no foreign key. The flag added next to
        ' DM_NoiDungChungTu sits beside it, like the other TheoDoi flags.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add LoaiVatTuID_ChiTiet varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiLoaiVatTu bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_ChiTiet Add TienThue_VATNT numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Adds company code and name to PS_CongNoHoaDon, then fills them from
        ' Sys_ThongTinKhachHang. TOP 1 without ORDER BY takes one unspecified row. If that table
        ' is empty, the subquery yields null, so rows stay unfilled and are retried next run. Rows
        ' that already have a non-empty value are not overwritten.
        objDatabase.ExecuteImmediate("Alter Table PS_CongNoHoaDon Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_CongNohoaDon set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_CongNohoaDon set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Same add-and-fill of MaCty and TenCty as for PS_CongNoHoaDon. The same pattern repeats
        ' below for the payable, FIFO, LIFO, TTDD and foreign currency movement tables, each
        ' filled from the same Sys_ThongTinKhachHang row.
        objDatabase.ExecuteImmediate("Alter Table PS_ThanhToanHoaDon Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_ThanhToanHoaDon set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_ThanhToanHoaDon set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_CongNoHoaDon_PhaiTra Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_CongNoHoaDon_PhaiTra set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_CongNoHoaDon_PhaiTra set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_ThanhToanHoaDon_PhaiTra Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_ThanhToanHoaDon_PhaiTra set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_ThanhToanHoaDon_PhaiTra set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_FIFO_VatTuNhap Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_FIFO_VatTuNhap set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_FIFO_VatTuNhap set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_FIFO_VatTuXuat Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_FIFO_VatTuXuat set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_FIFO_VatTuXuat set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_LIFO_VatTuNhap Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_LIFO_VatTuNhap set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_LIFO_VatTuNhap set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_LIFO_VatTuXuat Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_LIFO_VatTuXuat set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_LIFO_VatTuXuat set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_TTDD_VatTuNhap Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_TTDD_VatTuNhap set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_TTDD_VatTuNhap set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_TTDD_VatTuXuat Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_TTDD_VatTuXuat set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_TTDD_VatTuXuat set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_NgoaiTeNhap Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_NgoaiTeNhap set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_NgoaiTeNhap set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_NgoaiTeXuat Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_NgoaiTeXuat set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_NgoaiTeXuat set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The flag on the line is nullable with no backfill, so existing lines read null.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add KhongTuDongTinhPhatSinhTuSoLuongDonGia bit ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add TenVatTu_ChiTiet_HoaDon nvarchar(200) ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table Sys_ChungtuKetChuyen Add KhongKetChuyen bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Brings SD_TaiKhoan.LoaiTien from the varchar(5) it was created with up to varchar(20).
        ' Existing values are kept, since the column only gets wider.
        objDatabase.ExecuteImmediate("Alter Table SD_TaiKhoan Alter Column LoaiTien varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add TienThue_Noibo bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add SuaTienThue bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Sets SuaTienThue to 1 only on vouchers whose month does not appear in Sys_KhoaSo with
        ' KhoaSo=1. For example, if month 3 is marked and month 4 is not, month 4 vouchers get 1
        ' and month 3 vouchers stay null. Rows already holding a value are not touched.
        objDatabase.ExecuteImmediate("Update PS_ChungTu set SuaTienThue=1 where SuaTienThue is null and Thang not in (Select Thang from Sys_KhoaSo where KhoaSo=1)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_Chitiet Add SuaTienThue_ChiTiet bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table PS_CongNoHoaDon Add NoiBo bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_CongNoHoaDon_PhaiTra Add NoiBo bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add ChinhSuaMaVatTuHangLoatBangCauLenh bit,VatTuID_ChinhSua varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' For each internal transfer line, looks in the same voucher (Thang and SoPhieu) for a
        ' line with the same VatTuID whose KhoChuyenDen equals this line's KhoHangID, and stores
        ' its STT. For example, a line with KhoHangID 'K2' and item 'V1' links to the line with
        ' KhoChuyenDen 'K2', item 'V1' and STT 7, so STTLienKet becomes 7. With no match, it
        ' becomes null. This update is not limited to null rows, so every run recomputes the
        ' links.
        objDatabase.ExecuteImmediate("Update PS_ChiTiet set STTLienKet=(select Top 1 STT from PS_Chitiet A where A.Khochuyenden= pS_Chitiet.khohangid and A.Vattuid=PS_ChiTiet.Vattuid and A.Sophieu=PS_Chitiet.Sophieu and A.Thang=PS_ChiTiet.Thang) where chuyenkhonoibo = 1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Only lines whose text is exactly the short wording, with ButToanThueNK=1, are rewritten.
        ' After one run they no longer match, so later runs change nothing.
        objDatabase.ExecuteImmediate("Update PS_ChiTiet set DienGiai=N'Thuế nhập khẩu phải nộp nhà nước'  where ButToanThueNK=1 and DienGiai=N'Thuế nhập khẩu'", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' This runs after the earlier nvarchar(200) change, so CTGoc ends as nvarchar(300) and
        ' keeps its accented text.
        objDatabase.ExecuteImmediate("Alter table PS_ChungTu alter column CTGoc nvarchar(300)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' These two final defaults use the default execution type. A failure is still absorbed by
        ' On Error Resume Next. Existing null values of NoiBo and TinhTrang become 0, and non-null
        ' values are kept.
        objDatabase.ExecuteImmediate("update PS_ChiTiet set NoiBo=0 where NoiBo is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        objDatabase.ExecuteImmediate("update PS_ChungTu set TinhTrang=0 where TinhTrang is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
    End Sub
    ''' <summary>
    ''' Retypes money, rate and percent columns to numeric(24,8): 8 decimal places and up to 16
    ''' digits before the point. For example, 1234567890123456.12345678 fits, but a value with 17
    ''' integer digits would make the ALTER fail and be skipped, and that column keeps its old type.
    ''' Columns that do not exist on a database also fail and are skipped.
    ''' </summary>
    Private Sub SuaDoiKieuNumericChoMotSoCot(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column ThueSuat numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column DoanhSo numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column ThueSuatNK numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column TienThueNK numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column TienThueNKNT numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column ChietKhau numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column HoaHong numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column DonGiaChuaCK numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column DonGiaChuaCKNT numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column TyGia_ChiTiet numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column TonKhoHientai numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column GiaVon numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column ChiPhiMuaHang numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column ChiPhiMuaHangNT numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column TienChietKhauTruocThue numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column TienChietKhauTruocThueNT numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column MucChietKhau numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Alter column MucChietKhauNT numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Retypes the header's rate, discount, debt and tax totals to the same numeric(24,8). This
        ' includes TienChietKhau and TienThue_ChungTu, which ThayDoi_CauTrucBang added.
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Alter column TyGia numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Alter column TienChietKhau numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Alter column TienChietKhauNT numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Alter column Congno numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Alter column TienThue_ChungTu numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Alter column TienThueNT_ChungTu numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' LoaiTien on the voucher header becomes varchar(20) and nullable. That matches the width
        ' used for SD_TaiKhoan.LoaiTien.
        objDatabase.ExecuteImmediate("alter table PS_ChungTu alter column LoaiTien VarChar(20) null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table PS_Chungtu alter column tygia numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table PS_Chitiet alter column tygia_chitiet numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The daily rate table's TyGia gets the same eight-decimal precision as the voucher and
        ' line rates, so a rate copied between them is not rounded.
        objDatabase.ExecuteImmediate("alter table DM_Tygiangay alter column tygia numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Widens DVT to nvarchar(50) in two production tables. Existing unit names are kept.
        objDatabase.ExecuteImmediate("alter table GT_DM_CongDoan_ThanhPham alter column DVT nvarchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table GT_ThanhPham_DinhMuc621 alter column DVT nvarchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' The flag is seeded to 1 wherever it is null, so existing DM_NoiDungChungTu rows start
        ' with it on. Rows added later without a value get null.
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add HienThiGiaVon bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update DM_NoiDungChungTu set HienThiGiavon=1 where HienThiGiaVon is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add DiaChiGiaohang nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add ChoPhepXuatQuaLuongTon bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' TyLeChietKhau uses the same numeric(24,8) type as the other header amounts.
        objDatabase.ExecuteImmediate("Alter table PS_ChungTu Add TyLeChietKhau numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add AnThongTinHangHoa bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add SuaGiaVonBangTay bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add DalapBaocao bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Unlike the other money columns, GiaVonChuan keeps four decimal places, so 12.34567 is
        ' stored as 12.3457.
        objDatabase.ExecuteImmediate("Alter table PS_ChiTiet Add GiaVonChuan numeric(24,4)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
    End Sub
    ''' <summary>
    ''' Widens SoPhieu to varchar(50) on the voucher header, its lines, the VAT list and the debt
    ''' and currency tables, and rebuilds the keys on (Thang, SoPhieu). The widening is only
    ''' attempted after the key constraints that cover SoPhieu are dropped. A table's constraints
    ''' are only dropped when information_schema shows its SoPhieu is shorter than 50. On a database
    ''' already at 50, the constraints stay in place, and the ADD CONSTRAINT statements fail because
    ''' the names are taken, so the keys are left as they are.
    ''' </summary>
    Private Sub ThayDoiChieuDaiCotSoPhieu(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next

        ' The query returns one row when PS_ChungTu.SoPhieu exists with a maximum length below 50,
        ' so a Rows count above 0 means the column still needs widening.
        If objDatabase.ExecuteWithResults("select * from information_schema.columns where table_name = 'PS_ChungTu' and column_name = 'SoPhieu' and CHARACTER_MAXIMUM_LENGTH<50").Rows > 0 Then
            ' Both foreign keys that point at PS_ChungTu are dropped before its primary key,
            ' because a key that other tables reference cannot be dropped. The names must match
            ' the ones recreated below.
            objDatabase.ExecuteImmediate("alter table PS_chitiet drop constraint FK_PS_CHiTiet_PS_ChungTu", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
            objDatabase.ExecuteImmediate("alter table PS_BangkeGTGT drop constraint FK_PS_BangkeGTGT_PS_ChungTu", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
            objDatabase.ExecuteImmediate("alter table PS_Chungtu drop constraint PK_PS_ChungTu", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        End If
        ' The column is widened on all three tables, keeping NOT NULL, because primary key columns
        ' cannot be null. The child columns are given the same type as the parent, which the
        ' foreign keys recreated below require.
        objDatabase.ExecuteImmediate("alter table PS_Chungtu alter column sophieu varchar(50) not null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table PS_chitiet alter column sophieu varchar(50) not null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("alter table PS_BangkeGTGT alter column sophieu varchar(50) not null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The primary key comes back first, because the two foreign keys below reference it. It is
        ' still (Thang, SoPhieu), so a voucher number can repeat in different months but not
        ' within one month.
        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChungTu ADD CONSTRAINT PK_PS_ChungTu Primary Key (Thang,SoPhieu)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' With ON UPDATE CASCADE and ON DELETE CASCADE, changing a voucher's Thang or SoPhieu
        ' rewrites its PS_ChiTiet lines, and deleting the voucher deletes them. For example,
        ' renumbering voucher 'PX01' in month 3 to 'PX02' moves all of its lines along with it.
        ' The next statement gives PS_BangkeGTGT the same rules.
        objDatabase.ExecuteImmediate("ALTER TABLE PS_chitiet ADD CONSTRAINT FK_PS_CHiTiet_PS_ChungTu FOREIGN KEY (Thang,SoPhieu) REFERENCES PS_ChungTu(Thang,SoPhieu) ON UPDATE CASCADE ON DELETE CASCADE", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE PS_BangkeGTGT ADD CONSTRAINT FK_PS_BangkeGTGT_PS_ChungTu FOREIGN KEY (Thang,SoPhieu)  REFERENCES PS_ChungTu(Thang,SoPhieu) ON UPDATE CASCADE ON DELETE CASCADE", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Same check for PS_Congnohoadon. Its key is named PK_PS_HoaDon, so that name must be used
        ' both to drop it and to recreate it.
        If objDatabase.ExecuteWithResults("select * from information_schema.columns where table_name = 'PS_Congnohoadon' and column_name = 'SoPhieu' and CHARACTER_MAXIMUM_LENGTH<50").Rows > 0 Then
            objDatabase.ExecuteImmediate("alter table PS_CongNoHoaDon drop constraint PK_PS_HoaDon", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        End If
        ' Widen and re-key; the key is recreated as (Thang, SoPhieu). No foreign key to this table
        ' is dropped or recreated here.
        objDatabase.ExecuteImmediate("alter table PS_Congnohoadon alter column SoPhieu varchar(50) not null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE PS_Congnohoadon ADD CONSTRAINT PK_PS_HoaDon Primary Key (Thang,SoPhieu)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Same drop, widen and re-key sequence for the payable table, whose key is named after the
        ' table.
        If objDatabase.ExecuteWithResults("select * from information_schema.columns where table_name = 'PS_CongNoHoaDon_PhaiTra' and column_name = 'SoPhieu' and CHARACTER_MAXIMUM_LENGTH<50").Rows > 0 Then
            objDatabase.ExecuteImmediate("alter table PS_CongNoHoaDon_PhaiTra drop constraint PK_PS_CongNoHoaDon_PhaiTra", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        End If
        objDatabase.ExecuteImmediate("alter table PS_CongNoHoaDon_PhaiTra alter column SoPhieu varchar(50) not null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE PS_CongNoHoaDon_PhaiTra ADD CONSTRAINT PK_PS_CongNoHoaDon_PhaiTra Primary Key (Thang,SoPhieu)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Same sequence for PS_NgoaiTeNhap. Its key is recreated on (Thang, SoPhieu) like the
        ' others.
        If objDatabase.ExecuteWithResults("select * from information_schema.columns where table_name = 'PS_NgoaiTeNhap' and column_name = 'SoPhieu' and CHARACTER_MAXIMUM_LENGTH<50").Rows > 0 Then
            objDatabase.ExecuteImmediate("alter table PS_NgoaiTeNhap drop constraint PK_PS_NgoaiTeNhap", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        End If
        objDatabase.ExecuteImmediate("alter table PS_NgoaiTeNhap alter column SoPhieu varchar(50) not null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE PS_NgoaiTeNhap ADD CONSTRAINT PK_PS_NgoaiTeNhap Primary Key (Thang,SoPhieu)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' PS_TTDD_VatTuNhap only gets the widening. No constraint is dropped or recreated around
        ' it, and no length check comes before it.
        objDatabase.ExecuteImmediate("alter table PS_TTDD_VatTuNhap alter column SoPhieu varchar(50) not null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Adds the netting fields to PS_ChiTiet: a netting account, a netting party ID and a
        ' CanTruCongNo flag. All are nullable with no backfill, so existing lines read null.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add TKCongno_CanTru varchar(20) ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add DoiTuongCongNoID_ChiTiet_CanTru varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add CanTruCongNo bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' QuyCach and NhanHieu are added with the same varchar(50) type to the voucher, order,
        ' quotation and request line tables, so the values can be copied between them without
        ' truncation.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add QuyCach varchar(50),NhanHieu varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_DonhangChiTiet Add QuyCach varchar(50),NhanHieu varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_BaoGiaChiTiet Add QuyCach varchar(50),NhanHieu varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_PhieuYeuCauChiTiet Add QuyCach varchar(50),NhanHieu varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Both flags are added in one statement, so they are added together or not at all.
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoDoiTheoQuyCach bit,TheoDoiTheoNhanHieu bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The two stock limit columns use numeric(24,8) like the other quantity columns on a line.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add TonKhoToiThieu_ChiTiet numeric(24,8),TonKhoToiDa_ChiTiet numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

    End Sub
End Module
