/*
 * Models a distribution override as an enabled flag plus a list of distribution point groups, with
 * value equality and deep cloning. Equals delegates to ==, which ignores group order and compares
 * groups only by GroupId and Name.
 */
using evlaDex.Shared.Models;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia.ConfigMgr {
    public class ConfigMgrDistributionOverride : Model<ConfigMgrDistributionOverride> {
        public static bool operator !=(ConfigMgrDistributionOverride first, ConfigMgrDistributionOverride second) {
            return !(first == second);
        }

        /// <summary>
        /// Two overrides are equal when Enabled matches and both group lists, projected to GroupId
        /// and Name and sorted by both, match pairwise; duplicates count, so a list of two groups
        /// never equals a list of three.
        /// </summary>
        public static bool operator ==(ConfigMgrDistributionOverride first, ConfigMgrDistributionOverride second) {
            if (object.ReferenceEquals(first, second)) {
                return true;
            }
            if (((object)first == null) || ((object)second == null)) {
                return false;
            }
            
            if (first.Enabled == second.Enabled) {
                return first.DistributionPointGroups.Select(g => new { g.GroupId, g.Name }).OrderBy(g => g.GroupId).ThenBy(g => g.Name).SequenceEqual(second.DistributionPointGroups.Select(g => new { g.GroupId, g.Name }).OrderBy(g => g.GroupId).ThenBy(g => g.Name));
            }

            return false;
        }

        public override bool Equals(object obj) {
            if (obj == null) {
                return false;
            }

            if (!(obj is ConfigMgrDistributionOverride)) {
                return false;
            }

            return this == (ConfigMgrDistributionOverride)obj;
        }

        public override ConfigMgrDistributionOverride Clone() {
            var returnValue = (ConfigMgrDistributionOverride)MemberwiseClone();
            // MemberwiseClone shares the list reference, so the list is replaced with a new list
            // of cloned groups, which keeps edits to the copy away from the source.
            returnValue.DistributionPointGroups = DistributionPointGroups.Select(g => g.Clone()).ToList();
            return returnValue;
        }

        public override int GetHashCode() { return base.GetHashCode(); }

        public bool Enabled { get; set; } = true;

        public List<SmsDistributionPointGroup> DistributionPointGroups { get; set; } = new List<SmsDistributionPointGroup>();
    }
}
