' Sets up the tables for point-of-sale sales and purchasing invoices by sending DDL statements
' through SQL-DMO. ThuTuc_QuanLyPOS is the entry point and only calls QuanLyBang. QuanLyBang runs
' every statement in a fixed order and skips any that fails, such as creating a table that already
' exists, so the rest still run. A repeated run leaves existing tables and columns as they are and
' mostly adds only what is missing.
Imports GeneralObject

Module QuanLyPOS
    Public Sub ThuTuc_QuanLyPOS(ByVal objDatabase As SQLDMO.Database)
        Call QuanLyBang(objDatabase)
    End Sub
    Public Sub QuanLyBang(ByVal objDatabase As SQLDMO.Database)
        ' On Error Resume Next moves on to the next statement after a raised error, and
        ' ContinueOnError on each call asks SQL-DMO to keep going within the batch, so this can be
        ' rerun against a database that already has some of these objects.
        On Error Resume Next
        objDatabase.ExecuteImmediate("Create Table POS_Invoice ([ID] [numeric] (24,0) Constraint PK_POS_Invoice PRIMARY KEY CLUSTERED,[NgayNhap] smalldatetime NOT NULL ,[SoPhieu] [varchar] (20) NOT NULL ,VAT_Seri varchar(20),VAT_So varchar(20),VAT_Ngay smalldatetime,TenKhachHang nvarchar(200),DiaChi nvarchar(200),MaSoThue varchar(20),DaLapHoaDon bit not null default 0,SoPhieuHoaDon varchar(20),ThangHoaDon int,STT numeric(24,0)) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Create Table POS_InvoiceDetails ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_POS_InvoiceDetails PRIMARY KEY CLUSTERED,InvoiceID numeric(24,0) ,[VatTuID] [varchar] (20) NULL ,[TenVatTu] [nvarchar] (100) NULL ,[DVT] [nvarchar] (20) NULL ,[SoLuong] numeric(24,8)  NULL ,[DonGia] numeric(24,8)  NULL ,[PhatSinh] numeric(24,8)  NULL ,[VAT_ThueSuat] numeric(24,8)  NULL ,[VAT_TienThue] numeric(24,8)  NULL) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go")
        ' POS_InvoiceDetails is created without KhoHangID and GiaVon, so these ALTERs add them; on
        ' a table that already has them the ALTER fails and is skipped.
        objDatabase.ExecuteImmediate("Alter Table POS_InvoiceDetails Add KhoHangID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table  POS_InvoiceDetails Add GiaVon numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' SELECT INTO builds a new table with the source table's columns and keeps only rows whose
        ' Thang is -1; once a _Temp table exists, later runs fail here and its column layout stays
        ' as first built.
        objDatabase.ExecuteImmediate("Select * into POS_PS_ChungTu_Temp from PS_chungTu where Thang=-1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Select * into POS_PS_ChiTiet_Temp from PS_ChiTiet where Thang=-1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Select * into POS_PS_BangKeGTGT_Temp from PS_BangKeGTGT where Thang=-1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Create Table POS_Setup(ID numeric(24,0) identity(1,1) Constraint PK_POS_Setup Primary key,TKBanHang_No  varchar(20),TKBanHang_Co varchar(20),TKThue_No varchar(20),TKThue_Co varchar(20),TKGiaVon varchar(20),TKTonKho varchar(20))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' FromPOS is added after the three POS_ temp copies above but before the POS_Purchasing_
        ' copies below, so on a first run only the purchasing temp tables pick up this column.
        objDatabase.ExecuteImmediate("Alter Table PS_ChungTu Add FromPOS bit ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_BangKeGTGT Add FromPOS bit ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Create Table POS_PurchasingInvoice ([ID] [numeric] (24,0) Constraint PK_POS_PurchasingInvoice PRIMARY KEY CLUSTERED,[NgayNhap] smalldatetime NOT NULL ,[SoPhieu] [varchar] (20) NOT NULL ,VAT_Seri varchar(20),VAT_So varchar(20),VAT_Ngay smalldatetime,TenNhaCungCap nvarchar(200),DiaChi nvarchar(200),MaSoThue varchar(20),DaLapHoaDon bit not null default 0,SoPhieuHoaDon varchar(20),ThangHoaDon int,STT numeric(24,0)) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Create Table POS_PurchasingInvoiceDetails ([ID] [numeric] (24,0) IDENTITY (1, 1) Constraint PK_POS_PurchasingInvoiceDetails PRIMARY KEY CLUSTERED,InvoiceID numeric(24,0) ,[VatTuID] [varchar] (20) NULL ,[TenVatTu] [nvarchar] (100) NULL ,[DVT] [nvarchar] (20) NULL ,[SoLuong] numeric(24,8)  NULL ,[DonGia] numeric(24,8)  NULL ,[PhatSinh] numeric(24,8)  NULL ,KhoHangID varchar(20),[VAT_ThueSuat] numeric(24,8)  NULL ,[VAT_TienThue] numeric(24,8)  NULL) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go")

        objDatabase.ExecuteImmediate("Create Table POS_Purchasing_Setup(ID numeric(24,0) identity(1,1) Constraint PK_POS_Purchasing_Setup Primary key,TKMuaHang_No  varchar(20),TKMuaHang_Co varchar(20),TKThue_No varchar(20),TKThue_Co varchar(20))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Select * into POS_Purchasing_PS_ChungTu_Temp from PS_chungTu where Thang=-1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Select * into POS_Purchasing_PS_ChiTiet_Temp from PS_ChiTiet where Thang=-1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Select * into POS_Purchasing_PS_BangKeGTGT_Temp from PS_BangKeGTGT where Thang=-1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Both invoice tables are created with an ID column; renaming it to POSID succeeds only
        ' once, because on later runs no ID column is left and the call errors and is skipped.
        objDatabase.ExecuteImmediate("EXEC sp_rename 'pos_invoice.[ID]', 'POSID', 'COLUMN'", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("EXEC sp_rename 'POS_PurchasingInvoice.[ID]', 'POSID', 'COLUMN'", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

    End Sub

End Module
