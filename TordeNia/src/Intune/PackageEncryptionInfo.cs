using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia.Intune
{
    /// <summary>
    /// Keeps the key and IV of a package keyed by the app's id, so the same values can be found
    /// again for that app later.
    /// </summary>
    public class PackageEncryptionInfo
    {
        public PackageEncryptionInfo(Guid appId, string encryptionKey, string initializationVector)
        {
            this.AppId = appId;
            this.EncryptionKey = encryptionKey;
            this.InitializationVector = initializationVector;
        }

        public Guid AppId { get; internal set; }
        public string EncryptionKey { get; internal set; }
        public string InitializationVector { get; internal set; }

        internal void UpdateItem(string encryptionKey, string initializationVector)
        {
            this.EncryptionKey = encryptionKey;
            this.InitializationVector = initializationVector;
        }
    }

    /// <summary>
    /// Holds at most one entry per AppId as long as entries are added through UpdateItem; AddItem
    /// does not check for duplicates.
    /// </summary>
    public class PackageEncryptionInfoCollection : IEnumerable<PackageEncryptionInfo>
    {
        private readonly List<PackageEncryptionInfo> _list = new List<PackageEncryptionInfo>();

        public PackageEncryptionInfo this[int index]
        {
            get { return this._list[index]; }
        }

        public int Count
        {
            get { return this._list.Count; }
        }

        public void AddItem(PackageEncryptionInfo encryptionInfo)
        {
            if (encryptionInfo == null)
                throw new ArgumentNullException(nameof(encryptionInfo));

            this._list.Add(encryptionInfo);
        }

        /// <summary>
        /// Removes entries whose app id is not in existingApps and returns how many were removed. A
        /// null list removes nothing, while an empty list removes everything.
        /// </summary>
        public int Cleanup(List<Win32LoBApp> existingApps)
        {
            if (existingApps == null)
                return 0;

            // Obsolete entries are gathered first and removed afterwards, because removing from
            // the list while enumerating it would throw.
            List<PackageEncryptionInfo> obsoleteItems = new List<PackageEncryptionInfo>();

            int itemsRemoved = 0;

            foreach (PackageEncryptionInfo encryptionInfo in this)
            {
                bool itemExists = false;

                foreach (Win32LoBApp existingApp in existingApps)
                {
                    // This compares the Guid's default lower-case hyphenated form with an ordinal
                    // string match, so an id in upper case or in another format is treated as
                    // missing.
                    if (encryptionInfo.AppId.ToString() == existingApp.id)
                    {
                        itemExists = true;
                        break;
                    }
                }

                if (!itemExists)
                {
                    obsoleteItems.Add(encryptionInfo);
                }
            }

            foreach (PackageEncryptionInfo itemToRemove in obsoleteItems)
            {
                this.RemoveItem(itemToRemove);
                itemsRemoved++;
            }

            return itemsRemoved;
        }

        public bool Exists(Guid appId)
        {
            return this._list.Exists(x => x.AppId == appId);
        }

        public PackageEncryptionInfo GetItem(Guid appId)
        {
            // Returns only the first match, or null if there is none.
            return this._list.FirstOrDefault(x => x.AppId == appId);
        }

        public void RemoveItem(Guid appId)
        {
            // Does nothing when the id is not present, because Remove(null) returns false.
            this._list.Remove(this.GetItem(appId));
        }

        public void RemoveItem(PackageEncryptionInfo packageEncryptionInfo)
        {
            this._list.Remove(packageEncryptionInfo);
        }

        /// <summary>
        /// Updates the entry in place if it exists, and otherwise adds a new one.
        /// </summary>
        public void UpdateItem(Guid newAppId, string encryptionKey, string initializationVector)
        {
            PackageEncryptionInfo item = this.GetItem(newAppId);

            if (item != null)
            {
                item.UpdateItem(encryptionKey, initializationVector);
                return;
            }

            this.AddItem(new PackageEncryptionInfo(newAppId, encryptionKey, initializationVector));
        }

        #region Implement IEnumberable
        public IEnumerator<PackageEncryptionInfo> GetEnumerator()
        {
            return ((IEnumerable<PackageEncryptionInfo>)this._list).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return ((IEnumerable)this._list).GetEnumerator();
        }
        #endregion
    }
}
