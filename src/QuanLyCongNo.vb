' Brings a SQL Server database up to the schema used for invoice receivables and payables, then
' installs three report procedures and two delete triggers. ThuTuc_QuanLyCongNo runs the table and
' column changes in QuanLyBang first. It then calls each generator, which writes one object's
' script to a file under sTempPath and passes it to ThucthiSQLFile with the database name. The
' generators share the module-level sTempFile and sOutPutFile, rewriting them on every call, so
' they run strictly one after another.
Imports System.IO
Module QuanLyCongNo

    ''' <summary>
    ''' Entry point for the whole upgrade. QuanLyBang goes first so that the payment tables and the
    ''' VAT_Seri and VAT_So columns exist before the procedures and triggers that name them are
    ''' created.
    ''' </summary>
    Public Sub ThuTuc_QuanLyCongNo(ByVal objDatabase As SQLDMO.Database)
        QuanLyBang(objDatabase)

        sp_rptCongNoHoaDon(objDatabase)
        sp_rptCongNoHoaDon_PhaiTra(objDatabase)
        sp_rptDoiChieuCongNoTongHop(objDatabase)

        ' Triggers are installed last. Each generator catches its own exceptions, so one failed
        ' script does not stop the calls after it.
        trg_XoaCongNoHoaDon(objDatabase)
        trg_XoaCongNoHoaDon_PhaiTra(objDatabase)

    End Sub
    ''' <summary>
    ''' Can be re-run on a database that is already upgraded. Every statement uses ContinueOnError
    ''' and the method runs under On Error Resume Next, so a CREATE or ALTER that fails because the
    ''' object already exists is skipped and the next statement still runs. Any other failure is
    ''' skipped in the same silent way.
    ''' </summary>
    Public Sub QuanLyBang(ByVal objDatabase As SQLDMO.Database)
        ' Any exception raised by ExecuteImmediate moves execution to the next line instead of
        ' leaving the method.
        On Error Resume Next
        ' Payables invoice header, keyed on (Thang, SoPhieu) like its receivables counterpart.
        ' Local-currency amounts have no decimals (24,0), while the NT foreign-currency amounts
        ' carry 8 decimals alongside LoaiTien.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[PS_CongNoHoaDon_PhaiTra] ([Thang] [int] NOT NULL ,[SoPhieu] [varchar] (20) NOT NULL ,[NgayNhap] [smalldatetime] NOT NULL ,[SoCT] [nvarchar] (50) not NULL ,[NgayCT] [smalldatetime] NOT NULL , [DoiTuongCongNoID] [varchar] (20) NULL ,[TenDoiTuongCongNo] [nvarchar] (255) NULL ,[DiaChi] [nvarchar] (255) NULL ,[Phatsinh] [numeric] (24,0) NULL ,[ThanhToanNgay] [numeric] (24,0) NULL ,[PhatSinhNT] Numeric(24,8) NULL ,[ThanhtoanNgayNT] Numeric(24,8) NULL ,[LoaiTien] [varchar] (20) NULL ,[ThoiHanThanhToan] [int] NULL   constraint PK_PS_CongNoHoaDon_PhaiTra Primary key ([Thang],[SoPhieu])) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_DEFAULT)

        ' Each row ties an invoice (ThangHD, SoPhieuHD) to a payment voucher (ThangTT, SoPhieuTT).
        ' The key allows one row per invoice and voucher pair. The report procedures sum SoTienTT
        ' per invoice through these columns, and the delete triggers match on either pair.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[PS_ThanhToanHoaDon_PhaiTra] ([SoPhieuHD] [varchar] (20)  NOT NULL ,[ThangHD] [int] NOT NULL ,[SoPhieuTT] [varchar] (20) NOT NULL ,[ThangTT] [int] NOT NULL ,[NgayTT] [datetime] NULL ,[SoTienTT] [numeric] (24,0) NULL ,[SoTienTTNT] Numeric(24,8) NULL constraint PK_PS_ThanhToanHoaDon_PhaiTra Primary key ([ThangHD],[SoPhieuHD],[ThangTT],[SoPhieuTT])) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_DEFAULT)

        ' Balance rows per month and party with a currency code. The identity ID is the only key,
        ' so nothing here stops two rows for the same Thang and DoiTuongCongNoID.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[CN_Phaithu] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_CN_PhaiThu PRIMARY KEY ,Thang int not null,[DoiTuongCongNoID] varchar(50) not NULL,[CongNo] Numeric(24,8),[CongNoNT] Numeric(24,8),LoaiTien varchar(20))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Payables twin of CN_Phaithu, with identical columns.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[CN_Phaitra] ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_CN_PhaiTra PRIMARY KEY ,Thang int not null,[DoiTuongCongNoID] varchar(50) not NULL,[CongNo] Numeric(24,8),[CongNoNT] Numeric(24,8),LoaiTien varchar(20))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Because the new column is NOT NULL with default 1, SQL Server fills existing payment
        ' rows with an exchange rate of 1 when it is added.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ThanhToanHoadon] Add [TyGia] Numeric(24,8) not null default 1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Same exchange-rate column for payables payments, with existing rows also set to 1.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_ThanhToanHoadon_PhaiTra] Add [TyGia] Numeric(24,8) not null default 1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Adding an IDENTITY column numbers the rows already in the table. On later runs the
        ' column exists and the statement fails harmlessly.
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_CongNoHoaDon] Add [ID] numeric(24,0) IDENTITY ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_CongNoHoaDon] Add [VAT_Seri] varchar(50),[VAT_So] varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Backfills the VAT series and number from the voucher header that has the same Thang and
        ' SoPhieu. Rows with no matching header get NULL. If one voucher holds two different
        ' values, the scalar subquery returns more than one row and SQL Server rejects the whole
        ' UPDATE. Only rows with Thang > 0 are touched. This runs on every call, so it also
        ' overwrites values that were edited later.
        objDatabase.ExecuteImmediate(" Update [dbo].[PS_CongNoHoaDon]  set VAT_Seri=(Select distinct VAT_Seri from PS_ChungTu where Thang=PS_CongNoHoadon.Thang and SoPhieu=PS_CongNoHoaDon.SoPhieu),VAT_So=(Select distinct VAT_So from PS_ChungTu where Thang=PS_CongNoHoadon.Thang and SoPhieu=PS_CongNoHoaDon.SoPhieu) where Thang>0", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_CongNoHoaDon_PhaiTra] Add [ID] numeric(24,0) IDENTITY", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_CongNoHoaDon_PhaiTra] Add [VAT_Seri] varchar(50),[VAT_So] varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Same VAT backfill for payables invoices, with the same NULL and multi-value behaviour.
        objDatabase.ExecuteImmediate(" Update [dbo].[PS_CongNoHoaDon_PhaiTra]  set VAT_Seri=(Select distinct VAT_Seri from PS_ChungTu where Thang=PS_CongNoHoadon_PhaiTra.Thang and SoPhieu=PS_CongNoHoaDon_PhaiTra.SoPhieu),VAT_So=(Select distinct VAT_So from PS_ChungTu where Thang=PS_CongNoHoadon_PhaiTra.Thang and SoPhieu=PS_CongNoHoaDon_PhaiTra.SoPhieu) where Thang>0", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Invoice exchange rate, added as nullable with no default, so rows that already exist
        ' hold NULL.
        objDatabase.ExecuteImmediate("ALTER TABLE PS_CongNoHoaDon ADD TyGiaHoaDon Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("ALTER TABLE PS_CongNoHoaDon_PhaiTra Add TyGiaHoaDon Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        '-------------------
        objDatabase.ExecuteImmediate("Alter Table PS_ThanhToanHoadon Drop constraint FK_PS_ThanhToanHoaDon_PS_HoaDon", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_DEFAULT)
        ' Drops the payables foreign key, matching the receivables drop just above. When the
        ' constraint is already gone, the error is ignored.
        objDatabase.ExecuteImmediate("Alter Table PS_ThanhToanHoadon_PhaiTra Drop constraint FK_PS_ThanhToanHoaDon_PhaiTra_PS_HoaDon_PhaiTra", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_DEFAULT)

        ' Discount columns on detail lines, in local and foreign currency, all nullable.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add TienChietKhauTruocThue Numeric(24,8),TienChietKhauTruocThueNT Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet Add MucChietKhau Numeric(24,8),MucChietKhauNT Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add Congno Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        ' Delivery address and bank details on the party catalogue. Each column is a separate
        ' ALTER, so one that already exists does not block the rest.
        objDatabase.ExecuteImmediate("Alter Table DM_DoiTuongCongNo Add DiaChiGiaohang nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_DoiTuongCongNo Add TenNganhang nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table DM_DoituongCongNo Add DiaChiNganHang nvarchar(150)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table DM_DoituongCongNo Add TaiKhoanNganHang varchar(50)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Repair step that runs on every call. Any detail line whose party ID is missing from
        ' DM_DoiTuongCongNo takes the party of its voucher header (same SoPhieu and Thang). Lines
        ' whose doituongcongnoid_ChiTiet is NULL are not changed, because NOT IN against NULL is
        ' never true.
        objDatabase.ExecuteImmediate("update PS_Chitiet set doituongcongnoid_chitiet=(Select doituongcongnoid from PS_Chungtu where sophieu=PS_ChiTiet.SoPhieu and Thang=PS_ChiTiet.Thang) where doituongcongnoid_ChiTiet not in (Select id from DM_Doituongcongno)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
    End Sub

    ''' <summary>
    ''' Builds a script that drops trg_XoaCongNoHoaDon if present and recreates it, so repeated runs
    ''' replace the trigger instead of failing.
    ''' </summary>
    Private Sub trg_XoaCongNoHoaDon(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_XoaCongNoHoaDon.sql"
            sOutPutFile = sTempPath & "trg_XoaCongNoHoaDon_report.txt"
            ' Removes any script left from an earlier run before a fresh one is written at the
            ' same path.
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim swT As StreamWriter = File.CreateText(sTempFile)
            ' The script names its database itself, so it runs against the target whatever
            ' database ThucthiSQLFile's connection starts in.
            swT.WriteLine("use " & objDatabase.Name)
            swT.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_XoaCongNoHoaDon' AND type = 'TR')")
            swT.WriteLine("DROP TRIGGER trg_XoaCongNoHoaDon")
            ' CREATE TRIGGER has to open its own batch, so GO ends the existence check and drop
            ' first.
            swT.WriteLine("GO")
            swT.WriteLine("CREATE TRIGGER trg_XoaCongNoHoaDon ON PS_CongNoHoaDon FOR DELETE ")
            swT.WriteLine("AS")
            swT.WriteLine("Begin")
            ' A payment row is removed when its invoice side or its payment-voucher side matches a
            ' deleted row on both SoPhieu and Thang. Reading from deleted covers multi-row
            ' deletes.
            swT.WriteLine("Delete A from PS_ThanhToanHoaDon A inner join deleted D on (A.SoPhieuHD=D.SoPhieu and A.ThangHD=D.Thang) or (A.SoPhieuTT=D.SoPhieu and A.ThangTT=D.Thang)")
            swT.WriteLine("End")
            swT.WriteLine("GO")
            ' The writer is flushed and closed before the path is handed on, so the file on disk
            ' holds the full script when ThucthiSQLFile reads it.
            swT.Flush()
            swT.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            ' File or execution errors are only shown to the user, and control returns to
            ' ThuTuc_QuanLyCongNo, which goes on to the next object.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same drop-and-recreate script as trg_XoaCongNoHoaDon, for the payables tables.
    ''' </summary>
    Private Sub trg_XoaCongNoHoaDon_PhaiTra(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_XoaCongNoHoaDon_PhaiTra.sql"
            sOutPutFile = sTempPath & "trg_XoaCongNoHoaDon_PhaiTra_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim swT As StreamWriter = File.CreateText(sTempFile)
            swT.WriteLine("use " & objDatabase.Name)
            swT.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_XoaCongNoHoaDon_PhaiTra' AND type = 'TR')")
            swT.WriteLine("DROP TRIGGER trg_XoaCongNoHoaDon_PhaiTra")
            swT.WriteLine("GO")
            swT.WriteLine("CREATE TRIGGER trg_XoaCongNoHoaDon_PhaiTra ON PS_CongNoHoaDon_PhaiTra FOR DELETE ")
            swT.WriteLine("AS")
            swT.WriteLine("Begin")
            ' Payables counterpart of the receivables trigger, with the same match on either side.
            swT.WriteLine("Delete A from PS_ThanhToanHoaDon_Phaitra A inner join deleted D on (A.SoPhieuHD=D.SoPhieu and A.ThangHD=D.Thang) or (A.SoPhieuTT=D.SoPhieu and A.ThangTT=D.Thang)")
            swT.WriteLine("End")
            swT.WriteLine("GO")
            swT.Flush()
            swT.Close()
            ' Runs the payables trigger script once the file is complete and closed.
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ' Thu Tuc - Stored Procedures
    Private Sub sp_rptCongNoHoaDon(ByVal objDatabase As SQLDMO.Database)
        ' Every invoice with PhatSinh > 0 is returned whatever dates are passed. The date range
        ' only decides which of the opening and in-period columns hold values.
        Try
            sTempFile = sTempPath & "sp_rptCongNoHoaDon.sql"
            sOutPutFile = sTempPath & "sp_rptCongNoHoaDon_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim swT As StreamWriter = File.CreateText(sTempFile)

            swT.WriteLine("use " & objDatabase.Name)
            ' The name check has no type filter, so any object named sp_rptCongNoHoaDon is dropped
            ' as a procedure before the create.
            swT.WriteLine("if exists(select * from sysobjects where name='sp_rptCongNoHoaDon')")
            swT.WriteLine("drop proc sp_rptCongNoHoaDon")
            swT.WriteLine("go")
            swT.WriteLine("CREATE PROCEDURE sp_rptCongNoHoaDon @TuNgay datetime,@DenNgay datetime")
            swT.WriteLine("AS")
            ' Opening balance: an invoice entered before @TuNgay contributes PhatSinh -
            ' ThanhToanNgay, and payments dated before @TuNgay are summed separately. In-period:
            ' the full PhatSinh, not net of ThanhToanNgay, if entered within the range (otherwise
            ' NULL), plus payments dated within the range. Example: an invoice of 1,000,000
            ' entered before @TuNgay, with 200,000 paid at entry and 300,000 paid before @TuNgay,
            ' gives PhatSinhDauKy 800,000 and ThanhToanDauKy 300,000, so 500,000 is still open.
            ' Sums with no matching payments are NULL. The upper bound compares full datetimes, so
            ' a payment later on the @DenNgay day is excluded when @DenNgay is midnight.
            swT.WriteLine("Select X.* from (SELECT  A.Thang, A.SoPhieu, A.NgayNhap, A.SoCT, A.NgayCT,A.VAT_Seri,A.VAT_So,A.ThoiHanThanhToan, A.DoiTuongCongNoID, A.TenDoiTuongCongNo,A.DiaChi,A.Phatsinh as TongPhatSinh,A.PhatSinhNT as TongPhatSinhNT,(case when A.NgayNhap<@TuNgay then PhatSinh-ThanhToanNgay else 0 end ) as PhatSinhDauKy,(case when A.NgayNhap<@TuNgay then PhatSinhNT-ThanhToanNgayNT else 0 end ) as PhatSinhDauKyNT,(Select SUM(B.SoTienTT)from PS_ThanhToanHoaDon B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@TuNgay) as ThanhToanDauKy,(Select SUM(B.SoTienTTNT)from PS_ThanhToanHoaDon B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@TuNgay) as ThanhToanDauKyNT,(case when NgayNhap>=@TuNgay and NgayNhap<=@DenNgay then A.PhatSinh end) as PhatSinhTrongKy,(case when NgayNhap>=@TuNgay and NgayNhap<=@DenNgay then A.PhatSinhNT end) as PhatSinhTrongKyNT,(Select SUM(C.SoTienTT) from PS_ThanhToanHoaDon C where C.SoPhieuHD=A.SoPhieu and C.ThangHD=A.Thang and NgayTT>=@TuNgay and NgayTT<=@DenNgay) as ThanhToanTrongKy, (Select SUM(C.SoTienTTNT) from PS_ThanhToanHoaDon C where C.SoPhieuHD=A.SoPhieu and C.ThangHD=A.Thang and NgayTT>=@TuNgay and NgayTT<=@DenNgay) as ThanhToanTrongKyNT FROM    PS_CongNoHoaDon A where (A.Phatsinh > 0)) X  order by X.Thang,X.SoPhieu ")
            swT.WriteLine("GO")
            swT.Flush()
            swT.Close()
            ' Installs the procedure. An error from here lands in the Catch below and does not
            ' stop the remaining generators.
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Payables version of sp_rptCongNoHoaDon, with identical columns and date rules.
    ''' </summary>
    Private Sub sp_rptCongNoHoaDon_PhaiTra(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptCongNoHoaDon_PhaiTra.sql"
            sOutPutFile = sTempPath & "sp_rptCongNoHoaDon_PhaiTra_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim swT As StreamWriter = File.CreateText(sTempFile)

            swT.WriteLine("use " & objDatabase.Name)
            swT.WriteLine("if exists(select * from sysobjects where name='sp_rptCongNoHoaDon_PhaiTra')")
            swT.WriteLine("drop proc sp_rptCongNoHoaDon_PhaiTra")
            swT.WriteLine("go")
            swT.WriteLine("CREATE PROCEDURE sp_rptCongNoHoaDon_PhaiTra @TuNgay datetime,@DenNgay datetime")
            swT.WriteLine("AS")
            ' Reads PS_CongNoHoaDon_PhaiTra and PS_ThanhToanHoaDon_PhaiTra instead of the
            ' receivables tables. Every other column expression matches sp_rptCongNoHoaDon.
            swT.WriteLine("Select X.* from (SELECT  A.Thang, A.SoPhieu, A.NgayNhap, A.SoCT, A.NgayCT,A.VAT_Seri,A.VAT_So,A.ThoiHanThanhToan, A.DoiTuongCongNoID, A.TenDoiTuongCongNo,A.DiaChi,A.Phatsinh as TongPhatSinh,A.PhatSinhNT as TongPhatSinhNT,(case when A.NgayNhap<@TuNgay then PhatSinh-ThanhToanNgay else 0 end ) as PhatSinhDauKy,(case when A.NgayNhap<@TuNgay then PhatSinhNT-ThanhToanNgayNT else 0 end ) as PhatSinhDauKyNT,(Select SUM(B.SoTienTT)from PS_ThanhToanHoaDon_PhaiTra B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@TuNgay) as ThanhToanDauKy,(Select SUM(B.SoTienTTNT)from PS_ThanhToanHoaDon_PhaiTra B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@TuNgay) as ThanhToanDauKyNT,(case when NgayNhap>=@TuNgay and NgayNhap<=@DenNgay then A.PhatSinh end) as PhatSinhTrongKy,(case when NgayNhap>=@TuNgay and NgayNhap<=@DenNgay then A.PhatSinhNT end) as PhatSinhTrongKyNT,(Select SUM(C.SoTienTT) from PS_ThanhToanHoaDon_PhaiTra C where C.SoPhieuHD=A.SoPhieu and C.ThangHD=A.Thang and NgayTT>=@TuNgay and NgayTT<=@DenNgay) as ThanhToanTrongKy, (Select SUM(C.SoTienTTNT) from PS_ThanhToanHoaDon_PhaiTra C where C.SoPhieuHD=A.SoPhieu and C.ThangHD=A.Thang and NgayTT>=@TuNgay and NgayTT<=@DenNgay) as ThanhToanTrongKyNT FROM    PS_CongNoHoaDon_PhaiTra A where (A.Phatsinh > 0)) X order by X.Thang,X.SoPhieu ")
            swT.WriteLine("GO")
            swT.Flush()
            swT.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the reconciliation procedure, which returns receivables and payables invoices in a
    ''' single result set.
    ''' </summary>
    Private Sub sp_rptDoiChieuCongNoTongHop(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptDoiChieuCongNoTongHop.sql"
            sOutPutFile = sTempPath & "sp_rptDoiChieuCongNoTongHop_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim swT As StreamWriter = File.CreateText(sTempFile)

            swT.WriteLine("use " & objDatabase.Name)
            swT.WriteLine("if exists(select * from sysobjects where name='sp_rptDoiChieuCongNoTongHop')")
            swT.WriteLine("drop proc sp_rptDoiChieuCongNoTongHop")
            swT.WriteLine("go")
            swT.WriteLine("CREATE PROCEDURE sp_rptDoiChieuCongNoTongHop @TuNgay datetime,@DenNgay datetime")
            swT.WriteLine("AS")
            ' Both halves have the same column list, so UNION ALL lines them up by position. NoCo
            ' marks the source: -1 for receivables and 1 for payables. The bounds differ from the
            ' invoice reports: PhatSinh counts invoices entered strictly before @DenNgay, net of
            ' ThanhToanNgay, and in-period payments run from @TuNgay up to but not including
            ' @DenNgay. Example: an invoice of 500 with 100 paid at entry, entered before
            ' @DenNgay, gives PhatSinh 400. The outer sort on Thang and SoPhieu mixes the two
            ' sides, so one Thang and SoPhieu pair can appear once from each side.
            swT.WriteLine("Select A.* from (Select X.*,-1 as NoCo from (SELECT  A.Thang, A.SoPhieu, A.NgayNhap, A.SoCT, A.NgayCT,A.VAT_Seri,A.VAT_So,A.ThoiHanThanhToan, A.DoiTuongCongNoID, A.TenDoiTuongCongNo,A.DiaChi,A.Phatsinh as TongPhatSinh,A.PhatSinhNT as TongPhatSinhNT,(case when A.NgayNhap<@DenNgay then PhatSinh-ThanhToanNgay else 0 end ) as PhatSinh,(case when A.NgayNhap<@DenNgay then PhatSinhNT-ThanhToanNgayNT else 0 end ) as PhatSinhNT,(Select SUM(B.SoTienTT)from PS_ThanhToanHoaDon B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@TuNgay) as ThanhToanDauKy,(Select SUM(B.SoTienTTNT)from PS_ThanhToanHoaDon B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@TuNgay) as ThanhToanDauKyNT, (Select SUM(B.SoTienTT)from PS_ThanhToanHoaDon B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@DenNgay and NgayTT>=@TuNgay) as ThanhToanTrongKy,(Select SUM(B.SoTienTTNT)from PS_ThanhToanHoaDon B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@DenNgay and NgayTT>=@TuNgay) as ThanhToanTrongKyNT FROM    PS_CongNoHoaDon A where (A.Phatsinh > 0)) X union all Select X.*,1 as NoCo from (SELECT  A.Thang, A.SoPhieu, A.NgayNhap, A.SoCT, A.NgayCT,A.VAT_Seri,A.VAT_So,A.ThoiHanThanhToan, A.DoiTuongCongNoID, A.TenDoiTuongCongNo,A.DiaChi,A.Phatsinh as TongPhatSinh,A.PhatSinhNT as TongPhatSinhNT,(case when A.NgayNhap<@DenNgay then PhatSinh-ThanhToanNgay else 0 end ) as PhatSinh,(case when A.NgayNhap<@DenNgay then PhatSinhNT-ThanhToanNgayNT else 0 end ) as PhatSinhNT,(Select SUM(B.SoTienTT)from PS_ThanhToanHoaDon_Phaitra B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@TuNgay) as ThanhToanDauKy,(Select SUM(B.SoTienTTNT)from PS_ThanhToanHoaDon_Phaitra B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@TuNgay) as ThanhToanDauKyNT, (Select SUM(B.SoTienTT)from PS_ThanhToanHoaDon_Phaitra B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@DenNgay and NgayTT>=@TuNgay) as ThanhToanTrongKy,(Select SUM(B.SoTienTTNT)from PS_ThanhToanHoaDon_Phaitra B where B.SoPhieuHD=A.SoPhieu and B.ThangHD=A.Thang and NgayTT<@DenNgay and NgayTT>=@TuNgay) as ThanhToanTrongKyNT FROM    PS_CongNoHoaDon_PhaiTra A where (A.Phatsinh > 0)) X ) A  order by A.Thang,A.SoPhieu ")
            swT.WriteLine("GO")
            swT.Flush()
            swT.Close()
            ' Runs the reconciliation script last among the procedures. Only the two triggers are
            ' created after it.
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
End Module
