/*
 * Exception for a lookup by object that finds no matching item; its message is the item's text
 * followed by " not found.".
 */
using System;

namespace SoltaTo.CheckComboBox
{
    internal class ItemNotFoundException : Exception
    {
        private string _itemName = string.Empty;
        public ItemNotFoundException(string itemName)
        {
            _itemName = itemName;
        }
        public override string Message
        {
            get
            {
                return _itemName + " not found.";
            }
        }
    }
}
