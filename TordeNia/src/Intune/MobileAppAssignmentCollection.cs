/*
 * Wraps a list of assignments in the shape of an OData response, mapping @odata.context,
 * @odata.count and value onto Context, Count and Items. Clone deep-copies each item, and
 * RemoveAssignments filters the list by intent in place. Neither recomputes Count, which keeps
 * whatever value was set or deserialized.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace TordeNia.Intune
{
    public class MobileAppAssignmentCollection : evlaDex.Shared.Models.Model<MobileAppAssignmentCollection>
    {
        public MobileAppAssignmentCollection()
        {
            Items = new List<MobileAppAssignment>();
        }
        public MobileAppAssignmentCollection(IEnumerable<MobileAppAssignment> assignments)
        {
            // The new list holds the same assignment objects as the sequence passed in; nothing is
            // cloned here.
            Items = new List<MobileAppAssignment>(assignments);
        }
        [JsonProperty("@odata.context")]
        public string Context { get; set; }
        [JsonProperty("@odata.count")]
        public int Count { get; set; }        
        [JsonProperty("value")]
        public List<MobileAppAssignment> Items { get; set; }

        public override MobileAppAssignmentCollection Clone()
        {
            MobileAppAssignmentCollection ret = new MobileAppAssignmentCollection();
            ret.Context = this.Context;
            ret.Count = this.Count;
            ret.Items = new List<MobileAppAssignment>();
            foreach (MobileAppAssignment item in this.Items)
            {
                ret.Items.Add(item.Clone());
            }
            return ret;
        }        
        
        /// <summary>
        /// Matches are gathered first because removing from Items inside the foreach would
        /// invalidate its enumerator. List.Remove finds items through MobileAppAssignment.Equals,
        /// which compares intent, so each removal takes out an item with targetIntent and every
        /// match is gone at the end.
        /// </summary>
        public void RemoveAssignments(MobileAppAssignment.installIntent targetIntent)
        {
            List<MobileAppAssignment> toRemove = new List<MobileAppAssignment>();
            foreach (MobileAppAssignment assignment in this.Items)
            {
                if (assignment.intent == targetIntent)
                {
                    toRemove.Add(assignment);
                }
            }
            
            foreach(var item in toRemove)
            {
                this.Items.Remove(item);
            }
        }
    }
}
