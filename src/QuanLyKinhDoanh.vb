''' <summary>
''' ThuTuc_QuanLyKinhDoanh only calls QuanLyBang, which creates DM_ChietKhau, DM_BoPhan,
''' DM_DoanhSoTheoCap and DM_ChietKhauTheoDot and adds link columns to PS_ChungTu and PS_ChiTiet. It
''' also adds foreign keys from these tables to DM_DoiTuongCongNo and DM_VatTu. As in the other
''' modules, On Error Resume Next and ContinueOnError let any failing statement be skipped so the
''' rest still run.
''' </summary>
Module QuanLyKinhDoanh
    Public Sub ThuTuc_QuanLyKinhDoanh(ByVal objDatabase As SQLDMO.Database)
        QuanLyBang(objDatabase)
    End Sub

    Public Sub QuanLyBang(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next
        ' The composite key on LoaiVatTuID and DoiTuongCongNoID allows one row per pair, e.g. one
        ' row for type 'A' with partner 'K1', none repeated.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[DM_ChietKhau] ([LoaiVatTuID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[DoiTuongCongNoID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[ChietKhau] [int] NULL ,[HoaHong] Numeric(24,8) null Constraint PK_DM_ChietKhau PRIMARY KEY ([LoaiVatTuID],[DoiTuongCongNoID]))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' With cascading delete and update, removing a DM_DoiTuongCongNo row deletes its
        ' DM_ChietKhau rows, and changing its ID rewrites theirs.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[DM_ChietKhau] ADD CONSTRAINT [FK_DM_ChietKhau_DM_DoiTuongCongNo] FOREIGN KEY ([DoiTuongCongNoID]) REFERENCES [dbo].[DM_DoiTuongCongNo] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[DM_BoPhan] ([ID] varchar(20) NOT NULL constraint PK_DM_BoPhan Primary Key,TenBoPhan nvarchar(100),GhiChu nvarchar(200)) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        ' Only the column is added; no foreign key to DM_BoPhan is declared here.
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add BoPhanID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Holds up to ten level names per ID, from TenCapMot to TenCapMuoi; PS_ChiTiet gets
        ' DoanhSoTheoCapID next to point at a row here, without a declared foreign key.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[DM_DoanhSoTheoCap] ([ID] varchar(20) NOT NULL constraint PK_DM_DoanhSoTheoCap Primary Key,TenCapMot nvarchar(100),TenCapHai nvarchar(100),TenCapBa nvarchar(100), TenCapBon nvarchar(100),TenCapNam nvarchar(100),TenCapSau nvarchar(100), TenCapBay nvarchar(100),TenCapTam nvarchar(100),TenCapChin nvarchar(100),TenCapMuoi nvarchar(100) )ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add DoanhSoTheoCapID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' The identity key means the same Dot, partner and item can appear in several rows.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[DM_ChietKhauTheoDot] (ID numeric(24,0) identity  constraint PK_DM_ChietKhauTheoDot Primary Key,Dot nvarchar(20) not null,TuNgay smalldatetime,DenNgay smalldatetime,DoiTuongCongNoID varchar(50),VatTuID varchar(50),TenVatTu nvarchar(200), SoLuongDinhMuc numeric(24,8),TongTienDinhMuc numeric(24,8),MucChietKhau numeric(24,8),SoLuongThucHien numeric(24,8),TongTienThucHien numeric(24,8),TienChietKhau numeric(24,8),ChietKhauBan bit)ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Deleting a partner removes its rows here too, and changing its ID rewrites them.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[DM_ChietKhauTheoDot] ADD CONSTRAINT [FK_DM_ChietKhauTheoDot_DM_DoiTuongCongNo] FOREIGN KEY ([DoiTuongCongNoID]) REFERENCES [dbo].[DM_DoiTuongCongNo] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' A second cascading key, so deleting or re-keying a DM_VatTu item also deletes or updates
        ' its rows here.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[DM_ChietKhauTheoDot] ADD CONSTRAINT [FK_DM_ChietKhauTheoDot_DM_VatTu] FOREIGN KEY ([VatTuID]) REFERENCES [dbo].[DM_VatTu] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
    End Sub
End Module
