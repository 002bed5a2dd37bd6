Option Strict Off
Option Explicit On
Module QuanLyGiaThanhSanXuat
    Public Sub ThuTuc_QuanLyGiaThanhSanXuat(ByVal objDatabase As SQLDMO.Database)
        ' The schema step runs first so that the tables and columns the report procedures read
        ' from are in place when those procedures are created. Each report builder catches its own
        ' exception, so a failure in one does not stop the others.
        CauTrucBangGiaThanh(objDatabase)
        sp_rptGiaThanhSanPham(objDatabase)
        sp_rptDinhMucGiaThanhSanPham(objDatabase)
        sp_rptKeHoachSanXuatSanPham(objDatabase)
        sp_rptInLenhSanxuat(objDatabase)
    End Sub
    Public Sub CauTrucBangGiaThanh(ByVal objDatabase As SQLDMO.Database)
        ' Resume Next skips any statement that fails and runs the next one. This lets the routine
        ' run again on a database that already has some of these tables, columns or constraints,
        ' since those statements simply fail and are skipped. The downside is that a real error
        ' goes unreported too.
        On Error Resume Next
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[Sys_BaoCao] ADD [BCThanhPham] bit null ")
        objDatabase.ExecuteImmediate("GO")
        ' The finished-product catalogue. Its ID is also the material ID, as the foreign key below
        ' enforces.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_DM_ThanhPham] ([ID] varchar(50) NOT NULL CONSTRAINT PK_GT_DM_ThanhPham  PRIMARY KEY ,[TenThanhPham] nvarchar(100) NULL ,[DVT] nvarchar(20) NULL,[GhiChu] nvarchar(200))")
        objDatabase.ExecuteImmediate("GO")
        ' Because the key's ID is the primary key and cascades both ways, renaming a material in
        ' DM_VatTu renames the product, and deleting the material deletes the product row.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[GT_DM_ThanhPham] ADD CONSTRAINT [FK_GT_DM_ThanhPham_DM_VatTu] FOREIGN KEY ([ID]) REFERENCES [dbo].[DM_VatTu] ([ID]) ON DELETE CASCADE  ON UPDATE CASCADE ")
        objDatabase.ExecuteImmediate("GO")
        ' The PS_ChiTiet column is added before its constraint because the constraint refers to
        ' it.
        objDatabase.ExecuteImmediate("alter table PS_ChiTiet Add ThanhPhamID varchar(50) null")
        objDatabase.ExecuteImmediate("go")
        ' Only updates cascade here. With no delete rule, SQL Server refuses to delete a product
        ' while PS_ChiTiet rows still point at it.
        objDatabase.ExecuteImmediate("ALTER TABLE PS_ChiTiet ADD CONSTRAINT FK_PS_ChiTiet_GT_DM_ThanhPham FOREIGN KEY (ThanhPhamID) REFERENCES GT_DM_ThanhPham(ID) ON UPDATE CASCADE")
        objDatabase.ExecuteImmediate("go")
        objDatabase.ExecuteImmediate("alter table Sys_Form Add TheoThanhPham bit null")
        objDatabase.ExecuteImmediate("go")
        ' Rules for spreading a cost account (TKChiPhi) onto an allocation account (TKPhanBo).
        ' TieuThucPhanBo holds the basis text.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_DM_PhanBoChiPhiThanhPham] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_DM_PhanBoChiPhiThanhPham  PRIMARY KEY ,[TKChiPhi] varchar(20) not NULL ,[TKPhanBo] varchar(20) not NULL,[NoiDungPhanBo] nvarchar(200),[TieuThucPhanBo] nvarchar(100) null )")
        objDatabase.ExecuteImmediate("GO")

        ' One row per product per month (Thang), holding opening, incurred and closing balances
        ' plus total and unit cost. sp_rptGiaThanhSanPham sums these columns over a month range.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_GiaThanhSanPham] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_GiaThanhSanPham PRIMARY KEY ,Thang int not null,[ThanhPhamID] varchar(20) not NULL ,SoLuong Numeric(24,8) null,[SoDuDK] Numeric(24,8) null,[PhatSinh] Numeric(24,8) null,[SoDuCK] Numeric(24,8),[TongGiaThanh] Numeric(24,8),GiaThanhSanpham Numeric(24,8))")
        objDatabase.ExecuteImmediate("GO")

        objDatabase.ExecuteImmediate("ALTER TABLE [dbo].[DM_KhoanMucChiPhi] Add  TaiKhoanID varchar(20)")
        objDatabase.ExecuteImmediate("GO")

        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_DM_CongDoan] ([STT] [int] NOT NULL ,[ID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL CONSTRAINT PK_GT_DM_CongDoan  PRIMARY KEY ,[TenCongDoan] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[GhiChu] [nvarchar] (200) NULL)")
        objDatabase.ExecuteImmediate("GO")
        '----08.11.2010 Thu tuc update Giá thành
        objDatabase.ExecuteImmediate("Alter TABLE [dbo].[GT_DM_ThanhPham]Add SoLuongTinhDinhMuc Numeric(24,8) not null default 1")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("Alter TABLE [dbo].[GT_DM_ThanhPham]Add GiaBan Numeric(24,8) ")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("Alter TABLE [dbo].[GT_DM_ThanhPham]Add GiaDinhMuc Numeric(24,8) ")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("Alter TABLE [dbo].[GT_DM_ThanhPham]Add CongDoanID varchar(20)")
        objDatabase.ExecuteImmediate("GO")
        ' Material norms per product. They hold quantity, price, per-unit figures and a loss rate,
        ' tied to a cost item through KhoanMucChiPhiID.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_ThanhPham_DinhMuc621] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_ThanhPham_DinhMuc621 PRIMARY KEY ,[ThanhPhamID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[VatTuID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[TenVatTu] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[DVT] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ,[SoLuong] Numeric(24,8) NOT NULL ,SoLuongTren1SP Numeric(24,8),DonGia Numeric(24,8),PhatSinh Numeric(24,8),PhatSinhTren1SP Numeric(24,8),[TyLeHaoHut] Numeric(24,8) NULL ,KhoanMucChiPhiID varchar(20))")
        objDatabase.ExecuteImmediate("GO")
        ' NOT NULL with default 0 means norm rows created before this column get month 0.
        objDatabase.ExecuteImmediate("Alter TABLE [dbo].[GT_ThanhPham_DinhMuc621]Add Thang int not null default 0")
        objDatabase.ExecuteImmediate("GO")
        ' The labour norm table keeps only amounts, with no material or quantity columns. The
        ' report unions fill those gaps with NULLs.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_ThanhPham_DinhMuc622] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_ThanhPham_DinhMuc622 PRIMARY KEY ,[ThanhPhamID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,PhatSinh Numeric(24,8),PhatSinhTren1SP Numeric(24,8),KhoanMucChiPhiID varchar(20))")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("Alter TABLE [dbo].[GT_ThanhPham_DinhMuc622]Add Thang int not null default 0")
        objDatabase.ExecuteImmediate("GO")
        ' The overhead norm table has the same shape as the labour norms.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_ThanhPham_DinhMuc627] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_ThanhPham_DinhMuc627 PRIMARY KEY ,[ThanhPhamID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,PhatSinh Numeric(24,8),PhatSinhTren1SP Numeric(24,8),KhoanMucChiPhiID varchar(20))")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("Alter TABLE [dbo].[GT_ThanhPham_DinhMuc627]Add Thang int not null default 0")
        objDatabase.ExecuteImmediate("GO")
        ' Per-product totals for the three norm tables and other costs.
        objDatabase.ExecuteImmediate("Alter TABLE [dbo].[GT_DM_ThanhPham]Add Tong621 Numeric(24,8),Tong622 Numeric(24,8),Tong627 Numeric(24,8),TongKhac Numeric(24,8)")
        objDatabase.ExecuteImmediate("GO")
        ' Planned production quantity per product, month and stage. sp_rptKeHoachSanXuatSanPham
        ' joins it to the norms on ThanhPhamID.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_ThanhPham_KeHoachSanXuat] ([ID] numeric(24,0) identity Constraint PK_GT_ThanhPham_KeHoachSanXuat PRIMARY KEY,Thang integer not null,CongDoanID varchar(50) ,[ThanhphamID] varchar(50) NOT NULL ,[TenThanhPham] [nvarchar] (200),DVT nvarchar(20),SoLuong numeric(24,8),[GhiChu] [nvarchar] (200)) ON [PRIMARY]")
        objDatabase.ExecuteImmediate("GO")
        ' Production order header keyed by SoHieu. The detail table below references this key, so
        ' the header must exist first.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_ThanhPham_LenhSanXuat] ([SoHieu] varchar(20) NOT NULL Constraint PK_GT_ThanhPham_LenhSanXuat PRIMARY KEY,[NgayLap] smalldatetime NOT NULL ,[NguoiLap] [nvarchar] (120) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[GhiChu] [nvarchar] (200) ,[ViTri] [numeric] (24,0) NOT NULL,UserID varchar(20) not null,HoanTat bit not null default 0) ON [PRIMARY]")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_ThanhPham_LenhSanXuat_ChiTiet] ([STT] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_ThanhPham_LenhSanXuat_ChiTiet PRIMARY KEY ,[SoHieu] varchar(20) NOT NULL ,[ThanhPhamID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[TenThanhPham] [nvarchar] (120) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[DVT] [varchar] (20),[SoLuong] Numeric(24,8) NOT NULL,GiaDinhMuc Numeric(24,8),PhatSinh Numeric(24,8))")
        objDatabase.ExecuteImmediate("GO")
        ' Changing an order's SoHieu carries over to its detail lines, and deleting the order
        ' removes them.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[GT_ThanhPham_LenhSanXuat_ChiTiet] ADD CONSTRAINT [FK_GT_ThanhPham_LenhSanXuat_ChiTiet_GT_ThanhPham_LenhSanXuat] FOREIGN KEY ([SoHieu]) REFERENCES [dbo].[GT_ThanhPham_LenhSanXuat] ([SoHieu]) ON UPDATE CASCADE ON DELETE CASCADE")
        objDatabase.ExecuteImmediate("GO")

        objDatabase.ExecuteImmediate("alter table PS_ChiTiet Add CongDoanID varchar(20) null")
        objDatabase.ExecuteImmediate("go")
        objDatabase.ExecuteImmediate("alter table DM_NoiDungChungTu Add TheoCongDoan bit not null defaultvalue 0")
        objDatabase.ExecuteImmediate("go")

        objDatabase.ExecuteImmediate("alter table GT_DM_ThanhPham Add HeSo Numeric(24,8) ")
        objDatabase.ExecuteImmediate("go")
        ' Links products to stages, with a per-stage coefficient (HeSo) and unit. Both of its
        ' foreign keys cascade on update and on delete.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_DM_CongDoan_ThanhPham] ([STT] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_DM_CongDoan_ThanhPham PRIMARY KEY ,[CongDoanID] varchar(20) NOT NULL ,[ThanhPhamID] [varchar] (50) NOT NULL ,[TenThanhPham] [nvarchar] (120) NOT NULL ,HeSo Numeric(24,8), GhiChu nvarchar(200))")
        objDatabase.ExecuteImmediate("GO")
        ' The constraint named for the stage link on GT_DM_ThanhPham is removed before the column
        ' drops further down, because SQL Server will not drop a column that a constraint depends
        ' on.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[GT_DM_ThanhPham] drop CONSTRAINT [FK_GT_DM_ThanhPham_GT_DM_CongDoan]")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[GT_DM_CongDoan_ThanhPham] ADD CONSTRAINT [FK_GT_DM_CongDoan_ThanhPham_GT_DM_CongDoan] FOREIGN KEY ([CongDoanID]) REFERENCES [dbo].[GT_DM_CongDoan] ([ID]) ON UPDATE CASCADE ON DELETE CASCADE")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[GT_DM_CongDoan_ThanhPham] ADD CONSTRAINT [FK_GT_DM_CongDoan_ThanhPham_GT_DM_Thanhpham] FOREIGN KEY ([ThanhphamID]) REFERENCES [dbo].[GT_DM_ThanhPham] ([ID]) ON UPDATE CASCADE ON DELETE CASCADE")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[GT_DM_CongDoan_ThanhPham] ADD DVT varchar(20)")
        objDatabase.ExecuteImmediate("GO")


        ' Stage and coefficient are stored per pair in GT_DM_CongDoan_ThanhPham, so these single
        ' columns are dropped from the product catalogue.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[GT_DM_ThanhPham] drop column CongDoanID")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[GT_DM_ThanhPham] drop column HeSo")
        objDatabase.ExecuteImmediate("GO")


        ' Costs allocated to a stage by account, optionally tied to a product and material, with
        ' local and foreign-currency (NT) price and amount.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_CongDoan_PhanBo] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_CongDoan_PhanBo PRIMARY KEY ,[Thang] int not null,[ThanhPhamID] [varchar] (20),[CongDoanID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[TKID] [varchar] (20)NOT NULL ,[VatTuID] [varchar] (20),[DVT] [varchar] (20),[SoLuong] Numeric(24,8) ,DonGia Numeric(24,8),DonGiaNT Numeric(24,8),PhatSinhNT Numeric(24,8),PhatSinh Numeric(24,8),KhoanMucChiPhiID varchar(20))")
        objDatabase.ExecuteImmediate("GO")

        objDatabase.ExecuteImmediate("alter table DM_NoiDungChungTu Add TheoCongDoan bit not null default 0")
        objDatabase.ExecuteImmediate("go")
        objDatabase.ExecuteImmediate("alter table GT_CongDoan_PhanBo drop column TenVatTu")
        objDatabase.ExecuteImmediate("go")
        ' These alter statements make quantity, product and material nullable, so a stage
        ' allocation row may leave them empty.
        objDatabase.ExecuteImmediate("alter table GT_CongDoan_PhanBo alter column SoLuong Numeric(24,8) null")
        objDatabase.ExecuteImmediate("go")
        objDatabase.ExecuteImmediate("alter table GT_CongDoan_PhanBo alter column ThanhphamID varchar(20) null")
        objDatabase.ExecuteImmediate("go")
        objDatabase.ExecuteImmediate("alter table GT_CongDoan_PhanBo alter column VatTuID varchar(20) null")
        objDatabase.ExecuteImmediate("go")
        ' Costs allocated to a product within a stage, as a debit/credit account pair.
        ' sp_rptGiaThanhSanPham reads its rows per month and joins TKCoID to the chart of
        ' accounts.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_ThanhPham_PhanBo] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_ThanhPham_PhanBo PRIMARY KEY ,[Thang] int not null,[ThanhPhamID] [varchar] (20) not null,[CongDoanID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ,[TKNoID] [varchar] (20) NOT NULL ,[TKCoID] [varchar] (20) NOT NULL ,NoiDungPhanBo nvarchar(200),[VatTuID] [varchar] (20),[DVT] [varchar] (20),[SoLuong] Numeric(24,8) ,DonGia Numeric(24,8),DonGiaNT Numeric(24,8),PhatSinhNT Numeric(24,8),PhatSinh Numeric(24,8),KhoanMucChiPhiID varchar(20))")
        objDatabase.ExecuteImmediate("GO")

        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_DM_PhanBoChiPhiCongDoan] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_DM_PhanBoChiPhiCongDoan  PRIMARY KEY ,[TKChiPhi] varchar(20) not NULL,[TieuThucPhanBo] nvarchar(100) null )")
        objDatabase.ExecuteImmediate("GO")

        objDatabase.ExecuteImmediate("Alter Table GT_ThanhPham_DinhMuc621 Add TyLeHaoHut Numeric(24,8)")
        '---17.11.2010--
        objDatabase.ExecuteImmediate("Create Table GT_DoDangThanhPham ( ID numeric(24,0) identity constraint PK_GT_DoDangThanhPham primary key, Thang int,ThanhPhamID varchar(50),TenThanhPham nvarchar(200),DVT nvarchar(20), CongDoanID varchar(50),SoLuong Numeric(24,8),TyLeHoanThanh Numeric(24,8))")

        ' Adds work-in-progress quantity, completion rate and equivalent quantity to the monthly
        ' cost table, together with a stage.
        objDatabase.ExecuteImmediate("Alter Table GT_GiaThanhSanPham Add SoLuongDoDang Numeric(24,8),TyLeHoanThanh Numeric(24,8),SoLuongTuongDuong Numeric(24,8),CongDoanID varchar(20)")
        ' Splits the monthly cost into material, direct labour and general production parts.
        objDatabase.ExecuteImmediate("Alter Table GT_GiaThanhSanPham Add NguyenVatLieu Numeric(24,8),NhanCongTrucTiep Numeric(24,8),SanXuatChung Numeric(24,8)")

        objDatabase.ExecuteImmediate("Alter Table GT_ThanhPham_PhanBo Add DoDangDauKy bit")
        objDatabase.ExecuteImmediate("Alter Table GT_GiaThanhSanPham Add ChiPhiKhac Numeric(24,8)")
        objDatabase.ExecuteImmediate("Alter Table GT_Thanhpham_lenhsanxuat_Chitiet Alter column DVT nvarchar(20)")
        objDatabase.ExecuteImmediate("Alter Table GT_DM_Thanhpham Alter column DVT nvarchar(20)")
        objDatabase.ExecuteImmediate("Alter Table GT_ThanhPham_DinhMuc621 Add TinhNguocTyLe bit")

        ' Adds a coefficient column to the stage catalogue.
        objDatabase.ExecuteImmediate("Alter Table GT_DM_CongDoan Add HeSo numeric(24,8)")
        objDatabase.ExecuteImmediate("Alter table GT_DM_PhanboChiPhiCongDoan Add STT integer")
        objDatabase.ExecuteImmediate("Alter table GT_DM_PhanBoChiPhiThanhPham Add STT integer,CongDoanID varchar(20)")
        objDatabase.ExecuteImmediate("Alter table GT_DM_KetChuyenChiPhiCongTrinh Add STT integer,CongDoanID varchar(20)")
    End Sub

    ''' <summary>
    ''' Writes a SQL script that drops and recreates the cost-price report procedure, then hands the
    ''' file to ThucthiSQLFile for execution. It sets the shared sTempFile and sOutPutFile paths,
    ''' which the other builders also overwrite, so the builders must not run concurrently.
    ''' </summary>
    Private Sub sp_rptGiaThanhSanPham(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptGiaThanhSanPham.sql"
            sOutPutFile = sTempPath & "sp_rptGiaThanhSanPham_report.txt"
            If IO.File.Exists(sTempFile) Then IO.File.Delete(sTempFile)
            Dim Mystream As IO.StreamWriter = IO.File.CreateText(sTempFile)
            ' USE makes the script run against the database that was passed in, whatever database
            ' the executing connection starts in.
            Mystream.WriteLine("use " & objDatabase.Name)

            ' The existing procedure is dropped so the CREATE below does not fail on a rerun. The
            ' "go" separates the batches because CREATE PROCEDURE must be the first statement in
            ' its batch.
            Mystream.WriteLine("if exists(select * from sysobjects where name='sp_rptGiaThanhSanPham')")
            Mystream.WriteLine("drop proc sp_rptGiaThanhSanPham")
            Mystream.WriteLine("go")
            Mystream.WriteLine("CREATE PROCEDURE sp_rptGiaThanhSanPham @DieuKien nvarchar(500),@TuThang int,@DenThang int")
            Mystream.WriteLine("AS ")
            Mystream.WriteLine("declare @Sql nvarchar(4000)")
            ' The caller passes its filter as a where clause, and it is appended after the month
            ' range. For example, "where CongDoanID='CD1'" becomes " and  CongDoanID='CD1'".
            Mystream.WriteLine("set @DieuKien=Replace(@DieuKien,'where',' and ')")
            ' Months are cast to varchar(2) and spliced into dynamic SQL. With @TuThang=3 and
            ' @DenThang=5, SoDuDK is taken from month 3 only and SoDuCK from month 5 only, while
            ' quantity and TongGiaThanh-SoDuCK are summed over months 3 to 5.
            Mystream.WriteLine("set @Sql='Select A.*,A.TongGiaThanh/TongSoLuong as GiaThanhSanPham from (Select A.*,B.TenTaiKhoan as TenTaiKhoanChiPhi from (Select Y.*,Z.TenThanhPham,Z.DVT as DVTThanhPham,T.TenCongDoan,U.TenVatTu from (select A.*,(Select sum(SoDuDK) from GT_GiaThanhSanPham  where Thang = ' + CAST(@TuThang as varchar(2))")
            Mystream.WriteLine("+ ' and ThanhPhamID=A.ThanhPhamID) as SoDuDK,")
            Mystream.WriteLine("(Select sum(SoDuCK) from GT_GiaThanhSanPham where Thang =' + CAST(@DenThang as varchar(2))")
            Mystream.WriteLine("+ ' and ThanhPhamID=A.ThanhPhamID) as SoDuCK,")
            ' TongSoLuong is the divisor of the outer GiaThanhSanPham. For example, a TongGiaThanh
            ' of 1,000,000 over a TongSoLuong of 200 gives 5,000 per unit.
            Mystream.WriteLine("(Select sum(SoLuong) from GT_GiaThanhSanPham where Thang between ' + CAST(@TuThang as varchar(2)) + ' and ' + CAST(@DenThang as varchar(2))")
            Mystream.WriteLine("+ ' and ThanhPhamID=A.ThanhPhamID) as TongSoLuong,")
            Mystream.WriteLine("(Select sum(TongGiaThanh-SoDuCK) from GT_GiaThanhSanPham where Thang between ' + CAST(@TuThang as varchar(2)) + ' and ' + CAST(@DenThang as varchar(2))")
            Mystream.WriteLine("+ ' and ThanhPhamID=A.ThanhPhamID) as TongGiaThanh")
            ' Each allocation row in the month range becomes one report row. The correlated
            ' subqueries repeat the same product-level totals on every row for that product.
            Mystream.WriteLine("from GT_ThanhPham_PhanBo A where (Thang between ' + CAST(@TuThang as ")
            Mystream.WriteLine("varchar(2)) + ' and ' +  CAST(@DenThang as varchar(2)) + ') '  + @DieuKien + ') Y ")
            ' Only products present in the catalogue are kept. Stage and material are optional.
            ' TongSoLuong>0 removes rows whose quantity is zero or NULL, so the outer division
            ' never sees them.
            Mystream.WriteLine(" inner join GT_DM_ThanhPham Z on Y.ThanhPhamID=Z.ID " & _
                               " left join GT_DM_CongDoan T on Y.CongDoanID=T.ID " & _
                               " left join DM_VatTu U on Y.VatTuID=U.ID " & _
                               " where Y.TongSoLuong>0) A " & _
                               " left join DM_TaiKhoan B on A.TKCoID=B.Sohieu) A'")
            ' The built string runs as dynamic SQL because the filter and the month values are
            ' only known at call time.
            Mystream.WriteLine("exec(@Sql)")

            Mystream.WriteLine("GO")

            ' The writer is flushed and closed so the whole script is on disk and the file is
            ' released before ThucthiSQLFile opens it.
            Mystream.Flush()
            Mystream.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            ' Errors are only shown to the user, and control returns to the caller, which goes on
            ' to the next procedure.
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds and runs the script for a norms report covering all products and months, with no
    ''' parameters.
    ''' </summary>
    Private Sub sp_rptDinhMucGiaThanhSanPham(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptDinhMucGiaThanhSanPham.sql"
            sOutPutFile = sTempPath & "sp_rptDinhMucGiaThanhSanPham_report.txt"
            If IO.File.Exists(sTempFile) Then IO.File.Delete(sTempFile)
            Dim Mystream As IO.StreamWriter = IO.File.CreateText(sTempFile)
            Mystream.WriteLine("use " & objDatabase.Name)

            Mystream.WriteLine("if exists(select * from sysobjects where name='sp_rptDinhMucGiaThanhSanPham')")
            Mystream.WriteLine("drop proc sp_rptDinhMucGiaThanhSanPham")
            Mystream.WriteLine("go")
            Mystream.WriteLine("CREATE PROCEDURE sp_rptDinhMucGiaThanhSanPham")
            Mystream.WriteLine("AS ")
            ' The three norm tables are stacked with UNION ALL. Labour and overhead rows supply
            ' NULL for the material-only columns and 0 for TinhNguocTyLe so the columns line up.
            ' LoaiChiPhi tags each row's source as text: '621', '622' or '627'.
            Mystream.WriteLine("Select A.*,B.TenKhoanMucChiPhi,B.TaiKhoanID,C.TenThanhPham,C.SoLuongTinhDinhMuc " & _
                               "" & _
                               " from " & _
                               "(Select ID,ThanhPhamID,VatTuID,TenVatTu,DVT,SoLuong,SoLuongTren1SP,DonGia,PhatSinh,PhatSinhTren1SP,TyLeHaoHut,KhoanMucChiPhiID,Thang,TinhNguocTyLe,'621' as LoaiChiPhi from GT_ThanhPham_DinhMuc621 " & _
                               " union all " & _
                               " Select ID, ThanhPhamID,NULL as VatTuID, NULL as TenVatTu,NULL as DVT,NULL as SoLuong,NULL as SoLuongTren1Sp,NULL as DonGia,PhatSinh,PhatSinhTren1SP,NULL as TyLeHaoHut,KhoanMucChiPhiID,Thang,0 as TinhNguocTyLe, '622' as LoaiChiPhi from GT_ThanhPham_DinhMuc622 " & _
                               " union all " & _
                               " Select ID, ThanhPhamID,NULL as VatTuID, NULL as TenVatTu,NULL as DVT,NULL as SoLuong,NULL as SoLuongTren1Sp,NULL as DonGia,PhatSinh,PhatSinhTren1SP,NULL as TyLeHaoHut,KhoanMucChiPhiID,Thang,0 as TinhNguocTyLe, '627' as LoaiChiPhi from GT_ThanhPham_DinhMuc627) A " & _
                               " " & _
                               " left join DM_KhoanMucChiPhi B on A.KhoanMucChiPhiID=B.ID " & _
                               " inner join GT_DM_ThanhPham C on A.ThanhPhamID=C.ID")
            Mystream.WriteLine("GO")

            Mystream.Flush()
            Mystream.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds and runs the script for a production-plan report that pairs every product norm with
    ''' the plan quantity for one month.
    ''' </summary>
    Private Sub sp_rptKeHoachSanXuatSanPham(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptKeHoachSanXuatSanPham.sql"
            sOutPutFile = sTempPath & "sp_rptKeHoachSanXuatSanPham_report.txt"
            If IO.File.Exists(sTempFile) Then IO.File.Delete(sTempFile)
            Dim Mystream As IO.StreamWriter = IO.File.CreateText(sTempFile)
            Mystream.WriteLine("use " & objDatabase.Name)

            Mystream.WriteLine("if exists(select * from sysobjects where name='sp_rptKeHoachSanXuatSanPham')")
            Mystream.WriteLine("drop proc sp_rptKeHoachSanXuatSanPham")
            Mystream.WriteLine("go")
            Mystream.WriteLine("CREATE PROCEDURE sp_rptKeHoachSanXuatSanPham @Thang int")
            Mystream.WriteLine("AS ")
            ' Uses the same union as the norms report, but LoaiChiPhi is an integer here rather
            ' than text, so report code comparing it must use the matching type.
            Mystream.WriteLine("Select D.*,E.SoLuong as SoLuongSanXuat from (Select A.*,B.TenKhoanMucChiPhi,B.TaiKhoanID,C.TenThanhPham,C.SoLuongTinhDinhMuc " & _
                               "" & _
                               " from " & _
                               "(Select ID,ThanhPhamID,VatTuID,TenVatTu,DVT,SoLuong,SoLuongTren1SP,DonGia,PhatSinh,PhatSinhTren1SP,TyLeHaoHut,KhoanMucChiPhiID,Thang,621 as LoaiChiPhi from GT_ThanhPham_DinhMuc621 " & _
                               " union all " & _
                               " Select ID, ThanhPhamID,NULL as VatTuID, NULL as TenVatTu,NULL as DVT,NULL as SoLuong,NULL as SoLuongTren1Sp,NULL as DonGia,PhatSinh,PhatSinhTren1SP,NULL as TyLeHaoHut,KhoanMucChiPhiID,Thang, 622 as LoaiChiPhi from GT_ThanhPham_DinhMuc622 " & _
                               " union all " & _
                               " Select ID, ThanhPhamID,NULL as VatTuID, NULL as TenVatTu,NULL as DVT,NULL as SoLuong,NULL as SoLuongTren1Sp,NULL as DonGia,PhatSinh,PhatSinhTren1SP,NULL as TyLeHaoHut,KhoanMucChiPhiID,Thang, 627 as LoaiChiPhi from GT_ThanhPham_DinhMuc627) A " & _
                               " " & _
                               " left join DM_KhoanMucChiPhi B on A.KhoanMucChiPhiID=B.ID " & _
                               " inner join GT_DM_ThanhPham C on A.ThanhPhamID=C.ID) D " & _
                               " inner join GT_ThanhPham_KeHoachSanXuat E on D.ThanhPhamID=E.ThanhPhamID " & _
                               " where E.Thang=@Thang")
            Mystream.WriteLine("GO")

            Mystream.Flush()
            Mystream.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds and runs the script for the procedure that prints one production order.
    ''' </summary>
    Private Sub sp_rptInLenhSanxuat(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptInLenhSanxuat.sql"
            sOutPutFile = sTempPath & "sp_rptInLenhSanxuat_report.txt"
            If IO.File.Exists(sTempFile) Then IO.File.Delete(sTempFile)
            Dim Mystream As IO.StreamWriter = IO.File.CreateText(sTempFile)
            Mystream.WriteLine("use " & objDatabase.Name)

            Mystream.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'sp_rptInLenhSanxuat' " & _
                                " AND type = 'P')")
            Mystream.WriteLine("DROP PROCEDURE sp_rptInLenhSanxuat")
            Mystream.WriteLine("GO")
            Mystream.WriteLine("CREATE PROCEDURE sp_rptInLenhSanxuat @Sohieu varchar(20)")
            Mystream.WriteLine("With encryption")
            Mystream.WriteLine("AS")
            ' The inner join returns one row per detail line, each repeating the header columns.
            ' An order with no detail lines returns nothing.
            Mystream.WriteLine("SELECT A.*,B.ThanhPhamID,B.TenThanhPham,B.DVT,B.SoLuong,B.GiaDinhMuc,B.PhatSinh " & _
                               " from GT_ThanhPham_LenhSanXuat A" & _
                               " inner join GT_ThanhPham_LenhSanXuat_ChiTiet B on " & _
                               " A.SoHieu=B.SoHieu " & _
                               " where A.Sohieu=@Sohieu")
            Mystream.WriteLine("GO")

            Mystream.Flush()
            Mystream.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Module
