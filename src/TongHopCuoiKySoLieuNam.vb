' Builds and installs, in the database given by objDatabase, the stored procedures that carry a
' working year's figures forward as opening rows with Thang=0 in CK_ copies of the posting tables.
' Each private generator writes a T-SQL script to a temporary file, then hands that file to
' ThucthiSQLFile. Each script drops and recreates one procedure but does not run it.
' Thutuc_TongHopCuoiKySoLieuNam calls the nine part generators first and the generator for
' sp_TongHopCuoiKySoLieuNam last, because that procedure executes the nine parts inside one outer
' transaction. All generators share sTempPath, sTempFile and sOutPutFile, and each call overwrites
' the last two.
Imports System.IO
Module TongHopCuoiKySoLieuNam
    ''' <summary>
    ''' Entry point. Each call below only recreates one procedure. A generator that throws shows a
    ''' message box and returns normally, so the calls after it still run and the other procedures
    ''' are still installed.
    ''' </summary>
    Public Sub Thutuc_TongHopCuoiKySoLieuNam(ByVal objDatabase As SQLDMO.Database)
        sp_TongHopCuoiKySoLieuPhatSinh(objDatabase)
        sp_TongHopCuoiKySoLieuCongNoHoaDon(objDatabase)
        sp_TongHopCuoiKySoLieuCongNoHoaDon_PhaiTra(objDatabase)
        sp_TongHopCuoiKyKhauHaoTaiSan(objDatabase)
        sp_TongHopCuoiKySoLieuNgoaiTenhap(objDatabase)
        sp_TongHopCuoiKySoLieuTTDD_VatTuNhap(objDatabase)
        sp_TongHopCuoiKySoLieuFIFO_VatTuNhap(objDatabase)
        sp_TongHopCuoiKySoLieuLIFO_VatTuNhap(objDatabase)
        sp_TongHopCuoiKySoLieuGiaThanhVuviec(objDatabase)
        ' This generator runs last so that the nine procedures its body calls already exist in the
        ' database when it is created.
        sp_TongHopCuoiKySoLieuNam(objDatabase)
    End Sub

    ''' <summary>
    ''' Builds sp_TongHopCuoiKySoLieuPhatSinh. The procedure rebuilds CK_PS_ChungTu and
    ''' CK_PS_ChiTiet from the BC_TongHop totals. It writes four opening vouchers, DVT-1 for stock
    ''' accounts, DPTH-1 for receivable accounts, DPTR-1 for payable accounts and DTK-1 for all
    ''' other accounts, and each gets its summed lines.
    ''' </summary>
    Private Sub sp_TongHopCuoiKySoLieuPhatSinh(ByVal objDatabase As SQLDMO.Database)
        Try
            ' Each generator uses its own file name under sTempPath, so one script never
            ' overwrites another script's file. The shared variables themselves are overwritten on
            ' every call.
            sTempFile = sTempPath & "sp_TongHopCuoiKySoLieuPhatSinh.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKySoLieuPhatSinh_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            ' The writer must be flushed and closed before ThucthiSQLFile reads the file, which
            ' happens at the end of the Try block.
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            ' The use line makes the script act on the database named by objDatabase rather than
            ' the connection's default database.
            stwFiles.WriteLine("use " & objDatabase.Name)
            ' Dropping the procedure by name first lets the generator be rerun without a
            ' "procedure already exists" error.
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKySoLieuPhatSinh')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKySoLieuPhatSinh")
            ' In SQL Server, create proc must start its own batch. This "go" ends the drop batch,
            ' and everything up to the next "go" becomes the procedure body.
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKySoLieuPhatSinh")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            ' @Sql holds each dynamically built statement. @Loi accumulates the @@Error value of
            ' every statement so the final commit decision sees all of them.
            stwFiles.WriteLine("declare @Sql		varchar(2000)")
            stwFiles.WriteLine("declare @Loi		int")
            stwFiles.WriteLine("set @Loi=0")
            stwFiles.WriteLine("begin tran")
            ' The drop happens inside the transaction. A rollback at the end therefore brings back
            ' the previous CK_PS_ChungTu along with its rows.
            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_PS_ChungTu') Drop Table CK_PS_ChungTu")
            ' Thang=0 and Thang=1 can never both hold, so SELECT INTO copies the columns of
            ' PS_ChungTu but no rows. The result is an empty table with the same layout, ready to
            ' be filled.
            stwFiles.WriteLine("Select * into CK_PS_ChungTu from PS_ChungTu where Thang=0 and Thang=1")
            ' @@Error must be read immediately after the statement it checks, because every later
            ' statement resets it.
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_PS_ChiTiet') Drop Table CK_PS_ChiTiet")
            stwFiles.WriteLine("Select * into CK_PS_ChiTiet from PS_ChiTiet where Thang=0  and Thang=1")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            stwFiles.WriteLine("declare @NgayCT		varchar(10)")
            stwFiles.WriteLine("declare @NamHienTai	int")
            stwFiles.WriteLine("Select @NamHienTai=NamLamViec from Sys_ThongTinKhachhang")
            ' For a working year Y this gives '12/31/Y', the last day of the year, in
            ' month/day/year order. The string is inserted into date columns as text, so it relies
            ' on the session's date format reading it month first.
            stwFiles.WriteLine("set @NgayCT='12/31/' + cast(@NamHienTai as varchar(4))")
            ' Blank or null currencies are filled with the customer's currency before the grouping
            ' below. Otherwise '' and NULL would each form groups separate from rows that already
            ' carry that currency code.
            stwFiles.WriteLine("Update BC_TongHop set LoaiTien_ChiTiet=(select Top 1 nguyente from sys_thongtinkhachhang) where  LoaiTien_ChiTiet='' or LoaiTien_ChiTiet is null")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' Doubled quotes put @NgayCT inside quotes in the built statement, so the date reaches
            ' the Insert as a string literal. The header's currency is fixed as 'VND' whatever the
            ' line currencies are.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_ChungTu(Thang,SoPhieu,NgayCT,NgayNhap,ChungTuID,LoaiTien) values(0,''DVT-1'' ,'''+ @NgayCT + ''',''' + @NgayCT + ''',''SDVT'',''VND'')'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' This builds one stock line per NoiBo, item, base unit, warehouse, lot, account and
            ' currency. The inner query converts quantities to the base unit: TyLeLonHon=1
            ' multiplies by TyLe and 0 divides, so 3 with TyLe 12 and TyLeLonHon 1 becomes 36.
            ' Rows with no match in DM_VatTu_DVT get a null TyLeLonHon, so their quantity stays
            ' unchanged. Every amount is multiplied by NoCo and negated before summing. The
            ' exchange rate is averaged.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_ChiTiet(NoiBo,DaLapBaoCao,Thang,SoPhieu,VatTuID,DVT,KhoHangID,LoHangID,TKNoID,SoLuong,SoLuong2,PhatSinh,PhatSinhNT,LoaiTien_ChiTiet,TyGia_ChiTiet) Select NoiBo,0,0,''DVT-1'',VatTuID,DVTChuan,KhoHangID,LoHangID,TKID,Sum(-SoLuongChuan*NoCo),sum(-SoLuong2*NoCo),sum(-PhatSinh*NoCo),sum(-PhatSinhNT*NoCo),LoaiTien_ChiTiet,AVG(TyGia_ChiTiet) from (Select B.*,SoLuongChuan=Case when TyLeLonHon=1 then SoLuong*TyLe when TyLeLonhon=0 then SoLuong/TyLe else SoLuong end, DonGiaChuan =Case when TyLeLonHon=1 then Dongia*TyLe when TyLeLonhon=0 then DonGia/TyLe else DonGia end from BC_TongHop B left join DM_VatTu_DVT C on B.DVT=C.DVT and B.VattuID=C.VatTuID) BC_TongHop_Kho where TKID in (Select Sohieu from DM_TaiKhoan where TKKho=1) group by NoiBo,VatTuID,DVTChuan,KhohangID,LoHangID,TkID,LoaiTien_ChiTiet'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' This is the header for the receivables opening voucher DPTH-1. Its lines come from
            ' the next statement.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_ChungTu(Thang,SoPhieu,NgayCT,NgayNhap,ChungTuID,LoaiTien) values(0,''DPTH-1'' ,'''+ @NgayCT + ''',''' + @NgayCT + ''',''DPTH'',''VND'')'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' This builds one line per NoiBo, debtor, account and currency, for accounts flagged
            ' TkCongNo. The line is posted on the debit side, TKNoID, with the same negated NoCo
            ' sum as the stock lines.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_ChiTiet(NoiBo,DaLapBaoCao,Thang,SoPhieu,TKNoID,PhatSinh,PhatSinhNT,DoiTuongCongNoID_ChiTiet,LoaiTien_ChiTiet,TyGia_ChiTiet) Select NoiBo,0,0,''DPTH-1'',TKID,sum(-PhatSinh*NoCo),sum(-PhatSinhNT*NoCo),DoiTuongCongNoID,LoaiTien_ChiTiet,AVG(TyGia_ChiTiet) from BC_TongHop where TKID in (Select SoHieu from DM_TaiKhoan where TkCongNo=1) group by NoiBo,DoiTuongCongNoID,TkID,LoaiTien_ChiTiet'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' This is the header for the payables voucher DPTR-1, which the next statement fills.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_ChungTu(Thang,SoPhieu,NgayCT,NgayNhap,ChungTuID,LoaiTien) values(0,''DPTR-1'' ,'''+ @NgayCT + ''',''' + @NgayCT + ''',''DPTH'',''VND'')'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' Payable balances go on the credit side, TKCoID. Unlike the other three groups, the
            ' NoCo product is summed without negation.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_ChiTiet(NoiBo,DaLapBaoCao,Thang,SoPhieu,TKCoID,PhatSinh,PhatSinhNT,DoiTuongCongNoID_ChiTiet,LoaiTien_ChiTiet,TyGia_ChiTiet) Select NoiBo,0,0,''DPTR-1'' , TKID,sum(PhatSinh*NoCo),sum(PhatSinhNT*NoCo),DoiTuongCongNoID,LoaiTien_ChiTiet,AVG(TyGia_ChiTiet) from BC_TongHop where TKID in (Select SoHieu from DM_TaiKhoan where TkCongNo_PhaiTra=1) group by NoiBo,DoiTuongCongNoID,TkID,LoaiTien_ChiTiet'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' The DTK-1 header lists no LoaiTien, so that column takes its default.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_ChungTu(Thang,SoPhieu,NgayCT,NgayNhap,ChungTuID) values(0,''DTK-1'' ,'''+ @NgayCT + ''',''' + @NgayCT + ''',''SDTK'')'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' This covers every account not flagged as stock, receivable or payable, with one
            ' debit line per NoiBo, account and currency. Debtors, items and quantities are not
            ' split out here.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_ChiTiet(NoiBo,DaLapBaoCao,Thang,SoPhieu,TKNoID,PhatSinh,PhatSinhNT,LoaiTien_ChiTiet,TyGia_ChiTiet) Select NoiBo,0,0,''DTK-1'',TKID,sum(-PhatSinh*NoCo),sum(-PhatSinhNT*NoCo),LoaiTien_ChiTiet,AVG(TyGia_ChiTiet) from BC_TongHop where TKID not in (Select SoHieu from DM_TaiKhoan where TkKho=1 or TKCongNo=1 or TKCongNo_PhaiTra=1)group by NoiBo,TkID,LoaiTien_ChiTiet'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' This removes lines where quantity and both amounts are all zero or null, such as
            ' accounts whose movements cancelled out over the year.
            stwFiles.WriteLine("Delete from CK_PS_ChiTiet where (SoLuong=0 or SoLuong is null) and (PhatSinh=0 or PhatSinh is null) and (PhatSinhNT=0 or PhatSinhNT is null)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' The test compares only the first four characters, so a sub-account such as '42121'
            ' is also rewritten to the plain '4211'.
            stwFiles.WriteLine("Update CK_PS_ChiTiet set TKNoID='4211' where left(TkNoID,4)='4212' and Thang=0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' This applies the same '4212' to '4211' rewrite on the credit side, covering the
            ' payables lines and any lines swapped later.
            stwFiles.WriteLine("Update CK_PS_ChiTiet set TKCoID='4211' where left(TkCoID,4)='4212' and Thang=0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' A negative line becomes a positive line on the opposite side. For example, TKNoID
            ' '131' with PhatSinh -500 turns into TKCoID '131' with PhatSinh 500. The swap works
            ' in one Update because every right-hand side reads the row's values from before the
            ' update.
            stwFiles.WriteLine("Update CK_PS_ChiTiet set TKCoID=TKNoID,TkNoID=TKCoID,SoLuong=-SoLuong,PhatSinh=-PhatSinh,PhatSinhNT=-PhatSinhNT where PhatSinh<0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' @Loi adds up the status of every statement since begin tran, so an error in any of
            ' them rolls the whole carry-forward back.
            stwFiles.WriteLine("if @Loi<>0 rollback tran else commit tran")
            ' End closes the procedure's begin block. The "go" after it ends the create proc
            ' batch.
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            ' Running the script only installs the procedure. The carry-forward itself happens
            ' when sp_TongHopCuoiKySoLieuNam executes it.
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            ' Errors from file access or from running the script are only shown to the user. The
            ' Sub then returns and Thutuc_TongHopCuoiKySoLieuNam goes on to the next generator.
            MsgBox(exMsg.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds sp_TongHopCuoiKySoLieuCongNoHoaDon. The procedure copies every receivable invoice
    ''' into CK_PS_CongNoHoaDon as a Thang=0 row holding its paid total, then discards the rows
    ''' whose amount is not positive.
    ''' </summary>
    Private Sub sp_TongHopCuoiKySoLieuCongNoHoaDon(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_TongHopCuoiKySoLieuCongNoHoaDon.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKySoLieuCongNoHoaDon_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            stwFiles.WriteLine("use " & objDatabase.Name)
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKySoLieuCongNoHoaDon')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKySoLieuCongNoHoaDon")
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKySoLieuCongNoHoaDon")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            stwFiles.WriteLine("declare @NgayCT		varchar(10)")
            stwFiles.WriteLine("declare @NamHienTai	int")
            stwFiles.WriteLine("Select @NamHienTai=NamLamViec from Sys_ThongTinKhachhang")
            stwFiles.WriteLine("set @NgayCT='12/31/' + cast(@NamHienTai as varchar(4))")

            stwFiles.WriteLine("declare @Sql		varchar(2000)")
            stwFiles.WriteLine("declare @Loi		int")
            stwFiles.WriteLine("set @Loi=0")
            stwFiles.WriteLine("begin tran")

            ' The old carry-forward table is dropped inside the transaction, so a rollback
            ' restores it.
            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_PS_CongNoHoaDon')  Drop Table CK_PS_CongNoHoaDon")
            ' Only rows with a negative Thang are copied, so the new table has PS_CongNoHoaDon's
            ' columns and at most those rows before the Insert below.
            stwFiles.WriteLine("Select * into CK_PS_CongNoHoaDon from PS_CongNoHoaDon where Thang<0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' Each invoice gets a SoPhieu that stays unique across years. For Thang>0 the code
            ' prefixes the last digit of the working year and the month: year ending 5, Thang 11
            ' and SoPhieu 'HD7' give '511HD7'. For Thang<=0 only the month is prefixed, so Thang 0
            ' gives '0HD7'. ThanhToanNgay sums the PS_ThanhToanHoaDon rows that match on SoPhieuHD
            ' and ThangHD, so payments of 400 and 600 give 1000. No row is filtered by its
            ' remaining balance.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_CongNoHoaDon(Thang,SoPhieu,SoCT,NgayNhap,NgayCT,DoiTuongCongNoID,PhatSinh,PhatSinhNT,LoaiTien,ThanhToanNgay,ThanhToanNgayNT) " & _
                    " Select 0,(case when Thang>0 then Right('''+ cast(@NamHienTai as varchar(4)) + ''',1) + cast(Thang as varchar(2)) + SoPhieu else cast(Thang as varchar(2))+ SoPhieu end),SoCT,NgayNhap,NgayCT,DoiTuongCongNoID,PhatSinh,PhatsinhNT,LoaiTien,(Select sum(SoTienTT) from PS_ThanhToanHoaDon where SoPhieuHD=PS_CongNohoadon.Sophieu and  ThangHD=PS_CongNoHoaDon.Thang),(Select sum(SoTienTTNT) from PS_ThanhToanHoaDon where SoPhieuHD=PS_CongNohoadon.Sophieu and  ThangHD=PS_CongNoHoaDon.Thang) from PS_CongNoHoaDon'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' An invoice with no payments gets a null subquery sum. These two updates turn that
            ' null into 0 so later arithmetic on the paid amounts is not null.
            stwFiles.WriteLine("set @Sql='Update CK_PS_CongNoHoaDon set ThanhToanNgay=0 where ThanhToanNgay is null'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            stwFiles.WriteLine("set @Sql='Update CK_PS_CongNoHoaDon set ThanhToanNgayNT=0 where ThanhToanNgayNT is null'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' This drops invoices carried with a zero or negative amount. The Thang=0 condition
            ' leaves any negative-month rows copied at creation untouched.
            stwFiles.WriteLine("set @Sql='Delete from CK_PS_CongNoHoaDon where PhatSinh<=0 and Thang=0'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' Any non-zero @@Error collected since begin tran undoes the drop, copy and Insert
            ' together.
            stwFiles.WriteLine("if @Loi<>0 rollback tran else commit tran")
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            MsgBox(exMsg.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds sp_TongHopCuoiKySoLieuCongNoHoaDon_PhaiTra. It does the same as the receivables
    ''' procedure, but on PS_CongNoHoaDon_PhaiTra with payments from PS_ThanhToanHoaDon_PhaiTra.
    ''' </summary>
    Private Sub sp_TongHopCuoiKySoLieuCongNoHoaDon_PhaiTra(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_TongHopCuoiKySoLieuCongNoHoaDon_PhaiTra.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKySoLieuCongNoHoaDon_PhaiTra_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            stwFiles.WriteLine("use " & objDatabase.Name)
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKySoLieuCongNoHoaDon_PhaiTra')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKySoLieuCongNoHoaDon_PhaiTra")
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKySoLieuCongNoHoaDon_PhaiTra")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            stwFiles.WriteLine("declare @NgayCT		varchar(10)")
            stwFiles.WriteLine("declare @NamHienTai	int")
            stwFiles.WriteLine("Select @NamHienTai=NamLamViec from Sys_ThongTinKhachhang")
            stwFiles.WriteLine("set @NgayCT='12/31/' + cast(@NamHienTai as varchar(4))")

            stwFiles.WriteLine("declare @Sql		varchar(2000)")
            stwFiles.WriteLine("declare @Loi		int")
            stwFiles.WriteLine("set @Loi=0")
            stwFiles.WriteLine("begin tran")

            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_PS_CongNoHoaDon_PhaiTra')  Drop Table CK_PS_CongNoHoaDon_PhaiTra")
            ' As with the receivables table, only negative-month rows come across, so the
            ' structure is copied before the Insert.
            stwFiles.WriteLine("Select * into CK_PS_CongNoHoaDon_PhaiTra from PS_CongNoHoaDon_PhaiTra where Thang<0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' This uses the same SoPhieu rule as receivables: year digit plus month plus number
            ' when Thang>0, and month plus number otherwise. ThanhToanNgay and ThanhToanNgayNT
            ' hold the summed payments for the invoice identified by SoPhieuHD and ThangHD.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_CongNoHoaDon_PhaiTra(Thang,SoPhieu,SoCT,NgayNhap,NgayCT,DoiTuongCongNoID,PhatSinh,PhatSinhNT,LoaiTien,ThanhToanNgay,ThanhToanNgayNT) " & _
                    " Select 0,(case when Thang>0 then Right('''+ cast(@NamHienTai as varchar(4)) + ''',1) + cast(Thang as varchar(2)) + SoPhieu else  cast(Thang as varchar(2))+ SoPhieu  end),SoCT,NgayNhap,NgayCT,DoiTuongCongNoID,PhatSinh,PhatsinhNT,LoaiTien,(Select sum(SoTienTT) from PS_ThanhToanHoaDon_PhaiTra where SoPhieuHD=PS_CongNoHoaDon_PhaiTra.Sophieu and  ThangHD=PS_CongNoHoaDon_PhaiTra.Thang),(Select sum(SoTienTTNT) from PS_ThanhToanHoaDon_PhaiTra where SoPhieuHD=PS_CongNoHoaDon_PhaiTra.Sophieu and  ThangHD=PS_CongNoHoaDon_PhaiTra.Thang) from PS_CongNoHoaDon_PhaiTra'")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' Payable invoices without any payment would otherwise keep a null paid total.
            stwFiles.WriteLine("set @Sql='Update CK_PS_CongNoHoaDon_Phaitra set ThanhToanNgay=0 where ThanhToanNgay is null'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            stwFiles.WriteLine("set @Sql='Update CK_PS_CongNoHoaDon_Phaitra set ThanhToanNgayNT=0 where ThanhToanNgayNT is null'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' Carried payable invoices with a zero or negative PhatSinh are removed. Rows that are
            ' not Thang=0 stay.
            stwFiles.WriteLine("set @Sql='Delete from CK_PS_CongNoHoaDon_PhaiTra where PhatSinh<=0 and Thang=0'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            stwFiles.WriteLine("if @Loi<>0 rollback tran else commit tran")
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            MsgBox(exMsg.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds sp_TongHopCuoiKyKhauHaoTaiSan. The procedure sums the year's depreciation from
    ''' PS_KhauHao per asset, month and account pair into CK_PS_Khauhao, each row dated at the year
    ''' end.
    ''' </summary>
    Private Sub sp_TongHopCuoiKyKhauHaoTaiSan(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_TongHopCuoiKyKhauHaoTaiSan.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKyKhauHaoTaiSan_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            stwFiles.WriteLine("use " & objDatabase.Name)
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKyKhauHaoTaiSan')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKyKhauHaoTaiSan")
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKyKhauHaoTaiSan")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            stwFiles.WriteLine("declare @NgayCT		varchar(10)")
            stwFiles.WriteLine("declare @NamHienTai	int")
            stwFiles.WriteLine("Select @NamHienTai=NamLamViec from Sys_ThongTinKhachhang")
            stwFiles.WriteLine("set @NgayCT='12/31/' + cast(@NamHienTai as varchar(4))")

            stwFiles.WriteLine("declare @Sql		varchar(2000)")
            stwFiles.WriteLine("declare @Loi		int")
            stwFiles.WriteLine("set @Loi=0")
            stwFiles.WriteLine("begin tran")

            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_PS_Khauhao')  Drop Table CK_PS_Khauhao")
            ' Thang<0 and Thang=0 exclude each other, so this copies the column layout of
            ' PS_KhauHao with no rows.
            stwFiles.WriteLine("Select * into CK_PS_Khauhao from PS_Khauhao where Thang<0 and Thang=0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            stwFiles.WriteLine("declare @CuoinamCu as varchar(10)")
            ' @CuoiNamCu gives the same year-end date as @NgayCT, written with hyphens.
            stwFiles.WriteLine("set @CuoiNamCu='12-31-' +  cast(@NamHienTai as varchar(4))")

            ' This builds one row per asset, month, debit and credit account. Two month-3 rows of
            ' 100 and 50 on the same accounts become one row with KhauHaoPS 150. Thang becomes the
            ' month minus the working year: the quoted year is converted to a number for the
            ' subtraction, so each carried month ends up as a negative number.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_Khauhao(Thang,TaiSanID,NgayNhap,TkNoID,TkCoID,KhauHaoPS) select Thang-''' + Cast(@NamhienTai as varchar(4)) + ''',TaiSanID,''' + @CuoiNamCu + ''',TKNoID,TKCoID,sum(KhauhaoPS) as TongKHPS from PS_KhauHao group by TaiSanID,Thang,TKNoID,TkCoID'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' The Insert is the only statement that can fail after the empty copy, and an error in
            ' it rolls back the drop of the previous table as well.
            stwFiles.WriteLine("if @Loi<>0 rollback tran else commit tran")
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            MsgBox(exMsg.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds sp_TongHopCuoiKySoLieuNgoaiTeNhap. The procedure carries each foreign-currency
    ''' receipt into CK_PS_NgoaiTeNhap together with the amount already taken out against it.
    ''' </summary>
    Private Sub sp_TongHopCuoiKySoLieuNgoaiTenhap(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_TongHopCuoiKySoLieuNgoaiTeNhap.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKySoLieuNgoaiTeNhap_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            stwFiles.WriteLine("use " & objDatabase.Name)
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKySoLieuNgoaiTeNhap')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKySoLieuNgoaiTeNhap")
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKySoLieuNgoaiTeNhap")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            stwFiles.WriteLine("declare @NgayCT		varchar(10)")
            stwFiles.WriteLine("declare @NamHienTai	int")
            stwFiles.WriteLine("Select @NamHienTai=NamLamViec from Sys_ThongTinKhachhang")
            stwFiles.WriteLine("set @NgayCT='12/31/' + cast(@NamHienTai as varchar(4))")

            stwFiles.WriteLine("declare @Sql		varchar(2000)")
            stwFiles.WriteLine("declare @Loi		int")
            stwFiles.WriteLine("set @Loi=0")
            stwFiles.WriteLine("begin tran")

            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_PS_NgoaiTeNhap')  Drop Table CK_PS_NgoaiTeNhap")
            ' Only negative-month rows are copied, giving CK_PS_NgoaiTeNhap the same columns as
            ' PS_NgoaiTeNhap.
            stwFiles.WriteLine("Select * into CK_PS_NgoaiTeNhap from PS_NgoaiTeNhap where Thang<0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' Here the year digit and month are prefixed with no Thang>0 test: year ending 3,
            ' Thang 12 and 'NT5' give '312NT5'. XuatBanNgayNT sums SoTienXuatNT from
            ' PS_NgoaiTeXuat rows that match on SoPhieuNhap and ThangNhap.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_NgoaiTeNhap(Thang,SoPhieu,SoCT,NgayNhap,NgayCT,PhatSinhNT,TKID,LoaiTien,TyGiaHoaDon,XuatBanNgayNT) " & _
                    " Select 0,Right('''+ cast(@NamHienTai as varchar(4)) + ''',1) + cast(Thang as varchar(2)) + SoPhieu,SoCT,NgayNhap,NgayCT,PhatsinhNT,TKID,LoaiTien,TyGiaHoaDon,(Select sum(SoTienXuatNT) from PS_NgoaiTeXuat where SoPhieuNhap=PS_NgoaiTeNhap.Sophieu and  ThangNhap=PS_NgoaiTeNhap.Thang) from PS_NgoaiTeNhap'")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' A receipt that nothing has been taken out against gets a null sum, and this sets it
            ' to 0.
            stwFiles.WriteLine("set @Sql='Update CK_PS_NgoaiTeNhap set XuatBanNgayNT=0 where XuatBanNgayNT is null'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' This filter is on the foreign-currency amount PhatSinhNT, not on the local amount
            ' used by the invoice procedures.
            stwFiles.WriteLine("set @Sql='Delete from CK_PS_NgoaiTeNhap where PhatSinhNT<=0 and Thang=0'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            stwFiles.WriteLine("if @Loi<>0 rollback tran else commit tran")
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            MsgBox(exMsg.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds sp_TongHopCuoiKySoLieuTTDD_VatTuNhap. The procedure carries each stock receipt from
    ''' PS_TTDD_VatTuNhap into CK_PS_TTDD_VatTuNhap with the quantity already issued against it.
    ''' </summary>
    Private Sub sp_TongHopCuoiKySoLieuTTDD_VatTuNhap(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_TongHopCuoiKySoLieuTTDD_VatTuNhap.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKySoLieuTTDD_VatTuNhap_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            stwFiles.WriteLine("use " & objDatabase.Name)
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKySoLieuTTDD_VatTuNhap')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKySoLieuTTDD_VatTuNhap")
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKySoLieuTTDD_VatTuNhap")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            stwFiles.WriteLine("declare @NgayCT		varchar(10)")
            stwFiles.WriteLine("declare @NamHienTai	int")
            stwFiles.WriteLine("Select @NamHienTai=NamLamViec from Sys_ThongTinKhachhang")
            stwFiles.WriteLine("set @NgayCT='12/31/' + cast(@NamHienTai as varchar(4))")

            stwFiles.WriteLine("declare @Sql		varchar(2000)")
            stwFiles.WriteLine("declare @Loi		int")
            stwFiles.WriteLine("set @Loi=0")
            stwFiles.WriteLine("begin tran")

            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_PS_TTDD_VatTuNhap')  Drop Table CK_PS_TTDD_VatTuNhap")
            ' Only negative-month rows are copied, which gives CK_PS_TTDD_VatTuNhap the layout of
            ' the source table.
            stwFiles.WriteLine("Select * into CK_PS_TTDD_VatTuNhap from PS_TTDD_VatTuNhap where Thang<0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' All receipt columns are copied, including the debtor fields that the FIFO and LIFO
            ' versions do not carry. SoPhieu gets the year-digit and month prefix. SoLuongXuatNgay
            ' sums SoLuongXuat from PS_TTDD_VatTuXuat rows that match on SoPhieuNhap and
            ' ThangNhap, so issues of 4 and 6 against one receipt give 10.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_TTDD_VatTuNhap(Thang,SoPhieu,SoCT,NgayNhap,NgayCT,KhoHangID,LohangID,VatTuID,TenVatTu,DVT,SoLuongNhap,DonGia,DonGiaNT,PhatSinh,PhatSinhNT,TKNoID,TKCoID,LoaiTien,TyGia,ViTri,DoiTuongCongNoID,TenDoiTuongCongNo,SoLuongXuatNgay) " & _
                    " Select 0,Right('''+ cast(@NamHienTai as varchar(4)) + ''',1) + cast(Thang as varchar(2)) + SoPhieu,SoCT,NgayNhap,NgayCT,KhoHangID,LoHangID,VatTuID,TenVatTu,DVT,SoLuongNhap,DonGia,DonGiaNT,PhatSinh,PhatSinhNT,TKNoID,TKCoID,LoaiTien,TyGia,ViTri,DoiTuongCongNoID,TenDoiTuongCongNo,(Select sum(SoLuongXuat) from PS_TTDD_VatTuXuat where SoPhieuNhap=PS_TTDD_VatTuNhap.Sophieu and  ThangNhap=PS_TTDD_VatTuNhap.Thang) from PS_TTDD_VatTuNhap'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' Receipts with no issues would keep a null issued quantity, and this sets it to 0.
            stwFiles.WriteLine("set @Sql='Update CK_PS_TTDD_VatTuNhap set SoLuongXuatNgay=0 where SoLuongXuatNgay is null'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' Rows are kept or dropped by the receipt's PhatSinh value. A receipt whose quantity
            ' is fully issued still carries if its PhatSinh is positive.
            stwFiles.WriteLine("set @Sql='Delete from CK_PS_TTDD_VatTuNhap where PhatSinh<=0 and Thang=0'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            stwFiles.WriteLine("if @Loi<>0 rollback tran else commit tran")
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            MsgBox(exMsg.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds sp_TongHopCuoiKySoLieuFIFO_VatTuNhap. It carries receipts the same way as the TTDD
    ''' procedure, but from PS_FIFO_VatTuNhap with issues summed from PS_FIFO_VatTuXuat.
    ''' </summary>
    Private Sub sp_TongHopCuoiKySoLieuFIFO_VatTuNhap(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_TongHopCuoiKySoLieuFIFO_VatTuNhap.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKySoLieuFIFO_VatTuNhap_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            stwFiles.WriteLine("use " & objDatabase.Name)
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKySoLieuFIFO_VatTuNhap')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKySoLieuFIFO_VatTuNhap")
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKySoLieuFIFO_VatTuNhap")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            stwFiles.WriteLine("declare @NgayCT		varchar(10)")
            stwFiles.WriteLine("declare @NamHienTai	int")
            stwFiles.WriteLine("Select @NamHienTai=NamLamViec from Sys_ThongTinKhachhang")
            stwFiles.WriteLine("set @NgayCT='12/31/' + cast(@NamHienTai as varchar(4))")

            stwFiles.WriteLine("declare @Sql		varchar(2000)")
            stwFiles.WriteLine("declare @Loi		int")
            stwFiles.WriteLine("set @Loi=0")
            stwFiles.WriteLine("begin tran")

            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_PS_FIFO_VatTuNhap')  Drop Table CK_PS_FIFO_VatTuNhap")
            ' Only negative-month rows are copied, so the structure is created before the Insert.
            stwFiles.WriteLine("Select * into CK_PS_FIFO_VatTuNhap from PS_FIFO_VatTuNhap where Thang<0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' The column list matches the TTDD Insert minus DoiTuongCongNoID and
            ' TenDoiTuongCongNo. SoPhieu is prefixed with the year digit and month, and
            ' SoLuongXuatNgay totals the FIFO issues for each receipt.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_FIFO_VatTuNhap(Thang,SoPhieu,SoCT,NgayNhap,NgayCT,KhoHangID,LohangID,VatTuID,TenVatTu,DVT,SoLuongNhap,DonGia,DonGiaNT,PhatSinh,PhatSinhNT,TKNoID,TKCoID,LoaiTien,TyGia,ViTri,SoLuongXuatNgay) " & _
                    " Select 0,Right('''+ cast(@NamHienTai as varchar(4)) + ''',1) + cast(Thang as varchar(2)) + SoPhieu,SoCT,NgayNhap,NgayCT,KhoHangID,LoHangID,VatTuID,TenVatTu,DVT,SoLuongNhap,DonGia,DonGiaNT,PhatSinh,PhatSinhNT,TKNoID,TKCoID,LoaiTien,TyGia,ViTri,(Select sum(SoLuongXuat) from PS_FIFO_VatTuXuat where SoPhieuNhap=PS_FIFO_VatTuNhap.Sophieu and  ThangNhap=PS_FIFO_VatTuNhap.Thang) from PS_FIFO_VatTuNhap'")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' A null issued total becomes 0 for receipts with no matching issue rows.
            stwFiles.WriteLine("set @Sql='Update CK_PS_FIFO_VatTuNhap set SoLuongXuatNgay=0 where SoLuongXuatNgay is null'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' Receipts whose PhatSinh is not positive are dropped from the carry-forward.
            stwFiles.WriteLine("set @Sql='Delete from CK_PS_FIFO_VatTuNhap where PhatSinh<=0 and Thang=0'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            stwFiles.WriteLine("if @Loi<>0 rollback tran else commit tran")
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            MsgBox(exMsg.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds sp_TongHopCuoiKySoLieuLIFO_VatTuNhap, which works like the FIFO version on
    ''' PS_LIFO_VatTuNhap and PS_LIFO_VatTuXuat.
    ''' </summary>
    Private Sub sp_TongHopCuoiKySoLieuLIFO_VatTuNhap(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_TongHopCuoiKySoLieuLIFO_VatTuNhap.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKySoLieuLIFO_VatTuNhap_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            stwFiles.WriteLine("use " & objDatabase.Name)
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKySoLieuLIFO_VatTuNhap')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKySoLieuLIFO_VatTuNhap")
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKySoLieuLIFO_VatTuNhap")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            stwFiles.WriteLine("declare @NgayCT		varchar(10)")
            stwFiles.WriteLine("declare @NamHienTai	int")
            stwFiles.WriteLine("Select @NamHienTai=NamLamViec from Sys_ThongTinKhachhang")
            stwFiles.WriteLine("set @NgayCT='12/31/' + cast(@NamHienTai as varchar(4))")

            stwFiles.WriteLine("declare @Sql		varchar(2000)")
            stwFiles.WriteLine("declare @Loi		int")
            stwFiles.WriteLine("set @Loi=0")
            stwFiles.WriteLine("begin tran")

            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_PS_LIFO_VatTuNhap')  Drop Table CK_PS_LIFO_VatTuNhap")
            ' The negative-month copy gives CK_PS_LIFO_VatTuNhap the same columns as its source.
            stwFiles.WriteLine("Select * into CK_PS_LIFO_VatTuNhap from PS_LIFO_VatTuNhap where Thang<0")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' This uses the same column list and SoPhieu prefix as the FIFO Insert.
            ' SoLuongXuatNgay totals the LIFO issues that match on SoPhieuNhap and ThangNhap.
            stwFiles.WriteLine("set @Sql='Insert into CK_PS_LIFO_VatTuNhap(Thang,SoPhieu,SoCT,NgayNhap,NgayCT,KhoHangID,LohangID,VatTuID,TenVatTu,DVT,SoLuongNhap,DonGia,DonGiaNT,PhatSinh,PhatSinhNT,TKNoID,TKCoID,LoaiTien,TyGia,ViTri,SoLuongXuatNgay) " & _
                    " Select 0,Right('''+ cast(@NamHienTai as varchar(4)) + ''',1) + cast(Thang as varchar(2)) + SoPhieu,SoCT,NgayNhap,NgayCT,KhoHangID,LoHangID,VatTuID,TenVatTu,DVT,SoLuongNhap,DonGia,DonGiaNT,PhatSinh,PhatSinhNT,TKNoID,TKCoID,LoaiTien,TyGia,ViTri,(Select sum(SoLuongXuat) from PS_LIFO_VatTuXuat where SoPhieuNhap=PS_LIFO_VatTuNhap.Sophieu and  ThangNhap=PS_LIFO_VatTuNhap.Thang) from PS_LIFO_VatTuNhap'")

            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' Receipts without issues get 0 in place of a null issued quantity.
            stwFiles.WriteLine("set @Sql='Update CK_PS_LIFO_VatTuNhap set SoLuongXuatNgay=0 where SoLuongXuatNgay is null'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' Carried LIFO receipts with a zero or negative PhatSinh are discarded.
            stwFiles.WriteLine("set @Sql='Delete from CK_PS_LIFO_VatTuNhap where PhatSinh<=0 and Thang=0'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            stwFiles.WriteLine("if @Loi<>0 rollback tran else commit tran")
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            MsgBox(exMsg.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds sp_TongHopCuoiKySoLieuNam, the single procedure that runs all nine carry-forward
    ''' procedures in a fixed order and commits or rolls back their work as a whole.
    ''' </summary>
    Private Sub sp_TongHopCuoiKySoLieuNam(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_TongHopCuoiKySoLieuNam.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKySoLieuNam_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            stwFiles.WriteLine("use " & objDatabase.Name)
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKySoLieuNam')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKySoLieuNam")
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKySoLieuNam")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            ' This opens the outer transaction, so @@trancount is 1 before the first part runs.
            stwFiles.WriteLine("begin tran")
            ' All nine procedures run inside this one transaction. Their own begin tran and commit
            ' only lower the nesting count, so nothing becomes permanent until this outer commit.
            ' A rollback inside any of them also undoes the work of the ones already run, and
            ' leaves no transaction open, which SQL Server reports as an error after that exec.
            ' The first exec with an error goes to Loi, so none after it runs on its own.
            stwFiles.WriteLine("exec sp_TongHopCuoiKySoLieuPhatSinh")
            ' @@Error is tested right after each exec, because the next statement would reset it.
            stwFiles.WriteLine("if @@Error<>0 goto Loi")
            stwFiles.WriteLine("exec sp_TongHopCuoiKySoLieuCongNoHoaDon")
            stwFiles.WriteLine("if @@Error<>0 goto Loi")
            stwFiles.WriteLine("exec sp_TongHopCuoiKySoLieuCongNoHoaDon_PhaiTra")
            stwFiles.WriteLine("if @@Error<>0 goto Loi")
            stwFiles.WriteLine("exec sp_TongHopCuoiKyKhauHaoTaiSan")
            stwFiles.WriteLine("if @@Error<>0 goto Loi")
            stwFiles.WriteLine("exec sp_TongHopCuoiKySoLieuNgoaiTeNhap")
            stwFiles.WriteLine("if @@Error<>0 goto Loi")
            stwFiles.WriteLine("exec sp_TongHopCuoiKySoLieuTTDD_VatTuNhap")
            stwFiles.WriteLine("if @@Error<>0 goto Loi")
            stwFiles.WriteLine("exec sp_TongHopCuoiKySoLieuFIFO_VatTuNhap")
            stwFiles.WriteLine("if @@Error<>0 goto Loi")
            stwFiles.WriteLine("exec sp_TongHopCuoiKySoLieuLIFO_VatTuNhap")
            stwFiles.WriteLine("if @@Error<>0 goto Loi")
            stwFiles.WriteLine("exec sp_TongHopCuoiKySoLieuGiaThanhVuviec")
            stwFiles.WriteLine("if @@Error<>0 goto Loi")
            ' The outer commit is reached only when every exec reported no error. It makes all
            ' nine parts permanent at once.
            stwFiles.WriteLine("commit tran")
            ' return keeps the success path from falling into the Loi label below.
            stwFiles.WriteLine("return")
            stwFiles.WriteLine("Loi:")
            ' The check on @@trancount avoids issuing a rollback when a failing part has already
            ' ended the transaction, which would raise a further error.
            stwFiles.WriteLine("if @@trancount>0 rollback tran")
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            MsgBox(exMsg.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Builds sp_TongHopCuoiKySoLieuGiaThanhVuviec. The procedure takes the latest month of
    ''' GT_GiaThanhVuViec and turns its closing balances into Thang=0 opening balances in
    ''' CK_GT_GiaThanhVuViec.
    ''' </summary>
    Private Sub sp_TongHopCuoiKySoLieuGiaThanhVuviec(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_TongHopCuoiKySoLieuGiaThanhVuviec.sql"
            sOutPutFile = sTempPath & "sp_TongHopCuoiKySoLieuGiaThanhVuviec_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim stwFiles As StreamWriter = File.CreateText(sTempFile)
            stwFiles.WriteLine("use " & objDatabase.Name)
            stwFiles.WriteLine("if exists(Select * from sysobjects where Name='sp_TongHopCuoiKySoLieuGiaThanhVuviec')")
            stwFiles.WriteLine("drop proc sp_TongHopCuoiKySoLieuGiaThanhVuviec")
            stwFiles.WriteLine("go")
            stwFiles.WriteLine("create proc sp_TongHopCuoiKySoLieuGiaThanhVuviec")
            stwFiles.WriteLine("as")
            stwFiles.WriteLine("begin")
            stwFiles.WriteLine("declare @NgayCT		varchar(10)")
            stwFiles.WriteLine("declare @NamHienTai	int")
            stwFiles.WriteLine("Select @NamHienTai=NamLamViec from Sys_ThongTinKhachhang")
            stwFiles.WriteLine("set @NgayCT='12/31/' + cast(@NamHienTai as varchar(4))")

            stwFiles.WriteLine("declare @Sql		varchar(2000)")
            stwFiles.WriteLine("declare @Loi		int")
            stwFiles.WriteLine("set @Loi=0")
            stwFiles.WriteLine("begin tran")

            stwFiles.WriteLine("if exists(Select * from sysobjects where name='CK_GT_GiaThanhVuViec')  Drop Table CK_GT_GiaThanhVuViec")
            ' Only rows from the highest Thang present are copied. If GT_GiaThanhVuViec is empty,
            ' Max returns null and the new table has no rows.
            stwFiles.WriteLine("Select * into CK_GT_GiaThanhVuViec from GT_GiaThanhVuViec where  Thang=(Select Max(Thang) from GT_GiaThanhVuViec)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' This clears every movement column, so the carried rows hold balances only.
            stwFiles.WriteLine("set @Sql='Update CK_GT_GiaThanhVuViec set PhatSinh=0,TongGiaThanh=0,NguyenVatLieu=0, NhanCongTrucTiep=0,SanXuatChung=0,MayThiCong=0,ChiPhiBanHang=0,ChiPhiQuanLyDoanhNghiep=0,DoanhSo=0,LoiNhuan=0,ChiPhiKhac=0'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")
            ' Closing balances become opening balances, so a SoDuCK of 700 becomes a SoDuDK of
            ' 700. This must run before the next update, which zeroes the SoDuCK columns it reads.
            stwFiles.WriteLine("set @Sql='Update CK_GT_GiaThanhVuViec set SoDuDK=SoDuCK,SoDuDK_ChiPhiQuanLyDoanhNghiep=SoDuCK_ChiPhiQuanLyDoanhNghiep,SoDuDK_ChiPhiBanhang=SoDuCK_ChiPhiBanhang,SoDuDK_ChiPhiKhac=SoDuCK_ChiPhiKhac,SoDuDK_DoanhSo=SoDuCK_DoanhSo,SoDuDK_LoiNhuan=SoDuCK_LoiNhuan'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' The rows are marked Thang=0 as opening rows, and their closing columns are cleared
            ' so the new year starts with no closing balance.
            stwFiles.WriteLine("set @Sql='Update CK_GT_GiaThanhVuViec set Thang=0,SoDuCK=0,SoDuCK_ChiPhiQuanLyDoanhNghiep=0,SoDuCK_ChiPhiBanhang=0,SoDuCK_ChiPhiKhac=0,SoDuCK_DoanhSo=0,SoDuCK_LoiNhuan=0'")
            stwFiles.WriteLine("exec(@Sql)")
            stwFiles.WriteLine("set @Loi=@Loi+@@Error")

            ' Any error in the copy or the three updates rolls back all of them, including the
            ' drop of the previous table.
            stwFiles.WriteLine("if @Loi<>0 rollback tran else commit tran")
            stwFiles.WriteLine("End")
            stwFiles.WriteLine("go")
            stwFiles.Flush()
            stwFiles.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch exMsg As Exception
            MsgBox(exMsg.Message)
        End Try
    End Sub

End Module
