' Upgrades a SQL Server database through SQLDMO for the order, quotation and request-slip
' features, then installs four report stored procedures that read those tables.
' ThuTuc_QuanLyDonHang_BaoGia runs the table changes first, so the procedures are created against
' columns such as TenVatTu and ThueSuat that the schema step adds. Each procedure builder writes a
' T-SQL script to a file under sTempPath and passes it to ThucthiSQLFile. The builders share the
' variables sTempFile and sOutPutFile, so the calls must run one after another.
Imports System.Windows.Forms
Imports System.IO
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports GeneralObject

Module DonHang_BaoGia
    ''' <summary>
    ''' Entry point. Schema changes run before the procedures because the procedure SELECTs name
    ''' detail columns that CauTrucBangDonHang_BaoGia adds or renames.
    ''' </summary>
    Public Sub ThuTuc_QuanLyDonHang_BaoGia(ByVal objDatabase As SQLDMO.Database)
        CauTrucBangDonHang_BaoGia(objDatabase)

        sp_rptInDonHang(objDatabase)
        sp_rptBaoCaoDonHang(objDatabase)
        sp_rptInBaoGia(objDatabase)
        sp_rptInPhieuYeuCau(objDatabase)
    End Sub

    Public Sub CauTrucBangDonHang_BaoGia(ByVal objDatabase As SQLDMO.Database)
        ' Every statement is sent on its own, and On Error Resume Next passes over any that fail.
        ' Re-running against an already upgraded database skips the CREATE, ADD and DROP
        ' statements whose objects already exist or are already gone, and the later steps still
        ' run.
        On Error Resume Next
        objDatabase.ExecuteImmediate("alter table PS_DonHangChiTiet Add ChietKhau int null")
        objDatabase.ExecuteImmediate("go")

        ' The tax rate moves from the order header to each order line. Values held in the header
        ' column are not copied to the lines.
        objDatabase.ExecuteImmediate("Alter table PS_DonHang drop column ThueSuat")
        objDatabase.ExecuteImmediate("Go")
        objDatabase.ExecuteImmediate("Alter table PS_DonHangChiTiet Add ThueSuat Numeric(24,8)")
        objDatabase.ExecuteImmediate("Go")

        ' Quotation header keyed by SoHieu. Its layout mirrors an order header, with
        ' quotation-specific terms such as ThoiHanBaoGia.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[PS_BaoGia] ( " & _
        "[SoHieu] [varchar] (20)  NOT NULL Constraint PK_PS_BaoGia Primary Key, " & _
        "[NgayBaoGia] [datetime] NULL , " & _
        "[DoiTuongCongNoID] [varchar] (20) NULL , " & _
        "[TenDoiTuongCongNo] [nvarchar] (255) NULL , " & _
        "[DiaChi] [nvarchar] (255) NULL , " & _
        "[MasoThue] [nvarchar] (50) NULL , " & _
        "[NoiDung] [nvarchar] (200) NULL , " & _
        "[ViTri] [numeric] (24,0) NULL , " & _
        "[LoaiTien] [varchar] (50) NULL , " & _
        "[TyGia] Numeric(24,8) NULL , " & _
        "[UserID] [nvarchar] (20) NULL , " & _
        "[DieuKhoanThanhToan] [nvarchar] (50) NULL , " & _
        "[PhuongThucVanChuyen] [nvarchar] (50) NULL , " & _
        "[HanThanhToan] [datetime] NULL , " & _
        "[ThoiHanBaoGia] [datetime] NULL " & _
        ") ON [PRIMARY]")
        objDatabase.ExecuteImmediate("GO")
        ' ON UPDATE CASCADE rewrites DoiTuongCongNoID on quotations when a customer ID changes. No
        ' delete rule is given, so deleting a customer that a quotation still references is
        ' refused.
        objDatabase.ExecuteImmediate("ALTER TABLE [dbo].[PS_BaoGia] ADD  " & _
        "constraint FK_PS_BaoGia_DM_DoiTuongCongNo  FOREIGN KEY (DoiTuongCongNoID) " & _
        "REFERENCES [dbo].[DM_DoiTuongCongNo]  (ID) ON UPDATE CASCADE ")
        objDatabase.ExecuteImmediate("GO")

        ' Quotation lines get an IDENTITY row number STT as their key and link to the header
        ' through SoHieu.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[PS_BaoGiaChiTiet] ( " & _
        "[STT] [numeric] (24,0) IDENTITY (1, 1) NOT NULL constraint PK_PS_BaoGiaChiTiet Primary Key, " & _
        "[SoHieu] [varchar] (20)  NOT NULL , " & _
        "[VatTuID] [varchar] (50)  NOT NULL , " & _
        "[DienGiai] [nvarchar] (255)  NULL , " & _
        "[DVT] [nvarchar] (50)  NULL , " & _
        "[DonGia] Numeric(24,8) NULL , " & _
        "[DonGiaNT] Numeric(24,8) NULL , " & _
        "[SoLuong] Numeric(24,8) NULL , " & _
        "[PhatSinh] Numeric(24,8) NULL , " & _
        "[PhatSinhNT] Numeric(24,8) NULL , " & _
         "ThueSuat Numeric(24,8) null," & _
         "[ChietKhau] [int] NULL" & _
         ") ON [PRIMARY]")
        objDatabase.ExecuteImmediate("GO")
        ' ON DELETE CASCADE removes a quotation's lines together with its header, and a changed
        ' header SoHieu is carried to the lines.
        objDatabase.ExecuteImmediate("ALTER TABLE [dbo].[PS_BaoGiaChiTiet] ADD  " & _
        "constraint FK_PS_BaoGiaChiTiet_PS_BaoGia  FOREIGN KEY (SoHieu) " & _
        "REFERENCES [dbo].[PS_BaoGia]  (Sohieu) ON DELETE CASCADE  ON UPDATE CASCADE ")
        objDatabase.ExecuteImmediate("GO")
        ' Renames DienGiai to TenVatTu in three steps: add the new column, copy the data, drop the
        ' old one. The copy must come before the drop or the descriptions are lost.
        objDatabase.ExecuteImmediate("Alter table PS_BaoGiaChiTiet Add TenVatTu nvarchar(255) ")
        objDatabase.ExecuteImmediate("Update PS_BaoGiaChiTiet set TenVatTu=DienGiai")
        objDatabase.ExecuteImmediate("Alter table PS_BaoGiaChiTiet drop column DienGiai")

        ' Same add, copy and drop sequence for order lines.
        objDatabase.ExecuteImmediate("Alter table PS_DonHangChiTiet Add TenVatTu nvarchar(255) ")
        objDatabase.ExecuteImmediate("Update PS_DonHangChiTiet set TenVatTu=DienGiai")
        objDatabase.ExecuteImmediate("Alter table PS_DonHangChiTiet drop column DienGiai")

        ' Links an order to the quotation it came from.
        objDatabase.ExecuteImmediate("alter table PS_Donhang Add SoHieuBaoGia varchar(20)")


        objDatabase.ExecuteImmediate("alter table PS_DonHangChiTiet drop column GianTiep")

        ' The primary key constraint must be dropped before STT can be dropped, because SQL Server
        ' will not drop a column that a constraint uses.
        objDatabase.ExecuteImmediate("alter table PS_DonHangChiTiet drop constraint PK_PS_DonhangChiTiet")
        objDatabase.ExecuteImmediate("alter table PS_DonHangChiTiet drop column STT")
        ' Re-adding STT as IDENTITY(1,1) renumbers existing order lines from 1 and restores the
        ' primary key under the same name.
        objDatabase.ExecuteImmediate("alter table PS_DonHangCHiTiet add  STT numeric(24,0) identity(1,1) constraint PK_PS_DonHangChiTiet primary key")

        ' If TinhTrang already exists on either table, the ADD fails and the error is passed over,
        ' as it is for the repeated integer adds further down.
        objDatabase.ExecuteImmediate("Alter Table PS_Donhang Add TinhTrang int")
        objDatabase.ExecuteImmediate("Alter Table PS_BaoGia Add TinhTrang int")
        ' Undiscounted unit price, in base currency and in foreign currency (the NT column), for
        ' order and quotation lines.
        objDatabase.ExecuteImmediate("Alter Table PS_DonHangChiTiet Add DonGiaChuaCK Numeric(24,8),DonGiaChuaCKNT Numeric(24,8)")
        objDatabase.ExecuteImmediate("Alter Table PS_BaoGiaChiTiet Add DonGiaChuaCK Numeric(24,8),DonGiaChuaCKNT Numeric(24,8)")

        objDatabase.ExecuteImmediate("Alter Table PS_DonHang Add TinhTrang integer")
        objDatabase.ExecuteImmediate("Alter Table PS_BaoGia Add TinhTrang integer")
        ' Stock on hand stored per line.
        objDatabase.ExecuteImmediate("Alter Table PS_DonHangChiTiet Add TonKho numeric(24,8)")
        objDatabase.ExecuteImmediate("Alter Table PS_BaoGiaChiTiet Add TonKho numeric(24,8)")

        ' Request-slip header. It has the same core columns as a quotation and also carries entry
        ' and edit audit fields and TinhTrang.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[PS_PhieuYeuCau] ( " & _
        "[SoHieu] [varchar] (20)  NOT NULL Constraint PK_PS_PhieuYeuCau Primary Key, " & _
        "[NgayPhieuYeuCau] [datetime] NULL , " & _
        "[DoiTuongCongNoID] [varchar] (20) NULL , " & _
        "[TenDoiTuongCongNo] [nvarchar] (255) NULL , " & _
        "[DiaChi] [nvarchar] (255) NULL , " & _
        "[MasoThue] [nvarchar] (50) NULL , " & _
        "[NoiDung] [nvarchar] (200) NULL , " & _
        "[ViTri] [numeric] (24,0) NULL , " & _
        "[LoaiTien] [varchar] (50) NULL , " & _
        "[TyGia] Numeric(24,8) NULL , " & _
        "[UserID] [nvarchar] (20) NULL,ThoiGianNhap smalldatetime,UserChinhSuaID nvarchar(20),ThoiGianChinhSua smalldatetime,TinhTrang integer) ON [PRIMARY]")
        objDatabase.ExecuteImmediate("GO")
        ' Same customer link rules as quotations: updates cascade, and deleting a referenced
        ' customer is refused.
        objDatabase.ExecuteImmediate("ALTER TABLE [dbo].[PS_PhieuYeuCau] ADD  " & _
        "constraint FK_PS_PhieuYeuCau_DM_DoiTuongCongNo  FOREIGN KEY (DoiTuongCongNoID) " & _
        "REFERENCES [dbo].[DM_DoiTuongCongNo]  (ID) ON UPDATE CASCADE ")
        objDatabase.ExecuteImmediate("GO")

        ' Request-slip lines. ON DELETE CASCADE below removes them with their header.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[PS_PhieuYeuCauChiTiet] ( " & _
        "[STT] [numeric] (24,0) IDENTITY (1, 1) NOT NULL constraint PK_PS_PhieuYeuCauChiTiet Primary Key, " & _
        "[SoHieu] [varchar] (20)  NOT NULL , " & _
        "[VatTuID] [varchar] (50)  NOT NULL , " & _
         "TenVatTu nvarchar(200)," & _
        "[DVT] [nvarchar] (50)  NULL , " & _
        "[DonGia] Numeric(24,8) NULL , " & _
        "[DonGiaNT] Numeric(24,8) NULL , " & _
        "[SoLuong] Numeric(24,8) NULL , " & _
        "Tonkho numeric(24,8)," & _
        "[PhatSinh] Numeric(24,8) NULL , " & _
        "[PhatSinhNT] Numeric(24,8) NULL , " & _
        "ThueSuat Numeric(24,8) null" & _
        ") ON [PRIMARY]")
        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("ALTER TABLE [dbo].[PS_PhieuYeuCauChiTiet] ADD  " & _
        "constraint FK_PS_PhieuYeuCauChiTiet_PS_PhieuYeuCau  FOREIGN KEY (SoHieu) " & _
        "REFERENCES [dbo].[PS_PhieuYeuCau]  (Sohieu) ON DELETE CASCADE  ON UPDATE CASCADE ")
        objDatabase.ExecuteImmediate("GO")

        ' Links an order to the request slip it came from.
        objDatabase.ExecuteImmediate("Alter Table PS_DonHang Add SoHieuPhieuYeuCau varchar(20)")
        ' Adds company code and name to all three header tables.
        objDatabase.ExecuteImmediate("Alter Table PS_DonHang Add MaCty varchar(20),TenCty nvarchar(200)")
        objDatabase.ExecuteImmediate("Alter Table PS_BaoGia Add MaCty varchar(20),TenCty nvarchar(200)")
        objDatabase.ExecuteImmediate("Alter Table PS_PhieuYeuCau Add MaCty varchar(20),TenCty nvarchar(200)")

        ' Allows NULL in HoanTatDonHang.
        objDatabase.ExecuteImmediate("Alter Table PS_DonHang Alter Column HoanTatDonHang bit null")

    End Sub
 
    ''' <summary>
    ''' Builds sp_rptInDonHang, which returns one row per line of a single order, with the header
    ''' columns and the customer's phone and fax. The inner join returns no rows for an order
    ''' without lines. The left join keeps lines whose customer is missing and leaves DienThoai and
    ''' Fax NULL.
    ''' </summary>
    Private Sub sp_rptInDonHang(ByVal objDatabase As SQLDMO.Database)
        Try
            ' The shared path variables are overwritten on every call, so another builder must not
            ' run at the same time.
            sTempFile = sTempPath & "sp_rptInDonHang.sql"
            sOutPutFile = sTempPath & "sp_rptInDonHang_report.txt"
            ' Deletes any earlier copy so the script starts from an empty file.
            If File.Exists(sTempFile) = True Then
                File.Delete(sTempFile)
            End If
            Dim SW As StreamWriter = File.CreateText(sTempFile)
            ' Switches the script to the target database so the procedure is created there and not
            ' in the connection's default database.
            SW.WriteLine("use " & objDatabase.Name)
            ' type 'P' limits the existence check to stored procedures. The drop lets the script
            ' be re-run to replace the procedure.
            SW.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'sp_rptInDonHang'" & _
                    "AND " & vbTab & "  type = 'P')")
            SW.WriteLine("DROP PROCEDURE sp_rptInDonHang")
            SW.WriteLine("GO")
            ' CREATE PROCEDURE must start its own batch, so the GO before it is needed.
            SW.WriteLine("CREATE PROCEDURE sp_rptInDonHang @Sohieu varchar(20)")
            ' WITH ENCRYPTION keeps the procedure text from being read back from the system
            ' catalog.
            SW.WriteLine("With encryption")
            SW.WriteLine("AS")
            SW.WriteLine("SELECT A.*,C.DienThoai,C.Fax,B.VatTuID,B.TenVatTu,B.ThueSuat,B.DVT,B.SoLuong,B.DonGiaNT,B.DonGia,B.PhatSinhNT,B.PhatSinh, B.QuyCach,B.NhanHieu" & _
            " from PS_DonHang A inner join PS_DonHangchiTiet B on A.SoHieu=B.SoHieu left join DM_DoiTuongCongNo C on A.DoiTuongCongnoID=C.ID where A.Sohieu=@Sohieu ")
            SW.WriteLine("GO")
            'clean up
            SW.Flush()
            ' Closing the writer before execution makes sure the whole script is written to disk
            ' and the file is not held open.
            SW.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            ' Errors are shown to the user and not rethrown, so the caller continues with the next
            ' procedure.
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub sp_rptBaoCaoDonHang(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptBaoCaoDonHang.sql"
            sOutPutFile = sTempPath & "sp_rptBaoCaoDonHang_report.txt"
            If File.Exists(sTempFile) = True Then
                File.Delete(sTempFile)
            End If
            Dim SW As StreamWriter = File.CreateText(sTempFile)
            SW.WriteLine("use " & objDatabase.Name)
            SW.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'sp_rptBaoCaoDonHang' " & _
                " AND type = 'P')")
            SW.WriteLine("DROP PROCEDURE sp_rptBaoCaoDonHang")
            SW.WriteLine("GO")
            ' BETWEEN includes both bounds, so an order dated exactly @DenNgay is included.
            SW.WriteLine("CREATE PROCEDURE sp_rptBaoCaoDonHang @TuNgay as datetime,@DenNgay as datetime,@DonHangMua as bit")
            SW.WriteLine("With encryption")
            SW.WriteLine("AS")
            ' SoLuongDaGiao sums SoLuong from voucher lines whose voucher has DonHangID equal to
            ' this order, whose material matches the order line, and whose debit or credit account
            ' is flagged TKKho=1. Vouchers join lines on both SoPhieu and Thang. When no voucher
            ' line matches, SUM returns NULL and not 0.
            SW.WriteLine("SELECT A.*,C.DienThoai,C.Fax,B.VatTuID,B.TenVatTu,B.ThueSuat,B.DVT,B.SoLuong,B.DonGiaNT,B.DonGia,B.PhatSinhNT,B.PhatSinh,B.QuyCach,B.NhanHieu,(Select sum(SoLuong)  from PS_Chitiet D inner join PS_ChungTu E on D.SoPhieu=E.SoPhieu and  D.Thang=E.Thang where E.DonHangID=A.SoHieu and D.VatTuID=B.VatTuID and (TKNoID in (Select SoHieu from DM_TaiKhoan where TKKho=1) or TKCoID in (Select SoHieu from DM_TaiKhoan where TKKho=1))) as SoLuongDaGiao " & _
             " from PS_DonHang A inner join PS_DonHangchiTiet B on A.SoHieu=B.SoHieu left join DM_DoiTuongCongNo C on A.DoiTuongCongnoID=C.ID  where A.NgayDonhang between @TuNgay and @DenNgay and DonHangMua=@DonhangMua ")
            SW.WriteLine("GO")
            'clean up
            SW.Flush()
            SW.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds sp_rptInBaoGia. It prints one quotation with the same joins as the order printout,
    ''' but without QuyCach and NhanHieu.
    ''' </summary>
    Private Sub sp_rptInBaoGia(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptInBaoGia.sql"
            sOutPutFile = sTempPath & "sp_rptInBaoGia_report.txt"
            If File.Exists(sTempFile) = True Then
                File.Delete(sTempFile)
            End If
            Dim SW As StreamWriter = File.CreateText(sTempFile)
            SW.WriteLine("use " & objDatabase.Name)
            SW.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'sp_rptInBaoGia'" & _
                    "AND " & vbTab & "  type = 'P')")
            SW.WriteLine("DROP PROCEDURE sp_rptInBaoGia")
            SW.WriteLine("GO")
            SW.WriteLine("CREATE PROCEDURE sp_rptInBaoGia @Sohieu varchar(20)")
            SW.WriteLine("With encryption")
            SW.WriteLine("AS")
            SW.WriteLine("SELECT A.*,C.DienThoai,C.Fax,B.VatTuID,B.TenVatTu,B.ThueSuat,B.DVT,B.SoLuong,B.DonGiaNT,B.DonGia,B.PhatSinhNT,B.PhatSinh" & _
            " from PS_BaoGia A inner join PS_BaoGiachiTiet B on A.SoHieu=B.SoHieu left join DM_DoiTuongCongNo C on A.DoiTuongCongnoID=C.ID where A.Sohieu=@Sohieu ")
            SW.WriteLine("GO")
            'clean up
            SW.Flush()
            SW.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds sp_rptInPhieuYeuCau. It prints one request slip with the same layout as the quotation
    ''' printout.
    ''' </summary>
    Private Sub sp_rptInPhieuYeuCau(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptInPhieuYeuCau.sql"
            sOutPutFile = sTempPath & "sp_rptInPhieuYeuCau_report.txt"
            If File.Exists(sTempFile) = True Then
                File.Delete(sTempFile)
            End If
            Dim SW As StreamWriter = File.CreateText(sTempFile)
            SW.WriteLine("use " & objDatabase.Name)
            SW.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'sp_rptInPhieuYeuCau'" & _
                    "AND " & vbTab & "  type = 'P')")
            SW.WriteLine("DROP PROCEDURE sp_rptInPhieuYeuCau")
            SW.WriteLine("GO")
            SW.WriteLine("CREATE PROCEDURE sp_rptInPhieuYeuCau @Sohieu varchar(20)")
            SW.WriteLine("With encryption")
            SW.WriteLine("AS")
            SW.WriteLine("SELECT A.*,C.DienThoai,C.Fax,B.VatTuID,B.TenVatTu,B.ThueSuat,B.DVT,B.SoLuong,B.DonGiaNT,B.DonGia,B.PhatSinhNT,B.PhatSinh" & _
            " from PS_PhieuYeuCau A inner join PS_PhieuYeuCauchiTiet B on A.SoHieu=B.SoHieu left join DM_DoiTuongCongNo C on A.DoiTuongCongnoID=C.ID where A.Sohieu=@Sohieu ")
            SW.WriteLine("GO")
            'clean up
            SW.Flush()
            SW.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            ' As with the other builders, a failure here is shown and does not stop the upgrade.
            MsgBox(ex.Message)
        End Try
    End Sub

End Module
