/*
 * Holds process-wide shared services in one dictionary guarded by a single lock, exposed as static
 * properties. Each setter stores a value and each getter retrieves it under that property's own
 * name. Because the key is the caller's member name, properties of the same type, such as the
 * three HttpClient ones, stay independent. Reading a property that was never set, or whose stored
 * value is not the requested type, yields the type's default, which is null for these reference
 * types.
 */
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Runtime.CompilerServices;
using AlroRex.Settings;
using AlroRex.Api.Client;
using AlroRex.Cloud;

namespace AlroRex
{
    public static class ServiceLocator
    {
        /// <summary>
        /// One lock covers every read and write, so concurrent setters and getters never see the
        /// dictionary mid-update.
        /// </summary>
        private static readonly object _dictionaryLocker = new object();

        private static readonly Dictionary<string, object> _services = new Dictionary<string, object>();

        public static ITokenProvider TokenProvider
        {
            get => Get<ITokenProvider>();
            set => Register(value);
        }

        public static ISupportedProductsClient CustomSupportedProductsClient
        {
            get => Get<ISupportedProductsClient>();
            set => Register(value);
        }

        public static ICloudProxy CloudProxy
        {
            get => Get<ICloudProxy>();
            set => Register(value);
        }

        public static HttpClient PublisherCloudHttpClient
        {
            get => Get<HttpClient>();
            set => Register(value);
        }

        public static CoreSettings Settings
        {
            get => Get<CoreSettings>();
            set => Register(value);
        }

        public static IConfigApiClient ConfigApiClient
        {
            get => Get<IConfigApiClient>();
            set => Register(value);
        }

        public static HttpClient AnonymousHttpClient
        {
            get => Get<HttpClient>();
            set => Register(value);
        }

        public static HttpClient InternalHttpClient
        {
            get => Get<HttpClient>();
            set => Register(value);
        }

        public static IHeartbeatClient HeartbeatClient
        {
            get => Get<IHeartbeatClient>();
            set => Register(value);
        }

        public static IProductSelectionsClient ProductSelectionsClient
        {
            get => Get<IProductSelectionsClient>();
            set => Register(value);
        }
        
        public static IWebProxy InternetProxy
        {
            get => Get<IWebProxy>();
            set => Register(value);
        }

        /// <summary>
        /// The compiler fills propertyName with the calling property's name, for example "Settings"
        /// when called from the Settings getter. Passing it explicitly would read a different key.
        /// </summary>
        private static T Get<T>([CallerMemberName] string propertyName = null)
        {
            lock (_dictionaryLocker)
            {
                // The type test guards the cast, so a mismatched entry returns default instead of
                // throwing.
                if (_services.TryGetValue(propertyName, out var s) && s is T)
                {
                    return (T) s;
                }
                else
                {
                    return default(T);
                }
            }
        }

        private static void Register<T>(T service, [CallerMemberName] string propertyName = null)
        {
            lock (_dictionaryLocker)
            {
                // Indexer assignment overwrites any earlier registration. Assigning null stores
                // null, which later reads return as default.
                _services[propertyName] = service;
            }
        }
    }
}
