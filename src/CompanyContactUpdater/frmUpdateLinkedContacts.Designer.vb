Namespace CompanyContactUpdater
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class frmUpdateLinkedContacts
        Inherits System.Windows.Forms.Form

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()>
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
        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.btnUpdate = New System.Windows.Forms.Button()
            Me.btnClose = New System.Windows.Forms.Button()
            Me.lblStatus = New System.Windows.Forms.Label()
            Me.SuspendLayout()
            '
            'btnUpdate
            '
            Me.btnUpdate.Location = New System.Drawing.Point(216, 64)
            Me.btnUpdate.Name = "btnUpdate"
            Me.btnUpdate.Size = New System.Drawing.Size(75, 23)
            Me.btnUpdate.TabIndex = 0
            Me.btnUpdate.Text = "&Update"
            Me.btnUpdate.UseVisualStyleBackColor = True
            '
            'btnClose
            '
            Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btnClose.Location = New System.Drawing.Point(297, 64)
            Me.btnClose.Name = "btnClose"
            Me.btnClose.Size = New System.Drawing.Size(75, 23)
            Me.btnClose.TabIndex = 1
            Me.btnClose.Text = "&Close"
            Me.btnClose.UseVisualStyleBackColor = True
            '
            'lblStatus
            '
            Me.lblStatus.Location = New System.Drawing.Point(12, 12)
            Me.lblStatus.Name = "lblStatus"
            Me.lblStatus.Size = New System.Drawing.Size(360, 40)
            Me.lblStatus.TabIndex = 2
            Me.lblStatus.Text = "Copies each company's linked fields to the contacts linked to it."
            '
            'frmUpdateLinkedContacts
            '
            Me.AcceptButton = Me.btnUpdate
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.CancelButton = Me.btnClose
            Me.ClientSize = New System.Drawing.Size(384, 99)
            Me.Controls.Add(Me.lblStatus)
            Me.Controls.Add(Me.btnClose)
            Me.Controls.Add(Me.btnUpdate)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "frmUpdateLinkedContacts"
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.Text = "Update Company Linked Contacts"
            Me.ResumeLayout(False)

        End Sub

        Friend WithEvents btnUpdate As System.Windows.Forms.Button
        Friend WithEvents btnClose As System.Windows.Forms.Button
        Friend WithEvents lblStatus As System.Windows.Forms.Label
    End Class
End Namespace
