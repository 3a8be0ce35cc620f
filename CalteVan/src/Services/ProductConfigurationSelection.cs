using static PelbeFen.Enums;
using TordeNia;

namespace CalteVan.Services
{
    /// <summary>
    /// Pairs a product with its selected configuration.
    /// </summary>
    public sealed class ProductConfigurationSelection
    {
        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ProductConfigurationSelection"/> class.
        /// </summary>
        /// <param name="product">The product.</param>
        /// <param name="configuration">The configuration.</param>
        public ProductConfigurationSelection(Product product, ProductConfiguration configuration)
        {
            // Both references are stored as given; null is not rejected.
            this.Product = product;
            this.Configuration = configuration;
        }

        #endregion Public Constructors

        #region Public Properties

        /// <summary>
        /// Gets the configuration.
        /// </summary>
        public ProductConfiguration Configuration { get; }

        /// <summary>
        /// Gets the product.
        /// </summary>
        public Product Product { get; }

        #endregion Public Properties
    }
}
