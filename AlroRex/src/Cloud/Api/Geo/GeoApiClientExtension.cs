namespace AlroRex.Cloud.Api.Geo
{
    /// <summary>
    /// Names of the regional service base URLs that the Geo API hands out for a region; the
    /// names are the keys of <see cref="Region.Urls"/> and of CloudConfigDto.RegionUrl.
    /// </summary>
    public static class GeoApiClientExtension
    {
        public enum GeoApiServiceUrl
        {
            usersBaseUrl,
            applicationsBaseUrl,
            settingsBaseUrl,
            storageStoreBaseUrl,
            storageUploadBaseUrl,
            migrationBaseUrl
        }
    }
}
