/*
 * Implements a WinForms control that looks like a combo box but opens a CheckDropDownMenu of
 * checkable items, and paints a summary of the current selection in its own face. Item and
 * shortcut calls are forwarded to that menu, which owns the items, and UpdateSelectionState then
 * repaints and raises SelectionChanged when the set of selected indices differs from the last
 * recorded one. Opening the menu adds it to the parent's controls just below this control and
 * records the selection; closing it removes it and compares again. Clicks, Space or Return toggle
 * the menu, while moving, resizing or losing focus closes it.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

#endregion

namespace SoltaTo.CheckComboBox
{
	/// <summary>
	/// DefaultEvent makes the designer wire SelectionChanged when the control is double-clicked.
	/// </summary>
	[DefaultEvent("SelectionChanged")]
	public sealed class CheckComboBox : Control
	{
	    /// <summary>
	    /// Chooses which text GetSelectionState paints: a fixed label for NoSelection and Editing,
	    /// a count (with shortcut names) for Selected.
	    /// </summary>
	    private enum State
	    {
	        NoSelection,
	        Editing,
	        Selected
	    }

        /// <summary>
        /// These handlers take the item itself instead of the usual sender and EventArgs pair.
        /// </summary>
        public delegate void ItemAddedEventHandler(object AddedItem);
        public delegate void ItemRemovedEventHandler(object RemovedItem);
        public delegate void ItemsAddedEventHandler(object AddedItems);
        public delegate void ItemsClearedEventHandler();
        public delegate void SelectionChangedEventHandler();

        /// <summary>
        /// Category places the event under this group name in the designer's property grid.
        /// </summary>
        [Category("Données")]
        public event ItemAddedEventHandler ItemAdded;
        [Category("Données")]
        public event ItemsAddedEventHandler ItemsAdded;
        [Category("Données")]
        public event ItemRemovedEventHandler ItemRemoved;
        [Category("Données")]
        public event ItemsClearedEventHandler ItemsCleared;
        [Category("Comportement")]
        public event SelectionChangedEventHandler SelectionChanged;

        #region Constructor
        /// <summary>
        /// Field initializers have already created dropdownmenu here, so setting Size can raise
        /// OnSizeChanged, which hides the menu and updates the state; HideDropDownMenu tolerates
        /// the still-null Parent at that point.
        /// </summary>
        public CheckComboBox()
	    {
	        this.MinimumSize = new Size(85, 21);
	        Size = new Size(141, 21);
            this.BackColor = backColor;
            this.ForeColor = SystemColors.WindowText;

	        dropdownmenu.Size = new Size(Size.Width, Size.Height);
	        dropdownmenu.MinimalWidth = Size.Width;
	        // Closes the menu when the menu itself reports losing focus, via
	        // dropdownmenu_LostFocus.
	        dropdownmenu.HasLostFocus += dropdownmenu_LostFocus;

	        this.InitializeComponent();

	        ControlState = State.NoSelection;
	    }
        #endregion

        #region properties
        /// <summary>
        /// Browsable(false) keeps these lists out of the property grid; both come straight from the
        /// menu.
        /// </summary>
        [Browsable(false)]
        public List<object> SelectedItems
		{
            get
            {
                return dropdownmenu.SelectedObjects;
            }
		}
        [Browsable(false)]
        public List<object> Items
        {
            get
            {
                return dropdownmenu.Items;
            }
        }
	    private bool DropDown { get; set; }
        private State ControlState { get; set; }
        /// <summary>
        /// The setter ignores the given value, so the minimum is always 85 by 21.
        /// </summary>
        public override Size MinimumSize
        {
            get
            {
                return base.MinimumSize;
            }
            set
            {
                base.MinimumSize = new Size(85, 21);
            }
        }
        #endregion

        #region events
        /// <summary>
        /// Paints the background with backBrush, a sunken bevel with darker top and left edges, the
        /// state text in gray at (2,2), then the drop-down button over the right end.
        /// </summary>
        protected override void OnPaint(PaintEventArgs pe)
        {
            base.OnPaint(pe);
            pe.Graphics.FillRectangle(backBrush, 0, 0, Size.Width, Size.Height);
            pe.Graphics.DrawRectangle(SystemPens.Control, 0, 0, Size.Width, Size.Height);
            pe.Graphics.DrawLine(SystemPens.ControlDarkDark, 0, 0, Size.Width, 0);
            pe.Graphics.DrawLine(SystemPens.ControlDark, 0, 0, 0, Size.Height);
            pe.Graphics.DrawLine(SystemPens.ControlLight, 0, Size.Height-1, Size.Width, Size.Height-1);

            pe.Graphics.DrawString(GetSelectionState(), stateFont, Brushes.Gray, 2, 2);
            DrawDropDownButton(pe);
        }

        protected override void OnMouseHover(EventArgs e)
        {
            base.OnMouseHover(e);
        }
        #endregion

        private IContainer components;
	    /// <summary>
	    /// Italic 8.25 pt font in the caption font's family, used only for the state text.
	    /// </summary>
	    private Font stateFont = new Font(SystemFonts.CaptionFont.FontFamily, 8.25f, FontStyle.Italic);
        /// <summary>
        /// Indices of selected items: _preSelect is the last recorded selection, _postSelect the
        /// one just read; UpdateSelectionState compares them.
        /// </summary>
        private List<int> _preSelect = new List<int>();
        private List<int> _postSelect = new List<int>();

        // Properties of the dropdown button
        private int triangleSize = 8;
        /// <summary>
        /// Recomputed on every paint by DrawDropDownButton from the control's size, so the starting
        /// values only matter before the first paint.
        /// </summary>
        private int leftMargin = 5, rightMargin = 5, topMargin = 5;

        private CheckDropDownMenu dropdownmenu = new CheckDropDownMenu();
        private ToolTip toolTip = new ToolTip();

        private Color backColor = Color.AliceBlue;
        private Brush backBrush = Brushes.AliceBlue;
        private Brush buttonBrush = Brushes.LightSteelBlue;

        /// <summary>
        /// ItemAdded is raised only when the menu's AddItem returns true and a handler is attached.
        /// </summary>
        public void AddItem(object itemToAdd)
        {
            if (dropdownmenu.AddItem(itemToAdd) && ItemAdded != null)
            {
                this.ItemAdded(itemToAdd);
            }
        }
        /// <summary>
        /// The state is refreshed whenever state is true, even if the add returned false, so a
        /// change in checked items is reported.
        /// </summary>
        public void AddItem(object itemToAdd, bool state)
        {
            if (dropdownmenu.AddItem(itemToAdd, state) && ItemAdded != null)
            {
                ItemAdded(itemToAdd);
            }
            if (state == true)
            {
                UpdateSelectionState();
            }
        }

        /// <summary>
        /// Unlike the single-item overloads, this never calls UpdateSelectionState, so items added
        /// checked are reported at the next update.
        /// </summary>
        public void AddRange(object[] itemsToAdd)
        {
            if (dropdownmenu.AddItems(itemsToAdd) && ItemsAdded != null)
            {
                ItemsAdded(itemsToAdd);
            }
        }
        public void RemoveItem(object itemToRemove)
        {
            if (dropdownmenu.RemoveItem(itemToRemove))
            {
                this.UpdateSelectionState();
                if (ItemRemoved != null)
                {
                    ItemRemoved(itemToRemove);
                }
            }
        }

        /// <summary>
        /// The item is read before removal because afterwards the index no longer points to it; for
        /// an out-of-range index removedItem stays null.
        /// </summary>
        public void RemoveItem(int index)
        {
            object removedItem = null;
            List<object> _list = dropdownmenu.Items;
            if (index >= 0 && _list.Count > 0 && index < _list.Count)
            {
                removedItem = dropdownmenu.Items[index];
            }
            if (dropdownmenu.RemoveItem(index))
            {
                this.UpdateSelectionState();
                if (ItemRemoved != null)
                {
                    ItemRemoved(removedItem);
                }
            }
        }

        /// <summary>
        /// Throws ItemNotFoundException, named by the item's ToString, when the item is not in
        /// Items.
        /// </summary>
        public bool GetItemState(object item)
        {
            if (Items.Contains(item))
            {
                return dropdownmenu.GetItemState(item);
            }
            else
            {
                throw new ItemNotFoundException(item.ToString());
            }
        }

        /// <summary>
        /// Valid indices run from 0 to Items.Count - 1; anything else throws with a message naming
        /// the index.
        /// </summary>
        public bool GetItemState(int index)
        {
            if (index >= 0 && Items.Count > 0 && Items.Count > index)
            {
                return dropdownmenu.GetItemState(index);
            }
            else
            {
                throw new ItemNotFoundException("Item N°" + index.ToString());
            }
        }
        /// <summary>
        /// Hiding the menu also runs UpdateSelectionState, so SelectionChanged fires before
        /// ItemsCleared if checked items were cleared.
        /// </summary>
        public void ClearItems()
        {
            dropdownmenu.ClearItems();
            this.HideDropDownMenu();
            if (ItemsCleared != null)
            {
                ItemsCleared();
            }
        }
        public void SelectItem(object objectToSelect, bool state)
        {
            dropdownmenu.SelectItem(objectToSelect, state);
            this.UpdateSelectionState();
        }
        public void SelectItem(int index, bool state)
        {
            dropdownmenu.SelectItem(index, state);
            this.UpdateSelectionState();
        }
        public void AddShortcut(string shortcutName, List<object> items)
        {
            dropdownmenu.AddShortcut(shortcutName, items);
        }
        public void SelectShortcut(string shortcutName, bool state)
        {
            dropdownmenu.SelectShortcut(shortcutName, state);
            this.UpdateSelectionState();
        }
        /// <summary>
        /// Only repaints, without UpdateSelectionState, so SelectionChanged is not raised here.
        /// </summary>
        public void RemoveShortcut(string shortcutName)
        {
            dropdownmenu.RemoveShortcut(shortcutName);
            this.Refresh();
        }

        // Drawing functions
        private void DrawDropDownButton(PaintEventArgs pe)
        {
            // Example for the default 141 by 21 size: topMargin = (21 - 8) / 2 = 6 with integer
            // division and leftMargin = 141 - 5 - 8 = 128, so the triangle's left edge is 13
            // pixels from the right; both are clamped to at least 5.
            topMargin = (Size.Height - triangleSize) / 2;
            if (topMargin <= 5)
            {
                topMargin = 5;
            }
            leftMargin = Size.Width - rightMargin - triangleSize;
            if (leftMargin <= 5)
            {
                leftMargin = 5;
            }

            // With the numbers above the gradient area starts at x = 124 and is 141 wide, so the
            // control's edge clips it; the outline drawn next is 8 + 2 * 4 = 16 wide from the same
            // x.
            Rectangle r = new Rectangle(leftMargin - rightMargin + 1, 1, triangleSize + rightMargin + leftMargin, Size.Height);

            LinearGradientBrush linearGradientBrush;
            // The gradient runs top to bottom and reverses while the menu is open, so the button
            // looks pressed.
            if (DropDown)
            {
                linearGradientBrush = new LinearGradientBrush(r, Color.White, Color.LightSteelBlue, LinearGradientMode.Vertical);
            }
            else
            {
                linearGradientBrush =
                    new LinearGradientBrush(r, Color.LightSteelBlue, Color.White, LinearGradientMode.Vertical);
            }

            pe.Graphics.FillRectangle(linearGradientBrush, r);
            pe.Graphics.DrawRectangle(SystemPens.ControlDark, leftMargin - rightMargin + 1, 0, triangleSize + 2 * (rightMargin - 1), Size.Height - 1);


            // Open menu draws an upward triangle, closed a downward one, both filled in ForeColor;
            // closed with the example numbers: (128,6), (136,6), (132,14).
            if (DropDown)
            {
                // Paddle Up
                Point[] p = 
                {
                    new Point(leftMargin, topMargin + triangleSize),
                    new Point(leftMargin + triangleSize, topMargin + triangleSize),
                    new Point(leftMargin + triangleSize / 2, topMargin)
                };

                using (Brush b = new SolidBrush(ForeColor)) pe.Graphics.FillPolygon(b, p);
            }
            else
            {
                // Paddle Down
                Point[] p = 
                {
                    new Point(leftMargin, topMargin),
                    new Point(leftMargin + triangleSize, topMargin),
                    new Point(leftMargin + triangleSize / 2, topMargin + triangleSize)
                };

                using (Brush b = new SolidBrush(ForeColor)) pe.Graphics.FillPolygon(b, p);
            }
        }

        /// <summary>
        /// Requires a Parent, since the menu is placed in the parent's coordinates at the control's
        /// lower-left corner and added as a sibling; BringToFront draws it above the other sibling
        /// controls.
        /// </summary>
        private void ShowDropDownMenu()
        {
            this.AdjustMaximalSize();
            dropdownmenu.Location = new Point(Location.X, Location.Y + Size.Height + 1);

            if (!Parent.Controls.Contains(dropdownmenu))
            {
                Parent.Controls.Add(dropdownmenu);
            }
            dropdownmenu.Show();
            dropdownmenu.Select();
            dropdownmenu.Focus();
            dropdownmenu.BringToFront();

            // DropDown is set only after the menu has taken focus, so the OnLostFocus raised by
            // that focus change finds it false and does not close the menu just opened.
            DropDown = true;

            ControlState = State.Editing;
            this.Refresh();
            
            // Taken after the refresh, so later comparisons in UpdateSelectionState measure
            // changes made while the menu was open.
            _preSelect = dropdownmenu.SelectedIndex;
        }

        /// <summary>
        /// The menu is removed from the parent so it stops taking space or input there; the null
        /// check lets this run before the control has a parent.
        /// </summary>
        private void HideDropDownMenu()
        {
            DropDown = false;

            dropdownmenu.Hide();
            if (Parent != null && Parent.Controls.Contains(dropdownmenu))
            {
                Parent.Controls.Remove(dropdownmenu);
            }

            UpdateSelectionState();
        }

        private void UpdateSelectionState()
        {
            if(dropdownmenu.SelectedObjects.Count == 0)
            {
                ControlState = State.NoSelection;
            }
            else
            {
                ControlState = State.Selected;
            }
            this.Refresh();

            // _preSelect is taken when the menu opens and after each reported change, so this
            // reports a change against the last known selection, or against the initial empty
            // list if nothing was recorded yet.
            _postSelect = dropdownmenu.SelectedIndex;
            if (!this.SameSelection(_preSelect, _postSelect))
            {
                _preSelect = _postSelect;
                if (SelectionChanged != null)
                {
                    SelectionChanged();
                }
            }
        }
        /// <summary>
        /// Compares as sets regardless of order, e.g. [2, 5] and [5, 2] match while [2, 5] and [2,
        /// 6] do not; the parameters shadow the fields of the same names.
        /// </summary>
        private bool SameSelection(List<int> _preSelect, List<int> _postSelect)
        {
            if (_preSelect.Count == 0 && _postSelect.Count == 0)
            {
                return true;
            }
            if (_preSelect.Count != _postSelect.Count)
            {
                return false;
            }
            foreach (var v in _preSelect)
            {
                if (!_postSelect.Contains(v))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Limits the menu to the parent's remaining space below and to the right, less scroll bar,
        /// caption and a 10 pixel margin; e.g. parent height 400, Y 50, height 21, scroll bar 17
        /// and caption 23 give 400 - 111 - 10 = 279.
        /// </summary>
        private void AdjustMaximalSize()
        {
            Control parent = Parent;
            int verticalSpace = parent.Height - (Location.Y + Size.Height + SystemInformation.HorizontalScrollBarHeight + SystemInformation.CaptionHeight);
            dropdownmenu.MaximalHeight = verticalSpace - 10;

            int horizonalSpace = parent.Width - (Location.X + SystemInformation.VerticalScrollBarWidth);
            dropdownmenu.MaximalWidth = horizonalSpace - 10;
            dropdownmenu.Refresh();
        }

        private string GetSelectionState()
        {
            string result = string.Empty;
            switch (ControlState)
            {
                case State.NoSelection:
                    result = "No Selection";
                    break;
                case State.Editing:
                    result = "Editing";
                    break;
                case State.Selected:
                    // Without selected shortcuts the text is just the count, such as 3 Selected.
                    if (dropdownmenu.SelectedShortcuts.Count == 0)
                    {
                        result = dropdownmenu.SelectedObjects.Count + " Selected";
                    }
                    else
                    {
                        string desc = string.Empty;
                        List<object> shortcutsItems = new List<object>();
                        string sep = ", ";
                        // Collects each shortcut's name and the distinct check boxes its items
                        // cover, so an item shared by two shortcuts is counted once.
                        foreach (CheckDropDownMenu.Shortcut shortcut in dropdownmenu.SelectedShortcuts)
                        {
                            desc += shortcut.Name + sep;
                            foreach (CheckDropDownMenu.InternalData internalData in shortcut.Items)
                            {
                                if (!shortcutsItems.Contains(internalData.ChkBox))
                                {
                                    shortcutsItems.Add(internalData.ChkBox);
                                }
                            }
                        }
                        // Drops the trailing separator: names A and B build "A, B, " and become
                        // "A, B".
                        desc = desc.Substring(0, desc.LastIndexOf(sep));

                        // Names are shown only when the shortcuts' check boxes number the same as
                        // the selected objects, e.g. 3 covered and 3 selected gives 3 Selected (A,
                        // B); a fourth item checked by hand gives 4 Selected.
                        if (shortcutsItems.Count != dropdownmenu.SelectedObjects.Count)
                        {
                            result = dropdownmenu.SelectedObjects.Count + " Selected";
                        }
                        else
                        {
                            result = dropdownmenu.SelectedObjects.Count + " Selected (" + desc + ")";
                        }
                    }
                    break;
            }
            return result;
        }

        /// <summary>
        /// Only a left-button click toggles the menu; the event arguments are cast to
        /// MouseEventArgs to read the button.
        /// </summary>
        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            if (e != null)
            {
                MouseEventArgs eMouse = (MouseEventArgs)e;
                if (eMouse != null && eMouse.Button == MouseButtons.Left)
                {
                    if (DropDown)
                    {
                        this.HideDropDownMenu();
                    }
                    else
                    {
                        ShowDropDownMenu();
                    }
                }
            }
        }

        /// <summary>
        /// Closes the menu first, then keeps its width at least the control's width; an empty menu
        /// simply matches the control's size.
        /// </summary>
        protected override void OnSizeChanged(EventArgs e)
        {
            this.HideDropDownMenu();
            base.OnSizeChanged(e);
            dropdownmenu.MinimalWidth = Size.Width;

            if(dropdownmenu.Items.Count == 0)
            {
                dropdownmenu.Size = new Size(Size.Width, Size.Height);
            }
            else
            {
                if(dropdownmenu.Size.Width < Size.Width)
                {
                    dropdownmenu.Size = new Size(Size.Width, dropdownmenu.Size.Height);
                }
                else
                {
                    // MinimalWidth was just set to the control's width, so this is the wider of
                    // the content's RequireWidth and the control.
                    dropdownmenu.Size = new Size(Math.Max(dropdownmenu.RequireWidth, dropdownmenu.MinimalWidth), dropdownmenu.Size.Height);
                }
            }
            this.Refresh();
        }
        /// <summary>
        /// Recomputes the menu's size limits for the new parent; skipped while disposing or when
        /// the control has been removed from a parent.
        /// </summary>
        protected override void OnParentChanged(EventArgs e)
        {
            if (!Disposing && Parent != null)
            {
                this.AdjustMaximalSize();
            }
        }
        /// <summary>
        /// The open menu was placed for the old location, so it is closed rather than left behind.
        /// </summary>
        protected override void OnMove(EventArgs e)
        {
            if (DropDown)
            {
                this.HideDropDownMenu();
            }
            base.OnMove(e);
        }
        protected override void OnLostFocus(EventArgs e)
        {
            base.OnLostFocus(e);
            if (DropDown)
            {
                this.HideDropDownMenu();
            }
        }
        /// <summary>
        /// Space or Return toggles the menu, mirroring the left-click behaviour in OnClick.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (DropDown == false)
            {
                if (e.KeyCode == Keys.Space || e.KeyCode == Keys.Return)
                {
                    ShowDropDownMenu();
                }
            }
            else
            {
                if (e.KeyCode == Keys.Space || e.KeyCode == Keys.Return)
                {
                    HideDropDownMenu();
                }
            }
        }
        /// <summary>
        /// Handles the menu's HasLostFocus event; the DropDown check avoids a second hide once the
        /// menu is already closed.
        /// </summary>
        private void dropdownmenu_LostFocus()
        {
            if (DropDown)
            {
                this.HideDropDownMenu();
            }
        }

        /// <summary>
        /// The components container made by InitializeComponent is disposed together with the
        /// control.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }
    }
}
