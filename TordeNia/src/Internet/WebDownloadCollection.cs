/*
 * Holds WebDownload entries in a list without duplicates, as judged by WebDownload's Equals, and
 * seeds three default entries at construction and after ClearAllButDefaults. Callers add entries
 * singly or from another collection and enumerate them. They report HTTP results through
 * UpdateHttpStatus, which finds an entry by host and scheme and records the status on it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia.Internet
{
    public class WebDownloadCollection : IEnumerable<WebDownload>
    {
        private List<WebDownload> InternalItems { get; set; } = new List<WebDownload>();

        public WebDownloadCollection()
        {
            AddDefaultDomains();
        }

        private void AddDefaultDomains()
        {
            // The two Digicert entries share a vendor but have different hosts, so both pass the
            // uniqueness check.
            AddUniqueItem(new WebDownload("RallaTix", string.Empty, new Uri("https://rallatix.com"), WebDownload.DownloadTarget.Binary));
            AddUniqueItem(new WebDownload("Digicert", string.Empty, new Uri("http://timestamp.digicert.com"), WebDownload.DownloadTarget.Binary));
            AddUniqueItem(new WebDownload("Digicert", string.Empty, new Uri("http://ocsp.digicert.com"), WebDownload.DownloadTarget.Binary));
        }

        public void AddUniqueItem(WebDownload item)
        {
            // List.Contains uses WebDownload's IEquatable Equals, so an entry differing only in
            // status code counts as a duplicate and is not added.
            if (!InternalItems.Contains(item))
                InternalItems.Add(item);
        }

        public void AddUniqueItemRange(WebDownloadCollection items)
        {
            foreach (WebDownload item in items)
            {
                this.AddUniqueItem(item);
            }
        }

        

        public void ClearAllButDefaults()
        {
            // Clearing first also drops status codes recorded on the defaults, which come back as
            // new objects starting at 200.
            this.InternalItems.Clear();
            AddDefaultDomains();
        }

        public List<WebDownload> GetItems()
        {
            // Returns the live list, so additions made through it skip the uniqueness check.
            return this.InternalItems;
        }

        

        public void UpdateHttpStatus(Uri uri, int newStatusCode)
        {
            string uriDomain = WebDownload.GetDomainName(uri);
            WebDownload.HttpProtocol uriProtocol = WebDownload.GetHttpProtocol(uri);

            WebDownload existing = InternalItems.FirstOrDefault(item => string.Compare(uriDomain, item.DomainName, true) == 0 && uriProtocol == item.Protocol);
            if (existing != null)
            {
                existing.LastHttpStatusCode = newStatusCode;
            }
        }

        #region IEnumerable
        public IEnumerator<WebDownload> GetEnumerator()
        {
            return ((IEnumerable<WebDownload>)InternalItems).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return ((IEnumerable)InternalItems).GetEnumerator();
        }
        #endregion
    }
}
