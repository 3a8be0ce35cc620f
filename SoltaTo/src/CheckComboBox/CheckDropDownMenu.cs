/*
 * Implements the drop-down list of a checkable combo box: a panel of check boxes, each bound to a
 * caller object, with optional shortcut boxes above a separator that tick or untick a named group
 * of items at once. Every add, remove or shortcut change ends in PrepareDrawing, which rebuilds
 * the child controls and sizes the menu within MinimalWidth, MaximalWidth and MaximalHeight. Item
 * and shortcut records are structs that share the same CheckBox instances, so a box's Checked
 * state is the only record of selection. The two change handlers share the _internalCheck flag so
 * that their cascading Checked writes do not re-enter each other.
 */
using SoltaTo.CheckComboBox;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;


namespace SoltaTo.CheckComboBox
{
    internal sealed class CheckDropDownMenu : UserControl
    {
        /// <summary>
        /// One record per item in display order; each record's Index must equal its position, which
        /// ReIndexItems restores after removals.
        /// </summary>
        private List<InternalData> _items = new List<InternalData>();
        private List<object> _SelectedItems = new List<object>();
        /// <summary>
        /// Shortcut records; each holds copies of its member item records, and those copies share
        /// the items' CheckBox objects.
        /// </summary>
        private List<Shortcut> _shortcuts = new List<Shortcut>();
        /// <summary>
        /// Holds all boxes and is sized to the full content; it sits inside the auto-scrolling
        /// panel, so content larger than the menu produces scroll bars.
        /// </summary>
        private UserControl _innerControl = new UserControl();
        private Panel _panel = new Panel();

        /// <summary>
        /// Pixel spacing around the content and between rows, read by PrepareDrawing.
        /// </summary>
        private int leftMargin = 5;
        private int rightMargin = 5;
        private int topMargin = 5;
        private int bottomMargin = 5;
        private int interLine = 2;

        private int _maximalHeight = 10;
        private int _maximalWidth = 10;
        private Color _selectedColor = Color.AliceBlue;
        private Color _backColor = Color.LightSteelBlue;

        /// <summary>
        /// Set while a change handler is pushing Checked values to other boxes, so the
        /// CheckedChanged events those writes raise return at once.
        /// </summary>
        private bool _internalCheck = false;

        //Constructeur
        internal CheckDropDownMenu()
        {
            _panel.Controls.Add(_innerControl);
            this.Controls.Add(_panel);
            _panel.AutoScroll = true;
            _panel.Dock = DockStyle.Fill;
            this.BackColor = _backColor;
        }
        // Events
        internal delegate void LostFocusEventHandler();
        internal event LostFocusEventHandler HasLostFocus;

        // Properties
        internal List<object> Items
        {
            // Returns a new list of the bound objects in display order; changing that list does
            // not change the menu.
            get
            {
                List<object> returnedObjs = new List<object>();
                foreach (InternalData itemData in _items)
                {
                    returnedObjs.Add(itemData.Obj);
                }
                return returnedObjs;
            }
        }

        /// <summary>
        /// Lower bound for the menu width in PrepareDrawing; set it before MaximalWidth, whose
        /// setter clamps against its current value.
        /// </summary>
        internal int MinimalWidth { get; set; } 

        internal int MaximalHeight
        {
            get
            {
                return _maximalHeight;
            }
            set
            {
                // Values below 10 are raised to 10.
                if (value >= 10)
                {
                    _maximalHeight = value;
                }
                else
                {
                    _maximalHeight = 10;
                }
            }
        }

        internal int MaximalWidth
        {
            get
            {
                return _maximalWidth;
            }
            set
            {
                // Must exceed MinimalWidth: with MinimalWidth 100, setting 80 stores 101.
                if (value > MinimalWidth)
                {
                    _maximalWidth = value;
                }
                else
                {
                    _maximalWidth = MinimalWidth + 1;
                }
            }
        }

        /// <summary>
        /// Width the content needs (left margin, widest box, right margin), overwritten on every
        /// PrepareDrawing.
        /// </summary>
        internal int RequireWidth { get; set; }

        /// <summary>
        /// Reads the check boxes directly, so the result is the current ticks in item order.
        /// </summary>
        internal List<object> SelectedObjects
        {
            get
            {
                List<object> returnedObj = new List<object>();
                foreach (InternalData itemData in _items)
                {
                    if (itemData.ChkBox.Checked)
                    {
                        returnedObj.Add(itemData.Obj);
                    }
                }
                return returnedObj;
            }
        }

        internal List<int> SelectedIndex
        {
            get
            {
                List<int> returnedObj = new List<int>();
                foreach (InternalData itemData in _items)
                {
                    if (itemData.ChkBox.Checked)
                    {
                        returnedObj.Add(itemData.Index);
                    }
                }
                return returnedObj;
            }
        }

        internal List<Shortcut> SelectedShortcuts
        {
            get
            {
                List<Shortcut> returnedObj = new List<Shortcut>();

                foreach (Shortcut item in _shortcuts)
                {
                    if (item.ChkBox.Checked)
                    {
                        returnedObj.Add(item);
                    }
                }
                return returnedObj;
            }
        }

        // Structures
        internal struct InternalData
        {
            /// <summary>
            /// Position in _items; the record is a value type, so changing Index means writing the
            /// record back into the list.
            /// </summary>
            internal int Index { get; set; }
            internal CheckBox ChkBox { get; set; }
            internal object Obj { get; set; }
        }

        /// <summary>
        /// A named group of items driven by one box; Items holds copies of item records taken at
        /// creation, tied to the live items only through the shared CheckBox references.
        /// </summary>
        internal struct Shortcut
        {
            internal string Name { get; set; }
            internal int Index { get; set; }
            internal CheckBox ChkBox { get; set; }
            internal List<InternalData> Items { get; set; }

            /// <summary>
            /// Ticks the shortcut box only when every member box is ticked; an empty member list
            /// counts as all ticked.
            /// </summary>
            internal void CheckState()
            {
                foreach (InternalData item in Items)
                {
                    if (!item.ChkBox.Checked)
                    {
                        ChkBox.Checked = false;
                        return;
                    }
                }
                ChkBox.Checked = true;
            }
        }

        // Methods
        internal bool AddItem(object itemToAdd)
        {
            // A null object is rejected with false; the new record gets the next index and the
            // whole list is laid out again.
            if (itemToAdd != null)
            {
                InternalData itemData = new InternalData();
                itemData.Index = _items.Count;
                itemData.ChkBox = new CheckBox();
                itemData.ChkBox.CheckedChanged += ItemSelectionChange;
                itemData.Obj = itemToAdd;
                _items.Add(itemData);
                PrepareDrawing();
                return true;
            }
            return false;
        }
        internal bool AddItem(object itemToAdd, bool state)
        {
            if (itemToAdd != null)
            {
                InternalData itemData = new InternalData();
                itemData.Index = _items.Count;
                itemData.ChkBox = new CheckBox();
                // Checked is set before the handler is attached, so the initial state does not
                // trigger a shortcut recount.
                itemData.ChkBox.Checked = state;
                itemData.ChkBox.CheckedChanged += ItemSelectionChange;
                itemData.Obj = itemToAdd;
                _items.Add(itemData);
                PrepareDrawing();
                return true;
            }
            return false;
        }

        internal bool AddItems(object[] itemsToAdd)
        {
            // A null or empty array returns false; null elements inside the array are accepted and
            // shown with empty text. Layout runs once, after all are added.
            if (itemsToAdd != null && itemsToAdd.Length != 0)
            {
                for (int i = 0; i < itemsToAdd.Length; i++)
                {
                    InternalData itemData = new InternalData();
                    itemData.Index = _items.Count;
                    itemData.ChkBox = new CheckBox();
                    itemData.ChkBox.CheckedChanged += ItemSelectionChange;
                    itemData.Obj = itemsToAdd[i];
                    _items.Add(itemData);
                }
                PrepareDrawing();
                return true;
            }
            return false;
        }

        internal bool RemoveItem(object itemToRemove)
        {
            if (_items.Count > 0)
            {
                for (int i = 0; i < _items.Count; i++)
                {
                    // Reference comparison: only the same instance matches, not an equal one, and
                    // only the first match is removed.
                    if (_items[i].Obj == itemToRemove)
                    {
                        _items[i].ChkBox.CheckedChanged -= ItemSelectionChange;
                        // Shortcuts hold copies with an older Index, so RemoveShortcut matches
                        // members by their tick box.
                        RemoveShortcut(_items[i]);
                        _items.Remove(_items[i]);
                        // Removal shifts later records down one place, so their Index values are
                        // renumbered.
                        ReIndexItems();
                        PrepareDrawing();
                        return true;
                    }
                }
            }
            return false;
        }

        internal bool RemoveItem(int index)
        {
            // Out-of-range indexes return false without changing anything.
            if (index >= 0 && _items.Count > 0 && index < _items.Count)
            {
                _items[index].ChkBox.CheckedChanged -= ItemSelectionChange;
                // Any shortcut containing this item is dropped entirely.
                RemoveShortcut(_items[index]);
                _items.Remove(_items[index]);
                ReIndexItems();
                PrepareDrawing();
                return true;
            }
            return false;
        }

        internal bool GetItemState(object itemToFind)
        {
            foreach (InternalData item in _items)
            {
                // Uses Equals, unlike RemoveItem, so an equal but distinct object matches; no
                // match throws ItemNotFoundException.
                if (Equals(item.Obj, itemToFind))
                {
                    return item.ChkBox.Checked;
                }
            }
            throw new ItemNotFoundException(itemToFind.ToString());
        }

        internal bool GetItemState(int indexToFind)
        {
            // No range check; an invalid index throws from the list indexer.
            return _items[indexToFind].ChkBox.Checked;
        }

        internal void ClearItems()
        {
            foreach (InternalData item in _items)
            {
                // Handlers are detached so the discarded boxes no longer call back into this menu.
                item.ChkBox.CheckedChanged -= ItemSelectionChange;
            }
            _items.Clear();
            foreach (Shortcut item in _shortcuts)
            {
                item.ChkBox.CheckedChanged -= ShortcutSelectionChange;
            }
            _shortcuts.Clear();
            PrepareDrawing();
        }

        internal void SelectItem(object objectToSelect, bool selectedState)
        {
            foreach (InternalData item in _items)
            {
                // Only the first Equals match is changed, and its CheckedChanged event then
                // recounts the shortcut ticks; no match does nothing.
                if (Equals(item.Obj, objectToSelect))
                {
                    item.ChkBox.Checked = selectedState;
                    break;
                }
            }
        }

        internal void SelectItem(int index, bool selectedState)
        {
            if (index >= 0 && _items.Count != 0 && index < _items.Count)
            {
                _items[index].ChkBox.Checked = selectedState;
            }
        }

        internal void AddShortcut(string shortcutName, List<object> items)
        {
            // An empty name or a null or empty list does nothing. Objects not already among the
            // items (by reference) are skipped, so a shortcut can end up with no members.
            if (!string.IsNullOrEmpty(shortcutName) && items != null && items.Count != 0)
            {

                Shortcut shortcut = new Shortcut();
                shortcut.Name = shortcutName;
                shortcut.ChkBox = new CheckBox();
                shortcut.ChkBox.CheckedChanged += ShortcutSelectionChange;
                shortcut.Index = _shortcuts.Count;
                shortcut.Items = new List<InternalData>();
                foreach (object item in items)
                {
                    if (IsInItemsList(item))
                    {
                        // Stores a copy of the record; GetItem's empty fallback is not reached
                        // here because of the IsInItemsList check.
                        shortcut.Items.Add(GetItem(item));
                    }
                }
                _shortcuts.Add(shortcut);
                // Runs the handler as if the new box had changed: its members take the box's
                // initial unticked state, then every shortcut's tick is recomputed.
                ShortcutSelectionChange(shortcut.ChkBox, null);
                PrepareDrawing();
            }
        }

        internal void SelectShortcut(string shortcutName, bool state)
        {
            foreach (Shortcut shortCut in _shortcuts)
            {
                // The name match ignores case and only the first match is changed; the Checked
                // write raises ShortcutSelectionChange only when the value actually changes.
                if (shortCut.Name.ToLower() == shortcutName.ToLower())
                {
                    shortCut.ChkBox.Checked = state;
                    PrepareDrawing();
                    break;
                }
            }
        }

        internal void RemoveShortcut(string shortcutName)
        {
            Shortcut shortcutToremove = new Shortcut();
            bool toremove = false;
            foreach (Shortcut item in _shortcuts)
            {
                // Case-insensitive; the first match is removed and its handler detached, while its
                // member items keep their ticks.
                if (item.Name.ToLower() == shortcutName.ToLower())
                {
                    shortcutToremove = item;
                    toremove = true;
                    break;
                }
            }
            if (toremove)
            {
                shortcutToremove.ChkBox.CheckedChanged -= ShortcutSelectionChange;
                _shortcuts.Remove(shortcutToremove);
                PrepareDrawing();
            }
        }

        // Private Methods
        private void PrepareDrawing()
        {
            int lineHeight = 20;
            int itemsHeight = 10;
            int itemsWidth = 10;
            int lineWidth = 0;
            int lineIndex = 0;
            int tabIndex = 0;
            int separatorMargin = 0;
            // Removes the boxes from the container without discarding them; the records keep them
            // and they are added back below.
            _innerControl.Controls.Clear();

            // Shortcuts
            foreach (Shortcut shortCut in _shortcuts)
            {
                CheckBox shortCutChkBox = shortCut.ChkBox;
                shortCutChkBox.LostFocus += chkBox_LostFocus;
                shortCutChkBox.GotFocus += chkBox_GotFocus;
                shortCutChkBox.TabIndex = tabIndex;
                _innerControl.Controls.Add(shortCutChkBox);
                shortCutChkBox.AutoSize = true;
                shortCutChkBox.Text = shortCut.Name;
                // Row height is read from the box after AutoSize; the last measured height is
                // reused for the total, so all rows are assumed equal.
                lineHeight = shortCutChkBox.Size.Height;
                // Row y = topMargin + row * (height + interLine); with height 17 the rows sit at
                // 5, 24, 43 and so on.
                shortCutChkBox.Location = new Point(leftMargin, topMargin + lineIndex * (lineHeight + interLine));
                lineWidth = shortCutChkBox.Size.Width;
                if (lineWidth > itemsWidth)
                {
                    itemsWidth = lineWidth;
                }

                lineIndex++;
                tabIndex++;
            }

            // Separator
            if (_shortcuts.Count != 0)
            {
                Separator separator = new Separator();
                separator.TabStop = false;
                separator.TabIndex = tabIndex;
                separator.BackColor = Color.Gray;
                _innerControl.Controls.Add(separator);
                // Takes the next row's slot; the items after it are pushed down by separatorMargin
                // (6) instead of a full row.
                separator.Location = new Point(2, topMargin + lineIndex * (lineHeight + interLine));
                // Width comes from the inner control's current width; the right anchor lets it
                // follow later resizes of that control.
                separator.Size = new Size(_innerControl.Width - 7, 2);
                separator.Anchor = (AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right);
                separatorMargin = 6;
                tabIndex++;
            }

            // Items
            foreach (InternalData item in _items)
            {
                CheckBox itemChkBox = item.ChkBox;
                itemChkBox.LostFocus += chkBox_LostFocus;
                itemChkBox.GotFocus += chkBox_GotFocus;
                itemChkBox.TabIndex = tabIndex;
                _innerControl.Controls.Add(itemChkBox);
                itemChkBox.AutoSize = true;
                itemChkBox.Text = item.Obj == null ? string.Empty : item.Obj.ToString();
                lineHeight = itemChkBox.Size.Height;
                // Example: 2 shortcuts, 3 items and height 17 put the separator at y 43 and the
                // items at 49, 68 and 87.
                itemChkBox.Location = new Point(leftMargin, topMargin + separatorMargin + lineIndex * (lineHeight + interLine));
                lineWidth = itemChkBox.Size.Width;
                if (lineWidth > itemsWidth)
                {
                    itemsWidth = lineWidth;
                }

                lineIndex++;
                tabIndex++;
            }
            // Same example: 5 + 6 + 5 * 19 + 5 = 111. With nothing to show, the count is zero and
            // the height is 10.
            itemsHeight = topMargin + separatorMargin + (_items.Count + _shortcuts.Count) * (lineHeight + interLine) + bottomMargin;
            RequireWidth = leftMargin + itemsWidth + rightMargin;
            // Four layouts. Content fits both ways. Content fits in height but not width, so the
            // menu takes MaximalWidth plus room for a horizontal scroll bar. Content is too tall,
            // so the height is MaximalHeight and the width adds room for a vertical scroll bar but
            // stays at least MinimalWidth. Content is too tall and too wide, giving the maximum
            // size. The 2-pixel terms are a gap between the inner control and the menu's edge.
            if ((itemsHeight) < MaximalHeight - 2)
            {
                if (RequireWidth < MaximalWidth - 2)
                {
                    _innerControl.Size = new Size(Math.Max(RequireWidth, MinimalWidth - 2), itemsHeight);
                    this.Size = new Size(Math.Max(RequireWidth + 2, MinimalWidth), itemsHeight + 2);
                }
                else
                {
                    _innerControl.Size = new Size(Math.Max(RequireWidth, MinimalWidth - 2), itemsHeight);
                    this.Size = new Size(MaximalWidth, itemsHeight + SystemInformation.HorizontalScrollBarHeight + 2);
                }
            }
            else
            {
                if (RequireWidth < MaximalWidth - 2)
                {
                    // Narrow content is widened so that the inner control plus the vertical scroll
                    // bar still comes out at MinimalWidth.
                    if (RequireWidth < MinimalWidth - SystemInformation.VerticalScrollBarWidth - 2)
                    {
                        _innerControl.Size = new Size(MinimalWidth - SystemInformation.VerticalScrollBarWidth - 2, itemsHeight);
                        this.Size = new Size(MinimalWidth, MaximalHeight);
                    }
                    else
                    {
                        _innerControl.Size = new Size(RequireWidth, itemsHeight);
                        this.Size = new Size(RequireWidth + SystemInformation.VerticalScrollBarWidth + 2, MaximalHeight);
                    }
                }
                else
                {
                    _innerControl.Size = new Size(Math.Max(RequireWidth, MinimalWidth - 2), itemsHeight);
                    this.Size = new Size(MaximalWidth, MaximalHeight);
                }
            }
        }

        private void ReIndexItems()
        {
            // Records are structs, so the list indexer returns a copy; the renumbered copies are
            // collected into a new list that replaces the old one.
            List<InternalData> reindexedItems = new List<InternalData>();
            for (int i = 0; i < _items.Count; i++)
            {
                InternalData item = _items[i];
                item.Index = i;
                reindexedItems.Add(item);
            }
            _items.Clear();
            _items = reindexedItems;
        }

        /// <summary>
        /// Reference comparison, so only the exact instance counts as present.
        /// </summary>
        private bool IsInItemsList(object itemToSearch)
        {
            foreach (InternalData item in _items)
            {
                if (item.Obj == itemToSearch)
                {
                    return true;
                }
            }
            return false;
        }

        private InternalData GetItem(object itemToSearch)
        {
            foreach (InternalData item in _items)
            {
                if (item.Obj == itemToSearch)
                {
                    return item;
                }
            }
            // A miss yields an empty record with a null box; callers check IsInItemsList first.
            return new InternalData();
        }

        private void RemoveShortcut(InternalData itemIncludeToShortcut)
        {
            // Matches are collected first because _shortcuts cannot be changed while it is being
            // enumerated.
            List<Shortcut> shortcutToRemove = new List<Shortcut>();
            foreach (Shortcut shortcut in _shortcuts)
            {
                if (shortcut.Items.Exists(d => d.ChkBox == itemIncludeToShortcut.ChkBox))
                {
                    shortcutToRemove.Add(shortcut);
                }
            }

            foreach (Shortcut shortcut in shortcutToRemove)
            {
                _shortcuts.Remove(shortcut);
            }

        }

        /// <summary>
        /// Lays the content out again before the normal repaint.
        /// </summary>
        public override void Refresh()
        {
            PrepareDrawing();
            base.Refresh();
        }

        protected override void OnLostFocus(EventArgs e)
        {

            // Raises HasLostFocus only when no child of the menu holds focus at that moment; the
            // base handler is not called.
            if (HasLostFocus != null && this.ContainsFocus == false)
            {
                HasLostFocus();
            }
        }
        protected override void OnPaint(PaintEventArgs e)
        {
            // Keeps the menu above its sibling controls each time it paints.
            this.BringToFront();
            base.OnPaint(e);
        }
        // Events
        private void ShortcutSelectionChange(object sender, EventArgs e)
        {
            if (!_internalCheck)
            {
                _internalCheck = true;
                Shortcut affectedShortcut = new Shortcut();

                foreach (Shortcut sc in _shortcuts)
                {
                    if (sc.ChkBox == (CheckBox)sender)
                    {
                        affectedShortcut = sc;
                        break;
                    }
                }
                // Copies the shortcut's tick to each member box; those writes fire the item and
                // shortcut handlers, which return early while the flag is set. Every shortcut is
                // then recomputed, because ticking one group can complete or break another.
                foreach (InternalData itemData in affectedShortcut.Items)
                {
                    itemData.ChkBox.Checked = affectedShortcut.ChkBox.Checked;
                }

                foreach (Shortcut item in _shortcuts)
                {
                    item.CheckState();
                }
                _internalCheck = false;
            }
        }
        private void ItemSelectionChange(object sender, EventArgs e)
        {
            if (!_internalCheck)
            {


                // A user tick on an item only recomputes the shortcut boxes; the flag stops those
                // writes from pushing values back into the items.
                _internalCheck = true;
         

                    foreach (Shortcut item in _shortcuts)
                    {
                        item.CheckState();
                    }              
                _internalCheck = false;
            }
        }

        private void chkBox_GotFocus(object sender, EventArgs e)
        {
            CheckBox chkbox = (CheckBox)sender;
            Size size = chkbox.Size;
            // Turns AutoSize off so the box can stretch to the inner control's width, highlighting
            // the full row.
            chkbox.AutoSize = false;
            chkbox.Size = new Size(_innerControl.Width, size.Height);
            chkbox.BackColor = _selectedColor;
        }

        private void chkBox_LostFocus(object sender, EventArgs e)
        {
            CheckBox chkbox = (CheckBox)sender;
            // Turning AutoSize back on shrinks the box to its text, and the menu's own lost-focus
            // check then runs.
            chkbox.AutoSize = true;
            chkbox.BackColor = Color.Transparent;
            OnLostFocus(e);
        }
    }
}
