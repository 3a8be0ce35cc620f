namespace AlroRex.Repositories.Interfaces
{
    /// <summary>
    /// The site connection used by app migration: the same operations as
    /// <see cref="ISmsProviderRepository"/>, connected also when only migration needs the site.
    /// </summary>
    public interface IMigrationSmsProviderRepository : ISmsProviderRepository
    {
    }
}
