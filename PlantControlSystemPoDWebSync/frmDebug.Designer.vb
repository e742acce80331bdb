<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDebug
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.butUploadEmployees = New System.Windows.Forms.Button()
        Me.butUploadPaymentTypes = New System.Windows.Forms.Button()
        Me.butDownloadPhotos = New System.Windows.Forms.Button()
        Me.butUploadReturnNoteTemplates = New System.Windows.Forms.Button()
        Me.butUploadVehicles = New System.Windows.Forms.Button()
        Me.butDownloadCompletedDeliveries = New System.Windows.Forms.Button()
        Me.butUploadPendingDeliveries = New System.Windows.Forms.Button()
        Me.butDownloadReturns = New System.Windows.Forms.Button()
        Me.gbCompany = New System.Windows.Forms.GroupBox()
        Me.butDownloadDevices = New System.Windows.Forms.Button()
        Me.butDownloadGps = New System.Windows.Forms.Button()
        Me.gbWarehouse = New System.Windows.Forms.GroupBox()
        Me.butDownloadUpdatedDeliveries = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbServer = New System.Windows.Forms.ComboBox()
        Me.ScreenLogListener1 = New Valtatia.Logging.ScreenLogListener()
        Me.butConfig = New System.Windows.Forms.Button()
        Me.butCheckDb = New System.Windows.Forms.Button()
        Me.butDaemon = New System.Windows.Forms.Button()
        Me.gbCompany.SuspendLayout()
        Me.gbWarehouse.SuspendLayout()
        Me.SuspendLayout()
        '
        'butUploadEmployees
        '
        Me.butUploadEmployees.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butUploadEmployees.Location = New System.Drawing.Point(6, 19)
        Me.butUploadEmployees.Name = "butUploadEmployees"
        Me.butUploadEmployees.Size = New System.Drawing.Size(511, 23)
        Me.butUploadEmployees.TabIndex = 0
        Me.butUploadEmployees.Text = "Upload Employees"
        Me.butUploadEmployees.UseVisualStyleBackColor = True
        '
        'butUploadPaymentTypes
        '
        Me.butUploadPaymentTypes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butUploadPaymentTypes.Location = New System.Drawing.Point(6, 48)
        Me.butUploadPaymentTypes.Name = "butUploadPaymentTypes"
        Me.butUploadPaymentTypes.Size = New System.Drawing.Size(511, 23)
        Me.butUploadPaymentTypes.TabIndex = 1
        Me.butUploadPaymentTypes.Text = "Upload Payment Types"
        Me.butUploadPaymentTypes.UseVisualStyleBackColor = True
        '
        'butDownloadPhotos
        '
        Me.butDownloadPhotos.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butDownloadPhotos.Location = New System.Drawing.Point(6, 77)
        Me.butDownloadPhotos.Name = "butDownloadPhotos"
        Me.butDownloadPhotos.Size = New System.Drawing.Size(511, 23)
        Me.butDownloadPhotos.TabIndex = 2
        Me.butDownloadPhotos.Text = "Download Photos"
        Me.butDownloadPhotos.UseVisualStyleBackColor = True
        '
        'butUploadReturnNoteTemplates
        '
        Me.butUploadReturnNoteTemplates.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butUploadReturnNoteTemplates.Location = New System.Drawing.Point(6, 106)
        Me.butUploadReturnNoteTemplates.Name = "butUploadReturnNoteTemplates"
        Me.butUploadReturnNoteTemplates.Size = New System.Drawing.Size(511, 23)
        Me.butUploadReturnNoteTemplates.TabIndex = 3
        Me.butUploadReturnNoteTemplates.Text = "Upload Return Note Templates"
        Me.butUploadReturnNoteTemplates.UseVisualStyleBackColor = True
        '
        'butUploadVehicles
        '
        Me.butUploadVehicles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butUploadVehicles.Location = New System.Drawing.Point(6, 135)
        Me.butUploadVehicles.Name = "butUploadVehicles"
        Me.butUploadVehicles.Size = New System.Drawing.Size(511, 23)
        Me.butUploadVehicles.TabIndex = 4
        Me.butUploadVehicles.Text = "Upload Vehicles"
        Me.butUploadVehicles.UseVisualStyleBackColor = True
        '
        'butDownloadCompletedDeliveries
        '
        Me.butDownloadCompletedDeliveries.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butDownloadCompletedDeliveries.Location = New System.Drawing.Point(6, 19)
        Me.butDownloadCompletedDeliveries.Name = "butDownloadCompletedDeliveries"
        Me.butDownloadCompletedDeliveries.Size = New System.Drawing.Size(511, 23)
        Me.butDownloadCompletedDeliveries.TabIndex = 0
        Me.butDownloadCompletedDeliveries.Text = "Download Completed Deliveries"
        Me.butDownloadCompletedDeliveries.UseVisualStyleBackColor = True
        '
        'butUploadPendingDeliveries
        '
        Me.butUploadPendingDeliveries.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butUploadPendingDeliveries.Location = New System.Drawing.Point(6, 77)
        Me.butUploadPendingDeliveries.Name = "butUploadPendingDeliveries"
        Me.butUploadPendingDeliveries.Size = New System.Drawing.Size(511, 23)
        Me.butUploadPendingDeliveries.TabIndex = 2
        Me.butUploadPendingDeliveries.Text = "Upload Pending Deliveries"
        Me.butUploadPendingDeliveries.UseVisualStyleBackColor = True
        '
        'butDownloadReturns
        '
        Me.butDownloadReturns.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butDownloadReturns.Location = New System.Drawing.Point(6, 106)
        Me.butDownloadReturns.Name = "butDownloadReturns"
        Me.butDownloadReturns.Size = New System.Drawing.Size(511, 23)
        Me.butDownloadReturns.TabIndex = 3
        Me.butDownloadReturns.Text = "Download Returns"
        Me.butDownloadReturns.UseVisualStyleBackColor = True
        '
        'gbCompany
        '
        Me.gbCompany.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbCompany.Controls.Add(Me.butDownloadDevices)
        Me.gbCompany.Controls.Add(Me.butDownloadGps)
        Me.gbCompany.Controls.Add(Me.butUploadEmployees)
        Me.gbCompany.Controls.Add(Me.butUploadPaymentTypes)
        Me.gbCompany.Controls.Add(Me.butDownloadPhotos)
        Me.gbCompany.Controls.Add(Me.butUploadReturnNoteTemplates)
        Me.gbCompany.Controls.Add(Me.butUploadVehicles)
        Me.gbCompany.Enabled = False
        Me.gbCompany.Location = New System.Drawing.Point(12, 41)
        Me.gbCompany.Name = "gbCompany"
        Me.gbCompany.Size = New System.Drawing.Size(523, 222)
        Me.gbCompany.TabIndex = 5
        Me.gbCompany.TabStop = False
        Me.gbCompany.Text = "Company"
        '
        'butDownloadDevices
        '
        Me.butDownloadDevices.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butDownloadDevices.Location = New System.Drawing.Point(6, 193)
        Me.butDownloadDevices.Name = "butDownloadDevices"
        Me.butDownloadDevices.Size = New System.Drawing.Size(511, 23)
        Me.butDownloadDevices.TabIndex = 6
        Me.butDownloadDevices.Text = "Download Devices"
        Me.butDownloadDevices.UseVisualStyleBackColor = True
        '
        'butDownloadGps
        '
        Me.butDownloadGps.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butDownloadGps.Location = New System.Drawing.Point(6, 164)
        Me.butDownloadGps.Name = "butDownloadGps"
        Me.butDownloadGps.Size = New System.Drawing.Size(511, 23)
        Me.butDownloadGps.TabIndex = 5
        Me.butDownloadGps.Text = "Download GPS"
        Me.butDownloadGps.UseVisualStyleBackColor = True
        '
        'gbWarehouse
        '
        Me.gbWarehouse.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbWarehouse.Controls.Add(Me.butDownloadUpdatedDeliveries)
        Me.gbWarehouse.Controls.Add(Me.butDownloadCompletedDeliveries)
        Me.gbWarehouse.Controls.Add(Me.butUploadPendingDeliveries)
        Me.gbWarehouse.Controls.Add(Me.butDownloadReturns)
        Me.gbWarehouse.Enabled = False
        Me.gbWarehouse.Location = New System.Drawing.Point(12, 269)
        Me.gbWarehouse.Name = "gbWarehouse"
        Me.gbWarehouse.Size = New System.Drawing.Size(523, 137)
        Me.gbWarehouse.TabIndex = 6
        Me.gbWarehouse.TabStop = False
        Me.gbWarehouse.Text = "Warehouse"
        '
        'butDownloadUpdatedDeliveries
        '
        Me.butDownloadUpdatedDeliveries.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butDownloadUpdatedDeliveries.Location = New System.Drawing.Point(6, 48)
        Me.butDownloadUpdatedDeliveries.Name = "butDownloadUpdatedDeliveries"
        Me.butDownloadUpdatedDeliveries.Size = New System.Drawing.Size(511, 23)
        Me.butDownloadUpdatedDeliveries.TabIndex = 1
        Me.butDownloadUpdatedDeliveries.Text = "Download Updated Deliveries"
        Me.butDownloadUpdatedDeliveries.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Server:"
        '
        'cmbServer
        '
        Me.cmbServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbServer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbServer.FormattingEnabled = True
        Me.cmbServer.Location = New System.Drawing.Point(59, 12)
        Me.cmbServer.Name = "cmbServer"
        Me.cmbServer.Size = New System.Drawing.Size(233, 21)
        Me.cmbServer.TabIndex = 1
        '
        'ScreenLogListener1
        '
        Me.ScreenLogListener1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ScreenLogListener1.Location = New System.Drawing.Point(12, 412)
        Me.ScreenLogListener1.Name = "ScreenLogListener1"
        Me.ScreenLogListener1.Size = New System.Drawing.Size(523, 264)
        Me.ScreenLogListener1.TabIndex = 7
        Me.ScreenLogListener1.Text = "ScreenLogListener1"
        '
        'butConfig
        '
        Me.butConfig.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butConfig.Location = New System.Drawing.Point(298, 12)
        Me.butConfig.Name = "butConfig"
        Me.butConfig.Size = New System.Drawing.Size(75, 23)
        Me.butConfig.TabIndex = 2
        Me.butConfig.Text = "Config..."
        Me.butConfig.UseVisualStyleBackColor = True
        '
        'butCheckDb
        '
        Me.butCheckDb.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butCheckDb.Location = New System.Drawing.Point(379, 12)
        Me.butCheckDb.Name = "butCheckDb"
        Me.butCheckDb.Size = New System.Drawing.Size(75, 23)
        Me.butCheckDb.TabIndex = 3
        Me.butCheckDb.Text = "Check DB"
        Me.butCheckDb.UseVisualStyleBackColor = True
        '
        'butDaemon
        '
        Me.butDaemon.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butDaemon.Location = New System.Drawing.Point(460, 12)
        Me.butDaemon.Name = "butDaemon"
        Me.butDaemon.Size = New System.Drawing.Size(75, 23)
        Me.butDaemon.TabIndex = 4
        Me.butDaemon.Text = "Start"
        Me.butDaemon.UseVisualStyleBackColor = True
        '
        'frmDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(547, 688)
        Me.Controls.Add(Me.butDaemon)
        Me.Controls.Add(Me.butCheckDb)
        Me.Controls.Add(Me.butConfig)
        Me.Controls.Add(Me.gbCompany)
        Me.Controls.Add(Me.gbWarehouse)
        Me.Controls.Add(Me.ScreenLogListener1)
        Me.Controls.Add(Me.cmbServer)
        Me.Controls.Add(Me.Label1)
        Me.Name = "frmDebug"
        Me.Text = "PoD Web Sync Debug"
        Me.gbCompany.ResumeLayout(False)
        Me.gbWarehouse.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents butUploadEmployees As System.Windows.Forms.Button
    Friend WithEvents butUploadPaymentTypes As System.Windows.Forms.Button
    Friend WithEvents butDownloadPhotos As System.Windows.Forms.Button
    Friend WithEvents butUploadReturnNoteTemplates As System.Windows.Forms.Button
    Friend WithEvents butUploadVehicles As System.Windows.Forms.Button
    Friend WithEvents butDownloadCompletedDeliveries As System.Windows.Forms.Button
    Friend WithEvents butUploadPendingDeliveries As System.Windows.Forms.Button
    Friend WithEvents butDownloadReturns As System.Windows.Forms.Button
    Friend WithEvents gbCompany As System.Windows.Forms.GroupBox
    Friend WithEvents gbWarehouse As System.Windows.Forms.GroupBox
    Friend WithEvents butDownloadUpdatedDeliveries As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbServer As System.Windows.Forms.ComboBox
    Friend WithEvents ScreenLogListener1 As Valtatia.Logging.ScreenLogListener
    Friend WithEvents butConfig As Button
    Friend WithEvents butDownloadGps As Button
    Friend WithEvents butDownloadDevices As Button
    Friend WithEvents butCheckDb As Button
    Friend WithEvents butDaemon As Button
End Class
