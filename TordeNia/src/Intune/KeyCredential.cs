using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;

namespace TordeNia.Intune
{
    /// <summary>
    /// Property names are lower camel case so that they serialize to the service's field names
    /// without attributes.
    /// </summary>
    public class KeyCredential
    {
        public string customKeyIdentifier { get; set; } = string.Empty;
        public System.DateTime? endDateTime { get; set; } = null;
        public string keyId { get; set; } = string.Empty;
        public System.DateTime? startDateTime { get; set; } = null;
        public string displayName { get; set; } = string.Empty;
        public override string ToString()
        {
            // Null dates show up as empty text, e.g. "name valid from  to ".
            return $"{displayName} valid from {startDateTime} to {endDateTime}";
        }
    }

    /// <summary>
    /// Wraps a list so that it serializes as an object with a keyCredentials array rather than as a
    /// bare array.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class KeyCredentialCollection : ICollection<KeyCredential>
    {
        public KeyCredentialCollection()
        {
            this.Items = new List<KeyCredential>();
        }

        /// <summary>
        /// The property has a getter only, so Json.NET fills this existing list during
        /// deserialization instead of replacing it.
        /// </summary>
        [JsonProperty("keyCredentials")]
        public List<KeyCredential> Items { get; }

        #region Implement ICollection
        /// <summary>
        /// Every member passes straight through to the inner list; IsReadOnly is always false.
        /// </summary>
        public int Count => ((ICollection<KeyCredential>)this.Items).Count;

        public bool IsReadOnly => ((ICollection<KeyCredential>)this.Items).IsReadOnly;

        public void Add(KeyCredential item)
        {
            ((ICollection<KeyCredential>)this.Items).Add(item);
        }

        public void Clear()
        {
            ((ICollection<KeyCredential>)this.Items).Clear();
        }

        public bool Contains(KeyCredential item)
        {
            return ((ICollection<KeyCredential>)this.Items).Contains(item);
        }

        public void CopyTo(KeyCredential[] array, int arrayIndex)
        {
            ((ICollection<KeyCredential>)this.Items).CopyTo(array, arrayIndex);
        }

        public IEnumerator<KeyCredential> GetEnumerator()
        {
            return ((IEnumerable<KeyCredential>)this.Items).GetEnumerator();
        }

        public bool Remove(KeyCredential item)
        {
            return ((ICollection<KeyCredential>)this.Items).Remove(item);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return ((IEnumerable)this.Items).GetEnumerator();
        }
        #endregion
        public override string ToString()
        {
            return $"{this.Items.Count} elements in the collection";
        }
    }
}
