Imports System.Data.SqlClient
Imports SQLDMO
Public Class frmDataupdate
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New frmDataupdate)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#End Region

#Region "Khai bao"
    Dim myThread As System.Threading.Thread
    ' -------------------------------------------------------------
#End Region

#Region "Thu tuc"
    Private Sub frmDataupdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A server that can't be reached must not stop the window from opening: entering the
        ' database box reports it.
        On Error Resume Next
        GetSystemInfo()
        cboDatabase.Text = sDatabase
        objServer = New SQLServerClass
        objServer.Connect(sServer, sUID, sPwd)
    End Sub


    ''' <summary>
    ''' End ends the whole process, including the progress thread.
    ''' </summary>
    Private Sub btnThoat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnThoat.Click
        End
    End Sub

    Private Sub ShowProgress()
        myProgress.ShowDialog()
    End Sub

    Private Sub cboServer_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs)
        GetDatabaseFromServer()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        ' Any failing step is skipped and the next one still runs, so one module that fails does
        ' not stop the others. A name that matches no database stops the update at the Item
        ' lookup below.
        On Error Resume Next

        ' The progress dialog gets its own thread because ShowDialog blocks. Sleep(0) yields so
        ' that thread can start before the update work begins on this one.
        myThread = New System.Threading.Thread(AddressOf ShowProgress)
        myThread.Start()
        System.Threading.Thread.Sleep(0)
        If Not System.IO.Directory.Exists("C:\temp") Then System.IO.Directory.CreateDirectory("C:\temp")
        If chkBackup.Checked Then
            BackupDuLieu()
        End If


        Dim objData As Database
        objData = objServer.Databases.Item(cboDatabase.Text)
        If objData Is Nothing Then
            myProgress.Close()
            MsgBox(Err.Description)
            Exit Sub
        End If

        'Thiết lập các thủ tục của chung của chương trình
        Call QuanLyChung.QuanLyDuLieuChung(objData)
        'Thiết lập các thủ tục Quản lý ngoài bảng
        Call QuanLyTaiKhoanNgoaiBang.ThuTuc_QuanLyQuanLyTaiKhoanNgoaiBang(objData)
        'Thiết lập các thủ tục Quản lý công nợ
        Call QuanLyCongNo.ThuTuc_QuanLyCongNo(objData)
        'Thiết lập các thủ tục Quản lý vật tư hàng hoá
        Call QuanLyVatTu.ThuTuc_QuanLyVatTu(objData)
        'Thiết lập các thủ tục Quản lý tài sản
        Call QuanLyTaiSan.ThuTuc_QuanLyTaiSan(objData)
        'Thiết lập các thủ tục Quản lý chi phí trả trước
        Call QuanLyChiPhiTraTruoc.ThuTuc_QuanLyChiPhiTraTruoc(objData)
        'Thiết lập các thủ tục Quản lý Đơn Hàng Báo Giá
        Call DonHang_BaoGia.ThuTuc_QuanLyDonHang_BaoGia(objData)
        'Thiết lập các thủ tục Quản lý quỹ
        Call QuanLyQuy.ThuTuc_QuanLyQuy(objData)
        'Thiết lập các thủ tục Quản lý tiền lương
        Call QuanLyTienLuong.ThuTuc_QuanLyTienLuong(objData)
        'Thiết lập các thủ tục Quản lý giá thành sản xuất
        Call QuanLyGiaThanhSanXuat.ThuTuc_QuanLyGiaThanhSanXuat(objData)
        'Thiết lập các thủ tục Quản lý giá thành công trình
        Call QuanLyGiaThanhCongTrinh.ThuTuc_QuanLyGiaThanhCongTrinh(objData)
        'Thiết lập các thủ tục Quản lý hệ thống
        Call QuanLyHeThong.ThuTuc_QuanLyHeThong(objData)
        'Thiết lập các thủ tục Quán trị tài chính và giá thành tổng hợp
        Call QuanTriTaiChinh.ThuTuc_QuanTriTaiChinh(objData)
        'Thiết lập các thủ tục Quán trị kinh doanh
        Call QuanLyKinhDoanh.ThuTuc_QuanLyKinhDoanh(objData)
        'Thiết lập các thủ tục Quán trị nhắc việc
        Call QuanLyNhacViec.ThuTuc_QuanLyNhacViec(objData)
        'Thiết lập các thủ tục Quản lý POS
        Call QuanLyPOS.ThuTuc_QuanLyPOS(objData)
        'Thiết lập thủ tục Tổng hợp
        Call TongHop.Thutuc_TongHop(objData)
        'Thiết lập các thủ tục
        Call ThietlapThuTuc.ThietLap_ThuTuc(objData)
        'Thiết lập các báo cáo
        Call ThietlapCacBaoCao.ThietLap_BaoCao(objData)
        'Thiết lập thủ tục chuyễn năm làm việc
        Call ChuyennamLamViec.Thutuc_ChuyenNamLamViec(objData)
        'Thiết lập các trigger
        Call ThietLapTrigger.ThietLap_Trigger(objData)
        'Quản lý ngoại tệ
        Call QuanLyNgoaite.ThuTuc_QuanLyNgoaite(objData)
        'Chuyen so hiu cuoi ky cua nam truoc len thanh so du dau k nam nay
        Call TongHopCuoiKySoLieuNam.Thutuc_TongHopCuoiKySoLieuNam(objData)
        ' This runs last, after every module above has created its procedures, reports and
        ' triggers. ContinueOnError lets it go past statements that fail.
        objData.ExecuteImmediate("sp_TonghopToanBo", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        myProgress.Close()
        MsgBox("Hoàn tất!")
    End Sub

    Private Sub cboDatabase_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboDatabase.Enter
        ' The list is filled only on first entry, so databases added later appear only after a
        ' restart.
        If cboDatabase.Items.Count = 0 Then
            GetDatabaseFromServer()
        End If
    End Sub

    Private Sub GetDatabaseFromServer()
        GetSystemInfo()

        Dim objData As SQLDMO.Database
        ' This local connection hides the form-level one, which stays as opened in Load.
        Dim objServer As SQLDMO.SQLServer
        objServer = New SQLServerClass
        Try
            objServer.Connect(sServer, sUID, sPwd)
        Catch ex As Exception
            Try
                ' If Connect fails, this tries to start the server and connect. If that also
                ' fails, the list is left as it was.
                objServer.Start(True, sServer, sUID, sPwd)
            Catch ex2 As Exception
                objServer = Nothing
                MsgBox("Kiểm tra cấu hình cơ sở dữ liệu", MsgBoxStyle.Critical)
                Exit Sub
            End Try
        End Try
        cboDatabase.Items.Clear()
        cboDatabase.Text = ""
        For Each objData In objServer.Databases
            ' The match ignores case and can fall anywhere in the name, so "KeToan2" and "BanHang"
            ' both qualify.
            If InStr(UCase(objData.Name), "KETOAN") > 0 Or InStr(UCase(objData.Name), "BANHANG") > 0 Then
                cboDatabase.Items.Add(objData.Name)
                ' The configured database is preselected only on an exact, case-sensitive name
                ' match.
                If objData.Name = sDatabase Then
                    cboDatabase.Text = sDatabase
                End If
            End If
        Next
    End Sub
    Public Sub BackupDuLieu()
        Try
            If Not System.IO.Directory.Exists(Application.StartupPath + "\Backup_Update") Then System.IO.Directory.CreateDirectory(Application.StartupPath + "\Backup_Update")
            ' The name is the database name followed by year, month, day, minute and second, none
            ' of them zero-padded and with no hour.
            Dim strFileBackup As String = Application.StartupPath + "\Backup_Update\" + cboDatabase.Text + CStr(Now.Year) + CStr(Now.Month) + CStr(Now.Day) + Now.Minute.ToString + Now.Second.ToString + ".bse"
            Dim objBackup As SQLDMO.Backup
            Dim objServer As SQLDMO.SQLServer
            objServer = New SQLDMO.SQLServerClass
            objServer.Connect(sServer, sUID, sPwd)
            Dim objDevice As SQLDMO.BackupDevice
            For Each objDevice In objServer.BackupDevices
                ' The device name is fixed, so any old device with that name is removed first. It
                ' is then added again pointing at this run's file.
                If objDevice.Name = "KeToanDevice" Then
                    objDevice.Remove()
                    Exit For
                End If
            Next
            objDevice = New BackupDevice
            With objDevice
                .Name = "KeToanDevice"
                .PhysicalLocation = strFileBackup
                .Type = SQLDMO_DEVICE_TYPE.SQLDMODevice_DiskDump
            End With
            objServer.BackupDevices.Add(objDevice)
            objBackup = New SQLDMO.Backup
            With objBackup
                .Database = cboDatabase.Text
                .Devices = objDevice.Name
                .Action = SQLDMO_BACKUP_TYPE.SQLDMOBackup_Database
                .SQLBackup(objServer)
            End With
        Catch ex As Exception
            ' The error is only shown here and not passed back, so the update still goes on
            ' without a backup.
            MsgBox(ex.Message)
            Exit Sub
        End Try
    End Sub

#End Region


End Class 'frmDataupdate
