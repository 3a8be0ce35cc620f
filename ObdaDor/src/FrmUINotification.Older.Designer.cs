using System.Drawing;
using System.Windows.Forms;
using ObdaDor.Properties;

namespace ObdaDor
{
    partial class FrmUINotification
    {

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.TxtBxHeader = new System.Windows.Forms.TextBox();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.TxtBxPolicy = new System.Windows.Forms.TextBox();
            this.PctBxLogo = new System.Windows.Forms.PictureBox();
            this.BtnCloseAndUpdate = new System.Windows.Forms.Button();
            this.BtnIgnore = new System.Windows.Forms.Button();
            this.CmbBxConflictingApps = new System.Windows.Forms.ComboBox();
            this.LblConflictingApps = new System.Windows.Forms.Label();
            this.TxtBxPolicyDeferCount = new System.Windows.Forms.TextBox();
            this.tableLayoutPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.PctBxLogo)).BeginInit();
            this.SuspendLayout();
            // 
            // TxtBxHeader
            // 
            this.TxtBxHeader.BackColor = Color.FromArgb(210, 205, 203);
            this.TxtBxHeader.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.tableLayoutPanel1.SetColumnSpan(this.TxtBxHeader, 3);
            this.TxtBxHeader.Dock = System.Windows.Forms.DockStyle.Fill;
            this.TxtBxHeader.Font = new System.Drawing.Font("Microsoft Sans Serif", 11F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.TxtBxHeader.Location = new System.Drawing.Point(14, 121);
            this.TxtBxHeader.Margin = new System.Windows.Forms.Padding(14, 15, 14, 3);
            this.TxtBxHeader.MinimumSize = new System.Drawing.Size(348, 43);
            this.TxtBxHeader.Multiline = true;
            this.TxtBxHeader.Name = "TxtBxHeader";
            this.TxtBxHeader.ReadOnly = true;
            this.TxtBxHeader.Size = new System.Drawing.Size(348, 43);
            this.TxtBxHeader.TabIndex = 0;
            this.TxtBxHeader.TabStop = false;
            this.TxtBxHeader.TextChanged += TxtBxPolicy_TextChanged;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.BackColor = Color.FromArgb(210, 205, 203);
            this.tableLayoutPanel1.ColumnCount = 3;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.Controls.Add(this.TxtBxPolicy, 0, 2);
            this.tableLayoutPanel1.Controls.Add(this.PctBxLogo, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.BtnCloseAndUpdate, 0, 5);
            this.tableLayoutPanel1.Controls.Add(this.BtnIgnore, 1, 5);
            this.tableLayoutPanel1.Controls.Add(this.TxtBxHeader, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.CmbBxConflictingApps, 1, 4);
            this.tableLayoutPanel1.Controls.Add(this.LblConflictingApps, 0, 4);
            this.tableLayoutPanel1.Controls.Add(this.TxtBxPolicyDeferCount, 0, 3);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel1.GrowStyle = System.Windows.Forms.TableLayoutPanelGrowStyle.FixedSize;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel1.MaximumSize = new System.Drawing.Size(376, 1000);
            this.tableLayoutPanel1.MinimumSize = new System.Drawing.Size(376, 390);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 6;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 106F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 61F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(376, 390);
            this.tableLayoutPanel1.TabIndex = 3;
            // 
            // TxtBxPolicy
            // 
            this.TxtBxPolicy.BackColor = Color.FromArgb(210, 205, 203);
            this.TxtBxPolicy.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.tableLayoutPanel1.SetColumnSpan(this.TxtBxPolicy, 3);
            this.TxtBxPolicy.Dock = System.Windows.Forms.DockStyle.Fill;
            this.TxtBxPolicy.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.TxtBxPolicy.Location = new System.Drawing.Point(14, 170);
            this.TxtBxPolicy.Margin = new System.Windows.Forms.Padding(14, 3, 14, 3);
            this.TxtBxPolicy.MinimumSize = new System.Drawing.Size(348, 64);
            this.TxtBxPolicy.Multiline = true;
            this.TxtBxPolicy.Name = "TxtBxPolicy";
            this.TxtBxPolicy.ReadOnly = true;
            this.TxtBxPolicy.Size = new System.Drawing.Size(348, 64);
            this.TxtBxPolicy.TabIndex = 3;
            this.TxtBxPolicy.TabStop = false;
            this.TxtBxPolicy.TextChanged += TxtBxPolicy_TextChanged;
            // 
            // PctBxLogo
            // 
            this.PctBxLogo.BackColor = Color.FromArgb(210, 205, 203);
            this.tableLayoutPanel1.SetColumnSpan(this.PctBxLogo, 3);
            this.PctBxLogo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.PctBxLogo.Image = Resources.UI_Notification_Banner;
            this.PctBxLogo.Location = new System.Drawing.Point(3, 3);
            this.PctBxLogo.Name = "PctBxLogo";
            this.PctBxLogo.Size = new System.Drawing.Size(370, 100);
            this.PctBxLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.PctBxLogo.TabIndex = 2;
            this.PctBxLogo.TabStop = false;
            // 
            // BtnCloseAndUpdate
            // 
            this.BtnCloseAndUpdate.BackColor = Color.FromArgb(210, 205, 203);
            this.tableLayoutPanel1.SetColumnSpan(this.BtnCloseAndUpdate, 2);
            this.BtnCloseAndUpdate.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.BtnCloseAndUpdate.Dock = System.Windows.Forms.DockStyle.Fill;
            this.BtnCloseAndUpdate.FlatAppearance.BorderSize = 0;
            this.BtnCloseAndUpdate.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.BtnCloseAndUpdate.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.BtnCloseAndUpdate.Image = Resources.update_black;
            this.BtnCloseAndUpdate.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.BtnCloseAndUpdate.Location = new System.Drawing.Point(3, 334);
            this.BtnCloseAndUpdate.Name = "BtnCloseAndUpdate";
            this.BtnCloseAndUpdate.Size = new System.Drawing.Size(181, 55);
            this.BtnCloseAndUpdate.TabIndex = 1;
            this.BtnCloseAndUpdate.TabStop = false;
            this.BtnCloseAndUpdate.Text = "&Close All and Update";
            this.BtnCloseAndUpdate.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.BtnCloseAndUpdate.UseVisualStyleBackColor = false;
            this.BtnCloseAndUpdate.Click += new System.EventHandler(this.BtnCloseAndUpdate_Click);
            // 
            // BtnIgnore
            // 
            this.BtnIgnore.BackColor = Color.FromArgb(210, 205, 203);
            this.BtnIgnore.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.BtnIgnore.Dock = System.Windows.Forms.DockStyle.Fill;
            this.BtnIgnore.FlatAppearance.BorderSize = 0;
            this.BtnIgnore.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.BtnIgnore.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.BtnIgnore.Image = Resources.snooze_black;
            this.BtnIgnore.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.BtnIgnore.Location = new System.Drawing.Point(190, 334);
            this.BtnIgnore.Name = "BtnIgnore";
            this.BtnIgnore.Size = new System.Drawing.Size(183, 55);
            this.BtnIgnore.TabIndex = 2;
            this.BtnIgnore.TabStop = false;
            this.BtnIgnore.Text = "&Snooze Update";
            this.BtnIgnore.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.BtnIgnore.UseVisualStyleBackColor = false;
            this.BtnIgnore.Click += new System.EventHandler(this.BtnIgnore_Click);
            // 
            // CmbBxConflictingApps
            // 
            this.tableLayoutPanel1.SetColumnSpan(this.CmbBxConflictingApps, 2);
            this.CmbBxConflictingApps.Dock = System.Windows.Forms.DockStyle.Fill;
            this.CmbBxConflictingApps.DropDownStyle = ComboBoxStyle.DropDownList;
            this.CmbBxConflictingApps.FormattingEnabled = true;
            this.CmbBxConflictingApps.Location = new System.Drawing.Point(153, 310);
            this.CmbBxConflictingApps.Name = "CmbBxConflictingApps";
            this.CmbBxConflictingApps.Size = new System.Drawing.Size(220, 21);
            this.CmbBxConflictingApps.TabIndex = 4;
            // 
            // LblConflictingApps
            // 
            this.LblConflictingApps.AutoSize = true;
            this.LblConflictingApps.Dock = System.Windows.Forms.DockStyle.Fill;
            this.LblConflictingApps.Location = new System.Drawing.Point(3, 307);
            this.LblConflictingApps.Name = "LblConflictingApps";
            this.LblConflictingApps.Size = new System.Drawing.Size(144, 24);
            this.LblConflictingApps.TabIndex = 5;
            this.LblConflictingApps.Text = "All Conflicting Apps: ";
            this.LblConflictingApps.TextAlign = ContentAlignment.MiddleCenter;
            // 
            // TxtBxPolicyDeferCount
            // 
            this.TxtBxPolicyDeferCount.BackColor = Color.FromArgb(210, 205, 203);
            this.TxtBxPolicyDeferCount.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.tableLayoutPanel1.SetColumnSpan(this.TxtBxPolicyDeferCount, 3);
            this.TxtBxPolicyDeferCount.Dock = System.Windows.Forms.DockStyle.Fill;
            this.TxtBxPolicyDeferCount.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.TxtBxPolicyDeferCount.Location = new System.Drawing.Point(14, 240);
            this.TxtBxPolicyDeferCount.Margin = new System.Windows.Forms.Padding(14, 3, 14, 3);
            this.TxtBxPolicyDeferCount.MinimumSize = new System.Drawing.Size(348, 64);
            this.TxtBxPolicyDeferCount.Multiline = true;
            this.TxtBxPolicyDeferCount.Name = "TxtBxPolicyDeferCount";
            this.TxtBxPolicyDeferCount.ReadOnly = true;
            this.TxtBxPolicyDeferCount.Size = new System.Drawing.Size(348, 64);
            this.TxtBxPolicyDeferCount.TabIndex = 6;
            this.TxtBxPolicyDeferCount.TabStop = false;
            this.TxtBxPolicyDeferCount.TextChanged += TxtBxPolicy_TextChanged;
            // 
            // FrmUINotification
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.BackColor = Color.FromArgb(210, 205, 203);
            this.ClientSize = new System.Drawing.Size(376, 390);
            this.ControlBox = false;
            this.Controls.Add(this.tableLayoutPanel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(376, 1000);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(376, 390);
            this.Name = "FrmUINotification";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "Update Notification";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.FrmUINotification_Load);
            this.Shown += new System.EventHandler(this.FrmUINotification_Shown);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.PctBxLogo)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        private TextBox TxtBxHeader;
        private Button BtnCloseAndUpdate;
        private Button BtnIgnore;
        private PictureBox PctBxLogo;
        private TableLayoutPanel tableLayoutPanel1;
        private TextBox TxtBxPolicy;
        private ComboBox CmbBxConflictingApps;
        private Label LblConflictingApps;
        private TextBox TxtBxPolicyDeferCount;
    }
}
