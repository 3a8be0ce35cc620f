/*
 * Keeps tenant encryption records in a list looked up by tenant ID, creating records on demand and
 * pruning those not seen since a cut-off date. Every lookup is a linear scan. Add does not check
 * for an existing ID, and lookups return the first record that matches.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia.Intune
{
    public class TenantEncryptionInfoCollection : IEnumerable<TenantEncryptionInfo>
    {
        private readonly List<TenantEncryptionInfo> _tenantEncryptionInfo = new List<TenantEncryptionInfo>();
        public int Count => _tenantEncryptionInfo.Count;

        public TenantEncryptionInfo this[int index] => _tenantEncryptionInfo[index];

        /// <summary>
        /// Rejects null so the ID checks in the lookup lambdas never dereference a null record.
        /// </summary>
        public void Add(TenantEncryptionInfo tenantEncryptionInfo)
        {
            if (tenantEncryptionInfo == null) {
                throw new ArgumentNullException(nameof(tenantEncryptionInfo));
            }

            _tenantEncryptionInfo.Add(tenantEncryptionInfo);
        }

        public bool Exists(Guid tenantId) => _tenantEncryptionInfo.Exists(t => t.ID == tenantId);
        /// <summary>
        /// Throws ArgumentException naming the missing ID instead of returning null.
        /// </summary>
        public TenantEncryptionInfo GetItem(Guid tenantId) {
            if (!Exists(tenantId)) {
                throw new ArgumentException(string.Format("No tenant with this tenant ID: {0}", tenantId), nameof(tenantId));
            }

            return _tenantEncryptionInfo.First(t => t.ID == tenantId);
        }

        /// <summary>
        /// A new record gets LastTimeSeen set to now, so it survives RemoveStaleTenants with any
        /// cut-off up to the moment of creation; an existing record is returned without touching
        /// its LastTimeSeen.
        /// </summary>
        public TenantEncryptionInfo GetItemOrCreateNew(Guid tenantId) {
            if (!Exists(tenantId)) {
                Add(new TenantEncryptionInfo(tenantId) {
                    LastTimeSeen = DateTime.Now,
                });
            }

            return _tenantEncryptionInfo.FirstOrDefault(t => t.ID == tenantId);
        }

        /// <summary>
        /// Gathers matches first and removes them afterwards, since removing from the list while
        /// enumerating it throws InvalidOperationException. Only strictly earlier times count: with
        /// a cut-off of 10:00, a record seen at 10:00 stays and one seen at 09:59 goes. Returns how
        /// many records were removed.
        /// </summary>
        public int RemoveStaleTenants(DateTime minimalDate) {
            var staleTenants = new List<TenantEncryptionInfo>();
            foreach (TenantEncryptionInfo t in this) {
                if (t.LastTimeSeen < minimalDate) {
                    staleTenants.Add(t);
                }
            }

            foreach (TenantEncryptionInfo t in staleTenants) {
                _tenantEncryptionInfo.Remove(t);
            }

            return staleTenants.Count;
        }

        public IEnumerator<TenantEncryptionInfo> GetEnumerator() => _tenantEncryptionInfo.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _tenantEncryptionInfo.GetEnumerator();
    }
}
