/*
 * Builds typed cloud API clients on a caller-supplied HttpClient by looking up a construction
 * delegate for each type. Each of the five registered client types is created against the same
 * fixed base address, and asking for any other type throws.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using AlroRex.Cloud.Api.AppCat;
using AlroRex.Cloud.Api.Geo;
using AlroRex.Cloud.Api.Settings;
using AlroRex.Cloud.Api.Storage;
using AlroRex.Cloud.Api.Users;

namespace AlroRex.Factories;

public static class ApiClientFactory
{
    private delegate object ApiClientConstructor(HttpClient httpClient);

    /// <summary>
    /// Keyed by the exact requested type, so asking for a base class or interface of a client finds
    /// no entry.
    /// </summary>
    private static readonly Dictionary<Type, ApiClientConstructor> _apiClientConstructors = new Dictionary<Type, ApiClientConstructor>
    {
        { typeof(CatalogApiClient), httpClient => new CatalogApiClient("https://portal.example", httpClient) },
        { typeof(GeoApiClient), httpClient => new GeoApiClient("https://portal.example", httpClient) },
        { typeof(SettingsApiClient), httpClient => new SettingsApiClient("https://portal.example", httpClient) },
        { typeof(StorageApiClient), httpClient => new StorageApiClient("https://portal.example", httpClient) },
        { typeof(UsersApiClient), httpClient => new UsersApiClient("https://portal.example", httpClient) }
    };

    public static T CreateApiClient<T>(HttpClient httpClient)
    {
        // For example, CreateApiClient<GeoApiClient>(client) finds the Geo entry and casts the new
        // object back to GeoApiClient.
        if (_apiClientConstructors.TryGetValue(typeof(T), out var constructor))
        {
            return (T)constructor(httpClient);
        }
        throw new InvalidOperationException($"No constructor registered for type {typeof(T).FullName}");
    }
}
