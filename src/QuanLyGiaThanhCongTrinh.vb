''' <summary>
''' Brings a database's costing schema up to date and installs three reporting stored procedures on
''' it. ThuTuc_QuanLyGiaThanhCongTrinh is the entry point: it runs CauTrucBangGiaThanh, which sends
''' DDL statements one at a time through SQLDMO, and then the three generators. Each generator
''' writes a T-SQL script to a file under Khaibao.sTempPath and hands that file to
''' Khaibao.ThucthiSQLFile. Before doing so it points the shared Khaibao.sTempFile and
''' Khaibao.sOutPutFile fields at its own file names, so the generators must run one after another.
''' Each script drops any procedure of the same name before creating it, so a rerun replaces the
''' procedures.
''' </summary>
Module QuanLyGiaThanhCongTrinh
    Public Sub ThuTuc_QuanLyGiaThanhCongTrinh(ByVal objDatabase As SQLDMO.Database)
        ' The schema step runs before the procedure scripts, so the tables and columns the reports
        ' read are added first.
        Call CauTrucBangGiaThanh(objDatabase)
        Call sp_rptGiaThanhVuViecChiTiet(objDatabase)
        Call sp_rptGiaThanhVuViecTongHop(objDatabase)
        Call sp_rptDinhMucGiaThanhVuViec(objDatabase)
    End Sub

    Public Sub CauTrucBangGiaThanh(ByVal objDatabase As SQLDMO.Database)
        ' With Resume Next, a statement that fails is skipped and the following ones still run. A
        ' CREATE TABLE for a table that already exists, or an ADD for a column that is already
        ' there, therefore does not stop the routine, which lets it run again on a database it has
        ' already updated.
        On Error Resume Next
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[Sys_BaoCao] ADD [BCCPVV]  bit null ")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_DM_KetChuyenChiPhiCongTrinh] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_DM_KetChuyenChiPhiCongTrinh  PRIMARY KEY ,[TKChiPhi] varchar(20) not NULL ,[TKKetChuyen] varchar(20) not NULL,[NoiDungKetChuyen] nvarchar(200))")

        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[GT_DM_KetChuyenChiPhiCongTrinh] ADD [TieuThucKetChuyen] nvarchar(100) null ")
        objDatabase.ExecuteImmediate("GO")
        ' GT_GiaThanhVuViec holds one set of figures per Thang and YeuToQuanLyID.
        ' sp_rptGiaThanhVuViecChiTiet reads its SoDuDK, SoDuCK and TongGiaThanh columns by month.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_GiaThanhVuViec] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_GiaThanhVuViec PRIMARY KEY ,Thang int not null,[YeuToQuanLyID] varchar(20) not NULL, [SoDuDK] Numeric(24,8) null,[PhatSinh] Numeric(24,8) null,[SoDuCK] Numeric(24,8),[TongGiaThanh] Numeric(24,8))")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[GT_VuViec_PhanBo] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_GT_VuViec_PhanBo PRIMARY KEY ,[Thang] int not null,[YeuToQuanLyID] [varchar] (20) not null,[TKNoID] [varchar] (20) NOT NULL ,[TKCoID] [varchar] (20) NOT NULL ,NoiDungPhanBo nvarchar(200),[VatTuID] [varchar] (20),[DVT] [varchar] (20),[SoLuong] Numeric(24,8) ,DonGia Numeric(24,8),DonGiaNT Numeric(24,8),PhatSinhNT Numeric(24,8),PhatSinh Numeric(24,8),KhoanMucChiPhiID varchar(20))")
        objDatabase.ExecuteImmediate("GO")
        ' When one ALTER adds several columns, they succeed or fail together: if any of them
        ' already exists, the whole statement errors and is skipped.
        objDatabase.ExecuteImmediate("Alter Table GT_GiaThanhVuViec Add NguyenVatLieu Numeric(24,8),NhanCongTrucTiep Numeric(24,8),SanXuatChung Numeric(24,8),MayThiCong Numeric(24,8)")
        objDatabase.ExecuteImmediate("Alter Table GT_GiaThanhVuViec Add ChiPhiBanHang Numeric(24,8),ChiPhiQuanLyDoanhNghiep Numeric(24,8),DoanhSo Numeric(24,8),LoiNhuan Numeric(24,8)")
        objDatabase.ExecuteImmediate("Alter Table GT_GiaThanhVuViec Add ChiPhiKhac Numeric(24,8)")
        objDatabase.ExecuteImmediate("Alter Table GT_GiaThanhVuViec Add SoDuDK_ChiPhiBanHang Numeric(24,8),SoDuDK_ChiPhiQuanLyDoanhNghiep Numeric(24,8),SoDuDK_ChiPhiKhac Numeric(24,8),SoDuDK_DoanhSo Numeric(24,8),SoDuDK_LoiNhuan Numeric(24,8)")
        objDatabase.ExecuteImmediate("Alter Table GT_GiaThanhVuViec Add SoDuCK_ChiPhiBanHang Numeric(24,8),SoDuCK_ChiPhiQuanLyDoanhNghiep Numeric(24,8),SoDuCK_ChiPhiKhac Numeric(24,8),SoDuCK_DoanhSo Numeric(24,8),SoDuCK_LoiNhuan Numeric(24,8)")
        objDatabase.ExecuteImmediate("Alter Table GT_VuViec_PhanBo Add SoPhieu varchar(20),SoCT varchar(20),NgayNhap smalldatetime")
        objDatabase.ExecuteImmediate("Alter table GT_VuViec_PhanBo Add GhiChu nvarchar(200)")
        objDatabase.ExecuteImmediate("Alter Table DM_YeuToQuanLy Add GiaTri numeric(24,8)")
        ' The column order of this table must stay in step with the explicit column lists that
        ' sp_rptDinhMucGiaThanhVuViec unions with SELECT * from it. The default constraint gives
        ' Thang the value 0 when an insert omits it.
        objDatabase.ExecuteImmediate("CREATE TABLE [GT_VuViec_DinhMuc621] (" & _
                                         "[ID] [numeric] (24,0) IDENTITY (1, 1) NOT NULL ," & _
                                         "[YeuToQuanLyID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & _
                                         "[VatTuID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & _
                                         "[TenVatTu] [nvarchar] (100) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & _
                                         "[DVT] [nvarchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & _
                                         "[SoLuong] [numeric](24,3) NOT NULL ," & _
                                         "[DonGia] [numeric] (24,3) NULL ," & _
                                         "[PhatSinh] [numeric] (24,8) NULL ," & _
                                         "[TyLeHaoHut] [numeric] (24,8) NULL ," & _
                                         "[KhoanMucChiPhiID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & _
                                         "[Thang] [int] NOT NULL CONSTRAINT [DF__GT_VuViec__Thang__4FEED5C7] DEFAULT (0)," & _
                                         "CONSTRAINT [PK_GT_VuViec_DinhMuc621] PRIMARY KEY  CLUSTERED ([ID])  ON [PRIMARY] " & _
                                         ") ON [PRIMARY]")

        ' The 622 and 627 tables carry only an amount per YeuToQuanLyID and KhoanMucChiPhiID. The
        ' report pads their material columns with NULL so they line up with the 621 table.
        objDatabase.ExecuteImmediate("CREATE TABLE [GT_VuViec_DinhMuc622] ( " & _
            "[ID] [numeric] (24,0) IDENTITY (1, 1) NOT NULL ," & _
            "[YeuToQuanLyID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & _
            "[PhatSinh] [numeric] (24,8) NULL ," & _
            "[KhoanMucChiPhiID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & _
            "[Thang] [int] NOT NULL CONSTRAINT [DF__GT_VuViec__Thang__52CB4272] DEFAULT (0)," & _
            "CONSTRAINT [PK_GT_VuViec_DinhMuc622] PRIMARY KEY  CLUSTERED ([ID])  ON [PRIMARY] " & _
                ") ON [PRIMARY]")

        objDatabase.ExecuteImmediate("CREATE TABLE [GT_VuViec_DinhMuc627] (" & _
        "[ID] [numeric] (24,0) IDENTITY (1, 1) NOT NULL ," & _
        "[YeuToQuanLyID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL ," & _
        "[PhatSinh] [numeric] (24,8) NULL ," & _
        "[KhoanMucChiPhiID] [varchar] (20) COLLATE SQL_Latin1_General_CP1_CI_AS NULL ," & _
        "[Thang] [int] NOT NULL CONSTRAINT [DF__GT_VuViec__Thang__55A7AF1D] DEFAULT (0)," & _
        "CONSTRAINT [PK_GT_VuViec_DinhMuc627] PRIMARY KEY  CLUSTERED ([ID])  ON [PRIMARY] " & _
            ") ON [PRIMARY]")
        objDatabase.ExecuteImmediate("Alter Table DM_YeuToQuanLy Add HoanTat bit")
    End Sub
    ''' <summary>
    ''' Installs a procedure that returns GT_GiaThanhVuViec rows for a month range, joined to their
    ''' YeuToQuanLy and its type, with an extra caller filter appended.
    ''' </summary>
    Private Sub sp_rptGiaThanhVuViecTongHop(ByVal objDatabase As SQLDMO.Database)
        Try
            Khaibao.sTempFile = Khaibao.sTempPath & "sp_rptGiaThanhVuViecTongHop.sql"
            Khaibao.sOutPutFile = Khaibao.sTempPath & "sp_rptGiaThanhVuViecTongHop_report.txt"
            ' The file is deleted before CreateText, so each run starts from an empty script.
            If System.IO.File.Exists(Khaibao.sTempFile) Then System.IO.File.Delete(Khaibao.sTempFile)
            Dim objWriter As System.IO.StreamWriter = System.IO.File.CreateText(Khaibao.sTempFile)

            ' The use line makes the script act on this database whatever default database the
            ' executor connects to.
            objWriter.WriteLine("use " & objDatabase.Name)
            objWriter.WriteLine("if exists(select * from sysobjects where name='sp_rptGiaThanhVuViecTongHop')")
            objWriter.WriteLine("drop proc sp_rptGiaThanhVuViecTongHop")
            ' CREATE PROCEDURE must begin its own batch, so a go separates it from the conditional
            ' drop above.
            objWriter.WriteLine("go")
            objWriter.WriteLine("CREATE PROCEDURE sp_rptGiaThanhVuViecTongHop @DieuKien nvarchar(700),@TuThang int,@DenThang int")
            objWriter.WriteLine("AS ")
            objWriter.WriteLine("declare @Sql nvarchar(4000)")
            ' Callers pass a filter written as a WHERE clause. Every occurrence of the text
            ' 'where' becomes ' and ', so the filter chains onto the fixed conditions. For
            ' example, "where B.LoaiYeuToQuanLyID='X'" turns into " and B.LoaiYeuToQuanLyID='X'".
            ' An empty string appends nothing.
            objWriter.WriteLine("set @DieuKien=Replace(@DieuKien,'where',' and ')")
            ' The month bounds are inclusive: @TuThang=1 and @DenThang=3 give "Thang between 1 and
            ' 3". Both inner joins drop any row whose YeuToQuanLy, or that item's type, has no
            ' catalogue entry.
            objWriter.WriteLine("set @Sql='Select A.*,B.TenYeuToQuanLy,B.LoaiYeuToQuanLyID,C.GhiChu as TenLoaiYeuToQuanLy from  GT_GiaThanhVuViec A inner join DM_YeuToQuanLy B on A.YeuToQuanLyID=B.ID  inner join DM_LoaiYeuToQuanLy C on B.LoaiYeuToQuanLyID=C.ID where (YeuToQuanLyID is not null) and (Thang between ' + CAST(@TuThang as varchar(2)) + ' and ' +  CAST(@DenThang as varchar(2)) + ') '  + @DieuKien ")
            objWriter.WriteLine("exec(@Sql)")
            objWriter.WriteLine("GO")
            objWriter.Flush()
            objWriter.Close()
            Call Khaibao.ThucthiSQLFile(Khaibao.sTempFile, objDatabase.Name)
        Catch ex As Exception
            ' A failure is shown to the user and swallowed, so ThuTuc_QuanLyGiaThanhCongTrinh
            ' still runs the remaining generators.
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Installs a procedure that lists GT_VuViec_PhanBo rows for a month range. Each row gets
    ''' balances from GT_GiaThanhVuViec for its own YeuToQuanLyID.
    ''' </summary>
    Private Sub sp_rptGiaThanhVuViecChiTiet(ByVal objDatabase As SQLDMO.Database)
        Try
            Khaibao.sTempFile = Khaibao.sTempPath & "sp_rptGiaThanhVuViecChiTiet.sql"
            Khaibao.sOutPutFile = Khaibao.sTempPath & "sp_rptGiaThanhVuViecChiTiet_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then System.IO.File.Delete(Khaibao.sTempFile)
            Dim objWriter As System.IO.StreamWriter = System.IO.File.CreateText(Khaibao.sTempFile)

            objWriter.WriteLine("use " & objDatabase.Name)
            objWriter.WriteLine("if exists(select * from sysobjects where name='sp_rptGiaThanhVuViecChiTiet')")
            objWriter.WriteLine("drop proc sp_rptGiaThanhVuViecChiTiet")
            objWriter.WriteLine("go")
            objWriter.WriteLine("CREATE PROCEDURE sp_rptGiaThanhVuViecChiTiet @DieuKien nvarchar(700),@TuThang int,@DenThang int")
            objWriter.WriteLine("AS ")
            objWriter.WriteLine("declare @Sql nvarchar(4000)")
            objWriter.WriteLine("set @DieuKien=Replace(@DieuKien,'where',' and ')")
            ' The opening balance is summed at month @TuThang, while the closing balance and
            ' TongGiaThanh are summed at @DenThang. With a range of 1 to 3, every detail row of an
            ' item shows the item's month-1 SoDuDK and month-3 SoDuCK. If the item has no row in
            ' that month, the value is NULL.
            objWriter.WriteLine("set @Sql='Select Y.*,Z.TenYeuToQuanLy,Z.LoaiYeuToQuanLyID,U.GhiChu as TenLoaiYeuToQuanLy,V.TenVatTu from (select A.*,(Select sum(SoDuDK) from GT_GiaThanhVuViec where Thang=' + CAST(@TuThang as varchar(2)) ")
            objWriter.WriteLine("+ ' and YeuToQuanLyID=A.YeuToQuanLyID) as SoDuDK,")
            objWriter.WriteLine("(Select sum(SoDuCK) from GT_GiaThanhVuViec where Thang=' + CAST(@DenThang as varchar(2))")
            objWriter.WriteLine("+ ' and YeuToQuanLyID=A.YeuToQuanLyID) as SoDuCK,")
            objWriter.WriteLine("(Select sum(TongGiaThanh) from GT_GiaThanhVuViec where Thang =' +  CAST(@DenThang as varchar(2)) ")
            objWriter.WriteLine("+ ' and YeuToQuanLyID=A.YeuToQuanLyID) as TongGiaThanh")
            ' The dynamic SQL literal runs across several written lines, and the line breaks
            ' become part of the statement text.
            objWriter.WriteLine("from GT_VuViec_PhanBo A where ")
            objWriter.WriteLine("(YeuToQuanLyID is not null) and (Thang between ' + CAST(@TuThang as ")
            objWriter.WriteLine("varchar(2)) + ' and ' +  CAST(@DenThang as varchar(2)) + ') '  + @DieuKien + ') Y ")
            ' The inner join on DM_YeuToQuanLy keeps only rows with a known item. The left joins
            ' keep rows that have no type or no VatTuID match, leaving those names NULL.
            objWriter.WriteLine(" inner join DM_YeuToQuanLy Z on Y.YeuToQuanLyID=Z.ID left join  DM_LoaiYeuToQuanLy U on Z.LoaiYeuToQuanLyID=U.ID  left join DM_VatTu V on Y.VatTuID=V.ID'")

            objWriter.WriteLine("exec(@Sql)")
            objWriter.WriteLine("GO")
            objWriter.Flush()
            objWriter.Close()
            Call Khaibao.ThucthiSQLFile(Khaibao.sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Installs a parameterless procedure that lists every norm row from the three DinhMuc tables,
    ''' tagged by source.
    ''' </summary>
    Private Sub sp_rptDinhMucGiaThanhVuViec(ByVal objDatabase As SQLDMO.Database)
        Try
            Khaibao.sTempFile = Khaibao.sTempPath & "sp_rptDinhMucGiaThanhVuViec.sql"
            Khaibao.sOutPutFile = Khaibao.sTempPath & "sp_rptDinhMucGiaThanhVuViec_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then System.IO.File.Delete(Khaibao.sTempFile)
            Dim objWriter As System.IO.StreamWriter = System.IO.File.CreateText(Khaibao.sTempFile)

            objWriter.WriteLine("use " & objDatabase.Name)
            objWriter.WriteLine("if exists(select * from sysobjects where name='sp_rptDinhMucGiaThanhVuViec')")
            objWriter.WriteLine("drop proc sp_rptDinhMucGiaThanhVuViec")
            objWriter.WriteLine("go")
            objWriter.WriteLine("CREATE PROCEDURE sp_rptDinhMucGiaThanhVuViec")
            objWriter.WriteLine("AS ")
            ' The rows are stacked positionally, and LoaiChiPhi marks each row with its source
            ' table as '621', '622' or '627'. The left join keeps norm rows without a
            ' KhoanMucChiPhi match. The inner join drops rows whose YeuToQuanLyID is not in
            ' DM_YeuToQuanLy.
            objWriter.WriteLine("Select A.*,B.TenKhoanMucChiPhi,B.TaiKhoanID,C.TenYeuToQuanLy  from (Select *,'621' as LoaiChiPhi from GT_VuViec_DinhMuc621  union all  Select ID, YeuToQuanLyID,NULL as VatTuID, NULL as TenVatTu,NULL as DVT,NULL as SoLuong,NULL as DonGia,PhatSinh,NULL as TyLeHaoHut, KhoanMucChiPhiID,Thang,'622' as LoaiChiPhi from GT_VuViec_DinhMuc622  union all  Select ID, YeuToQuanLyID,NULL as VatTuID, NULL as TenVatTu,NULL as DVT,NULL as SoLuong,NULL as DonGia,PhatSinh,NULL as TyLeHaoHut, KhoanMucChiPhiID,Thang,'627' as LoaiChiPhi from GT_VuViec_DinhMuc627) A   left join DM_KhoanMucChiPhi B on A.KhoanMucChiPhiID=B.ID  inner join DM_YeuToQuanLy C on A.YeuToQuanLyID=C.ID")
            objWriter.WriteLine("GO")
            objWriter.Flush()
            objWriter.Close()
            Call Khaibao.ThucthiSQLFile(Khaibao.sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub



End Module
