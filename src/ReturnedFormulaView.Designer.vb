<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReturnedFormulaView
    Inherits TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form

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

        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle19 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle20 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle21 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle22 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.btnRemoveRow = New System.Windows.Forms.Button
        Me.btnAddRow = New System.Windows.Forms.Button
        Me.grdReturnedFormula = New TALMEBEX.Infrastructure.Control.WICDataGridView
        Me.colReturnDate = New TALMEBEX.Infrastructure.Control.DataGridViewDatePickerColumn
        Me.colIssuancePeriod = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colFormulaReturned = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.colEBTFormulaReturned = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colQuantity = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colStaffPerson = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.bsRetForm = New System.Windows.Forms.BindingSource(Me.components)
        Me.lblGridHeader = New System.Windows.Forms.Label
        Me.extBase = New TALMEBEX.Infrastructure.Control.WICExtender(Me.components)
        Me.hpHelp = New System.Windows.Forms.HelpProvider
        CType(Me.bsParticipant, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlHeader.SuspendLayout()
        CType(Me.grdReturnedFormula, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bsRetForm, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblCategory
        '
        Me.extBase.SetNeverResize(Me.lblCategory, False)
        Me.extBase.SetRequired(Me.lblCategory, False)
        '
        'lblCategoryData
        '
        Me.extBase.SetNeverResize(Me.lblCategoryData, False)
        Me.extBase.SetRequired(Me.lblCategoryData, False)
        '
        'lblBFDescriptionData
        '
        Me.extBase.SetNeverResize(Me.lblBFDescriptionData, False)
        Me.extBase.SetRequired(Me.lblBFDescriptionData, False)
        '
        'lblFMInd
        '
        Me.extBase.SetNeverResize(Me.lblFMInd, False)
        Me.extBase.SetRequired(Me.lblFMInd, False)
        Me.ttpLabels.SetToolTip(Me.lblFMInd, "Farmers' Market Eligible")
        '
        'lblFosterInd
        '
        Me.extBase.SetNeverResize(Me.lblFosterInd, False)
        Me.extBase.SetRequired(Me.lblFosterInd, False)
        Me.ttpLabels.SetToolTip(Me.lblFosterInd, "Foster Child")
        '
        'lblHighRiskInd
        '
        Me.extBase.SetNeverResize(Me.lblHighRiskInd, False)
        Me.extBase.SetRequired(Me.lblHighRiskInd, False)
        Me.ttpLabels.SetToolTip(Me.lblHighRiskInd, "High Risk")
        '
        'lblSpecialNeedsInd
        '
        Me.extBase.SetNeverResize(Me.lblSpecialNeedsInd, False)
        Me.extBase.SetRequired(Me.lblSpecialNeedsInd, False)
        Me.ttpLabels.SetToolTip(Me.lblSpecialNeedsInd, "Special Needs")
        '
        'lblInterpreterInd
        '
        Me.extBase.SetNeverResize(Me.lblInterpreterInd, False)
        Me.extBase.SetRequired(Me.lblInterpreterInd, False)
        Me.ttpLabels.SetToolTip(Me.lblInterpreterInd, "Interpreter Needed")
        '
        'lblBreastPumpInd
        '
        Me.extBase.SetNeverResize(Me.lblBreastPumpInd, False)
        Me.extBase.SetRequired(Me.lblBreastPumpInd, False)
        '
        'lblBloodWorkInd
        '
        Me.extBase.SetNeverResize(Me.lblBloodWorkInd, False)
        Me.extBase.SetRequired(Me.lblBloodWorkInd, False)
        '
        'lblMiscarriageInd
        '
        Me.extBase.SetNeverResize(Me.lblMiscarriageInd, False)
        Me.extBase.SetRequired(Me.lblMiscarriageInd, False)
        Me.ttpLabels.SetToolTip(Me.lblMiscarriageInd, "Miscarriage")
        '
        'lblDOB
        '
        Me.extBase.SetNeverResize(Me.lblDOB, False)
        Me.extBase.SetRequired(Me.lblDOB, False)
        '
        'lblDOBData
        '
        Me.extBase.SetNeverResize(Me.lblDOBData, False)
        Me.extBase.SetRequired(Me.lblDOBData, False)
        '
        'lblGAA
        '
        Me.extBase.SetNeverResize(Me.lblGAA, False)
        Me.extBase.SetRequired(Me.lblGAA, False)
        '
        'lblGAAData
        '
        Me.extBase.SetNeverResize(Me.lblGAAData, False)
        Me.extBase.SetRequired(Me.lblGAAData, False)
        '
        'lblWeeksGest
        '
        Me.extBase.SetNeverResize(Me.lblWeeksGest, False)
        Me.extBase.SetRequired(Me.lblWeeksGest, False)
        '
        'lblWeeksGestData
        '
        Me.extBase.SetNeverResize(Me.lblWeeksGestData, False)
        Me.extBase.SetRequired(Me.lblWeeksGestData, False)
        '
        'lblWICStatus
        '
        Me.extBase.SetNeverResize(Me.lblWICStatus, False)
        Me.extBase.SetRequired(Me.lblWICStatus, False)
        '
        'lblWICStatusData
        '
        Me.extBase.SetNeverResize(Me.lblWICStatusData, False)
        Me.extBase.SetRequired(Me.lblWICStatusData, False)
        '
        'lblCertEnd
        '
        Me.extBase.SetNeverResize(Me.lblCertEnd, False)
        Me.extBase.SetRequired(Me.lblCertEnd, False)
        '
        'lblCertEndData
        '
        Me.extBase.SetNeverResize(Me.lblCertEndData, False)
        Me.extBase.SetRequired(Me.lblCertEndData, False)
        '
        'lblLastFB
        '
        Me.extBase.SetNeverResize(Me.lblLastFB, False)
        Me.extBase.SetRequired(Me.lblLastFB, False)
        '
        'lblLastFBData
        '
        Me.extBase.SetNeverResize(Me.lblLastFBData, False)
        Me.extBase.SetRequired(Me.lblLastFBData, False)
        '
        'lblEDD
        '
        Me.extBase.SetNeverResize(Me.lblEDD, False)
        Me.extBase.SetRequired(Me.lblEDD, False)
        '
        'lblAgeData
        '
        Me.extBase.SetNeverResize(Me.lblAgeData, False)
        Me.extBase.SetRequired(Me.lblAgeData, False)
        '
        'lblEDDData
        '
        Me.extBase.SetNeverResize(Me.lblEDDData, False)
        Me.extBase.SetRequired(Me.lblEDDData, False)
        '
        'baseNavigatorUserControl
        '
        Me.baseNavigatorUserControl.NavigatorAddIsEnabled = False
        Me.baseNavigatorUserControl.NavigatorAddIsUsed = True
        Me.baseNavigatorUserControl.NavigatorDeleteIsEnabled = False
        Me.baseNavigatorUserControl.NavigatorDeleteIsUsed = True
        Me.baseNavigatorUserControl.NavigatorEditIsEnabled = False
        Me.baseNavigatorUserControl.NavigatorEditIsUsed = True
        Me.baseNavigatorUserControl.Visible = False
        '
        'lblmodifiedDate
        '
        Me.extBase.SetNeverResize(Me.lblmodifiedDate, False)
        Me.extBase.SetRequired(Me.lblmodifiedDate, False)
        '
        'lblModifiedUser
        '
        Me.extBase.SetNeverResize(Me.lblModifiedUser, False)
        Me.extBase.SetRequired(Me.lblModifiedUser, False)
        '
        'txtFocus
        '
        Me.extBase.SetCanBeNegative(Me.txtFocus, False)
        Me.extBase.SetIntegerLength(Me.txtFocus, CType(0, Byte))
        Me.extBase.SetValueType(Me.txtFocus, TALMEBEX.Infrastructure.Control.AcceptedType.None)
        '
        'btnRemoveRow
        '
        Me.btnRemoveRow.Location = New System.Drawing.Point(12, 158)
        Me.btnRemoveRow.Name = "btnRemoveRow"
        Me.btnRemoveRow.Size = New System.Drawing.Size(81, 23)
        Me.btnRemoveRow.TabIndex = 1
        Me.btnRemoveRow.Text = "&Remove Row"
        Me.btnRemoveRow.UseVisualStyleBackColor = True
        '
        'btnAddRow
        '
        Me.btnAddRow.Location = New System.Drawing.Point(12, 129)
        Me.btnAddRow.Name = "btnAddRow"
        Me.btnAddRow.Size = New System.Drawing.Size(81, 23)
        Me.btnAddRow.TabIndex = 0
        Me.btnAddRow.Text = "&Add Row"
        Me.btnAddRow.UseVisualStyleBackColor = True
        '
        'grdReturnedFormula
        '
        Me.grdReturnedFormula.AddRowButton = Nothing
        Me.grdReturnedFormula.AllowUserToAddRows = False
        Me.grdReturnedFormula.AllowUserToDeleteRows = False
        Me.grdReturnedFormula.AllowUserToResizeRows = False
        DataGridViewCellStyle13.BackColor = System.Drawing.SystemColors.ControlLight
        DataGridViewCellStyle13.ForeColor = System.Drawing.SystemColors.WindowText
        Me.grdReturnedFormula.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle13
        Me.grdReturnedFormula.AutoGenerateColumns = False
        Me.grdReturnedFormula.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdReturnedFormula.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle14.BackColor = System.Drawing.SystemColors.ActiveCaption
        DataGridViewCellStyle14.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle14.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        DataGridViewCellStyle14.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdReturnedFormula.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle14
        Me.grdReturnedFormula.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdReturnedFormula.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colReturnDate, Me.colIssuancePeriod, Me.colFormulaReturned, Me.colEBTFormulaReturned, Me.colQuantity, Me.colStaffPerson})
        Me.grdReturnedFormula.DataSource = Me.bsRetForm
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle15.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle15.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle15.ForeColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle15.SelectionBackColor = System.Drawing.Color.CadetBlue
        DataGridViewCellStyle15.SelectionForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle15.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdReturnedFormula.DefaultCellStyle = DataGridViewCellStyle15
        Me.grdReturnedFormula.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdReturnedFormula.EnableHeadersVisualStyles = False
        Me.grdReturnedFormula.GridColor = System.Drawing.SystemColors.Control
        Me.grdReturnedFormula.Location = New System.Drawing.Point(99, 148)
        Me.grdReturnedFormula.MultiSelect = False
        Me.grdReturnedFormula.Name = "grdReturnedFormula"
        Me.grdReturnedFormula.RemoveRowButton = Nothing
        Me.grdReturnedFormula.RowEditing = -1
        Me.grdReturnedFormula.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle16.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle16.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdReturnedFormula.RowHeadersDefaultCellStyle = DataGridViewCellStyle16
        Me.grdReturnedFormula.RowHeadersWidth = 21
        Me.grdReturnedFormula.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle17.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle17.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle17.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle17.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle17.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdReturnedFormula.RowsDefaultCellStyle = DataGridViewCellStyle17
        Me.grdReturnedFormula.RowValid = True
        Me.grdReturnedFormula.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.grdReturnedFormula.Size = New System.Drawing.Size(679, 250)
        Me.grdReturnedFormula.TabIndex = 2
        '
        'colReturnDate
        '
        Me.colReturnDate.CanBeNull = True
        Me.colReturnDate.CustomFormat = "MM/dd/yyyy"
        Me.colReturnDate.DataPropertyName = "ReturnDtNull"
        DataGridViewCellStyle18.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colReturnDate.DefaultCellStyle = DataGridViewCellStyle18
        Me.colReturnDate.Frozen = True
        Me.colReturnDate.HeaderText = "Return Date"
        Me.colReturnDate.Name = "colReturnDate"
        Me.colReturnDate.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colReturnDate.UseUTC = False
        Me.colReturnDate.Width = 88
        Me.colReturnDate.BindType = TALMEBEX.Infrastructure.Control.WICDateTimePicker.BindTypes.ToString
        '
        'colIssuancePeriod
        '
        Me.colIssuancePeriod.DataPropertyName = "IssuanceRange"
        DataGridViewCellStyle19.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colIssuancePeriod.DefaultCellStyle = DataGridViewCellStyle19
        Me.colIssuancePeriod.HeaderText = "Issuance Period"
        Me.colIssuancePeriod.Name = "colIssuancePeriod"
        Me.colIssuancePeriod.ReadOnly = True
        Me.colIssuancePeriod.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colIssuancePeriod.Width = 150
        '
        'colFormulaReturned
        '
        Me.colFormulaReturned.DataPropertyName = "PCon_ID"
        DataGridViewCellStyle20.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.colFormulaReturned.DefaultCellStyle = DataGridViewCellStyle20
        Me.colFormulaReturned.HeaderText = "Formula Returned"
        Me.colFormulaReturned.Name = "colFormulaReturned"
        Me.colFormulaReturned.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colFormulaReturned.Width = 220
        '
        'colEBTFormulaReturned
        '
        Me.colEBTFormulaReturned.DataPropertyName = "FormulaReturned"
        Me.colEBTFormulaReturned.HeaderText = "Formula Returned"
        Me.colEBTFormulaReturned.Name = "colEBTFormulaReturned"
        Me.colEBTFormulaReturned.ReadOnly = True
        Me.colEBTFormulaReturned.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colEBTFormulaReturned.Visible = False
        Me.colEBTFormulaReturned.Width = 220
        '
        'colQuantity
        '
        Me.colQuantity.DataPropertyName = "QuantityNull"
        DataGridViewCellStyle21.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colQuantity.DefaultCellStyle = DataGridViewCellStyle21
        Me.colQuantity.HeaderText = "Quantity"
        Me.colQuantity.MaxInputLength = 3
        Me.colQuantity.Name = "colQuantity"
        Me.colQuantity.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colQuantity.Width = 64
        '
        'colStaffPerson
        '
        Me.colStaffPerson.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colStaffPerson.DataPropertyName = "Stfp_ID"
        DataGridViewCellStyle22.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.colStaffPerson.DefaultCellStyle = DataGridViewCellStyle22
        Me.colStaffPerson.HeaderText = "Staff Member"
        Me.colStaffPerson.MinimumWidth = 50
        Me.colStaffPerson.Name = "colStaffPerson"
        Me.colStaffPerson.ReadOnly = True
        Me.colStaffPerson.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'bsRetForm
        '
        Me.bsRetForm.AllowNew = True
        Me.bsRetForm.DataMember = "cReturnedFormulaList"
        Me.bsRetForm.DataSource = GetType(TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cParticipant)
        '
        'lblGridHeader
        '
        Me.lblGridHeader.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.lblGridHeader.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblGridHeader.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGridHeader.ForeColor = System.Drawing.Color.Black
        Me.lblGridHeader.Location = New System.Drawing.Point(99, 129)
        Me.lblGridHeader.Name = "lblGridHeader"
        Me.extBase.SetNeverResize(Me.lblGridHeader, False)
        Me.extBase.SetRequired(Me.lblGridHeader, False)
        Me.lblGridHeader.Size = New System.Drawing.Size(679, 19)
        Me.lblGridHeader.TabIndex = 42
        Me.lblGridHeader.Text = "Returned Formula"
        Me.lblGridHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblGridHeader.UseMnemonic = False
        '
        'hpHelp
        '
        Me.hpHelp.HelpNamespace = "TALMEBEX_Help.chm"
        '
        'ReturnedFormulaView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(800, 500)
        Me.Controls.Add(Me.grdReturnedFormula)
        Me.Controls.Add(Me.lblGridHeader)
        Me.Controls.Add(Me.btnRemoveRow)
        Me.Controls.Add(Me.btnAddRow)
        Me.hpHelp.SetHelpKeyword(Me, "\Clinic_Services_Panels\Clinic_Services_Food_Benefits_(EBT)_Panels\Returned_For" & _
                "mula_(EBT)_Panel.htm")
        Me.hpHelp.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Name = "ReturnedFormulaView"
        Me.hpHelp.SetShowHelp(Me, True)
        Me.Controls.SetChildIndex(Me.pnlHeader, 0)
        Me.Controls.SetChildIndex(Me.lblmodifiedDate, 0)
        Me.Controls.SetChildIndex(Me.lblModifiedUser, 0)
        Me.Controls.SetChildIndex(Me.txtFocus, 0)
        Me.Controls.SetChildIndex(Me.baseNavigatorUserControl, 0)
        Me.Controls.SetChildIndex(Me.btnAddRow, 0)
        Me.Controls.SetChildIndex(Me.btnRemoveRow, 0)
        Me.Controls.SetChildIndex(Me.lblGridHeader, 0)
        Me.Controls.SetChildIndex(Me.grdReturnedFormula, 0)
        CType(Me.bsParticipant, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlHeader.ResumeLayout(False)
        CType(Me.grdReturnedFormula, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bsRetForm, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnRemoveRow As System.Windows.Forms.Button
    Friend WithEvents btnAddRow As System.Windows.Forms.Button
    Friend WithEvents grdReturnedFormula As TALMEBEX.Infrastructure.Control.WICDataGridView
    Friend WithEvents lblGridHeader As System.Windows.Forms.Label
    Friend WithEvents extBase As TALMEBEX.Infrastructure.Control.WICExtender
    Private WithEvents bsRetForm As System.Windows.Forms.BindingSource
    Friend WithEvents hpHelp As System.Windows.Forms.HelpProvider
    Friend WithEvents colReturnDate As TALMEBEX.Infrastructure.Control.DataGridViewDatePickerColumn
    Friend WithEvents colIssuancePeriod As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFormulaReturned As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents colEBTFormulaReturned As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colQuantity As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStaffPerson As System.Windows.Forms.DataGridViewComboBoxColumn

End Class
