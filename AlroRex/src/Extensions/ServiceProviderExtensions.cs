/*
 * Registers the program's dependency-injection services: the config API controllers as transients,
 * factory delegates that build each cloud API client over a supplied HttpClient, shared API
 * version options, and the token providers with their factories. Each method adds to the given
 * collection and returns it, so the calls can be chained during startup. The user-auth settings
 * and users services in this document take these client delegates, the version options and the
 * Guid token provider factory through their constructors.
 */
using System;
using System.Net.Http;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Cloud.Api.AppCat;
using AlroRex.Cloud.Api.Geo;
using AlroRex.Cloud.Api.Settings;
using AlroRex.Cloud.Api.Migration;
using AlroRex.Cloud.Api.Storage;
using AlroRex.Cloud.Api.StorageUpload;
using AlroRex.Cloud.Api.Users;
using AlroRex.ConfigApi.Controllers;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;

namespace AlroRex.Extensions;

public static class ServiceProviderExtensions
{
	/// <summary>
	/// Registers each controller by its concrete type with a transient lifetime, so every
	/// resolution builds a new instance rather than sharing one.
	/// </summary>
	public static IServiceCollection AddControllersAsServices(this IServiceCollection services)
	{
		services.AddTransient<CertificateController>();
		services.AddTransient<CloudConnectionController>();
		services.AddTransient<ConfigMgrController>();
		services.AddTransient<CoreSettingsController>();
		services.AddTransient<FeatureManagerController>();
		services.AddTransient<FilterController>();
		services.AddTransient<HeartbeatController>();
		services.AddTransient<IntuneController>();
		services.AddTransient<JobsController>();
		services.AddTransient<LicenseController>();
		services.AddTransient<PackageController>();
		services.AddTransient<ProductSelectionsController>();
		services.AddTransient<ServiceActionController>();
		services.AddTransient<SupportedProductsController>();
		services.AddTransient<SyncStatusController>();
		services.AddTransient<WsusController>();
		services.AddTransient<UiSessionController>();
		services.AddTransient<UiUsageController>();
		services.AddTransient<UsageDebugController>();
		services.AddTransient<UsageSessionController>();
		services.AddTransient<SelfUpdateController>();
		services.AddTransient<DiagnosticsController>();
		services.AddTransient<LocalContentController>();
		services.AddTransient<AdditionalContentController>();
		services.AddTransient<TenantIconController>();
		services.AddTransient<PermissionsController>();
		services.AddTransient<NetworkReachabilityController>();
		services.AddTransient<ProductConfigurationController>();
		services.AddTransient<OperationLockController>();
		return services;
	}

	/// <summary>
	/// The version options are one shared instance. The client delegates are singletons too, but
	/// each call to a delegate constructs a new client bound to the HttpClient passed in, with the
	/// fixed base address and a logger created at that moment.
	/// </summary>
	public static IServiceCollection AddApiClientFactories(this IServiceCollection services)
	{
		services.AddSingleton<IApiVersionOptions, ApiVersionOptions>();

		// The outer lambda captures the provider that resolves the singleton delegate. The logger
		// factory is looked up from that provider each time the inner lambda runs, not once at
		// registration.
		services.AddSingleton<Func<HttpClient, UsersApiClient>>(provider => httpClient =>
			new UsersApiClient("https://portal.example", httpClient)
			{
				Logger = provider.GetRequiredService<ILoggerFactory>().CreateInstance("ApiClient")
			});
		services.AddSingleton<Func<HttpClient, CatalogApiClient>>(provider => httpClient =>
			new CatalogApiClient("https://portal.example", httpClient)
			{
				Logger = provider.GetRequiredService<ILoggerFactory>().CreateInstance("ApiClient")
			});
		services.AddSingleton<Func<HttpClient, GeoApiClient>>(provider => httpClient =>
			new GeoApiClient("https://portal.example", httpClient)
			{
				Logger = provider.GetRequiredService<ILoggerFactory>().CreateInstance("ApiClient")
			});
		services.AddSingleton<Func<HttpClient, SettingsApiClient>>(provider => httpClient =>
			new SettingsApiClient("https://portal.example", httpClient)
			{
				Logger = provider.GetRequiredService<ILoggerFactory>().CreateInstance("ApiClient")
			});
		services.AddSingleton<Func<HttpClient, StorageApiClient>>(provider => httpClient =>
			new StorageApiClient("https://portal.example", httpClient)
			{
				Logger = provider.GetRequiredService<ILoggerFactory>().CreateInstance("ApiClient")
			});
		// Unlike the other clients, the chunked upload client receives the logger factory itself
		// in its constructor, instead of having a Logger set after construction.
		services.AddSingleton<Func<HttpClient, ChunkedFileUploadClient>>(provider => httpClient =>
			new ChunkedFileUploadClient("https://portal.example", httpClient, provider.GetRequiredService<ILoggerFactory>()));
		services.AddSingleton<Func<HttpClient, MigrationApiClient>>(provider => httpClient =>
			new MigrationApiClient("https://portal.example", httpClient)
			{
				Logger = provider.GetRequiredService<ILoggerFactory>().CreateInstance("ApiClient")
			});
		return services;
	}

	/// <summary>
	/// Providers are registered by concrete type as singletons, so every consumer resolving one
	/// from the same container shares an instance. The Guid-keyed factory is the one the user-auth
	/// services in this document receive.
	/// </summary>
	public static IServiceCollection AddTokenProviders(this IServiceCollection services)
	{
		services.AddSingleton<VelverenPublisherTokenProvider>();
		services.AddSingleton<VelverenUserTokenProvider>();
		services.AddSingleton<VelverenAadTokenProvider>();
		services.AddSingleton<NoOpTokenProvider>();
		services.AddSingleton<ITokenProviderFactory, TokenProviderFactory>();
		services.AddSingleton<ITokenProviderFactory<Guid>, TokenProviderFactory<Guid>>();
		return services;
	}
}
