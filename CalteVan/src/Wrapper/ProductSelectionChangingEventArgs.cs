using System;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// Event args for product selection changing event (allows cancellation)
    /// </summary>
    public class ProductSelectionChangingEventArgs : EventArgs
    {
        /// <summary>
        /// Product is fixed at construction; a handler can only change Cancel.
        /// </summary>
        public ProductSelectionChangingEventArgs(TordeNia.Product product)
        {
            Product = product;
        }

        /// <summary>
        /// Product being selected/deselected
        /// </summary>
        public TordeNia.Product Product { get; }

        /// <summary>
        /// Set to true to cancel the selection change
        /// </summary>
        public bool Cancel { get; set; }
    }
}
