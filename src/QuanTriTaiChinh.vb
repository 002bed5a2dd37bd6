' Builds the financial planning schema in a SQL Server database through SQL-DMO by creating two
' planning tables and then adding two columns to the first. Each statement runs on its own, so a
' database that already has some of these objects still gets the missing ones.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Data
Imports SQLDMO

Imports System.Data.OleDb
#End Region
Module QuanTriTaiChinh
    ''' <summary>
    ''' The caller supplies an open SQL-DMO Database; both ALTER statements need PS_KeHoachTaiChinh
    ''' to exist, which is why they come after its CREATE.
    ''' </summary>
    Public Sub ThuTuc_QuanTriTaiChinh(ByVal objDatabase As SQLDMO.Database)
        ' Any failure, such as an existing table or column, is skipped and the next statement
        ' still runs; no error reaches the caller.
        On Error Resume Next

        'So Sanh Ke Hoach Tai Chinh
        objDatabase.ExecuteImmediate("Create table PS_KeHoachTaiChinh(ID numeric(24,0) identity constraint PK_PS_SoSanhKeHoachTaiChinh Primary Key" + _
                                        ",Thang int" + _
                                        ",TKID varchar(20)" + _
                                        ",TenTaiKhoan nvarchar(100)" + _
                                        ",KeHoach numeric(24,8)" + _
                                        ",ThucTe numeric(24,8)" + _
                                        ",DuBao numeric(24,8))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        'Ke hoach Thu Chi
        objDatabase.ExecuteImmediate("Create table PS_KeHoachThuChi(ID numeric(24,0) identity constraint PK_PS_KeHoachThuChi Primary Key" + _
                                        ",Ngay smalldatetime" + _
                                        ",NoiDung nvarchar(200)" + _
                                        ",Thu numeric(24,8)" + _
                                        ",Chi numeric(24,8))", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        'kieu du lieu
        objDatabase.ExecuteImmediate("Alter Table PS_KeHoachTaiChinh Add Kieu varchar(2)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        'chenh lech du lieu
        objDatabase.ExecuteImmediate("Alter Table PS_KeHoachTaiChinh Add ChenhLech numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

    End Sub
End Module
