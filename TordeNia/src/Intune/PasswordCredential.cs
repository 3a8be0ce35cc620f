using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;

namespace TordeNia.Intune
{
    /// <summary>
    /// Property names are lower camel case to match the service's field names. The ToString output
    /// leaves out secretText.
    /// </summary>
    public class PasswordCredential
    {
        public string keyId { get; set; } = string.Empty;
        public System.DateTime? endDateTime { get; set; } = null;
        public System.DateTime? startDateTime { get; set; } = null;
        public string secretText { get; set; } = string.Empty;
        public string hint { get; set; } = string.Empty;
        public string displayName { get; set; } = string.Empty;
        public override string ToString()
        {
            return $"{displayName} valid up to {endDateTime}";
        }
    }

    /// <summary>
    /// Wraps a list so that it serializes as an object with a passwordCredentials array.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class PasswordCredentialCollection : ICollection<PasswordCredential>
    {
        public PasswordCredentialCollection()
        {
            this.Items = new List<PasswordCredential>();
        }


        /// <summary>
        /// The property has a getter only, so the deserializer adds into the list created in the
        /// constructor.
        /// </summary>
        [JsonProperty("passwordCredentials")]
        public List<PasswordCredential> Items { get; }


        #region Implement ICollection
        /// <summary>
        /// All ICollection members forward to Items without any extra checks.
        /// </summary>
        public int Count => ((ICollection<PasswordCredential>)this.Items).Count;

        public bool IsReadOnly => ((ICollection<PasswordCredential>)this.Items).IsReadOnly;

        public void Add(PasswordCredential item)
        {
            ((ICollection<PasswordCredential>)this.Items).Add(item);
        }

        public void Clear()
        {
            ((ICollection<PasswordCredential>)this.Items).Clear();
        }

        public bool Contains(PasswordCredential item)
        {
            return ((ICollection<PasswordCredential>)this.Items).Contains(item);
        }

        public void CopyTo(PasswordCredential[] array, int arrayIndex)
        {
            ((ICollection<PasswordCredential>)this.Items).CopyTo(array, arrayIndex);
        }

        public IEnumerator<PasswordCredential> GetEnumerator()
        {
            return ((IEnumerable<PasswordCredential>)this.Items).GetEnumerator();
        }

        public bool Remove(PasswordCredential item)
        {
            return ((ICollection<PasswordCredential>)this.Items).Remove(item);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return ((IEnumerable)this.Items).GetEnumerator();
        }
        #endregion
        /// <summary>
        /// Reports only the item count, so no credential content ends up in logs.
        /// </summary>
        public override string ToString()
        {
            return $"{this.Items.Count} elements in the collection";
        }
    }
}
