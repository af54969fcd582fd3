<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgress
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgress))
        Me.grpAdditionalSoftware = New System.Windows.Forms.GroupBox()
        Me.btnCancelPCJIMS = New System.Windows.Forms.Button()
        Me.prgPCJIMS = New System.Windows.Forms.ProgressBar()
        Me.prgPros = New System.Windows.Forms.ProgressBar()
        Me.prgImg = New System.Windows.Forms.ProgressBar()
        Me.prgPD = New System.Windows.Forms.ProgressBar()
        Me.prgJury = New System.Windows.Forms.ProgressBar()
        Me.prgProbation = New System.Windows.Forms.ProgressBar()
        Me.prgDropbox = New System.Windows.Forms.ProgressBar()
        Me.prgBailiff = New System.Windows.Forms.ProgressBar()
        Me.prgEpay = New System.Windows.Forms.ProgressBar()
        Me.lblVersionPCJIMSEpay = New System.Windows.Forms.Label()
        Me.lblInstalledPCJIMSEpay = New System.Windows.Forms.Label()
        Me.chkPCJIMSEpay = New System.Windows.Forms.Label()
        Me.lblVersionPCJIMSBailiff = New System.Windows.Forms.Label()
        Me.lblInstalledPCJIMSBailiff = New System.Windows.Forms.Label()
        Me.lblVersionPCJIMSDropBox = New System.Windows.Forms.Label()
        Me.lblInstalledPCJIMSDropBox = New System.Windows.Forms.Label()
        Me.chkPCJIMSBailiff = New System.Windows.Forms.Label()
        Me.chkPCJIMSDropBox = New System.Windows.Forms.Label()
        Me.lblVersionPCJIMSProbation = New System.Windows.Forms.Label()
        Me.lblInstalledPCJIMSProbation = New System.Windows.Forms.Label()
        Me.chkPCJIMSProbation = New System.Windows.Forms.Label()
        Me.lblVersionPCJIMSJury = New System.Windows.Forms.Label()
        Me.lblInstalledPCJIMSJury = New System.Windows.Forms.Label()
        Me.lblVersionPCJIMSPubDef = New System.Windows.Forms.Label()
        Me.lblInstalledPCJIMSPubDef = New System.Windows.Forms.Label()
        Me.chkPCJIMSJury = New System.Windows.Forms.Label()
        Me.chkPCJIMSPubDef = New System.Windows.Forms.Label()
        Me.lblVersionPCJIMSImaging = New System.Windows.Forms.Label()
        Me.lblInstalledPCJIMSImaging = New System.Windows.Forms.Label()
        Me.chkPCJIMSImaging = New System.Windows.Forms.Label()
        Me.lblVersionPCJIMSPros = New System.Windows.Forms.Label()
        Me.lblInstalledPCJIMSPros = New System.Windows.Forms.Label()
        Me.lblVersionPCJIMSMain = New System.Windows.Forms.Label()
        Me.lblInstalledPCJIMSMain = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnContinueInstall = New System.Windows.Forms.Button()
        Me.chkPCJIMSProsec = New System.Windows.Forms.Label()
        Me.chkPCJIMSMain = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.grpAdditionalSoftware.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpAdditionalSoftware
        '
        Me.grpAdditionalSoftware.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grpAdditionalSoftware.Controls.Add(Me.Button8)
        Me.grpAdditionalSoftware.Controls.Add(Me.Button7)
        Me.grpAdditionalSoftware.Controls.Add(Me.Button6)
        Me.grpAdditionalSoftware.Controls.Add(Me.Button5)
        Me.grpAdditionalSoftware.Controls.Add(Me.Button4)
        Me.grpAdditionalSoftware.Controls.Add(Me.Button3)
        Me.grpAdditionalSoftware.Controls.Add(Me.Button2)
        Me.grpAdditionalSoftware.Controls.Add(Me.Button1)
        Me.grpAdditionalSoftware.Controls.Add(Me.btnCancelPCJIMS)
        Me.grpAdditionalSoftware.Controls.Add(Me.prgPCJIMS)
        Me.grpAdditionalSoftware.Controls.Add(Me.prgPros)
        Me.grpAdditionalSoftware.Controls.Add(Me.prgImg)
        Me.grpAdditionalSoftware.Controls.Add(Me.prgPD)
        Me.grpAdditionalSoftware.Controls.Add(Me.prgJury)
        Me.grpAdditionalSoftware.Controls.Add(Me.prgProbation)
        Me.grpAdditionalSoftware.Controls.Add(Me.prgDropbox)
        Me.grpAdditionalSoftware.Controls.Add(Me.prgBailiff)
        Me.grpAdditionalSoftware.Controls.Add(Me.prgEpay)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblVersionPCJIMSEpay)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblInstalledPCJIMSEpay)
        Me.grpAdditionalSoftware.Controls.Add(Me.chkPCJIMSEpay)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblVersionPCJIMSBailiff)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblInstalledPCJIMSBailiff)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblVersionPCJIMSDropBox)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblInstalledPCJIMSDropBox)
        Me.grpAdditionalSoftware.Controls.Add(Me.chkPCJIMSBailiff)
        Me.grpAdditionalSoftware.Controls.Add(Me.chkPCJIMSDropBox)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblVersionPCJIMSProbation)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblInstalledPCJIMSProbation)
        Me.grpAdditionalSoftware.Controls.Add(Me.chkPCJIMSProbation)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblVersionPCJIMSJury)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblInstalledPCJIMSJury)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblVersionPCJIMSPubDef)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblInstalledPCJIMSPubDef)
        Me.grpAdditionalSoftware.Controls.Add(Me.chkPCJIMSJury)
        Me.grpAdditionalSoftware.Controls.Add(Me.chkPCJIMSPubDef)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblVersionPCJIMSImaging)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblInstalledPCJIMSImaging)
        Me.grpAdditionalSoftware.Controls.Add(Me.chkPCJIMSImaging)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblVersionPCJIMSPros)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblInstalledPCJIMSPros)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblVersionPCJIMSMain)
        Me.grpAdditionalSoftware.Controls.Add(Me.lblInstalledPCJIMSMain)
        Me.grpAdditionalSoftware.Controls.Add(Me.TableLayoutPanel1)
        Me.grpAdditionalSoftware.Controls.Add(Me.chkPCJIMSProsec)
        Me.grpAdditionalSoftware.Controls.Add(Me.chkPCJIMSMain)
        Me.grpAdditionalSoftware.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpAdditionalSoftware.Location = New System.Drawing.Point(12, 12)
        Me.grpAdditionalSoftware.Name = "grpAdditionalSoftware"
        Me.grpAdditionalSoftware.Size = New System.Drawing.Size(694, 294)
        Me.grpAdditionalSoftware.TabIndex = 7
        Me.grpAdditionalSoftware.TabStop = False
        Me.grpAdditionalSoftware.Text = "Update Progress"
        '
        'btnCancelPCJIMS
        '
        Me.btnCancelPCJIMS.Image = My.Resources.Resources.cancel14
        Me.btnCancelPCJIMS.Location = New System.Drawing.Point(665, 21)
        Me.btnCancelPCJIMS.Name = "btnCancelPCJIMS"
        Me.btnCancelPCJIMS.Size = New System.Drawing.Size(20, 20)
        Me.btnCancelPCJIMS.TabIndex = 47
        Me.btnCancelPCJIMS.UseVisualStyleBackColor = True
        Me.btnCancelPCJIMS.Visible = False
        '
        'prgPCJIMS
        '
        Me.prgPCJIMS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgPCJIMS.Location = New System.Drawing.Point(404, 24)
        Me.prgPCJIMS.Name = "prgPCJIMS"
        Me.prgPCJIMS.Size = New System.Drawing.Size(281, 14)
        Me.prgPCJIMS.TabIndex = 46
        '
        'prgPros
        '
        Me.prgPros.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgPros.Location = New System.Drawing.Point(404, 51)
        Me.prgPros.Name = "prgPros"
        Me.prgPros.Size = New System.Drawing.Size(281, 14)
        Me.prgPros.TabIndex = 45
        '
        'prgImg
        '
        Me.prgImg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgImg.Location = New System.Drawing.Point(404, 75)
        Me.prgImg.Name = "prgImg"
        Me.prgImg.Size = New System.Drawing.Size(281, 14)
        Me.prgImg.TabIndex = 44
        '
        'prgPD
        '
        Me.prgPD.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgPD.Location = New System.Drawing.Point(404, 102)
        Me.prgPD.Name = "prgPD"
        Me.prgPD.Size = New System.Drawing.Size(281, 14)
        Me.prgPD.TabIndex = 43
        '
        'prgJury
        '
        Me.prgJury.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgJury.Location = New System.Drawing.Point(404, 128)
        Me.prgJury.Name = "prgJury"
        Me.prgJury.Size = New System.Drawing.Size(281, 14)
        Me.prgJury.TabIndex = 42
        '
        'prgProbation
        '
        Me.prgProbation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgProbation.Location = New System.Drawing.Point(404, 154)
        Me.prgProbation.Name = "prgProbation"
        Me.prgProbation.Size = New System.Drawing.Size(281, 14)
        Me.prgProbation.TabIndex = 41
        '
        'prgDropbox
        '
        Me.prgDropbox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgDropbox.Location = New System.Drawing.Point(404, 181)
        Me.prgDropbox.Name = "prgDropbox"
        Me.prgDropbox.Size = New System.Drawing.Size(281, 14)
        Me.prgDropbox.TabIndex = 40
        '
        'prgBailiff
        '
        Me.prgBailiff.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgBailiff.Location = New System.Drawing.Point(404, 207)
        Me.prgBailiff.Name = "prgBailiff"
        Me.prgBailiff.Size = New System.Drawing.Size(281, 14)
        Me.prgBailiff.TabIndex = 39
        '
        'prgEpay
        '
        Me.prgEpay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgEpay.Location = New System.Drawing.Point(404, 232)
        Me.prgEpay.Name = "prgEpay"
        Me.prgEpay.Size = New System.Drawing.Size(281, 14)
        Me.prgEpay.TabIndex = 38
        '
        'lblVersionPCJIMSEpay
        '
        Me.lblVersionPCJIMSEpay.AutoSize = True
        Me.lblVersionPCJIMSEpay.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionPCJIMSEpay.Location = New System.Drawing.Point(306, 232)
        Me.lblVersionPCJIMSEpay.Name = "lblVersionPCJIMSEpay"
        Me.lblVersionPCJIMSEpay.Size = New System.Drawing.Size(42, 13)
        Me.lblVersionPCJIMSEpay.TabIndex = 37
        Me.lblVersionPCJIMSEpay.Text = "Version"
        '
        'lblInstalledPCJIMSEpay
        '
        Me.lblInstalledPCJIMSEpay.AutoSize = True
        Me.lblInstalledPCJIMSEpay.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalledPCJIMSEpay.Location = New System.Drawing.Point(236, 232)
        Me.lblInstalledPCJIMSEpay.Name = "lblInstalledPCJIMSEpay"
        Me.lblInstalledPCJIMSEpay.Size = New System.Drawing.Size(46, 13)
        Me.lblInstalledPCJIMSEpay.TabIndex = 36
        Me.lblInstalledPCJIMSEpay.Text = "Installed"
        '
        'chkPCJIMSEpay
        '
        Me.chkPCJIMSEpay.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPCJIMSEpay.Image = CType(resources.GetObject("chkPCJIMSEpay.Image"), System.Drawing.Image)
        Me.chkPCJIMSEpay.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPCJIMSEpay.Location = New System.Drawing.Point(6, 224)
        Me.chkPCJIMSEpay.Name = "chkPCJIMSEpay"
        Me.chkPCJIMSEpay.Size = New System.Drawing.Size(215, 30)
        Me.chkPCJIMSEpay.TabIndex = 35
        Me.chkPCJIMSEpay.Tag = "PC JIMS EPay"
        Me.chkPCJIMSEpay.Text = "PC JIMS EPay"
        Me.chkPCJIMSEpay.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVersionPCJIMSBailiff
        '
        Me.lblVersionPCJIMSBailiff.AutoSize = True
        Me.lblVersionPCJIMSBailiff.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionPCJIMSBailiff.Location = New System.Drawing.Point(306, 207)
        Me.lblVersionPCJIMSBailiff.Name = "lblVersionPCJIMSBailiff"
        Me.lblVersionPCJIMSBailiff.Size = New System.Drawing.Size(42, 13)
        Me.lblVersionPCJIMSBailiff.TabIndex = 34
        Me.lblVersionPCJIMSBailiff.Text = "Version"
        '
        'lblInstalledPCJIMSBailiff
        '
        Me.lblInstalledPCJIMSBailiff.AutoSize = True
        Me.lblInstalledPCJIMSBailiff.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalledPCJIMSBailiff.Location = New System.Drawing.Point(236, 207)
        Me.lblInstalledPCJIMSBailiff.Name = "lblInstalledPCJIMSBailiff"
        Me.lblInstalledPCJIMSBailiff.Size = New System.Drawing.Size(46, 13)
        Me.lblInstalledPCJIMSBailiff.TabIndex = 33
        Me.lblInstalledPCJIMSBailiff.Text = "Installed"
        '
        'lblVersionPCJIMSDropBox
        '
        Me.lblVersionPCJIMSDropBox.AutoSize = True
        Me.lblVersionPCJIMSDropBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionPCJIMSDropBox.Location = New System.Drawing.Point(306, 181)
        Me.lblVersionPCJIMSDropBox.Name = "lblVersionPCJIMSDropBox"
        Me.lblVersionPCJIMSDropBox.Size = New System.Drawing.Size(42, 13)
        Me.lblVersionPCJIMSDropBox.TabIndex = 31
        Me.lblVersionPCJIMSDropBox.Text = "Version"
        '
        'lblInstalledPCJIMSDropBox
        '
        Me.lblInstalledPCJIMSDropBox.AutoSize = True
        Me.lblInstalledPCJIMSDropBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalledPCJIMSDropBox.Location = New System.Drawing.Point(236, 181)
        Me.lblInstalledPCJIMSDropBox.Name = "lblInstalledPCJIMSDropBox"
        Me.lblInstalledPCJIMSDropBox.Size = New System.Drawing.Size(46, 13)
        Me.lblInstalledPCJIMSDropBox.TabIndex = 30
        Me.lblInstalledPCJIMSDropBox.Text = "Installed"
        '
        'chkPCJIMSBailiff
        '
        Me.chkPCJIMSBailiff.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPCJIMSBailiff.Image = CType(resources.GetObject("chkPCJIMSBailiff.Image"), System.Drawing.Image)
        Me.chkPCJIMSBailiff.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPCJIMSBailiff.Location = New System.Drawing.Point(6, 198)
        Me.chkPCJIMSBailiff.Name = "chkPCJIMSBailiff"
        Me.chkPCJIMSBailiff.Size = New System.Drawing.Size(215, 30)
        Me.chkPCJIMSBailiff.TabIndex = 32
        Me.chkPCJIMSBailiff.Tag = "PC JIMS Bailiff"
        Me.chkPCJIMSBailiff.Text = "PC JIMS Bailiff"
        Me.chkPCJIMSBailiff.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkPCJIMSDropBox
        '
        Me.chkPCJIMSDropBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPCJIMSDropBox.Image = CType(resources.GetObject("chkPCJIMSDropBox.Image"), System.Drawing.Image)
        Me.chkPCJIMSDropBox.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPCJIMSDropBox.Location = New System.Drawing.Point(6, 172)
        Me.chkPCJIMSDropBox.Name = "chkPCJIMSDropBox"
        Me.chkPCJIMSDropBox.Size = New System.Drawing.Size(215, 30)
        Me.chkPCJIMSDropBox.TabIndex = 29
        Me.chkPCJIMSDropBox.Tag = "PC JIMS Drop Box"
        Me.chkPCJIMSDropBox.Text = "PC JIMS Drop Box"
        Me.chkPCJIMSDropBox.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVersionPCJIMSProbation
        '
        Me.lblVersionPCJIMSProbation.AutoSize = True
        Me.lblVersionPCJIMSProbation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionPCJIMSProbation.Location = New System.Drawing.Point(306, 154)
        Me.lblVersionPCJIMSProbation.Name = "lblVersionPCJIMSProbation"
        Me.lblVersionPCJIMSProbation.Size = New System.Drawing.Size(42, 13)
        Me.lblVersionPCJIMSProbation.TabIndex = 28
        Me.lblVersionPCJIMSProbation.Text = "Version"
        '
        'lblInstalledPCJIMSProbation
        '
        Me.lblInstalledPCJIMSProbation.AutoSize = True
        Me.lblInstalledPCJIMSProbation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalledPCJIMSProbation.Location = New System.Drawing.Point(236, 154)
        Me.lblInstalledPCJIMSProbation.Name = "lblInstalledPCJIMSProbation"
        Me.lblInstalledPCJIMSProbation.Size = New System.Drawing.Size(46, 13)
        Me.lblInstalledPCJIMSProbation.TabIndex = 27
        Me.lblInstalledPCJIMSProbation.Text = "Installed"
        '
        'chkPCJIMSProbation
        '
        Me.chkPCJIMSProbation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPCJIMSProbation.Image = CType(resources.GetObject("chkPCJIMSProbation.Image"), System.Drawing.Image)
        Me.chkPCJIMSProbation.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPCJIMSProbation.Location = New System.Drawing.Point(6, 146)
        Me.chkPCJIMSProbation.Name = "chkPCJIMSProbation"
        Me.chkPCJIMSProbation.Size = New System.Drawing.Size(215, 30)
        Me.chkPCJIMSProbation.TabIndex = 26
        Me.chkPCJIMSProbation.Tag = "PC JIMS Probation"
        Me.chkPCJIMSProbation.Text = "PC JIMS Probation"
        Me.chkPCJIMSProbation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVersionPCJIMSJury
        '
        Me.lblVersionPCJIMSJury.AutoSize = True
        Me.lblVersionPCJIMSJury.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionPCJIMSJury.Location = New System.Drawing.Point(306, 129)
        Me.lblVersionPCJIMSJury.Name = "lblVersionPCJIMSJury"
        Me.lblVersionPCJIMSJury.Size = New System.Drawing.Size(42, 13)
        Me.lblVersionPCJIMSJury.TabIndex = 25
        Me.lblVersionPCJIMSJury.Text = "Version"
        '
        'lblInstalledPCJIMSJury
        '
        Me.lblInstalledPCJIMSJury.AutoSize = True
        Me.lblInstalledPCJIMSJury.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalledPCJIMSJury.Location = New System.Drawing.Point(236, 129)
        Me.lblInstalledPCJIMSJury.Name = "lblInstalledPCJIMSJury"
        Me.lblInstalledPCJIMSJury.Size = New System.Drawing.Size(46, 13)
        Me.lblInstalledPCJIMSJury.TabIndex = 24
        Me.lblInstalledPCJIMSJury.Text = "Installed"
        '
        'lblVersionPCJIMSPubDef
        '
        Me.lblVersionPCJIMSPubDef.AutoSize = True
        Me.lblVersionPCJIMSPubDef.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionPCJIMSPubDef.Location = New System.Drawing.Point(306, 103)
        Me.lblVersionPCJIMSPubDef.Name = "lblVersionPCJIMSPubDef"
        Me.lblVersionPCJIMSPubDef.Size = New System.Drawing.Size(42, 13)
        Me.lblVersionPCJIMSPubDef.TabIndex = 22
        Me.lblVersionPCJIMSPubDef.Text = "Version"
        '
        'lblInstalledPCJIMSPubDef
        '
        Me.lblInstalledPCJIMSPubDef.AutoSize = True
        Me.lblInstalledPCJIMSPubDef.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalledPCJIMSPubDef.Location = New System.Drawing.Point(236, 103)
        Me.lblInstalledPCJIMSPubDef.Name = "lblInstalledPCJIMSPubDef"
        Me.lblInstalledPCJIMSPubDef.Size = New System.Drawing.Size(46, 13)
        Me.lblInstalledPCJIMSPubDef.TabIndex = 21
        Me.lblInstalledPCJIMSPubDef.Text = "Installed"
        '
        'chkPCJIMSJury
        '
        Me.chkPCJIMSJury.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPCJIMSJury.Image = CType(resources.GetObject("chkPCJIMSJury.Image"), System.Drawing.Image)
        Me.chkPCJIMSJury.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPCJIMSJury.Location = New System.Drawing.Point(6, 120)
        Me.chkPCJIMSJury.Name = "chkPCJIMSJury"
        Me.chkPCJIMSJury.Size = New System.Drawing.Size(215, 30)
        Me.chkPCJIMSJury.TabIndex = 23
        Me.chkPCJIMSJury.Tag = "PC JIMS Jury"
        Me.chkPCJIMSJury.Text = "PC JIMS Jury"
        Me.chkPCJIMSJury.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkPCJIMSPubDef
        '
        Me.chkPCJIMSPubDef.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPCJIMSPubDef.Image = CType(resources.GetObject("chkPCJIMSPubDef.Image"), System.Drawing.Image)
        Me.chkPCJIMSPubDef.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPCJIMSPubDef.Location = New System.Drawing.Point(6, 94)
        Me.chkPCJIMSPubDef.Name = "chkPCJIMSPubDef"
        Me.chkPCJIMSPubDef.Size = New System.Drawing.Size(215, 30)
        Me.chkPCJIMSPubDef.TabIndex = 20
        Me.chkPCJIMSPubDef.Tag = "PC JIMS Public Defender"
        Me.chkPCJIMSPubDef.Text = "PC JIMS Public Defender"
        Me.chkPCJIMSPubDef.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVersionPCJIMSImaging
        '
        Me.lblVersionPCJIMSImaging.AutoSize = True
        Me.lblVersionPCJIMSImaging.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionPCJIMSImaging.Location = New System.Drawing.Point(306, 76)
        Me.lblVersionPCJIMSImaging.Name = "lblVersionPCJIMSImaging"
        Me.lblVersionPCJIMSImaging.Size = New System.Drawing.Size(42, 13)
        Me.lblVersionPCJIMSImaging.TabIndex = 19
        Me.lblVersionPCJIMSImaging.Text = "Version"
        '
        'lblInstalledPCJIMSImaging
        '
        Me.lblInstalledPCJIMSImaging.AutoSize = True
        Me.lblInstalledPCJIMSImaging.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalledPCJIMSImaging.Location = New System.Drawing.Point(236, 76)
        Me.lblInstalledPCJIMSImaging.Name = "lblInstalledPCJIMSImaging"
        Me.lblInstalledPCJIMSImaging.Size = New System.Drawing.Size(46, 13)
        Me.lblInstalledPCJIMSImaging.TabIndex = 18
        Me.lblInstalledPCJIMSImaging.Text = "Installed"
        '
        'chkPCJIMSImaging
        '
        Me.chkPCJIMSImaging.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPCJIMSImaging.Image = CType(resources.GetObject("chkPCJIMSImaging.Image"), System.Drawing.Image)
        Me.chkPCJIMSImaging.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPCJIMSImaging.Location = New System.Drawing.Point(6, 68)
        Me.chkPCJIMSImaging.Name = "chkPCJIMSImaging"
        Me.chkPCJIMSImaging.Size = New System.Drawing.Size(215, 30)
        Me.chkPCJIMSImaging.TabIndex = 17
        Me.chkPCJIMSImaging.Tag = "PC JIMS Imaging"
        Me.chkPCJIMSImaging.Text = "PC JIMS Imaging"
        Me.chkPCJIMSImaging.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVersionPCJIMSPros
        '
        Me.lblVersionPCJIMSPros.AutoSize = True
        Me.lblVersionPCJIMSPros.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionPCJIMSPros.Location = New System.Drawing.Point(306, 51)
        Me.lblVersionPCJIMSPros.Name = "lblVersionPCJIMSPros"
        Me.lblVersionPCJIMSPros.Size = New System.Drawing.Size(42, 13)
        Me.lblVersionPCJIMSPros.TabIndex = 16
        Me.lblVersionPCJIMSPros.Text = "Version"
        '
        'lblInstalledPCJIMSPros
        '
        Me.lblInstalledPCJIMSPros.AutoSize = True
        Me.lblInstalledPCJIMSPros.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalledPCJIMSPros.Location = New System.Drawing.Point(236, 51)
        Me.lblInstalledPCJIMSPros.Name = "lblInstalledPCJIMSPros"
        Me.lblInstalledPCJIMSPros.Size = New System.Drawing.Size(46, 13)
        Me.lblInstalledPCJIMSPros.TabIndex = 15
        Me.lblInstalledPCJIMSPros.Text = "Installed"
        '
        'lblVersionPCJIMSMain
        '
        Me.lblVersionPCJIMSMain.AutoSize = True
        Me.lblVersionPCJIMSMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionPCJIMSMain.Location = New System.Drawing.Point(306, 25)
        Me.lblVersionPCJIMSMain.Name = "lblVersionPCJIMSMain"
        Me.lblVersionPCJIMSMain.Size = New System.Drawing.Size(42, 13)
        Me.lblVersionPCJIMSMain.TabIndex = 10
        Me.lblVersionPCJIMSMain.Text = "Version"
        '
        'lblInstalledPCJIMSMain
        '
        Me.lblInstalledPCJIMSMain.AutoSize = True
        Me.lblInstalledPCJIMSMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstalledPCJIMSMain.Location = New System.Drawing.Point(236, 25)
        Me.lblInstalledPCJIMSMain.Name = "lblInstalledPCJIMSMain"
        Me.lblInstalledPCJIMSMain.Size = New System.Drawing.Size(46, 13)
        Me.lblInstalledPCJIMSMain.TabIndex = 9
        Me.lblInstalledPCJIMSMain.Text = "Installed"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnContinueInstall, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(6, 260)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(682, 28)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'btnContinueInstall
        '
        Me.btnContinueInstall.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnContinueInstall.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnContinueInstall.Location = New System.Drawing.Point(3, 3)
        Me.btnContinueInstall.Name = "btnContinueInstall"
        Me.btnContinueInstall.Size = New System.Drawing.Size(676, 22)
        Me.btnContinueInstall.TabIndex = 2
        Me.btnContinueInstall.Text = "Close"
        Me.btnContinueInstall.UseVisualStyleBackColor = True
        '
        'chkPCJIMSProsec
        '
        Me.chkPCJIMSProsec.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPCJIMSProsec.Image = CType(resources.GetObject("chkPCJIMSProsec.Image"), System.Drawing.Image)
        Me.chkPCJIMSProsec.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPCJIMSProsec.Location = New System.Drawing.Point(6, 42)
        Me.chkPCJIMSProsec.Name = "chkPCJIMSProsec"
        Me.chkPCJIMSProsec.Size = New System.Drawing.Size(215, 30)
        Me.chkPCJIMSProsec.TabIndex = 14
        Me.chkPCJIMSProsec.Tag = "PC JIMS Prosecutor"
        Me.chkPCJIMSProsec.Text = "PC JIMS Prosecutor"
        Me.chkPCJIMSProsec.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkPCJIMSMain
        '
        Me.chkPCJIMSMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPCJIMSMain.Image = CType(resources.GetObject("chkPCJIMSMain.Image"), System.Drawing.Image)
        Me.chkPCJIMSMain.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPCJIMSMain.Location = New System.Drawing.Point(6, 16)
        Me.chkPCJIMSMain.Name = "chkPCJIMSMain"
        Me.chkPCJIMSMain.Size = New System.Drawing.Size(215, 30)
        Me.chkPCJIMSMain.TabIndex = 8
        Me.chkPCJIMSMain.Tag = "PC JIMS"
        Me.chkPCJIMSMain.Text = "PC JIMS"
        Me.chkPCJIMSMain.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Button1
        '
        Me.Button1.Image = My.Resources.Resources.cancel14
        Me.Button1.Location = New System.Drawing.Point(665, 47)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(20, 20)
        Me.Button1.TabIndex = 48
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'Button2
        '
        Me.Button2.Image = My.Resources.Resources.cancel14
        Me.Button2.Location = New System.Drawing.Point(665, 73)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(20, 20)
        Me.Button2.TabIndex = 49
        Me.Button2.UseVisualStyleBackColor = True
        Me.Button2.Visible = False
        '
        'Button3
        '
        Me.Button3.Image = My.Resources.Resources.cancel14
        Me.Button3.Location = New System.Drawing.Point(665, 99)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(20, 20)
        Me.Button3.TabIndex = 48
        Me.Button3.UseVisualStyleBackColor = True
        Me.Button3.Visible = False
        '
        'Button4
        '
        Me.Button4.Image = My.Resources.Resources.cancel14
        Me.Button4.Location = New System.Drawing.Point(665, 125)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(20, 20)
        Me.Button4.TabIndex = 50
        Me.Button4.UseVisualStyleBackColor = True
        Me.Button4.Visible = False
        '
        'Button5
        '
        Me.Button5.Image = My.Resources.Resources.cancel14
        Me.Button5.Location = New System.Drawing.Point(665, 150)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(20, 20)
        Me.Button5.TabIndex = 51
        Me.Button5.UseVisualStyleBackColor = True
        Me.Button5.Visible = False
        '
        'Button6
        '
        Me.Button6.Image = My.Resources.Resources.cancel14
        Me.Button6.Location = New System.Drawing.Point(665, 177)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(20, 20)
        Me.Button6.TabIndex = 52
        Me.Button6.UseVisualStyleBackColor = True
        Me.Button6.Visible = False
        '
        'Button7
        '
        Me.Button7.Image = My.Resources.Resources.cancel14
        Me.Button7.Location = New System.Drawing.Point(665, 203)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(20, 20)
        Me.Button7.TabIndex = 53
        Me.Button7.UseVisualStyleBackColor = True
        Me.Button7.Visible = False
        '
        'Button8
        '
        Me.Button8.Image = My.Resources.Resources.cancel14
        Me.Button8.Location = New System.Drawing.Point(665, 229)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(20, 20)
        Me.Button8.TabIndex = 48
        Me.Button8.UseVisualStyleBackColor = True
        Me.Button8.Visible = False
        '
        'frmProgress
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(718, 318)
        Me.Controls.Add(Me.grpAdditionalSoftware)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProgress"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update Progress"
        Me.TopMost = True
        Me.grpAdditionalSoftware.ResumeLayout(False)
        Me.grpAdditionalSoftware.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grpAdditionalSoftware As GroupBox
    Friend WithEvents lblVersionPCJIMSEpay As Label
    Friend WithEvents lblInstalledPCJIMSEpay As Label
    Friend WithEvents chkPCJIMSEpay As Label
    Friend WithEvents lblVersionPCJIMSBailiff As Label
    Friend WithEvents lblInstalledPCJIMSBailiff As Label
    Friend WithEvents lblVersionPCJIMSDropBox As Label
    Friend WithEvents lblInstalledPCJIMSDropBox As Label
    Friend WithEvents chkPCJIMSBailiff As Label
    Friend WithEvents chkPCJIMSDropBox As Label
    Friend WithEvents lblVersionPCJIMSProbation As Label
    Friend WithEvents lblInstalledPCJIMSProbation As Label
    Friend WithEvents chkPCJIMSProbation As Label
    Friend WithEvents lblVersionPCJIMSJury As Label
    Friend WithEvents lblInstalledPCJIMSJury As Label
    Friend WithEvents lblVersionPCJIMSPubDef As Label
    Friend WithEvents lblInstalledPCJIMSPubDef As Label
    Friend WithEvents chkPCJIMSJury As Label
    Friend WithEvents chkPCJIMSPubDef As Label
    Friend WithEvents lblVersionPCJIMSImaging As Label
    Friend WithEvents lblInstalledPCJIMSImaging As Label
    Friend WithEvents chkPCJIMSImaging As Label
    Friend WithEvents lblVersionPCJIMSPros As Label
    Friend WithEvents lblInstalledPCJIMSPros As Label
    Friend WithEvents lblVersionPCJIMSMain As Label
    Friend WithEvents lblInstalledPCJIMSMain As Label
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents btnContinueInstall As Button
    Friend WithEvents chkPCJIMSProsec As Label
    Friend WithEvents chkPCJIMSMain As Label
    Friend WithEvents prgPCJIMS As ProgressBar
    Friend WithEvents prgPros As ProgressBar
    Friend WithEvents prgImg As ProgressBar
    Friend WithEvents prgPD As ProgressBar
    Friend WithEvents prgJury As ProgressBar
    Friend WithEvents prgProbation As ProgressBar
    Friend WithEvents prgDropbox As ProgressBar
    Friend WithEvents prgBailiff As ProgressBar
    Friend WithEvents prgEpay As ProgressBar
    Friend WithEvents btnCancelPCJIMS As Button
    Friend WithEvents Button8 As Button
    Friend WithEvents Button7 As Button
    Friend WithEvents Button6 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button1 As Button
End Class
