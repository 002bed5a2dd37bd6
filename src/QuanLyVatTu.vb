' Brings an inventory database up to the schema the program expects, then installs three delete
' triggers. ThuTuc_QuanLyVatTu is the entry point: it runs QuanLyBang first, sending each DDL or
' backfill statement straight to the server through SQLDMO. It then calls the three trigger
' builders, which share one pattern. Each writes a SQL script to a file under sTempPath and hands
' it to ThucthiSQLFile with the database name. The trigger builders write to the shared sTempFile
' and sOutPutFile rather than locals, so each call overwrites the paths set by the one before.
Imports System.IO
Module QuanLyVatTu
    ''' <summary>
    ''' Takes an open SQLDMO database. Table work must come first, because each trigger is created
    ''' ON a table that QuanLyBang creates (PS_TTDD_VatTuNhap, PS_FIFO_VatTuNhap, PS_LIFO_VatTuNhap)
    ''' and deletes from its matching issue table.
    ''' </summary>
    Public Sub ThuTuc_QuanLyVatTu(ByVal objDatabase As SQLDMO.Database)

        ' Every statement in QuanLyBang ignores its own errors, so this call never stops the
        ' trigger steps that follow.
        QuanLyBang(objDatabase)
        trg_XoaTTDD_VatTuNhap(objDatabase)
        trg_XoaFIFO_VatTuNhap(objDatabase)
        trg_XoaLIFO_VatTuNhap(objDatabase)
    End Sub
    ''' <summary>
    ''' Runs a fixed, ordered list of schema changes. A table is created before any foreign key or
    ''' column change that names it, and a column is added before the UPDATE that backfills it.
    ''' Moving a statement above its prerequisite makes it fail, and that failure goes unreported.
    ''' </summary>
    Private Sub QuanLyBang(ByVal objDatabase As SQLDMO.Database)
        ' Any failing statement is skipped and execution moves to the next line with no message.
        ' On a repeat run, a CREATE or ADD for an object that already exists fails and is passed
        ' over. The WHERE ... IS NULL backfills only touch rows still unset.
        On Error Resume Next
        Dim sSQL As String
        ' ON DELETE CASCADE means deleting a material type removes its rows in DM_ChietKhau. ON
        ' UPDATE CASCADE means renaming its ID rewrites LoaiVatTuID there.
        sSQL = " ALTER TABLE [dbo].[DM_ChietKhau] ADD CONSTRAINT [FK_DM_ChietKhau_DM_LoaiVattu] FOREIGN KEY ([LoaiVatTuID]) REFERENCES [dbo].[DM_LoaiVattu] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        ' When SQL Server adds a NOT NULL column that has a default, it fills existing rows with
        ' that default. Every current DM_VatTu row therefore gets TheoDoiChiPhi = 0, and the PPTGV
        ' and ThuTu additions below get 1.
        sSQL = " ALTER TABLE [dbo].[DM_VatTu] Add [TheoDoiChiPhi] bit not null default 0"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")

        sSQL = " ALTER TABLE [dbo].[DM_VatTu] Add GiaMuaNT Numeric(24,8),GiaBanNT Numeric(24,8)"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")

        sSQL = " ALTER TABLE [dbo].[DM_VatTu] ADD [TKDoanhSo] varchar(20) null"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")

        sSQL = " ALTER TABLE [dbo].[DM_VatTu] ADD [PPTGV] int not null default 1"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        sSQL = " ALTER TABLE [dbo].[DM_Khohang] ADD [ThuTu] int not null default 1"
        objDatabase.ExecuteImmediate(sSQL)

        ' Holds a cost value per material per month (Thang), with a numeric identity key. Nothing
        ' here makes Thang plus VatTuID unique, so the same pair can appear more than once.
        sSQL = "CREATE TABLE [dbo].[TK_GiaVonTongHop] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_TK_GiaVonTongHop PRIMARY KEY ,Thang int not null,[VatTuID] varchar(50) not NULL,GiaVon Numeric(24,8))"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        ' With cascade, changing a DM_VatTu ID from A to B rewrites VatTuID here from A to B, and
        ' deleting the material deletes its rows.
        sSQL = " ALTER TABLE [dbo].[TK_GiaVonTongHop] ADD CONSTRAINT [FK_TK_GiaVonTongHop_DM_VatTu] FOREIGN KEY ([VatTuID]) REFERENCES [dbo].[DM_VatTu] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")

        sSQL = "CREATE TABLE [dbo].[TK_GiaVonTheoKho] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_TK_GiaVonTheoKho PRIMARY KEY ,Thang int not null,[VatTuID] varchar(50) not NULL,[KhoHangID] varchar(50) not null,GiaVon Numeric(24,8))"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        sSQL = "CREATE TABLE [dbo].[TK_TonKho] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_TK_TonKho PRIMARY KEY ,Thang int not null,[VatTuID] varchar(50) not NULL,[KhoHangID] varchar(50) not NULL,[TonKho] Numeric(24,8))"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        sSQL = " ALTER TABLE [dbo].[TK_TonKho] Add [TonTien] Numeric(24,8)"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        ' Both foreign keys are added in one ALTER TABLE statement. If either fails, the statement
        ' as a whole is rejected, and the error is then skipped.
        sSQL = " ALTER TABLE [dbo].[TK_GiaVonTheoKho] ADD CONSTRAINT [FK_TK_GiaVonTheoKho_DM_VatTu] FOREIGN KEY ([VatTuID]) REFERENCES [dbo].[DM_VatTu] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE,CONSTRAINT [FK_TK_GiaVonTheoKho_DM_KhoHang] FOREIGN KEY ([KhoHangID]) REFERENCES [dbo].[DM_KhoHang] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")

        sSQL = "Alter table DM_VatTu add ThueSuat Numeric(24,8) null"
        objDatabase.ExecuteImmediate(sSQL)
        ' The composite primary key allows at most one conversion ratio (TyLe) per material and
        ' unit name. TyLeLonHon is nullable here, which is why the next statement backfills it.
        sSQL = "CREATE TABLE [dbo].[DM_VatTu_DVT] ([VatTuID] [varchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[DVT] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[TyLe] Numeric(24,8) NOT NULL ,[TyLeLonHon] [bit] Constraint PK_DM_Vattu_DVT PRIMARY KEY ([VatTuID],[DVT])) ON [PRIMARY]"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        ' Sets the flag to 0 wherever it was left null, so readers can treat the column as a plain
        ' true or false.
        sSQL = "Update DM_VatTu_DVT set TyleLonHon=0 where TyLeLonHon is null"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = " ALTER TABLE [dbo].[DM_Vattu_DVT] ADD CONSTRAINT [FK_DM_Vattu_DVT_DM_Vattu] FOREIGN KEY ([VatTuID]) REFERENCES [dbo].[DM_Vattu] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        ' Receipt lines for one costing mode. Each row is keyed by an identity ID, and Thang plus
        ' SoPhieu identify the voucher that the delete trigger matches on. The columns added below
        ' extend this table in place, so they exist only after this create (or an earlier run)
        ' succeeded.
        sSQL = "CREATE TABLE [dbo].[PS_TTDD_VatTuNhap] ([Thang] [int] NOT NULL ,[SoPhieu] [varchar] (20) NOT NULL ,[NgayNhap] [smalldatetime] NOT NULL ,[SoCT] [nvarchar] (50) not NULL ,[NgayCT] [smalldatetime] NOT NULL ,KhoHangID varchar(20),VatTuID varchar(20),SoLuongNhap Numeric(24,8),DonGia Numeric(24,8),DonGiaNT Numeric(24,8),PhatSinh Numeric(24,8),[PhatSinhNT] Numeric(24,8) NULL ,[TKNoID] [varchar] (20) NULL ,[TKCoID] [varchar] (20) NULL ,[LoaiTien] [varchar] (20) NULL ,[TyGia] Numeric(24,8) NULL,ViTri numeric(24,0),[ID] [numeric] (24,0) IDENTITY (1, 1)  constraint PK_PS_TTDD_VatTuNhap Primary key ) ON [PRIMARY]"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        sSQL = "Alter Table PS_TTDD_VatTuNhap  Add DoiTuongCongNoID varchar(50), TenDoiTuongCongNo nvarchar(120)"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        sSQL = "Alter Table PS_TTDD_VatTuNhap  Add TenVatTu nvarchar(120), DVT nvarchar(10)"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        sSQL = "Alter Table PS_TTDD_VatTuNhap  Add SoLuongXuatNgay Numeric(24,8)"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        sSQL = "Alter Table PS_TTDD_VatTuNhap  Add LohangID varchar(20)"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)

        ' Issue lines that link a receipt voucher (SoPhieuNhap, ThangNhap) to an issue voucher
        ' (SoPhieuXuat, ThangXuat). trg_XoaTTDD_VatTuNhap clears rows here when either side's
        ' receipt row is deleted.
        sSQL = "CREATE TABLE [dbo].[PS_TTDD_VatTuXuat] ([SoPhieuNhap] [varchar] (20)  NOT NULL ,[ThangNhap] [int] NOT NULL ,[SoPhieuXuat] [varchar] (20) NOT NULL ,[ThangXuat] [int] NOT NULL ,[NgayXuat] [datetime] NULL ,VatTuID varchar(20),SoLuongXuat Numeric(24,8),[ID] [numeric] (24,0) IDENTITY (1, 1)  constraint PK_PS_TTDD_VatTuXuat Primary key ) ON [PRIMARY]"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        ' DM_Lohang must exist before the foreign key from PS_ChiTiet below can be added.
        sSQL = "CREATE TABLE [dbo].[DM_Lohang] ([ID] varchar(20) not null Constraint PK_DM_Lohang PRIMARY KEY ,TenLohang nvarchar(100),GhiChu nvarchar(100))"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        sSQL = "Alter table PS_ChiTiet Add LoHangID varchar(20)"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        ' This key cascades only on update. Deleting a DM_Lohang row that a PS_ChiTiet line still
        ' references is rejected, not cascaded.
        sSQL = " ALTER TABLE [dbo].[PS_ChiTiet] ADD CONSTRAINT [FK_PS_ChiTiet_DM_LoHang] FOREIGN KEY ([LoHangID]) REFERENCES [dbo].[DM_Lohang] ([ID]) ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        sSQL = " ALTER TABLE [dbo].[DM_NoiDungChungTu] ADD [TheoLohang] Bit null"
        objDatabase.ExecuteImmediate(sSQL)

        objDatabase.ExecuteImmediate("GO")
        ' Same layout as the TTDD receipt table, with LoHangID and STT added. The FIFO issue and
        ' cost tables below reference its vouchers by SoPhieu and Thang.
        sSQL = "CREATE TABLE [dbo].[PS_FIFO_VatTuNhap] ([Thang] [int] NOT NULL ,[SoPhieu] [varchar] (20) NOT NULL ,[NgayNhap] [smalldatetime] NOT NULL ,[SoCT] [nvarchar] (50) not NULL ,[NgayCT] [smalldatetime] NOT NULL ,KhoHangID varchar(20),LoHangID varchar(20),VatTuID varchar(20),TenVatTu nvarchar(120),DVT nvarchar(10),SoLuongNhap Numeric(24,8),SoLuongXuatNgay Numeric(24,8),DonGia Numeric(24,8),DonGiaNT Numeric(24,8),PhatSinh Numeric(24,8),[PhatSinhNT] Numeric(24,8) NULL ,[TKNoID] [varchar] (20) NULL ,[TKCoID] [varchar] (20) NULL ,[LoaiTien] [varchar] (20) NULL ,[TyGia] Numeric(24,8) NULL,ViTri numeric(24,0),STT numeric(24,0),[ID] [numeric] (24,0) IDENTITY (1, 1)  constraint PK_PS_FIFO_VatTuNhap Primary key ) ON [PRIMARY]"

        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        sSQL = "CREATE TABLE [dbo].[PS_FIFO_VatTuXuat] ([SoPhieuNhap] [varchar] (20)  NOT NULL ,[ThangNhap] [int] NOT NULL ,SoCTNhap varchar(20),[SoPhieuXuat] [varchar] (20) NOT NULL ,[ThangXuat] [int] NOT NULL ,[NgayXuat] [datetime] NULL ,SoCTXuat varchar(20),LohangID varchar(20),VatTuID varchar(20),SoLuongXuat Numeric(24,8),GiaXuat Numeric(24,8),STT numeric(24,0),[ID] [numeric] (24,0) IDENTITY (1, 1)  constraint PK_PS_FIFO_VatTuXuat Primary key ) ON [PRIMARY]"

        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)


        sSQL = "CREATE TABLE [dbo].[TK_GiaVonFIFO] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_TK_GiaVonFIFO PRIMARY KEY ,Thang int not null,SoPhieu varchar(20) not null,SoCT varchar(20),LoHangID varchar(20),[VatTuID] varchar(50) not NULL,GiaVon Numeric(24,8),STT numeric(24,0))"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        sSQL = "Alter table PS_ChiTiet Add STTLienKet numeric(24,0)"
        objDatabase.ExecuteImmediate(sSQL)
        ' The default constraint is dropped first because SQL Server will not alter a column that
        ' a default constraint depends on. If the constraint is already gone, this fails silently
        ' and the ALTER COLUMN still runs.
        sSQL = "alter table DM_VatTu_DVT drop constraint DF_DM_VatTu_DVT_TyLe"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter table DM_VatTu_DVT Alter column TyLe Numeric(24,8) not null"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter table PS_Chitiet Add ChiPhiMuaHang Numeric(24,8)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter table PS_Chitiet Add ChiPhiMuaHangNT Numeric(24,8)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter Table DM_VatTu Add BarCode varchar(20)"
        objDatabase.ExecuteImmediate(sSQL)
        ' Price list per material and debtor type. The ALTER COLUMN that follows resets
        ' LoaiDoiTuongCongNoID to varchar(20) on databases where the table already existed, so its
        ' type matches the column the foreign key joins to.
        sSQL = "Create Table DM_BangGia_LoaiDoiTuongCongNo (ID numeric(24,0) identity constraint PK_DM_BangGia_LoaiDoiTuongCongno Primary Key, VatTuID varchar(50),LoaiDoiTuongCongNoID varchar(20),TenLoaiDoiTuongCongno nvarchar(200),DonGia Numeric(24,8),DonGiaNT Numeric(24,8))"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter table DM_BangGia_LoaiDoiTuongCongNo Alter column LoaiDoiTuongCongNoID varchar(20)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = " ALTER TABLE [dbo].[DM_BangGia_LoaiDoiTuongCongNo] ADD CONSTRAINT [FK_DM_BangGia_LoaiDoiTuongCongNo_DM_Vattu] FOREIGN KEY ([VatTuID]) REFERENCES [dbo].[DM_Vattu] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = " ALTER TABLE [dbo].[DM_BangGia_LoaiDoiTuongCongNo] ADD CONSTRAINT [FK_DM_BangGia_LoaiDoiTuongCongNo_DM_LoaiDoiTuongCongNo] FOREIGN KEY ([LoaiDoiTuongCongNoID]) REFERENCES [dbo].[DM_LoaiDoiTuongCongNo] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Create Table DM_BangGia_DoiTuongCongNo (ID numeric(24,0) identity constraint PK_DM_BangGia_DoiTuongCongno Primary Key, VatTuID varchar(50),DoiTuongCongNoID varchar(20),TenDoiTuongCongno nvarchar(200),DonGia Numeric(24,8),DonGiaNT Numeric(24,8))"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = " ALTER TABLE [dbo].[DM_BangGia_DoiTuongCongNo] ADD CONSTRAINT [FK_DM_BangGia_DoiTuongCongNo_DM_Vattu] FOREIGN KEY ([VatTuID]) REFERENCES [dbo].[DM_Vattu] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter table DM_BangGia_DoiTuongCongNo Alter column DoiTuongCongNoID varchar(20)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = " ALTER TABLE [dbo].[DM_BangGia_DoiTuongCongNo] ADD CONSTRAINT [FK_DM_BangGia_DoiTuongCongNo_DM_DoiTuongCongNo] FOREIGN KEY ([DoiTuongCongNoID]) REFERENCES [dbo].[DM_DoiTuongCongNo] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        ' Price by date per material. DenNgay and MucChietKhau are added afterwards, so older
        ' databases gain them through the ALTER below.
        sSQL = "Create Table DM_BangGia_TheoNgay (ID numeric(24,0) identity constraint PK_DM_BangGia_TheoNgay Primary Key, VatTuID varchar(50),Ngay smalldatetime,DonGia Numeric(24,8),DonGiaNT Numeric(24,8))"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = " ALTER TABLE [dbo].[DM_BangGia_TheoNgay] ADD CONSTRAINT [FK_DM_BangGia_TheoNgay_DM_Vattu] FOREIGN KEY ([VatTuID]) REFERENCES [dbo].[DM_Vattu] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE "
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter Table TK_TonKho Add LohangID varchar(20)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter Table DM_BangGia_TheoNgay Add DenNgay smalldatetime,MucChietKhau numeric(24,8)"
        objDatabase.ExecuteImmediate(sSQL)
        ' Rows created before DenNgay existed get an end date equal to their start date. A row
        ' with Ngay of the 5th therefore covers only the 5th.
        sSQL = "Update DM_BangGia_TheoNgay set DenNgay=Ngay where DenNgay is null"
        objDatabase.ExecuteImmediate(sSQL)
        ' LIFO receipt table, column for column the same as the FIFO receipt table, so later
        ' ALTERs add each new column to both.
        sSQL = "CREATE TABLE [dbo].[PS_LIFO_VatTuNhap] ([Thang] [int] NOT NULL ,[SoPhieu] [varchar] (20) NOT NULL ,[NgayNhap] [smalldatetime] NOT NULL ,[SoCT] [nvarchar] (50) not NULL ,[NgayCT] [smalldatetime] NOT NULL ,KhoHangID varchar(20),LoHangID varchar(20),VatTuID varchar(20),TenVatTu nvarchar(120),DVT nvarchar(10),SoLuongNhap Numeric(24,8),SoLuongXuatNgay Numeric(24,8),DonGia Numeric(24,8),DonGiaNT Numeric(24,8),PhatSinh Numeric(24,8),[PhatSinhNT] Numeric(24,8) NULL ,[TKNoID] [varchar] (20) NULL ,[TKCoID] [varchar] (20) NULL ,[LoaiTien] [varchar] (20) NULL ,[TyGia] Numeric(24,8) NULL,ViTri numeric(24,0),STT numeric(24,0),[ID] [numeric] (24,0) IDENTITY (1, 1)  constraint PK_PS_LIFO_VatTuNhap Primary key ) ON [PRIMARY]"

        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        sSQL = "CREATE TABLE [dbo].[PS_LIFO_VatTuXuat] ([SoPhieuNhap] [varchar] (20)  NOT NULL ,[ThangNhap] [int] NOT NULL ,SoCTNhap varchar(20),[SoPhieuXuat] [varchar] (20) NOT NULL ,[ThangXuat] [int] NOT NULL ,[NgayXuat] [datetime] NULL ,SoCTXuat varchar(20),LohangID varchar(20),VatTuID varchar(20),SoLuongXuat Numeric(24,8),GiaXuat Numeric(24,8),STT numeric(24,0),[ID] [numeric] (24,0) IDENTITY (1, 1)  constraint PK_PS_LIFO_VatTuXuat Primary key ) ON [PRIMARY]"

        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)

        sSQL = "CREATE TABLE [dbo].[TK_GiaVonLIFO] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_TK_GiaVonLIFO PRIMARY KEY ,Thang int not null,SoPhieu varchar(20) not null,SoCT varchar(20),LoHangID varchar(20),[VatTuID] varchar(50) not NULL,GiaVon Numeric(24,8),STT numeric(24,0))"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")

        sSQL = "CREATE TABLE [dbo].[DM_QuyCach] (QuyCach varchar(50) Constraint PK_DM_QuyCach PRIMARY KEY ,GhiChu nvarchar(100))"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")
        sSQL = "CREATE TABLE [dbo].[DM_NhanHieu] (NhanHieu varchar(50) Constraint PK_DM_NhanHieu PRIMARY KEY,GhiChu nvarchar(100) )"
        objDatabase.ExecuteImmediate(sSQL)
        objDatabase.ExecuteImmediate("GO")

        ' Expiry date is added to all three receipt tables so each costing mode carries the same
        ' columns.
        sSQL = "Alter Table PS_FIFO_VatTuNhap Add HanSuDung smalldatetime"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter Table PS_LIFO_VatTuNhap Add HanSuDung smalldatetime"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter Table PS_TTDD_VatTuNhap Add HanSuDung smalldatetime"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter Table PS_TTDD_VatTuNhap Add STT numeric(24,0)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Alter Table TK_GiaVonFIFO Add Phatsinh numeric(24,8),PhatSinhNT numeric(24,8),SoLuongXuat numeric(24,8)"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter Table TK_GiaVonLIFO Add Phatsinh numeric(24,8),PhatSinhNT numeric(24,8),SoLuongXuat numeric(24,8)"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter Table PS_FIFO_VatTuNhap Add NoiBo bit"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter Table PS_FIFO_VatTuXuat Add NoiBo bit"
        objDatabase.ExecuteImmediate(sSQL)

        ' numeric(24,16) keeps 16 decimal places for a quantity ratio.
        sSQL = "Alter table TK_GiaVonFIFO Add TyLeSoLuong numeric(24,16)"
        objDatabase.ExecuteImmediate(sSQL)
        ' Rows that existed before the column was added get a ratio of 1, which leaves their
        ' quantities unscaled. The same backfill is repeated for each FIFO and LIFO table below.
        sSQL = "Update TK_GiaVonFIFO set TyLeSoLuong=1 where TyLesoLuong is null"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter table PS_FIFO_VatTuNhap Add TyLeSoLuong numeric(24,16)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Update PS_FIFO_VatTuNhap set TyLeSoLuong=1 where TyLesoLuong is null"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter table PS_FIFO_VatTuXuat Add TyLeSoLuong numeric(24,16)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Update PS_FIFO_VatTuXuat set TyLeSoLuong=1 where TyLesoLuong is null"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter table TK_GiaVonLIFO Add TyLeSoLuong numeric(24,16)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Update TK_GiaVonLIFO set TyLeSoLuong=1 where TyLesoLuong is null"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter table PS_LIFO_VatTuNhap Add TyLeSoLuong numeric(24,16)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Update PS_LIFO_VatTuNhap set TyLeSoLuong=1 where TyLesoLuong is null"
        objDatabase.ExecuteImmediate(sSQL)

        sSQL = "Alter table PS_LIFO_VatTuXuat Add TyLeSoLuong numeric(24,16)"
        objDatabase.ExecuteImmediate(sSQL)
        sSQL = "Update PS_LIFO_VatTuXuat set TyLeSoLuong=1 where TyLesoLuong is null"
        objDatabase.ExecuteImmediate(sSQL)

    End Sub
    ''' <summary>
    ''' Builds and runs a script that replaces the delete trigger on PS_TTDD_VatTuNhap. Any
    ''' exception, from file I/O or from ThucthiSQLFile, is shown in a message box and not rethrown,
    ''' so ThuTuc_QuanLyVatTu goes on to the next trigger.
    ''' </summary>
    Private Sub trg_XoaTTDD_VatTuNhap(ByVal objDatabase As SQLDMO.Database)
        Try
            ' sTempPath is joined to the file name as is, so it must already end with a path
            ' separator.
            sTempFile = sTempPath & "trg_XoaTTDD_VatTuNhap.sql"
            sOutPutFile = sTempPath & "trg_XoaTTDD_VatTuNhap_report.txt"
            If File.Exists(sTempFile) Then
                File.Delete(sTempFile)
            End If
            Dim f As StreamWriter
            f = File.CreateText(sTempFile)
            ' The database name is wrapped in brackets with any ] doubled, so a name like a]b
            ' becomes [a]]b] and still reads as one identifier.
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")

            ' Drops an existing trigger of the same name so that CREATE TRIGGER does not fail on a
            ' rerun.
            f.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_XoaTTDD_VatTuNhap' AND type = 'TR')")
            f.WriteLine("DROP TRIGGER trg_XoaTTDD_VatTuNhap")
            ' CREATE TRIGGER must be the first statement in its batch, so GO ends the drop batch
            ' before it.
            f.WriteLine("GO")
            f.WriteLine("CREATE TRIGGER trg_XoaTTDD_VatTuNhap ON PS_TTDD_VatTuNhap FOR DELETE ")
            f.WriteLine("AS")
            f.WriteLine("Begin")
            ' An issue row is removed when either its receipt key or its issue key matches a deleted
            ' row on both SoPhieu and Thang. "deleted" holds every row removed by the statement, so
            ' a multi-row delete is covered in one firing.
            f.WriteLine("Delete A from PS_TTDD_VatTuXuat A inner join deleted D on (A.SophieuNhap=D.SoPhieu and A.ThangNhap=D.Thang) or (A.SophieuXuat=D.SoPhieu and A.ThangXuat=D.Thang)")
            f.WriteLine("End")
            f.WriteLine("GO")
            ' The writer is flushed and closed before execution so the whole script is on disk and
            ' the file is not held open when ThucthiSQLFile reads it.
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as trg_XoaTTDD_VatTuNhap, applied to the FIFO tables.
    ''' </summary>
    Private Sub trg_XoaFIFO_VatTuNhap(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_XoaFIFO_VatTuNhap.sql"
            sOutPutFile = sTempPath & "trg_XoaFIFO_VatTuNhap_report.txt"
            If File.Exists(sTempFile) Then
                File.Delete(sTempFile)
            End If
            Dim f As StreamWriter
            f = File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")

            f.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_XoaFIFO_VatTuNhap' AND type = 'TR')")
            f.WriteLine("DROP TRIGGER trg_XoaFIFO_VatTuNhap")
            f.WriteLine("GO")
            f.WriteLine("CREATE TRIGGER trg_XoaFIFO_VatTuNhap ON PS_FIFO_VatTuNhap FOR DELETE ")
            f.WriteLine("AS")
            f.WriteLine("Begin")
            ' Deleting a FIFO receipt row removes every FIFO issue row tied to it, matched by
            ' SoPhieu and Thang on either the receipt or the issue side.
            f.WriteLine("Delete A from PS_FIFO_VatTuXuat A inner join deleted D on (A.SophieuNhap=D.SoPhieu and A.ThangNhap=D.Thang) or (A.SophieuXuat=D.SoPhieu and A.ThangXuat=D.Thang)")
            f.WriteLine("End")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return
        End Try
    End Sub


    ''' <summary>
    ''' Same steps as trg_XoaTTDD_VatTuNhap, applied to the LIFO tables.
    ''' </summary>
    Private Sub trg_XoaLIFO_VatTuNhap(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_XoaLIFO_VatTuNhap.sql"
            sOutPutFile = sTempPath & "trg_XoaLIFO_VatTuNhap_report.txt"
            If File.Exists(sTempFile) Then
                File.Delete(sTempFile)
            End If
            Dim f As StreamWriter
            f = File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")

            f.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_XoaLIFO_VatTuNhap' AND type = 'TR')")
            f.WriteLine("DROP TRIGGER trg_XoaLIFO_VatTuNhap")
            f.WriteLine("GO")
            f.WriteLine("CREATE TRIGGER trg_XoaLIFO_VatTuNhap ON PS_LIFO_VatTuNhap FOR DELETE ")
            f.WriteLine("AS")
            f.WriteLine("Begin")
            ' Matches on the same pair of conditions as the FIFO trigger, but only inside the LIFO
            ' issue table.
            f.WriteLine("Delete A from PS_LIFO_VatTuXuat A inner join deleted D on (A.SophieuNhap=D.SoPhieu and A.ThangNhap=D.Thang) or (A.SophieuXuat=D.SoPhieu and A.ThangXuat=D.Thang)")
            f.WriteLine("End")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return
        End Try
    End Sub

End Module
