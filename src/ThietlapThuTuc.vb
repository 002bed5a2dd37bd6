' Sets up a stored procedure, sp_DinhDangSoLieu, in a given SQL Server database. It writes a T-SQL
' script to a file in sTempPath and hands that file and the database name to ThucthiSQLFile to
' run. When called, the procedure changes the decimal scale of amount, unit price,
' foreign-currency and quantity columns across many tables to the digits it is given. The scale is
' set by four parameters, and the precision is always 24.
Option Strict Off
Option Explicit On
Imports System.IO
Module ThietlapThuTuc
    ''' <summary>
    ''' Only creates or replaces the procedure; nothing here calls it, so no column changes until
    ''' something executes sp_DinhDangSoLieu with the four scales.
    ''' </summary>
    Public Sub ThietLap_ThuTuc(ByVal objDatabase As SQLDMO.Database)
        sp_DinhDangSoLieu(objDatabase)
    End Sub
    ''' <summary>
    ''' Any exception from the file work or from ThucthiSQLFile is shown in a message box and not
    ''' rethrown, so the caller returns normally even when setup fails.
    ''' </summary>
    Private Sub sp_DinhDangSoLieu(ByVal objDatabase As SQLDMO.Database)
        Try

            ' sTempFile and sOutPutFile are shared module-level values assigned here, so whatever
            ' reads them later sees this procedure's script and report names.
            sTempFile = sTempPath & "sp_DinhDangSoLieu.sql"
            sOutPutFile = sTempPath & "sp_DinhDangSoLieu_report.txt"

            If File.Exists(sTempFile) Then
                File.Delete(sTempFile)
            End If

            Dim objStreamWriter As StreamWriter = File.CreateText(sTempFile)
            ' Doubling each closing bracket keeps a database name containing "]" inside the
            ' bracketed identifier; for example, a]b becomes [a]]b].
            objStreamWriter.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            ' The existence check lets the script be run again: an earlier copy is dropped before
            ' the new one is created.
            objStreamWriter.WriteLine("if exists(select * from sysobjects where name='sp_DinhDangSoLieu')")
            objStreamWriter.WriteLine("drop proc sp_DinhDangSoLieu")
            ' CREATE PROCEDURE must start its own batch, so this separator keeps the drop in a
            ' batch of its own.
            objStreamWriter.WriteLine("go")
            ' Each parameter sets the scale for one group of columns: @NguyenTe for local-currency
            ' amounts, @DonGia for unit prices, @NgoaiTe for foreign-currency columns, and
            ' @SoLuong for quantities.
            objStreamWriter.WriteLine("CREATE PROCEDURE sp_DinhDangSoLieu @NguyenTe int,@NgoaiTe int,@SoLuong int,@DonGia int")
            objStreamWriter.WriteLine("AS ")
            objStreamWriter.WriteLine("BEGIN")
            objStreamWriter.WriteLine("declare @ChuyenNguyenTe varchar(1)")
            objStreamWriter.WriteLine("declare @ChuyenDonGia varchar(1)")
            objStreamWriter.WriteLine("declare @ChuyenNgoaiTe varchar(1)")
            objStreamWriter.WriteLine("declare @ChuyenSoLuong varchar(1)")
            ' Each scale is cast to varchar(1), so only single-digit values 0 to 9 give a usable
            ' column definition.
            objStreamWriter.WriteLine("set @ChuyenNguyenTe=cast(@NguyenTe as varchar(1))")
            objStreamWriter.WriteLine("set @ChuyenNgoaiTe=cast(@NgoaiTe as varchar(1))")
            objStreamWriter.WriteLine("set @ChuyenSoLuong=cast(@SoLuong as varchar(1))")
            objStreamWriter.WriteLine("set @ChuyenDonGia=cast(@DonGia as varchar(1))")
            ' ALTER COLUMN cannot take a variable for the scale, so each statement is built as a
            ' string and run with exec. For example, @NguyenTe=2 builds "Alter TABLE
            ' [dbo].[PS_ChiTiet] Alter column PhatSinh Numeric(24,2)".
            objStreamWriter.WriteLine("declare @Sql varchar(500)")
            ' Local-currency amounts, payments and depreciation in both receivable and payable
            ' tables take the @NguyenTe scale.
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_ChiTiet] Alter column PhatSinh Numeric(24,' + @ChuyenNguyenTe + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_KhauHao] Alter column KhauHaoPS Numeric(24,' + @ChuyenNguyenTe + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_CongNoHoaDon] Alter column PhatSinh Numeric(24,' + @ChuyenNguyenTe + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_CongNoHoaDon] Alter column ThanhToanNgay Numeric(24,' + @ChuyenNguyenTe + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_ThanhToanHoaDon] Alter column SoTienTT Numeric(24,' + @ChuyenNguyenTe + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_CongNoHoaDon_Phaitra] Alter column PhatSinh Numeric(24,' + @ChuyenNguyenTe + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_CongNoHoaDon_Phaitra] Alter column ThanhToanNgay Numeric(24,' + @ChuyenNguyenTe + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_ThanhToanHoaDon_Phaitra] Alter column SoTienTT Numeric(24,' + @ChuyenNguyenTe + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            ' Unit prices take the @DonGia scale in every table, the ledger's DonGia first.
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_ChiTiet] Alter column DonGia Numeric(24,' + @ChuyenDonGia + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[TK_GiaVonTheoKho] Alter column GiaVon Numeric(24,' + @ChuyenDonGia + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[TK_GiaVonTongHop] Alter column GiaVon Numeric(24,' + @ChuyenDonGia + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[TK_GiaVonFIFO] Alter column GiaVon Numeric(24,' + @ChuyenDonGia + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[TK_GiaVonLIFO] Alter column GiaVon Numeric(24,' + @ChuyenDonGia + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            ' The foreign-currency (NT) price, amount and payment columns take the @NgoaiTe scale.
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_ChiTiet] Alter column DonGiaNT Numeric(24,' + @ChuyenNgoaite + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_ChiTiet] Alter column PhatSinhNT Numeric(24,' + @ChuyenNgoaite + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_CongNoHoaDon] Alter column PhatSinhNT Numeric(24,' + @ChuyenNgoaite + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_CongNoHoaDon] Alter column ThanhToanNgayNT Numeric(24,' + @ChuyenNgoaite + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_ThanhToanHoaDon] Alter column SoTienTTNT Numeric(24,' + @ChuyenNgoaite + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_CongNoHoaDon_PhaiTra] Alter column PhatSinhNT Numeric(24,' + @ChuyenNgoaite + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_CongNoHoaDon_PhaiTra] Alter column ThanhToanNgayNT Numeric(24,' + @ChuyenNgoaite + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_ThanhToanHoaDon_PhaiTra] Alter column SoTienTTNT Numeric(24,' + @ChuyenNgoaite + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            ' Quantity columns in the ledger, order, quotation and request detail tables take the
            ' @SoLuong scale.
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_ChiTiet] Alter column SoLuong Numeric(24,' + @ChuyenSoLuong + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_DonHangChiTiet] Alter column SoLuong Numeric(24,' + @ChuyenSoLuong + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_BaoGiaChiTiet] Alter column SoLuong Numeric(24,' + @ChuyenSoLuong + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("set @Sql='Alter TABLE [dbo].[PS_PhieuYeuCauChiTiet] Alter column SoLuong Numeric(24,' + @ChuyenSoLuong + ')'")
            objStreamWriter.WriteLine("exec (@Sql)")
            objStreamWriter.WriteLine("End")
            ' The final GO closes the batch, so the procedure body ends at "End".
            objStreamWriter.WriteLine("GO")

            ' The writer is flushed and closed before ThucthiSQLFile runs, so the script is
            ' complete on disk when it is read.
            objStreamWriter.Flush()
            objStreamWriter.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

End Module
