/*
 * A WinForms user control that keeps a list of tenants in step with a sorted drop-down and raises
 * events for options, add, remove and import requests rather than acting on them itself. Its
 * public methods change the list and the selection while _internalSelectionChange is set. As a
 * result, the combo box's SelectedIndexChanged handler raises SelectedTenantChanged only for
 * selection changes made outside those methods. Setting Mode or SelectedTenant calls UpdateUI,
 * which lays out and shows or hides the multi-tenant buttons and recolours the options button.
 */
using SoltaTo.Properties;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace SoltaTo.Intune
{
	public class TenantManager : UserControl
	{
		public delegate void ShowTenantOptionsHandler(object sender, Tenant tenant);

		public delegate void AddTenantRequestedHandler(object sender);

		public delegate void ImportTenantRequestedHandler(object sender);

		public delegate void RemoveTenantRequestedHandler(object sender, Tenant tenant);

		public delegate void SelectedTenantChangedHandler(object sender, Tenant oldTenant, Tenant newTenant);

		public event AddTenantRequestedHandler AddTenantRequested;

		public event ImportTenantRequestedHandler ImportTenantRequested;

		public event RemoveTenantRequestedHandler RemoveTenantRequested;

		public event ShowTenantOptionsHandler ShowTenantOptionsRequested;

		public event SelectedTenantChangedHandler SelectedTenantChanged;

		/// <summary>
		/// Backing list that the combo box items mirror; GetTenants returns this same list, so
		/// changes made through it do not reach the combo box.
		/// </summary>
		private readonly List<Tenant> _intuneTenants = new List<Tenant>();

		/// <summary>
		/// Set around programmatic combo box changes so that the SelectedIndexChanged handler skips
		/// raising SelectedTenantChanged.
		/// </summary>
		private bool _internalSelectionChange;
		private WorkingMode _mode;
		private Tenant _selectedTenant;

		/// <summary>
		/// Options button colour used when the selected tenant's authentication or publishing
		/// settings are not properly configured.
		/// </summary>
		private readonly Color _highlightingColor = Color.LightYellow;
		private readonly Color _buttonNormalColor = Color.Transparent;

		private System.ComponentModel.IContainer components;
		internal ComboBox CmbBxTenantList;
		internal Button BtnShowIntuneOptions;
		internal Button BtnAddTenant;
		internal Button BtnRemoveTenant;
		private TableLayoutPanel tableLayoutPanel1;
		internal Button BtnImportTenants;
		private ToolTip toolTip1;

		public TenantManager()
		{
			InitializeComponent();
			toolTip1.SetToolTip(BtnShowIntuneOptions, Resources.TenantManager_Options);
			toolTip1.SetToolTip(BtnAddTenant, Resources.TenantManager_AddNewTenant);
			toolTip1.SetToolTip(BtnRemoveTenant, Resources.TenantManager_DeleteTenant);
			toolTip1.SetToolTip(BtnImportTenants, Resources.TenantManager_ImportFromFile);
		}

		public WorkingMode Mode
		{
			get => _mode;
			set
			{
				_mode = value;
				UpdateUI();
			}
		}

		public Tenant SelectedTenant
		{
			get => _selectedTenant;
			// Private setter, so only this class changes the selection; every assignment refreshes
			// the buttons.
			private set
			{
				_selectedTenant = value;
				UpdateUI();
			}
		}

		public void AddTenant(Tenant tenant)
		{
			if (tenant == null) 
			{
				throw new ArgumentNullException(nameof(tenant));
			}

			try
			{
				_internalSelectionChange = true;
				_intuneTenants.Add(tenant);
				// The combo box is sorted, so the new item appears in display order rather than at
				// the end; the selection is left unchanged.
				CmbBxTenantList.Items.Add(tenant);
			}
			finally
			{
				_internalSelectionChange = false;
			}
		}

		public void AddRange(IEnumerable<Tenant> tenants)
		{
			if (tenants == null)
			{
				throw new ArgumentNullException(nameof(tenants));
			}

			// The flag is cleared in finally even if enumeration throws, and tenants added before
			// the throw stay added.
			try
			{
				_internalSelectionChange = true;
				foreach (var tenant in tenants)
				{
					_intuneTenants.Add(tenant);
					CmbBxTenantList.Items.Add(tenant);
				}
			}
			finally
			{
				_internalSelectionChange = false;
			}
		}

		public Tenant GetTenantById(Guid tenantId)
		{
			// Returns null when no tenant has the id; if ids repeat, the first match wins.
			return _intuneTenants.FirstOrDefault(t  => t.Id == tenantId);
		}

		public List<Tenant> GetTenants() => _intuneTenants;

		public void ShowTenantOptions()
		{
			if (SelectedTenant != null)
			{
				// Goes through the button's click so that the same ShowTenantOptionsRequested path
				// runs as for a user click.
				BtnShowIntuneOptions.PerformClick();
			}
		}

		public void RefreshDisplayName()
		{
			try
			{
				_internalSelectionChange = true;
				if (SelectedTenant != null)
				{
					// Removing and re-adding the item makes the sorted combo box place it again by
					// its current display text; the selection is then restored.
					CmbBxTenantList.Items.Remove(SelectedTenant);
					CmbBxTenantList.Items.Add(SelectedTenant);
					CmbBxTenantList.SelectedItem = SelectedTenant;
					UpdateUI();
				}
			}
			finally
			{
				_internalSelectionChange = false;
			}
		}

		public void ClearTenants()
		{
			if (!_intuneTenants.Any())
			{
				return;
			}

			// Iterates over a copy because RemoveTenant changes _intuneTenants during the loop.
			var lst = _intuneTenants.ToList();
			foreach (var tenant in lst)
			{
				RemoveTenant(tenant);
			}
		}

		public void RemoveTenant()
		{
			// Throws ArgumentNullException when nothing is selected.
			RemoveTenant(SelectedTenant);
		}

		public void RemoveTenant(Tenant tenant)
		{
			if (tenant == null)
			{
				throw new ArgumentNullException(nameof(tenant));
			}

			if (!_intuneTenants.Contains(tenant) || !CmbBxTenantList.Items.Contains(tenant))
			{
				throw new ArgumentOutOfRangeException(nameof(tenant));
			}

			try
			{
				_internalSelectionChange = true;
				// The index is read before removal so the same position can be reselected. For
				// example, with three items and index 2 selected, two items remain after removal,
				// so index 1, the last one, is chosen.
				var idx = CmbBxTenantList.SelectedIndex;
				_intuneTenants.Remove(tenant);
				CmbBxTenantList.Items.Remove(tenant);
				if (CmbBxTenantList.Items.Count > 0)
				{
					if (idx < CmbBxTenantList.Items.Count)
					{
						CmbBxTenantList.SelectedIndex = idx;
					}
					else
					{
						CmbBxTenantList.SelectedIndex = CmbBxTenantList.Items.Count - 1;
					}
				}
				else
				{
					CmbBxTenantList.SelectedIndex = -1;
				}
			}
			finally
			{
				_internalSelectionChange = false;
				// Runs after the flag clears and takes whatever the combo box now shows, which is
				// null when it is empty; no SelectedTenantChanged event is raised.
				SelectedTenant = (Tenant) CmbBxTenantList.SelectedItem;
			}
		}

		public void SelectTenant(Tenant tenant)
		{
			if (tenant == null)
			{
				throw new ArgumentNullException(nameof(tenant));
			}

			if (CmbBxTenantList.Items.Contains(tenant) == false)
			{
				throw new ArgumentOutOfRangeException(nameof(tenant));
			}

			try
			{
				// Both the combo box and the property are set under the flag, so programmatic
				// selection raises no SelectedTenantChanged event.
				_internalSelectionChange = true;
				CmbBxTenantList.SelectedItem = tenant;
				SelectedTenant = tenant;
			}
			finally
			{
				_internalSelectionChange = false;
			}
		}

		public void SelectTenantById(Guid tenantId)
		{
			// Unknown ids are ignored without error.
			var tenant = GetTenantById(tenantId);
			if (tenant != null)
			{
				SelectTenant(tenant);
			}
		}

		private void UpdateUI()
		{
			if (Mode == WorkingMode.MultiTenant)
			{
				// Multi-tenant layout: combo box in the 100% column 0 and options in column 1.
				tableLayoutPanel1.SetColumn(BtnShowIntuneOptions, 1);
				tableLayoutPanel1.SetColumn(CmbBxTenantList, 0);
				tableLayoutPanel1.Refresh();

				BtnAddTenant.Visible = true;
				BtnRemoveTenant.Visible = true;
				// Remove stays disabled while only one tenant is listed.
				BtnRemoveTenant.Enabled = CmbBxTenantList.Items.Count > 1;
				BtnImportTenants.Visible = true;
				CmbBxTenantList.Visible = true;
			}
			else
			{
				// Single-tenant layout hides the list and the add, remove and import buttons, and
				// moves the options button into the stretching column 0.
				BtnAddTenant.Visible = false;
				BtnRemoveTenant.Visible = false;
				BtnImportTenants.Visible = false;
				CmbBxTenantList.Visible = false;

				tableLayoutPanel1.SetColumn(BtnShowIntuneOptions, 0);
				tableLayoutPanel1.SetColumn(CmbBxTenantList, 1);
				tableLayoutPanel1.Refresh();
			}

			if (SelectedTenant != null)
			{
				BtnShowIntuneOptions.Enabled = true;
				// Light yellow unless both settings report proper configuration.
				BtnShowIntuneOptions.BackColor = (SelectedTenant.AuthenticationSettings.IsProperlyConfigured() &&
												  SelectedTenant.PublishingSettings.IsProperlyConfigured())
					? _buttonNormalColor
					: _highlightingColor;
			}
			else
			{
				BtnShowIntuneOptions.Enabled = false;
				BtnShowIntuneOptions.BackColor = _buttonNormalColor;
			}
		}

		private void CmbBxTenantList_SelectedIndexChanged(object sender, EventArgs e)
		{
			if (_internalSelectionChange == false)
			{
				// The old tenant is captured before the setter runs, so the event carries both the
				// old and the new tenant.
				var oldSelectedTenant = SelectedTenant;
				SelectedTenant = (Tenant) CmbBxTenantList.SelectedItem;
				SelectedTenantChanged?.Invoke(this, oldSelectedTenant, SelectedTenant);
			}
		}

		private void BtnShowIntuneOptions_Click(object sender, EventArgs e)
		{
			ShowTenantOptionsRequested?.Invoke(this, SelectedTenant);
		}

		private void BtnAddTenant_Click(object sender, EventArgs e)
		{
			AddTenantRequested?.Invoke(this);
		}

		private void BtnRemoveTenant_Click(object sender, EventArgs e)
		{
			RemoveTenantRequested?.Invoke(this, SelectedTenant);
		}

		private void BtnImportTenants_Click(object sender, EventArgs e)
		{
			ImportTenantRequested?.Invoke(this);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
			CmbBxTenantList = new ComboBox();
			BtnShowIntuneOptions = new Button();
			BtnAddTenant = new Button();
			tableLayoutPanel1 = new TableLayoutPanel();
			BtnImportTenants = new Button();
			BtnRemoveTenant = new Button();
			toolTip1 = new ToolTip(components);
			tableLayoutPanel1.SuspendLayout();
			SuspendLayout();
			// 
			// CmbBxTenantList
			// 
			CmbBxTenantList.AccessibleName = "Tenant Selection";
			CmbBxTenantList.Dock = DockStyle.Fill;
			CmbBxTenantList.DropDownStyle = ComboBoxStyle.DropDownList;
			CmbBxTenantList.FormattingEnabled = true;
			CmbBxTenantList.Location = new Point(1, 3);
			CmbBxTenantList.Margin = new Padding(1, 3, 1, 1);
			CmbBxTenantList.Name = "CmbBxTenantList";
			CmbBxTenantList.Size = new Size(142, 21);
			CmbBxTenantList.Sorted = true;
			CmbBxTenantList.TabIndex = 0;
			CmbBxTenantList.SelectedIndexChanged += CmbBxTenantList_SelectedIndexChanged;
			// 
			// BtnShowIntuneOptions
			// 
			BtnShowIntuneOptions.AccessibleName = "Intune Tenant Options";
			BtnShowIntuneOptions.Location = new Point(145, 1);
			BtnShowIntuneOptions.Margin = new Padding(1);
			BtnShowIntuneOptions.Name = "BtnShowIntuneOptions";
			BtnShowIntuneOptions.Size = new Size(68, 25);
			BtnShowIntuneOptions.TabIndex = 1;
			BtnShowIntuneOptions.Text = "O&ptions…";
			BtnShowIntuneOptions.UseVisualStyleBackColor = true;
			BtnShowIntuneOptions.Click += BtnShowIntuneOptions_Click;
			// 
			// BtnAddTenant
			// 
			BtnAddTenant.AccessibleName = "Add a tenant";
			BtnAddTenant.BackgroundImageLayout = ImageLayout.Zoom;
			BtnAddTenant.Dock = DockStyle.Fill;
			BtnAddTenant.Location = new Point(215, 1);
			BtnAddTenant.Margin = new Padding(1);
			BtnAddTenant.Name = "BtnAddTenant";
			BtnAddTenant.Size = new Size(27, 25);
			BtnAddTenant.TabIndex = 2;
			BtnAddTenant.Text = "➕";
			BtnAddTenant.UseVisualStyleBackColor = true;
			BtnAddTenant.Click += BtnAddTenant_Click;
			// 
			// tableLayoutPanel1
			// 
			tableLayoutPanel1.ColumnCount = 5;
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 70F));
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 29F));
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 29F));
			tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 29F));
			tableLayoutPanel1.Controls.Add(BtnImportTenants, 4, 0);
			tableLayoutPanel1.Controls.Add(CmbBxTenantList, 0, 0);
			tableLayoutPanel1.Controls.Add(BtnRemoveTenant, 3, 0);
			tableLayoutPanel1.Controls.Add(BtnAddTenant, 2, 0);
			tableLayoutPanel1.Controls.Add(BtnShowIntuneOptions, 1, 0);
			tableLayoutPanel1.Dock = DockStyle.Fill;
			tableLayoutPanel1.Location = new Point(0, 0);
			tableLayoutPanel1.Name = "tableLayoutPanel1";
			tableLayoutPanel1.RowCount = 1;
			tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
			tableLayoutPanel1.Size = new Size(301, 27);
			tableLayoutPanel1.TabIndex = 4;
			// 
			// BtnImportTenants
			// 
			BtnImportTenants.AccessibleName = "Import Tenants";
			BtnImportTenants.BackgroundImage = Resources.Import_file;
			BtnImportTenants.BackgroundImageLayout = ImageLayout.Zoom;
			BtnImportTenants.Dock = DockStyle.Fill;
			BtnImportTenants.Location = new Point(273, 1);
			BtnImportTenants.Margin = new Padding(1);
			BtnImportTenants.Name = "BtnImportTenants";
			BtnImportTenants.Size = new Size(27, 25);
			BtnImportTenants.TabIndex = 4;
			BtnImportTenants.UseVisualStyleBackColor = true;
			BtnImportTenants.Click += BtnImportTenants_Click;
			// 
			// BtnRemoveTenant
			// 
			BtnRemoveTenant.AccessibleName = "Delete Selected Tenant";
			BtnRemoveTenant.BackgroundImage = Resources.Remove;
			BtnRemoveTenant.BackgroundImageLayout = ImageLayout.Zoom;
			BtnRemoveTenant.Dock = DockStyle.Fill;
			BtnRemoveTenant.Location = new Point(244, 1);
			BtnRemoveTenant.Margin = new Padding(1);
			BtnRemoveTenant.Name = "BtnRemoveTenant";
			BtnRemoveTenant.Size = new Size(27, 25);
			BtnRemoveTenant.TabIndex = 3;
			BtnRemoveTenant.UseVisualStyleBackColor = true;
			BtnRemoveTenant.Click += BtnRemoveTenant_Click;
			// 
			// TenantManager
			// 
			AutoScaleDimensions = new SizeF(6F, 13F);
			AutoScaleMode = AutoScaleMode.Font;
			Controls.Add(tableLayoutPanel1);
			Name = "TenantManager";
			Size = new Size(301, 27);
			tableLayoutPanel1.ResumeLayout(false);
			ResumeLayout(false);
		}

		/// <summary>
		/// _mode starts as MultiTenant, the first member.
		/// </summary>
		public enum WorkingMode
		{
			MultiTenant,
			SingleTenant
		}
	}
}
